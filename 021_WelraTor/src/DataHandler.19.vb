' Brings a database schema up to date when the back end is the one selected by BackEndDatabase =
' 1, creating missing tables, adding missing columns and widening text columns through a
' late-bound connection. The table name passed in picks the branch. DomainList and ServerList
' touch only the server and domain tables, and Domains touches the summary, disk and AD server
' tables. Any other name runs the full pass over the schedule, report and criteria tables. When
' that pass creates one of three newer tables, helper routines copy data across from the older
' tables and rebuild the schedules. Every step checks for the table or column first, so the
' routine can run again on a database that is already current.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports Utilities

Partial Public Class DataHandler

    ''' <summary>
    ''' Nothing is returned and errors are not raised to the caller; any failure is logged and the
    ''' remaining steps are abandoned.
    ''' </summary>
    Private Sub CheckScheduleNewTablesSql(ByRef sRVBDBPath As String, ByRef sTableName As String, ByVal sNewTableName As String)
        Dim oCon As Object = Nothing
        Dim bTableCreated As Boolean

        Try
            ' For any other back-end value the routine returns before opening a connection.
            If ADConnectionManager.BackEndDatabase <> 1 Then
                Exit Sub
            End If

            Select Case sTableName
                ' These eight table names need no schema work, so they return before any
                ' connection is opened.
                Case "NetworkConfigurations", "OSInfos", "PrinterInfos", "HardwareInfos", "IEConfigurations", "DisplayConfigurations", "ComputerStatusInfos", "EnvironmentInfos"
                    Exit Sub
            End Select

            ' If the connection cannot be opened, the routine returns without changes; the Finally
            ' block still runs on this exit.
            If OpenDBConnectionEx(oCon, sRVBDBPath) = False Then
                Exit Sub
            End If
            ' This branch and the Domains branch below close the connection themselves and return,
            ' so the general table pass after them never runs for these names.
            If sTableName = "DomainList" Or sTableName = "ServerList" Then
                If TableExists2(sRVBDBPath, "tblServers") Then
                    ' The column is probed before it is added so that a second run does not fail
                    ' by trying to add a column that already exists.
                    If CanReadColumn(sRVBDBPath, "tblServers", "[Server Type]") = False Then
                        oCon.execute("alter table tblServers Add [Server Type] nvarchar(15)", , 128S)
                    End If
                End If
                If TableExists2(sRVBDBPath, "tblDomains") Then
                    ' The ALTER COLUMN statements have no guard and run on every call, setting
                    ' these columns to nvarchar(255) each time.
                    oCon.execute("ALTER TABLE [tblDomains] ALTER COLUMN DomainName nvarchar(255)")
                End If
                If TableExists2(sRVBDBPath, "tblServers") Then
                    oCon.execute("ALTER TABLE [tblServers] ALTER COLUMN DomainName nvarchar(255)")
                    oCon.execute("ALTER TABLE [tblServers] ALTER COLUMN [Host Name] nvarchar(255)")
                End If
                oCon.Close()
                oCon = Nothing
                Exit Sub
            ElseIf sTableName = "Domains" Then
                If TableExists2(sRVBDBPath, "tblApplicationSummary") Then
                    If CanReadColumn(sRVBDBPath, "tblApplicationSummary", "[IP Address]") = False Then
                        oCon.execute("alter table tblApplicationSummary ADD [IP Address] nvarchar(255)", , 128S)
                    End If
                End If
                If TableExists2(sRVBDBPath, "tblDisk") Then
                    If CanReadColumn(sRVBDBPath, "tblDisk", "[IP Address]") = False Then
                        oCon.execute("alter table tblDisk ADD [IP Address] nvarchar(255)", , 128S)
                    End If
                End If
                ' A missing tblADServers is created already holding the 255-wide columns, so only
                ' an existing table needs the ALTER COLUMN statements.
                If TableExists2(sRVBDBPath, "tblADServers") = False Then
                    oCon.execute("Create Table tblADServers (DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                Else
                    oCon.execute("ALTER TABLE [tblADServers] ALTER COLUMN DomainName nvarchar(255)")
                    oCon.execute("ALTER TABLE [tblADServers] ALTER COLUMN [Host Name] nvarchar(255)")
                End If

                oCon.Close()
                oCon = Nothing
                Exit Sub
            End If

            ' Every table name not handled above reaches this point, where each missing table is
            ' created independently of the others.
            If TableExists2(sRVBDBPath, "tbltCustomList") = False Then
                oCon.execute("Create table tbltCustomList (TaskName nvarchar(255), ReportID nvarchar(50), [NodeText] nvarchar (255), [NodeTag] nvarchar(50))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblHostsListForObjectEnum") = False Then
                oCon.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblSharedFoldersList") = False Then
                oCon.execute("Create Table [tblSharedFoldersList] ([TaskName] nvarchar(255), ReportID nvarchar(50), [Server Name] nvarchar(255),  [Folder Path] nvarchar(255), [Folder Level] Integer, [Include subFolders] Bit,DomainName nvarchar(255))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblAccountsList") = False Then
                oCon.execute("Create Table [tblAccountsList]        ([TaskName] nvarchar(255), ReportID nvarchar(50), [Server Name] nvarchar(255),  [Account Name] nvarchar(255))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblFolderPermReportLevelOptions") = False Then
                oCon.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] nvarchar(255), ReportID nvarchar(50), [Hide Identical Permissions] nvarchar(3),[Include Membership] nvarchar(3),[Include SID] nvarchar(3))", , 128S)
            End If

            ' The existence check is repeated because the table may have just been created above
            ' without these option columns, and a new table needs them as well.
            If TableExists2(sRVBDBPath, "tblFolderPermReportLevelOptions") = True Then
                If CanReadColumn(sRVBDBPath, "tblFolderPermReportLevelOptions", "[CanValidate]") = False Then
                    ' Both columns are added in one statement but only CanValidate is probed, so
                    ' SkipCollection is assumed to exist whenever CanValidate does.
                    oCon.execute("alter Table [tblFolderPermReportLevelOptions] Add [CanValidate] nvarchar(6), [SkipCollection] nvarchar(6)", , 128S)
                End If
                If CanReadColumn(sRVBDBPath, "tblFolderPermReportLevelOptions", "[ValdSMTPServer]") = False Then
                    ' This second group is probed by ValdSMTPServer alone and, like the pair
                    ' above, is added all at once.
                    oCon.execute("alter Table [tblFolderPermReportLevelOptions] Add [ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max)", , 128S)
                End If
            End If

            If TableExists2(sRVBDBPath, "tblScheduleMain") = True Then
                If CanReadColumn(sRVBDBPath, "tblScheduleMain", "[TaskType]") = False Then
                    oCon.execute("alter table tblScheduleMain Add [TaskType] nvarchar(50)", , 128S)
                End If
            End If

            If TableExists2(sRVBDBPath, "tblSchedules") = True Then
                If CanReadColumn(sRVBDBPath, "tblSchedules", "[Option]") = False Then
                    oCon.execute("alter table tblSchedules Add [Option] nvarchar(50)", , 128S)
                End If
            End If

            ' The flag becomes True if any one of the next three tables is missing. For example,
            ' if only tblScheduledReports is absent, the flag is still set and all four migration
            ' calls below run.
            bTableCreated = False
            If TableExists2(sRVBDBPath, "tblDomainSummaryHostsList") = False Then
                bTableCreated = True
                oCon.execute("Create table tblDomainSummaryHostsList ([TaskName] nvarchar(255), [Report Name] nvarchar(80), DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
            End If
            If TableExists2(sRVBDBPath, "tblDomainScanOption") = False Then
                bTableCreated = True
                oCon.execute("Create table tblDomainScanOption ([TaskName] nvarchar(255), [Report Name] nvarchar(80), DomainName nvarchar(255), [Scan Option] Integer)", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblScheduledReports") = False Then
                bTableCreated = True
                oCon.execute("Create Table [tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), [Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [Print] nvarchar(1), [Printer] nvarchar(255), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))", , 128S)
            End If

            If bTableCreated Then
                ' These migrations copy from the older tables into the tables just created and
                ' then call RebuildSchedules, so they must come after the CREATE statements above.
                Call MoveDomainScanSettingsToNewTable(sRVBDBPath, "tblDomScanOption", "tblDomainScanOption", "")
                Call MoveDomainScanHostsListToNewTableSQL(sRVBDBPath, "tblDomSummaryHostsList", "tblDomainSummaryHostsList", "")
                Call MoveScheduledReportsToNewTable(sRVBDBPath, "tblScheduleMast", "tblScheduledReports", "")
                Call RebuildSchedules(sRVBDBPath, "")
                ' Rewrites the old "ex:" criteria text to the "e.g." wording. The update is
                ' skipped when tblCriteria1 does not exist yet, because it is only created further
                ' down.
                If TableExists2(sRVBDBPath, "tblCriteria1") Then
                    oCon.execute("Update tblcriteria1 set criteria1 = " & DatabaseHelpers.Quotes("OS type (e.g. Windows 2000 Server)") & " where criteria1 = " & DatabaseHelpers.Quotes("OS type (ex: Windows 2000 Server)"), , 128S)
                    oCon.execute("update tblcriteria1 set criteria1 = " & DatabaseHelpers.Quotes("Server type (e.g. Domain Controller, Member Server)") & " where criteria1 = " & DatabaseHelpers.Quotes("Server type (ex: Domain Controller, Member Server)"), , 128S)
                End If
            Else
                ' This branch runs only when all three tables already existed, so older copies of
                ' those tables get their columns widened instead of having data migrated into
                ' them.
                If TableExists2(sRVBDBPath, "tblDomainSummaryHostsList") Then
                    oCon.execute("ALTER TABLE [tblDomainSummaryHostsList] ALTER COLUMN DomainName nvarchar(255)")
                    oCon.execute("ALTER TABLE [tblDomainSummaryHostsList] ALTER COLUMN [Host Name] nvarchar(255)")
                End If
                If TableExists2(sRVBDBPath, "tblDomainScanOption") Then
                    oCon.execute("ALTER TABLE [tblDomainScanOption] ALTER COLUMN DomainName nvarchar(255)")
                End If
            End If

            ' From here on, each missing table is created empty; no data is copied into these
            ' tables.
            If TableExists2(sRVBDBPath, "tblRegKeyHistory") = False Then
                oCon.execute("Create Table [tblRegKeyHistory] ([SNo] Integer, [Key Root] Integer, [Key Name] nvarchar(max))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblTipSetting") = False Then
                oCon.execute("Create Table [tblTipSetting]       ([ShowTips] nvarchar(1))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblCustomPropertySettings") = False Then
                oCon.execute("Create Table [tblCustomPropertySettings] ([Property Name] nvarchar(50), [Property Value] nvarchar(50))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblUsefulKeys") = False Then
                oCon.execute("create table [tblUsefulKeys] ([Key Name] nvarchar(255))", , 128S)
            End If

            ' When tblCriteria1 is created here on a first pass, it is empty, so the text rewrite
            ' above has no rows to change on that run.
            If TableExists2(sRVBDBPath, "tblCriteria1") = False Then
                oCon.execute("Create table tblCriteria1 (TaskName nvarchar(255), ReportID nvarchar(50), [Criteria1] nvarchar (255))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblCriteria2") = False Then
                oCon.execute("Create table tblCriteria2 (TaskName nvarchar(255), ReportID nvarchar(50), [Criteria2] nvarchar (255))", , 128S)
            End If

            If TableExists2(sRVBDBPath, "tblReportHostInputSettings") = False Then
                oCon.execute("Create table [tblReportHostInputSettings] (DomainName nvarchar(255), [TaskName] nvarchar(255), [Report Name] nvarchar(55), [Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)", , 128S)
            End If

            ' This column is probed separately from the [Option] column added earlier, so an
            ' existing tblSchedules may need either column, both, or neither.
            If TableExists2(sRVBDBPath, "tblSchedules") = True Then
                If CanReadColumn(sRVBDBPath, "tblSchedules", "[Host Input Option]") = False Then
                    oCon.execute("ALTER TABLE tblSchedules ADD [Host Input Option] Integer", , 128S)
                End If
            End If

            ' As with the other ALTER COLUMN statements, these run on every call whenever the
            ' table exists.
            If TableExists2(sRVBDBPath, "tblFilter") = True Then
                oCon.execute("ALTER TABLE [tblFilter] ALTER COLUMN [Host Name] nvarchar(255)")
            End If

            If TableExists2(sRVBDBPath, "tblCustomView") = True Then
                oCon.execute("ALTER TABLE [tblCustomView] ALTER COLUMN [Host Name] nvarchar(255)")
            End If

            ' This normal exit, like the early exits above, passes through the Finally block,
            ' which closes the connection.
            Exit Sub
        Catch ex As Exception
            ' The Err object carries the exception's number and description here. Statements that
            ' ran before the failure are not rolled back, so the database can be left partly
            ' upgraded.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckScheduleNewTablesSQL")
            Exit Sub
        Finally
            ' Every exit path reaches this block, including the branches that already closed oCon
            ' and set it to Nothing, so CloseDBConnectionEx can be called with Nothing.
            CloseDBConnectionEx(oCon)
            oCon = Nothing
        End Try
    End Sub


End Class
