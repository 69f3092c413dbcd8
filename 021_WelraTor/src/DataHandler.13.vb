' Brings the report tables for one result type up to date in a SQL Server back end. It turns
' ResTableType into a table-name fragment, opens one connection to DBPath, and then creates
' missing tables and adds or widens columns with T-SQL statements. Every table name is the
' ADConnectionManager.GetSQLTablesName prefix, then the fragment, then a fixed suffix. Most
' statements run only after ObjectExists or CanReadColumn reports the table or column missing.
' TempScheduleInfo, DomainList, ServerList and Domains have their own branches that return early.
' All other types go through a common sequence, and the Filter group gets an extra block.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager

Partial Public Class DataHandler
#Region "WorkFile - NET Mangement"



    ''' <summary>
    ''' Makes sure the tables for ResTableType exist in the database at DBPath. Both parameters are
    ''' ByRef, but the method never assigns them. Nothing is returned, so callers learn of failures
    ''' only through the log written in the Catch. No transaction wraps the statements, so any DDL
    ''' that ran before an exception stays applied.
    ''' </summary>
    Private Sub EnsureReportTables(ByRef DBPath As String, ByRef ResTableType As String)

        Dim ResTable As String = String.Empty
        Dim mADODB As Object = Nothing
        ' Set to True when tblDomainSummaryHostsList, tblDomainScanOption or tblScheduledReports
        ' has to be created during this call. When it stays False, all three tables already
        ' existed, and the width upgrade near the end is tried on them.
        Dim blnFoundJobsTableSQl As Boolean

        Try
            ' An empty result means the type has no table fragment, so the method leaves before
            ' any connection is opened.
            ResTable = GetTableResName(ResTableType)
            If String.IsNullOrEmpty(ResTable) Then Exit Sub
            ' Only the back end whose code is 1 is handled here; the statements below use SQL
            ' Server syntax such as nvarchar(max) and bit.
            If ADConnectionManager.BackEndDatabase <> 1 Then Exit Sub
            ' If the connection cannot be opened the method returns. Exit Sub inside Try still
            ' runs the Finally block, which passes the variable to CloseDBConnectionEx.
            If OpenDBConnectionEx(mADODB, DBPath) = False Then Exit Sub

            ' This branch only upgrades an existing tblFolderPermReportLevelOptions and never
            ' creates it. It returns before the common steps below, so a TempScheduleInfo call
            ' makes no other table.
            If ResTableType = "TempScheduleInfo" Then 'SQL Db
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions") = True Then
                    ' CanValidate stands for the pair CanValidate and SkipCollection, which one
                    ' ALTER adds together, so checking one column decides both. CanReadColumn is
                    ' given DBPath rather than the open connection.
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions]", "[CanValidate]") Then
                        mADODB.Execute("alter Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions] add [CanValidate] nvarchar(6),[SkipCollection] nvarchar(6)")
                    End If
                    ' ValdSMTPServer likewise stands for the five validation mail columns added by
                    ' one statement. If it is missing while another column of that group already
                    ' exists, the ADD fails and the Catch ends the method.
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions]", "[ValdSMTPServer]") Then
                        mADODB.Execute("alter Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions] add [ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max)")
                    End If
                End If
                ' The connection is closed and the variable cleared before Exit Sub, so the
                ' Finally call receives Nothing.
                mADODB.Close()
                mADODB = Nothing
                Exit Sub
            ElseIf ResTableType = "DomainList" Or ResTableType = "ServerList" Then 'SQL Db
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblServers") = True Then
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblServers]", "[Server Type]") Then
                        mADODB.Execute("alter table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblServers] Add [Server Type] nvarchar(15)" _
                    )
                    End If
                End If
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomains") = True Then
                    ' These ALTER COLUMN statements have no column check. They run on every
                    ' DomainList or ServerList call where the table exists, and simply reapply the
                    ' 255 width once it is in place.
                    mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomains]" & " ALTER COLUMN DomainName nvarchar(255)" _
                    )
                End If
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblServers") = True Then
                    mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblServers]" & " ALTER COLUMN DomainName nvarchar(255)" _
                    )
                    mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblServers]" & " ALTER COLUMN [Host Name] nvarchar(255)" _
                    )
                End If
                mADODB.Close()
                mADODB = Nothing
                Exit Sub
            ElseIf ResTableType = "Domains" Then 'SQL Db
                ' Adds [IP Address] to tblApplicationSummary and to tblDisk when each table exists
                ' without it. A missing table stays missing, since this branch creates only
                ' tblADServers.
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblApplicationSummary") = True Then
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblApplicationSummary]", "[IP Address]") Then
                        mADODB.Execute("alter table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblApplicationSummary] Add [IP Address] nvarchar(255)" _
                        )
                    End If
                End If
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDisk") = True Then
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDisk]", "[IP Address]") Then
                        mADODB.Execute("alter table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDisk] Add [IP Address] nvarchar(255)" _
                        )
                    End If
                End If
                ' This branch creates tblADServers with 255 throughout, the same widths that
                ' Inventory Summary uses, so the widths do not depend on which type runs first. No
                ' step in this method widens an existing tblADServers afterwards.
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblADServers") = False Then
                    mADODB.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblADServers] (DomainName nvarchar(255), " _
                                   & "[Host Name] nvarchar(255), [Server Type] nvarchar(255))")
                End If
                mADODB.Close()
                mADODB = Nothing
                Exit Sub
            ElseIf ResTableType = "Events" Then 'SQL Db
                ' The Events branch creates tblSaved_Logs if it is absent. Unlike the three
                ' branches above it has no Exit Sub, so the common steps below also run with the
                ' connection still open. [Event Date] uses the DATE type, while time, ID and type
                ' are kept as short text.
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblSaved_Logs") = False Then
                    mADODB.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblSaved_Logs] ([Host Name] nvarchar(255), " _
                                   & "[Source] nvarchar(255), [Computer Name] nvarchar(255), [User Name] nvarchar(255), [Event Date] DATE, " _
                                   & "[Event Time] nvarchar(15), [Event ID] nvarchar(15), [Event Type] nvarchar(15), Category nvarchar(255), Description nvarchar(max))")
                End If
            End If

            'Checking for Inventory Summary related tables
            If ResTableType = "Inventory Summary" Then 'SQL Db
                ' Inventory Summary creates its own tblDomainSummaryHostsList with only DomainName
                ' and [Host Name]. Because the table then exists, the TaskName version further
                ' down is not created, and this table does not set the flag. If the flag stays
                ' False, the end-of-method upgrade finds no TaskName column and reapplies
                ' nvarchar(255) to both columns.
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList") = False Then
                    mADODB.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList] (DomainName nvarchar(255), " _
                                   & "[Host Name] nvarchar(255))")
                End If

                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblProfileComputerList") = False Then
                    ' [Profile Name] is limited to 150 characters and [Profile Type] is Integer,
                    ' the same as in tblReportHostInputSettings.
                    mADODB.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblProfileComputerList] ([Profile Name] nvarchar(150), " _
                                   & "[Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))")
                End If

                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblServers") = False Then
                    ' tblServers is created here with narrow widths (25, 65 and 15). A later
                    ' DomainList or ServerList call widens DomainName and [Host Name] to 255.
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblServers](DomainName nvarchar(25), [Host Name] nvarchar(65)" _
                                   & ", [Server Type] nvarchar(15))")
                End If

                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblADServers") = False Then
                    mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblADServers](DomainName nvarchar(255), [Host Name] nvarchar(255)," _
                                   & " [Server Type] nvarchar(255))")
                End If

                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblInventorySoftwareReports") = False Then
                    mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblInventorySoftwareReports](DomainName nvarchar(255), [Host Name] nvarchar(255), " _
                                   & "[Operating System information] nvarchar(255), [Internet Explorer information] nvarchar(255), [MS Office information] nvarchar(255))")
                End If

                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblHardwareSummary") = False Then
                    ' The processor count and the partition count are Integer columns, while
                    ' memory and disk capacity are stored as text.
                    mADODB.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblHardwareSummary] (DomainName nvarchar(255), " _
                                & "[Host Name] nvarchar(255), [Number of Processor(s)] Integer, [System Model] nvarchar(255)," _
                                & " [System Manufacturer] nvarchar(255), [System Type] nvarchar(55), [Total Physical Memory (MB)] nvarchar(55), [Processor(s)] nvarchar(255)," _
                                & " [BIOS Version] nvarchar(55), [Network Adapter(s)] nvarchar(255), [IP Address] nvarchar(60), [Disk(s)] nvarchar(255)," _
                                & " [Number of Partitions in Disk] Integer, [Disk Capacity (GB)] nvarchar(25) , [Boot Device] nvarchar(255), [Windows Directory] nvarchar(255)," _
                                & " [System Directory] nvarchar(255), [System Locale] nvarchar(255))")
                End If
            End If

            ' From here on the steps run for every type that did not return earlier: Events,
            ' Inventory Summary, the Filter group, and any other type that GetTableResName maps to
            ' a non-empty fragment.
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tbltCustomList") = False Then
                mADODB.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tbltCustomList] (TaskName nvarchar(255), ReportID nvarchar(50)," _
                            & " [NodeText] nvarchar (255), [NodeTag] nvarchar(50))")
            End If

            'Checking for the tblHostsListForObjectEnum table
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblHostsListForObjectEnum") = False Then
                ' The common step creates tblHostsListForObjectEnum, tblSharedFoldersList and
                ' tblAccountsList with TaskName as the first column. The Filter group's later
                ' checks for these names therefore find them present.
                mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblHostsListForObjectEnum]   " _
                            & "  ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))")
            End If

            'Checking for the tblSharedFoldersList table
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblSharedFoldersList") = False Then
                ' [Include subFolders] is a bit column, and [Folder Level] is an Integer.
                mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblSharedFoldersList] ([TaskName] nvarchar(255), ReportID nvarchar(50), [Server Name] nvarchar(255), " _
                             & " [Folder Path] nvarchar(255), [Folder Level] Integer, [Include subFolders] Bit,DomainName nvarchar(255))")
            End If

            'Checking for the AccountsList table
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblAccountsList") = False Then
                mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblAccountsList]       " _
                                & " ([TaskName] nvarchar(255), ReportID nvarchar(50), [Server Name] nvarchar(255), " _
                                & " [Account Name] nvarchar(255))")
            End If

            'Checking for the tblFolderPermReportLevelOptions table
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions") = False Then
                ' A table created here already holds both the CanValidate group and the validation
                ' mail group, so the two checks that follow add nothing to it. IncludeErrors,
                ' CanHighlight and ErrorDetails are not part of this definition.
                mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions]" _
                              & " ([TaskName] nvarchar(255), ReportID nvarchar(50), [Hide Identical Permissions] nvarchar(3),[Include Membership] nvarchar(3),[Include SID] nvarchar(3)" _
                              & ",[CanValidate] nvarchar(6),[SkipCollection] nvarchar(6)" _
                              & ",[ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max))")
            End If

            ' Runs the same two-marker upgrade as the TempScheduleInfo branch, for tables that
            ' existed before this call.
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions") = True Then
                If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions]", "[CanValidate]") Then
                    mADODB.Execute("alter Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions] add [CanValidate] nvarchar(6),[SkipCollection] nvarchar(6)")
                End If
                If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions]", "[ValdSMTPServer]") Then
                    mADODB.Execute("alter Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions] add [ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max)")
                End If
            End If

            ' TaskType and [Option] are added only to tables that already exist. At this point the
            ' Filter group has not yet created tblScheduleMain or tblSchedules, and its own
            ' definitions include both columns.
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduleMain") = True Then
                If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduleMain]", "[TaskType]") Then
                    mADODB.Execute("alter table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduleMain] Add [TaskType] nvarchar(50)")
                End If
            End If

            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblSchedules") = True Then
                If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblSchedules]", "[Option]") Then
                    mADODB.Execute("alter table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblSchedules] Add [Option] nvarchar(50)")
                End If
            End If

            blnFoundJobsTableSQl = False
            ' Each of the three creates below sets the flag. Their TaskName-keyed layouts are used
            ' whenever the table is missing. The exception is tblDomainSummaryHostsList for
            ' Inventory Summary, which was already created above with only two columns.
            If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList") Then
                blnFoundJobsTableSQl = True

                mADODB.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), DomainName nvarchar(255), " _
                                & "[Host Name] nvarchar(255))")
            End If

            If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainScanOption") Then
                blnFoundJobsTableSQl = True

                mADODB.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainScanOption] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), DomainName nvarchar(255), [Scan Option] Integer)")
            End If

            If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduledReports") Then
                blnFoundJobsTableSQl = True
                ' Export and Print are one-character text, while Email, Email Format and Is Zip
                ' take six characters. The address, body and display-name columns are
                ' nvarchar(max).
                mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), " _
                             & "[Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [Print] nvarchar(1)," _
                             & " [Printer] nvarchar(255), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))")
            End If

            ' These five types share one extra block. By now the common steps have already created
            ' or kept tblFolderPermReportLevelOptions and the TaskName-keyed list tables, so
            ' inside this block only the ALTER checks on those tables can change them.
            If ResTableType = "Filter" Or ResTableType = "CustomView" Or ResTableType = "CustomReport" Or ResTableType = "Favorites" Or ResTableType = "Schedule" Then
                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblFilter") Then

                    mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFilter]([RLevel] nvarchar(255), DomainName nvarchar(255), " _
                                 & "[Host Name] nvarchar(255), [STab] nvarchar(255), [Sno] Integer, [Conditions] nvarchar(max))")
                End If
                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblCustomView") Then
                    mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblCustomView] ([RLevel] nvarchar(255), DomainName nvarchar(255), " _
                                 & "[Host Name] nvarchar(255), [STab] nvarchar(255), [SFields] nvarchar(max) )")
                End If
                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblFavorites") Then

                    ' tblFavorites is created with 25-character DomainName and [Host Name]
                    ' columns, and no step in this method widens it.
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFavorites](DomainName nvarchar(25), " _
                                 & "[Host Name] nvarchar(25))")
                End If
                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblSchedules") Then

                    ' tblSchedules is created with [Option] and [Host Input Option] already
                    ' present, so the later column checks find both.
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblSchedules]([TaskName] nvarchar(255), [Src Name] nvarchar(255), " _
                                 & "[RLevel] nvarchar(25), [STab] nvarchar(50), [Option] nvarchar(50), [Host Input Option] Integer )")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduleMast") Then

                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduleMast]  ([TaskName] nvarchar(255), [Src Name] nvarchar(255), " _
                                & "[Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [Print] nvarchar(1), [Printer] nvarchar(255)," _
                                & " [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduleMain") Then

                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduleMain]  ([TaskName] nvarchar(255), [TaskType] nvarchar(50))")

                End If


                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblTipSetting") Then

                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblTipSetting] ([ShowTips] nvarchar(1))")

                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblUsefulKeys") Then

                    mADODB.Execute("create table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblUsefulKeys] ([Key Name] nvarchar(255))")
                End If


                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblCustomPropertySettings") Then

                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblCustomPropertySettings]       ([Property Name] nvarchar(50), " _
                                 & "[Property Value] nvarchar(50))")


                End If
                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblCriteria1") Then
                    mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblCriteria1] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria1] nvarchar (255))")
                End If
                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblCriteria2") Then
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblCriteria2] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria2] nvarchar (255))")
                End If


                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tbltCustomList") Then
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tbltCustomList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Nodenvarchar] nvarchar (255), [NodeTag] nvarchar(50))")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomSummaryHostsList") Then

                    mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomSummaryHostsList] ([TaskName] nvarchar(255),DomainName nvarchar(25), " _
                                 & "[Host Name] nvarchar(25))")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomScanOption") Then

                    mADODB.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomScanOption] ([TaskName] nvarchar(255),DomainName nvarchar(25), " _
                                    & "[Option Number] Integer)")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList") Then

                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList] ([TaskName] nvarchar(255), [Report Name] nvarchar(80)," _
                                 & "DomainName nvarchar(255), [Host Name] nvarchar(255))")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainScanOption") Then
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainScanOption] ([TaskName] nvarchar(255), [Report Name] nvarchar(80)," _
                                 & " DomainName nvarchar(255), [Scan Option] Integer)")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblHostsListForObjectEnum") Then
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblSharedFoldersList") Then
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblSharedFoldersList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Server Name] nvarchar(255), " _
                             & " [Folder Path] nvarchar(255), [Folder Level] Integer, [Include subFolders] bit,DomainName nvarchar(255))")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblAccountsList") Then
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblAccountsList]([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Server Name] nvarchar(255), " _
                             & " [Account Name] nvarchar(255))")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions") Then
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Hide Identical Permissions] nvarchar(3),[Include Membership] nvarchar(3),[Include SID] nvarchar(3)" _
                              & ",[CanValidate] nvarchar(6),[SkipCollection] nvarchar(6)" _
                              & ",[ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max)" _
                              & ",[IncludeErrors] varchar(15),[CanHighlight] varchar(15),[ErrorDetails] varchar(max))")
                End If

                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions") = True Then
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions]", "[CanValidate]") Then
                        mADODB.Execute("alter Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions] add [CanValidate] nvarchar(6),[SkipCollection] nvarchar(6)")
                    End If
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions]", "[ValdSMTPServer]") Then
                        mADODB.Execute("alter Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions] add [ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max)")
                    End If
                    ' This is the only check for CanHighlight, so the IncludeErrors, CanHighlight
                    ' and ErrorDetails group is added only for the five types of this block.
                    ' Example: on a new database with type Filter, the common step creates the
                    ' table with twelve columns, from TaskName through ValdToAddress. This check
                    ' then adds three more, giving fifteen.
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions]", "[CanHighlight]") Then
                        mADODB.Execute("alter Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFolderPermReportLevelOptions] add [IncludeErrors] varchar(15),[CanHighlight] varchar(15),[ErrorDetails] varchar(max)")
                    End If
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblReportHostInputSettings") Then
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblReportHostInputSettings] (DomainName nvarchar(255), [TaskName] nvarchar(255), [Report Name] nvarchar(55), " _
                                 & "[Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblConfigSettings") Then
                    ' tblConfigSettings is created only in this block, so no other type gets it.
                    mADODB.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblConfigSettings] ([Server Name] nvarchar(255),[Email Address] nvarchar(255))")
                End If

                If Not ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduledReports") Then
                    blnFoundJobsTableSQl = True
                    mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), " _
                                 & "[Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [Print] nvarchar(1)," _
                                 & " [Printer] nvarchar(255), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))")
                End If
            End If

            ' The Then part is empty, so only the Else does anything. It runs when none of the
            ' three flag-setting tables had to be created in this call.
            If blnFoundJobsTableSQl Then
            Else

                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList") = True Then
                    ' A table without TaskName is treated as the older layout, and its DomainName
                    ' and [Host Name] are widened to nvarchar(255). The missing TaskName column
                    ' itself is not added.
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList]", "[TaskName]") Then
                        mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList]" & " ALTER COLUMN DomainName nvarchar(255)" _
                            )
                        mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainSummaryHostsList]" & " ALTER COLUMN [Host Name] nvarchar(255)" _
                        )
                    End If
                End If
                If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainScanOption") = True Then
                    ' For tblDomainScanOption only DomainName is widened, and again only when
                    ' TaskName is absent.
                    If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainScanOption]", "[TaskName]") Then
                        mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblDomainScanOption]" & " ALTER COLUMN DomainName nvarchar(255)" _
                        )
                    End If
                End If
            End If

            ' These creates finish the set of tables that every type reaching this point receives.
            ' For the Filter group they already exist from its block above.
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblTipSetting") = False Then
                mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblTipSetting]       ([ShowTips] nvarchar(1))")
            End If

            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblCustomPropertySettings") = False Then
                mADODB.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblCustomPropertySettings] ([Property Name] nvarchar(50), " _
                             & "[Property Value] nvarchar(50))")
            End If

            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblCriteria1") = False Then
                mADODB.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblCriteria1] (TaskName nvarchar(255), ReportID nvarchar(50), [Criteria1] nvarchar (255))")
            End If
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblCriteria2") = False Then
                mADODB.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblCriteria2] (TaskName nvarchar(255), ReportID nvarchar(50), [Criteria2] nvarchar (255))")
            End If
            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblReportHostInputSettings") = False Then
                mADODB.Execute("Create table [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblReportHostInputSettings] (DomainName nvarchar(255), [TaskName] nvarchar(255), [Report Name] nvarchar(55), " _
                             & "[Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)")
            End If

            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblSchedules") = True Then
                ' Adds [Host Input Option] to tblSchedules tables that were created without it.
                ' Tables created by the Filter group already have it.
                If Not CanReadColumn(DBPath, "[" & ADConnectionManager.GetSQLTablesName & ResTable & "tblSchedules]", "[Host Input Option]") Then
                    mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblSchedules] ADD [Host Input Option] Integer")
                End If
            End If

            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblFilter") Then


                ' These ALTER COLUMN statements run on every call where the tables exist. They
                ' widen [Host Name] in tblFilter and tblCustomView to nvarchar(255), or reapply
                ' that width when the table already has it.
                mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblFilter]" & " ALTER COLUMN [Host Name] nvarchar(255)" _
                    )

            End If

            If ObjectExists(mADODB, ADConnectionManager.GetSQLTablesName & ResTable & "tblCustomView") Then

                mADODB.Execute("ALTER TABLE [" & ADConnectionManager.GetSQLTablesName & ResTable & "tblCustomView]" & " ALTER COLUMN [Host Name] nvarchar(255)" _
                    )
            End If


        Catch ex As Exception
            ' Any exception skips all remaining steps. The entry is logged with MODULE_NAME under
            ' the name CheckNewTablesSQL, using Err.Number and Err.Description rather than ex.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckNewTablesSQL")
        Finally
            ' Runs on every path, including the early returns. On those, mADODB is either still
            ' unset or already closed and set to Nothing.
            CloseDBConnectionEx(mADODB)
            mADODB = Nothing
        End Try
    End Sub


#End Region

End Class
