' Maps a resource name to the database file that holds its data, seeds and creates the default
' settings and report tables on an open connection, turns the current tab name into a collection
' key, and upgrades the schema of SQL Server resource tables. The methods share the resource name
' GStr_Resource, the folder GStr_Path and the tab name GStr_Tab. CollectionKey can overwrite
' GStr_Tab, so code that reads the tab after calling it sees the new value. Table creation and
' seeding write through an ADO connection object that the caller opens and passes in.
Option Strict Off
Option Explicit On

Imports Hyper_V_Suite_Common
Imports System.Data.OleDb

Partial Public Class DataHandler

    ''' <summary>
    ''' Passed as the source module to mGlob.WriteToLog, so log entries from this class can be told
    ''' apart.
    ''' </summary>
    Public Const MODULE_NAME As String = "SELLETOHyperV-Analyzer-DataHandler"
    ''' <summary>
    ''' Tab name that CollectionKey reads to pick a key. CollectionKey also sets it to
    ''' "Applications-Installed" when the resource is Applications.
    ''' </summary>
    Public GStr_Tab As String

    ''' <summary>
    ''' Returns the full file path for a resource by joining GStr_Path and a fixed file name with no
    ''' separator added. For example, "ServerList" gives GStr_Path &amp; "HyperVMain.lst". Several
    ''' resources share one file: Filter, CustomView, CustomReport, Favorites and Schedule all map
    ''' to HyperVInfo.src.
    ''' </summary>
    Public Function DbName(ByVal AStr_Resource As String) As String

        ' "." stands for the current resource, so callers can ask for the active resource's
        ' database without knowing its name.
        If AStr_Resource = "." Then
            AStr_Resource = GStr_Resource
        End If

        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                DbName = GStr_Path & "HyperVInfo.src"
            Case "DomainList", "ServerList"
                DbName = GStr_Path & "HyperVMain.lst"
            Case "Domains"
                DbName = GStr_Path & "HyperVDom.ark"
            Case "Applications"
                DbName = GStr_Path & "HyperVApplication.ark"
            Case "TempScheduleInfo"
                DbName = GStr_Path & "tmpSchduleInfo.ark"
            Case "Enumerator"
                DbName = GStr_Path & "Enumeration.ark"
            Case "HyperVMonitor"
                DbName = GStr_Path & "HyperVMonitor.lst"
            Case "NetworkConfigurations"
                DbName = GStr_Path & "VMNetConfig.ark"
            Case "Memory"
                DbName = GStr_Path & "VMMemConfig.ark"
            Case "Summary"
                DbName = GStr_Path & "VMSummaryInfo.ark"
            Case "Processor"
                DbName = GStr_Path & "VMProcessorInfo.ark"
            Case "CurrentStatus"
                DbName = GStr_Path & "VMCurrentStatus.ark"
            Case "DVDDrive"
                DbName = GStr_Path & "VMDVDDriveInfo.ark"
            Case "IntegrationServices"
                DbName = GStr_Path & "VMIntegerationServices.ark"
            Case "HardDisk"
                DbName = GStr_Path & "VMHardDiskInfo.ark"
            Case "Snapshots"
                DbName = GStr_Path & "VMSnapshotsInfo.ark"
            Case "Replication"
                DbName = GStr_Path & "VMReplicationInfo.ark"
            Case "Networking"
                DbName = GStr_Path & "VMNetworkingStatus.ark"
            Case "VMSettings"
                DbName = GStr_Path & "VMSettingsInfo.ark"
            ' EvalSettings and any unlisted name both return an empty string, so callers must
            ' treat "" as meaning no database file.
            Case "EvalSettings"
                DbName = ""
            Case "SavedProfiles"
                DbName = GStr_Path & "SavedProfiles.dat"
            Case Else
                DbName = ""
        End Select
    End Function

    ''' <summary>
    ''' Makes sure tblTipSetting and tblCustomPropertySettings each have their default rows. Rows
    ''' are inserted only when a table is empty, so rows the user already has are left alone.
    ''' </summary>
    Private Sub AddDefaultSettings(ByRef AObj_Cn As Object)

        Dim lobj_RS As Object = Nothing


        ' An Access back end uses a plain ADODB recordset. Other back ends go through
        ' mGlob.OpenRecordsetEx, which fills lobj_RS through its ByRef argument.
        If ADConnectionManager.BackEndDatabase = BackendDBType.AccessDB Then
            lobj_RS = CreateObject("ADODB.Recordset")
            lobj_RS.Open("Select * from [tblTipSetting]", AObj_Cn, ADODB.CursorTypeEnum.adOpenForwardOnly, _
            ADODB.LockTypeEnum.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(AObj_Cn, lobj_RS, "Select * from [tblTipSetting]")
        End If

        ' EOF and BOF are both true only on an empty recordset. That is the test for a table with
        ' no rows yet.
        If lobj_RS.EOF And lobj_RS.bof Then
            AObj_Cn.execute("insert into [tblTipSetting] values ('Y')", , adExecuteNoRecords)
        End If
        ' The recordset is closed, not released, so the Access branch below can reopen the same
        ' object on the next table.
        lobj_RS.Close()

        'Added For Custom Property Pane

        If ADConnectionManager.BackEndDatabase = BackendDBType.AccessDB Then
            lobj_RS.Open("Select * from [tblCustomPropertySettings]", AObj_Cn, ADODB.CursorTypeEnum.adOpenForwardOnly, _
            ADODB.LockTypeEnum.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(AObj_Cn, lobj_RS, "Select * from tblCustomPropertySettings")
        End If

        ' Each of the five checks reads the same recordset state, which the inserts do not
        ' refresh. If the table was empty, all five default rows (ShowActionPane, AutoHideMode,
        ' ActionPaneAlertMSG, ShowConfigPane, Startup) are added. If it held any row, none are
        ' added.
        If lobj_RS.EOF And lobj_RS.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('ShowActionPane','Y')", , adExecuteNoRecords)
        End If


        If lobj_RS.EOF And lobj_RS.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('AutoHideMode','Y')", , adExecuteNoRecords)
        End If

        If lobj_RS.EOF And lobj_RS.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('ActionPaneAlertMSG','Y')", , adExecuteNoRecords)
        End If

        If lobj_RS.EOF And lobj_RS.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('ShowConfigPane','Y')", , adExecuteNoRecords)
        End If

        If lobj_RS.EOF And lobj_RS.bof Then
            AObj_Cn.execute("insert into tblCustomPropertySettings values ('Startup','Y')", , adExecuteNoRecords)
        End If

        lobj_RS.Close()

        lobj_RS = Nothing

    End Sub

    ''' <summary>
    ''' Creates the error, status and comparison tables with Access-style types (Text, Long, Memo).
    ''' Each statement runs with adExecuteNoRecords, since no result set is expected.
    ''' </summary>
    Public Sub MakeDefaultTables(ByRef AObj_Cn As Object)
        AObj_Cn.execute("Create Table [tblError]  (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)", , adExecuteNoRecords)
        AObj_Cn.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2),[ReportDate] Text(100))", , adExecuteNoRecords)
        AObj_Cn.execute("Create Table [tblComparison] (Category Text(255), Property Text(255), Value1 Memo, Value2 Memo, Value3 Memo, Value4 Memo, Value5 Memo, Value6 Memo, Sno Integer)", , adExecuteNoRecords)
    End Sub

    ''' <summary>
    ''' Derives the key of the collection that holds the current tab's data. Services and
    ''' Applications short-circuit on the resource name. All other resources use GStr_Tab.
    ''' </summary>
    Public Function CollectionKey() As String
        Dim Str_Tab As String
        If GStr_Resource = "Services" Then
            CollectionKey = "Services"
            Exit Function
        ElseIf GStr_Resource = "Applications" Then
            ' GStr_Tab is overwritten here as a side effect, so later code that reads the tab sees
            ' "Applications-Installed".
            GStr_Tab = "Applications-Installed"
            CollectionKey = "Applications"
            Exit Function
        End If

        Select Case GStr_Tab
            ' Several tabs share one collection. For example, "Users-Status" and "Users-Logon"
            ' both map to "General".
            Case "Users-General", "Users-Status", "Users-Logon"
                Str_Tab = "General"
            Case "Users-User-Groups"
                Str_Tab = "User-Groups"
            Case "Users-Group-Members"
                Str_Tab = "Group-Members"
            Case "Resources-Shares", "Resources-Disks", "Resources-Others"
                Str_Tab = "Resources"
            Case "SystemInfos-Components-Audio Codecs", "SystemInfos-Components-Video Codecs"
                Str_Tab = "Components-Codecs"
            Case Else
                ' Keeps everything after the first hyphen. "SystemInfos-Hardware" gives
                ' "Hardware", and "A-B-C" gives "B-C". With no hyphen, InStr returns 0, so Mid
                ' starts at 1 and returns the whole name.
                Str_Tab = Mid(GStr_Tab, InStr(GStr_Tab, "-") + 1)
        End Select

        CollectionKey = Str_Tab

    End Function

    ''' <summary>
    ''' Brings the existing SQL Server tables for one resource up to the current schema. It adds
    ''' missing columns, creates missing tables and changes column types. Table names are built as
    ''' the SQL table prefix, then the resource prefix, then the base name.
    ''' </summary>
    Private Sub CheckResourceTables(ByRef AStr_DBName As String, ByRef ATableName As String)

        Dim cn As Object = Nothing
        Dim tblResName As String = String.Empty

        Try

            tblResName = GetTableResName(ATableName)
            ' Resources with no resource prefix have no tables to check.
            If String.IsNullOrEmpty(tblResName) Then
                Exit Sub
            End If


            ' Only SQL Server back ends are upgraded here. Other back ends return without opening
            ' a connection.
            If ADConnectionManager.BackEndDatabase <> BackendDBType.SQLServer Then
                Exit Sub
            End If

            If mGlob.OpenDBConnectionEx(cn, AStr_DBName) = False Then
                Exit Sub
            End If

            ' Adds the nvarchar(5) IsHost column to both the domain and server tables when they
            ' exist without it, and creates tblHosts if it is absent. The column is added only
            ' when missing, so running the check again makes no change.
            If ATableName = "DomainList" Then
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblADDomains") Then
                    If Not IsColumnExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblADDomains", "IsHost") Then
                        cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblADDomains" & "] add [IsHost] nvarchar(5)", , adExecuteNoRecords)
                    End If
                End If
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblADServers") Then
                    If Not IsColumnExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblADServers", "IsHost") Then
                        cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblADServers" & "] add [IsHost] nvarchar(5)", , adExecuteNoRecords)
                    End If
                End If
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblHosts") = False Then
                    cn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblHosts" & "] ([Host Name] nvarchar(255),DomainName nvarchar(255))", , adExecuteNoRecords)
                End If
            End If

            ' ServerList runs the same steps as DomainList, so either resource brings the shared
            ' domain, server and host tables up to date.
            If ATableName = "ServerList" Then
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblADDomains") Then
                    If Not IsColumnExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblADDomains", "IsHost") Then
                        cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblADDomains" & "] add [IsHost] nvarchar(5)", , adExecuteNoRecords)
                    End If
                End If
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblADServers") Then
                    If Not IsColumnExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblADServers", "IsHost") Then
                        cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblADServers" & "] add [IsHost] nvarchar(5)", , adExecuteNoRecords)
                    End If
                End If
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblHosts") = False Then
                    cn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblHosts" & "] ([Host Name] nvarchar(255),DomainName nvarchar(255))", , adExecuteNoRecords)
                End If
            End If

            ' Converts the "Status Recorded as on" column to DateTime on the snapshot ACL and hard
            ' disk ACL tables, but only when the table exists.
            If ATableName = "Schedule" Then
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblSnapshotsACLInfo") Then
                    If IsColumnExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblSnapshotsACLInfo", "[Status Recorded as on]") Then
                        cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblSnapshotsACLInfo] ALTER COLUMN [Status Recorded as on] DateTime", , adExecuteNoRecords)
                    End If
                End If
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblHardDiskACL") Then
                    If IsColumnExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblHardDiskACL", "[Status Recorded as on]") Then
                        cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblHardDiskACL] ALTER COLUMN [Status Recorded as on] DateTime", , adExecuteNoRecords)
                    End If
                End If

            End If

            ' HardDisk runs only the hard disk ACL conversion from the Schedule branch.
            If ATableName = "HardDisk" Then
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblHardDiskACL") Then
                    If IsColumnExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblHardDiskACL", "[Status Recorded as on]") Then
                        cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblHardDiskACL] ALTER COLUMN [Status Recorded as on] DateTime", , adExecuteNoRecords)
                    End If
                End If
            End If

            ' Resizes Notes in the summary table to nvarchar(255) when the table exists.
            If ATableName = "Summary" Then
                If IsTableExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblSummaryInfo") Then
                    If IsColumnExistSQL(AStr_DBName, ADConnectionManager.GetSQLTablesName & tblResName & "tblSummaryInfo", "[Notes]") Then
                        cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & tblResName & "tblSummaryInfo] ALTER COLUMN [Notes] nvarchar(255)", , adExecuteNoRecords)
                    End If
                End If
            End If

            cn.Close()
            cn = Nothing

        Catch ex As Exception
            ' Any failure is logged with the VB Err number and description, and the method then
            ' returns normally, so callers are never told that an upgrade step failed.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckNewTablesSQL")
        Finally
            ' Runs on every path, including the early Exit Sub lines inside Try, so the connection
            ' is handed back even when a step throws.
            mGlob.CloseDBConnectionEx(cn)
            cn = Nothing
        End Try

    End Sub

End Class
