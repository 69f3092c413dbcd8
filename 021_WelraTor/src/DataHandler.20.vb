' Makes sure the SQL database for a resource, and the set of tables that resource needs, exist,
' creating whatever is missing. The resource name gives the database name through SingleSQLDbName
' and a table-name part through GetTableResName. For the settings-type resources whose table set
' already exists, the code runs EnsureReportTables and, for five of them,
' EnsureDefaultSettingRows, then returns True early. Every other call creates the database if it
' is absent, then opens a second connection. On that connection it creates one batch of tables per
' resource name. Each table is named prefix plus resource part plus a tbl suffix, and a batch runs
' only when the prefixed existence probe reports nothing. Apart from an exception, every call that
' reaches the creation stage returns False; on an exception the error is logged and both
' connections are closed.
Imports ARKWECommon
Imports Utilities

Partial Public Class DataHandler

    '####################################################################################################
    '# Name          	: CheckSQLDBTables                                                            #
    '# Input Required	: AStr_Resource                                                                       #
    '# Output          : True or False                                                                  # 
    '# Description   	: Checks whether the required database tables are present or not                         #
    '# Modifications                                                                                     #
    '# Date		        Brief Description                                                 #
    '# --------		---------------------------------                                                 #
    '# 17-Jun-03       Add table declaration- ApplicationSummary, Trust, ADServers		            #
    '####################################################################################################
    Public Function CheckSQLDBTables(Optional ByVal AStr_Resource As String = ".") As Boolean
        ' Database name derived from the resource by SingleSQLDbName. The same value feeds the
        ' existence check, database creation, both connection opens, EnsureReportTables and every
        ' MakeDefaultSQLTablesWithRes call, so all tables for one resource land in this one
        ' database.
        Dim lAStr_SqlDB As String
        Dim lBln_Err As Boolean
        ' Holds the column list shared by the four event-log tables in the Events case, so those
        ' tables are created with identical layouts from a single definition.
        Dim lsub1 As String
        ' First connection, used only by the quick check for the settings-type resources. It is
        ' set back to Nothing after each close so that the Catch block, which closes it again, is
        ' handed Nothing rather than an already closed connection.
        Dim lObjConnection As Object = Nothing
        ' Second connection, used for all table creation. It is closed at the end of the Try block
        ' on the normal path, and again in the Catch block when any statement throws part-way
        ' through a batch.
        Dim lObjDbConnection As Object = Nothing
        lBln_Err = True
        ' Filled by GetTableResName below. It is used bare in the first existence probe and
        ' prefixed with ADConnectionManager.GetSQLTablesName() in every later probe and table
        ' name.
        Dim lAStr_ResName As String = String.Empty
        Try
            ' A literal "." is the default of the optional parameter and means "use the current
            ' global resource". A call with no argument therefore works on GStr_Resource. Any
            ' other string, including an empty one, is taken as the resource name unchanged.
            If AStr_Resource = "." Then
                AStr_Resource = GStr_Resource
            End If
            'Get if the resource database is present or not
            lAStr_SqlDB = SingleSQLDbName(AStr_Resource)
            ' The function name doubles as the result variable. Here it first holds whether the
            ' resource's database already exists. Lines below test it as that flag until it is
            ' reset to False before the creation stage.
            CheckSQLDBTables = DatabaseHelpers.CheckSQLExistence(lAStr_SqlDB)
            'Get the resource specific table name
            lAStr_ResName = GetTableResName(AStr_Resource)
            ' First stage, which applies only to these nine names and only when the database
            ' already exists. Every other resource, and every resource whose database is missing,
            ' goes straight to the creation stage below.
            Select Case AStr_Resource
                Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", "TempScheduleInfo", "Domains"
                    If CheckSQLDBTables = True Then
                        ' If the existing database cannot be opened, the method returns False at
                        ' once. It skips both database creation and table creation, so the caller
                        ' gets the same False as when tables were just created and cannot tell the
                        ' two apart from the result.
                        If mGlob.OpenDBConnectionEx(lObjConnection, lAStr_SqlDB) = False Then
                            CheckSQLDBTables = False
                            Exit Function
                        End If
                        'Get if the resource table is there or not
                        If ResourceTableExists(lObjConnection, lAStr_ResName) = True Then
                            ' Only reached when the bare resource-part probe finds an existing
                            ' table. EnsureReportTables receives the database name and resource
                            ' name rather than the open connection. The connection stays open
                            ' across the call and is closed after it on every path.
                            EnsureReportTables(lAStr_SqlDB, AStr_Resource)
                            Select Case AStr_Resource
                                ' For these five names an existing table set ends the method with
                                ' True. DomainList, ServerList, TempScheduleInfo and Domains do
                                ' not return here: they close the connection and still pass
                                ' through the creation stage, where the prefixed probe decides
                                ' whether their tables get created.
                                Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                                    If CheckSQLDBTables = True Then
                                        ' Uses the same open connection and the bare resource
                                        ' part. It must run before the close on the next line,
                                        ' because the early exit that follows skips the later
                                        ' close call.
                                        EnsureDefaultSettingRows(lObjConnection, lAStr_ResName)
                                        ' Closed directly here because the Exit Function below
                                        ' bypasses the CloseDBConnectionEx call further down. The
                                        ' function ends with the existence result, which is True
                                        ' on this path.
                                        lObjConnection.Close()
                                        lObjConnection = Nothing
                                        Exit Function
                                    End If
                            End Select

                        End If
                        ' Reached when the bare probe found no table, or when the resource is one
                        ' of the four names that continue on. Setting the variable to Nothing
                        ' afterwards keeps the Catch block from closing this connection a second
                        ' time.
                        mGlob.CloseDBConnectionEx(lObjConnection)
                        lObjConnection = Nothing
                    End If
            End Select

            'Blank db
            If CheckSQLDBTables = False Then
                ' Runs only when the existence check found no database, because the flag cannot
                ' change between that check and here except on the early-exit paths. Failure is
                ' recorded only in lBln_Err. The method then still tries to open the database, so
                ' a failed creation shows up as a failed open and no tables are made.
                If DatabaseHelpers.CreateSQLDatabase(lAStr_SqlDB) Then
                    lBln_Err = False
                End If
            End If

            ' From this point nothing sets the result again. Every call that gets past the first
            ' stage without an exception therefore returns False, whether tables were created,
            ' already present, or the open below failed.
            CheckSQLDBTables = False
            ' If this open fails, the whole Select is skipped and no tables are created. The close
            ' call at the end of the Try block still runs on the unopened connection variable.
            If mGlob.OpenDBConnectionEx(lObjDbConnection, lAStr_SqlDB) Then
                ' Matching is on the exact resource string. A name not listed in any Case creates
                ' no tables and only closes the connection. Two Cases accept a pair of names
                ' ("Resources"/"Shares and Resources", "Users"/"Users and Groups"), and each pair
                ' gets the same tables.
                Select Case AStr_Resource
                    Case "DomainList", "ServerList"     'DomainList
                        ' Every Case uses this pattern: probe for the prefixed resource part, and
                        ' create the whole batch only when the probe returns False. Whether a
                        ' partly created batch counts as present depends on ResourceTableExists.
                        ' If any Create in a batch throws, the rest of that batch is skipped and
                        ' control goes to the Catch block.
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' Square brackets quote each full table name, as SQL Server syntax
                            ' requires for names containing spaces or hyphens. Prefix and resource
                            ' part are concatenated straight into the statement text, so they must
                            ' not contain a closing bracket.
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomains](DomainName nvarchar(255))", , 128S)
                            ' tblServers and tblADServers in this Case share the same three
                            ' 255-wide columns. tblADDomains differs from tblDomains only by the
                            ' extra Forest Name column, so code copying rows between the pairs can
                            ' use the same column lists.
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADDomains](DomainName nvarchar(255),[Forest Name] nvarchar(100))", , 128S)
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))", , 128S)
                        End If

                    ' For these five names the creation stage is reached only when the database
                    ' was missing or the bare probe found no table, since the existing-table path
                    ' returned earlier. The prefixed probe here can still find the tables and skip
                    ' the batch.
                    Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule" 'Filter
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' Conditions is nvarchar(max), so it can hold filter text of any
                            ' length. The other identifying columns are 255-wide, and Sno is an
                            ' integer column.
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFilter]([RLevel] nvarchar(255), DomainName nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [Sno] Integer, [Conditions] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblCustomView] ([RLevel] nvarchar(255), DomainName nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [SFields] nvarchar(max) )", , 128S)
                            ' This table's columns are only 25 characters wide, much narrower than
                            ' the 255-wide domain and host columns in tblFilter and tblCustomView.
                            ' Values written here must fit that width.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFavorites](DomainName nvarchar(25), [Host Name] nvarchar(25))", , 128S)
                            ' The schedule tables form a group keyed by TaskName: tblSchedules
                            ' holds the source and level choices, tblScheduleMast the output
                            ' options, and tblScheduleMain the task type. Rows for one task are
                            ' matched across them by that name.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSchedules]([TaskName] nvarchar(255), [Src Name] nvarchar(255), [RLevel] nvarchar(25), [STab] nvarchar(50), [Option] nvarchar(50), [Host Input Option] Integer )", , 128S)
                            ' Same column layout as tblScheduledReports created at the end of this
                            ' batch, except that the second column is Src Name (255) where that
                            ' table has Report Name (55). Code shared between the two must account
                            ' for that one column.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblScheduleMast]  ([TaskName] nvarchar(255), [Src Name] nvarchar(255), [Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [Print] nvarchar(1), [Printer] nvarchar(255), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblScheduleMain]  ([TaskName] nvarchar(255), [TaskType] nvarchar(50))", , 128S)
                            ' A single-column table whose ShowTips column holds one character.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblTipSetting] ([ShowTips] nvarchar(1))", , 128S)
                            lObjDbConnection.Execute("create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblUsefulKeys] ([Key Name] nvarchar(255))", , 128S)
                            ' Name/value pairs, each limited to 50 characters.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblCustomPropertySettings]       ([Property Name] nvarchar(50), [Property Value] nvarchar(50))", , 128S)
                            ' tblCriteria1, tblCriteria2 and tbltCustomList are all keyed by
                            ' TaskName plus ReportID. The same three tables are created with
                            ' identical columns in the TempScheduleInfo Case.
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblCriteria1] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria1] nvarchar (255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblCriteria2] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria2] nvarchar (255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tbltCustomList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Nodenvarchar] nvarchar (255), [NodeTag] nvarchar(50))", , 128S)
                            ' Two similar pairs exist in this batch. tblDomSummaryHostsList and
                            ' tblDomScanOption have no report column and 25-wide domain and host
                            ' fields. tblDomainSummaryHostsList and tblDomainScanOption add Report
                            ' Name (80) and use 255-wide fields. Readers and writers must target
                            ' the pair that matches the columns they supply.
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomSummaryHostsList] ([TaskName] nvarchar(255),DomainName nvarchar(25), [Host Name] nvarchar(25))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomScanOption] ([TaskName] nvarchar(255),DomainName nvarchar(25), [Option Number] Integer)", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] ([TaskName] nvarchar(255), [Report Name] nvarchar(80),DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainScanOption] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), DomainName nvarchar(255), [Scan Option] Integer)", , 128S)
                            ' HostOption is an integer and ProfileName free text. The same column
                            ' list is used again in the TempScheduleInfo and Reports Cases.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))", , 128S)
                            ' [Include subFolders] is a bit column, so it stores 0 or 1 rather
                            ' than text. The Reports Case creates a table of the same name with
                            ' the same columns in a different order.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSharedFoldersList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Server Name] nvarchar(255),  [Folder Path] nvarchar(255), [Folder Level] Integer, [Include subFolders] bit,DomainName nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblAccountsList]([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Server Name] nvarchar(255),  [Account Name] nvarchar(255))", , 128S)
                            ' The yes/no style options are short text columns: 3 characters for
                            ' the Hide, Include Membership and Include SID flags, and 6 for
                            ' CanValidate and SkipCollection. The mail-related Vald columns use
                            ' max-length text.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolderPermReportLevelOptions] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Hide Identical Permissions] nvarchar(3),[Include Membership] nvarchar(3),[Include SID] nvarchar(3),[CanValidate] nvarchar(6),[SkipCollection] nvarchar(6),[ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblReportHostInputSettings] (DomainName nvarchar(255), [TaskName] nvarchar(255), [Report Name] nvarchar(55), [Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)", , 128S)
                            ' Called in the middle of the batch, after every table above has been
                            ' created but before tblConfigSettings and tblScheduledReports exist.
                            ' Moving this call, or adding tables after it, changes which tables
                            ' are already there when it runs.
                            EnsureDefaultSettingRows(lObjDbConnection, lAStr_ResName)
                            ' Created after the default-row step, so it exists only once that step
                            ' has returned without throwing.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblConfigSettings] ([Server Name] nvarchar(255),[Email Address] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), [Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [Print] nvarchar(1), [Printer] nvarchar(255), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))", , 128S)
                        End If

                    ' TempScheduleInfo creates a subset of the Filter group's schedule and report
                    ' tables with matching column lists. It creates no master, main, tip or
                    ' settings tables, and it calls no default-row helper.
                    Case "TempScheduleInfo"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), [Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [Print] nvarchar(1), [Printer] nvarchar(255), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSchedules]     ([TaskName] nvarchar(255), [Src Name] nvarchar(255), [RLevel] nvarchar(25), [STab] nvarchar(50), [Option] nvarchar(50), [Host Input Option] Integer)", , 128S)
                            ' TaskName and ReportID appear unbracketed here and bracketed in the
                            ' Filter Case. Both forms name the same columns because these are
                            ' plain identifiers without spaces.
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblCriteria1] (TaskName nvarchar(255), ReportID nvarchar(50), [Criteria1] nvarchar (255))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblCriteria2] (TaskName nvarchar(255), ReportID nvarchar(50), [Criteria2] nvarchar (255))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tbltCustomList] (TaskName nvarchar(255), ReportID nvarchar(50), [Nodenvarchar] nvarchar (255), [NodeTag] nvarchar(50))", , 128S)
                            ' Only the report-aware pair (tblDomainSummaryHostsList and
                            ' tblDomainScanOption) is created here. The 25-wide tblDom... pair
                            ' from the Filter Case is not.
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainScanOption] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), DomainName nvarchar(255), [Scan Option] Integer)", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSharedFoldersList] ([TaskName] nvarchar(255), ReportID nvarchar(50), [Server Name] nvarchar(255),  [Folder Path] nvarchar(255), [Folder Level] Integer, [Include subFolders] bit,DomainName nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblAccountsList]        ([TaskName] nvarchar(255), ReportID nvarchar(50), [Server Name] nvarchar(255),  [Account Name] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolderPermReportLevelOptions] ([TaskName] nvarchar(255), ReportID nvarchar(50), [Hide Identical Permissions] nvarchar(3),[Include Membership] nvarchar(3),[Include SID] nvarchar(3),[CanValidate] nvarchar(6),[SkipCollection] nvarchar(6),[ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblReportHostInputSettings] (DomainName nvarchar(255), [TaskName] nvarchar(255), [Report Name] nvarchar(55), [Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)", , 128S)
                        End If

                    ' Domains is one of the nine names checked in the first stage, but it always
                    ' continues to this Case. Here the prefixed probe alone decides whether its
                    ' tables are created.
                    Case "Domains"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' Runs before any Domains table is created. If it throws, none of the
                            ' tables in this batch are made. In several later Cases the same
                            ' helper runs after the batch or in the middle of it instead.
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Attribute] nvarchar(255))", , 128S)
                            ' This tblDomainSummaryHostsList has only DomainName and Host Name,
                            ' unlike the four-column version in the Filter group. The layout
                            ' depends on which resource's batch created the table.
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            ' Narrow columns here (25, 65, 15), compared with the 255-wide
                            ' tblServers created for DomainList. Values longer than these widths
                            ' will not fit.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                            ' This tblDisk carries DomainName and IP Address, which the Resources
                            ' version does not. The same suffix therefore has two layouts
                            ' depending on the resource.
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDisk](DomainName nvarchar(255),[Host Name] nvarchar(255), [Share Name] nvarchar(255), [Share Type] nvarchar(30), Comment nvarchar(max), Provider nvarchar(255), Path nvarchar(max), [Current Uses] nvarchar(15), [Maximum Uses] nvarchar(15),[IP Address] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDiskSecurity](DomainName nvarchar(255),[Server Name] nvarchar(255), [SecShareName] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblOther](DomainName nvarchar(255),[Host Name] nvarchar(255), [Resource Name] nvarchar(255), [Source Type] nvarchar(100), [Maximum Uses] nvarchar(100), Path nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            ' Size (KB) is an integer column, while Installed Date is stored as
                            ' text.
                            lObjDbConnection.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblApplicationSummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Application Name] nvarchar(255), [Version] nvarchar(255), [Path] nvarchar(max), [Installed Date] nvarchar(50),[Publisher] nvarchar(100),[Readme] nvarchar(100),[Size (KB)] Integer,[IP Address] nvarchar(255))", , 128S)
                            ' Trusted and Trusting are 3-character text fields.
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblTrust]         (DomainName nvarchar(255), [Domain Names] nvarchar(255), [Trusted] nvarchar(3), [Trusting] nvarchar(3))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                        End If

                    ' Both names share one batch. MakeDefaultSQLTablesWithRes runs first, so its
                    ' failure stops every table below from being created.
                    Case "Resources", "Shares and Resources"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                            ' Unlike the Domains version, this tblDisk has no DomainName or IP
                            ' Address. Rows here are identified by Host Name only.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDisk]               ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Share Type] nvarchar(30), Comment nvarchar(max), Provider nvarchar(255), Path nvarchar(max), [Current Uses] nvarchar(15), [Maximum Uses] nvarchar(15))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDiskSecurity]       ([Host Name] nvarchar(255), [SecShareName] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblOther]              ([Host Name] nvarchar(255), [Resource Name] nvarchar(255), [Source Type] nvarchar(100), [Maximum Uses] nvarchar(100), Path nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblPrinter]            ([Host Name] nvarchar(255), [Printer Name] nvarchar(255), [Port Name] nvarchar(255), [Driver Name] nvarchar(255), Comment nvarchar(255), [Share Name] nvarchar(255), Location nvarchar(max))", , 128S)
                            ' Opens, Time and Idle Time are bigint, so they store numbers rather
                            ' than formatted text.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblCurrent]            ([Host Name] nvarchar(255), [Client] nvarchar(25), [User] nvarchar(255), [Opens] bigint, [Time] bigint, [Idle Time] bigint)", , 128S)
                            ' The Read, Write and Create columns are 3-character text flags rather
                            ' than bit columns.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblOpenFiles]          ([Host Name] nvarchar(255), [Open File] nvarchar(255), [Accessed By] nvarchar(255), [Locks] bigint, [Read] nvarchar(3), [Write] nvarchar(3), [Create] nvarchar(3))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblShares]             ([Host Name] nvarchar(255), [Shares Name] nvarchar(255), [Shares Path] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders]            ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolderSecurity]     ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255))", , 128S)
                            ' SNo is stored as nvarchar(10) here, so sorting on it is by text:
                            ' "10" sorts before "9". The Reports Case uses an Int SNo in its file
                            ' tables, where 9 sorts before 10.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFiles]        ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255), [Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255), [SNo] nvarchar(10) )", , 128S) 'Add column-09/05/2005
                            ' Column names containing a slash, such as [SecFolder/FileName], must
                            ' be bracketed in every query that reads them.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFileSecurity] ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                        End If

                    ' A single table for this resource, with a domain name limited to 32
                    ' characters.
                    Case "EvalSettings"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblEvalInfo] (DomainName nvarchar(32), [Domain DNS Name] nvarchar(255))", , 128S)
                        End If

                    ' MakeDefaultSQLTablesWithRes runs last in this batch. A failure there leaves
                    ' the three account and share tables already created.
                    Case "Enumerator"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(255), [Account Type] nvarchar(25),[Account SID] nvarchar(255))", , 128S)
                            ' Same columns as tblAllAccounts except that Account Name is
                            ' nvarchar(max) rather than 255 characters.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDCAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(max), [Account Type] nvarchar(25),[Account SID] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblShares]      (DomainName nvarchar(255), [Server Name] nvarchar(255), [Share Name] nvarchar(255), [Share Path] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If
                        ' Checked outside the resource-probe If, so it also runs when the resource
                        ' tables already existed. A database that has them but lacks
                        ' tblDCAllAccounts gets the table here. Right after a fresh batch the
                        ' table already exists and this step is skipped. ObjectExists is given the
                        ' full prefixed table name.
                        If ObjectExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDCAllAccounts") = False Then
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDCAllAccounts] (DomainName nvarchar(255),[Server Name] nvarchar(255), [Account Name] nvarchar(max), [Account Type] nvarchar(25),[Account SID] nvarchar(255))", , 128S)
                        End If

                    ' Reports has the largest batch, and no MakeDefaultSQLTablesWithRes call. Any
                    ' failing Create stops every table after it, including tblGroupMembers at the
                    ' end.
                    Case "Reports"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' ErrorNumber is bigint, so a numeric error code per domain/server row
                            ' is stored as a number.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainMaster] (DomainName nvarchar(255),[Server Name]   nvarchar(255),ServerType nvarchar(255),OSType nvarchar(255), [ErrorNumber] bigint)", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblOSDetails] ( DomainName nvarchar(255),[Server Name] nvarchar(255), SPack nvarchar(255),BNumber nvarchar(255) )", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblReportConfig] (TaskName nvarchar(255), ReportID nvarchar(50), Name nvarchar(255), Detail nvarchar(255), Detail1 nvarchar(255), [AccountName] nvarchar(255), [All Domains] nvarchar(255))", , 128S)
                            ' ReportStatus holds at most 2 characters, and ReportDate is stored as
                            ' text of up to 100 characters rather than as a date type.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2), [Folder Path] nvarchar(max),[CurrentWindowHandle] nvarchar(255),[ReportDate] nvarchar(100))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomains]       (DomainName nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers]       (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            ' tblShare and tblShareSecurity use run-together column names such as
                            ' ShareName and UserName. The Resources tables use spaced names such
                            ' as [Share Name] and [User Name], so queries cannot be reused between
                            ' them unchanged.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblShare]               (DomainName nvarchar(255),[Server Name] nvarchar(255), [ShareName] nvarchar(255), [ShareType] nvarchar(30), Comment nvarchar(max), Path nvarchar(max), [MaximumUses] nvarchar(15))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblShareSecurity]       (DomainName nvarchar(255),[Server Name] nvarchar(255), [SecShareName] nvarchar(255), [UserName] nvarchar(255), [Security] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblPrinter]          (DomainName nvarchar(255),  [Server Name] nvarchar(255),  PrinterName nvarchar(255), ShareName nvarchar(255), PortName nvarchar(255),  DriverName nvarchar(255), Comment nvarchar(255))", , 128S)

                            ' Table names containing hyphens, such as tblUserGroups-Folders, only
                            ' parse because the whole name is bracketed. Queries against them must
                            ' bracket the name the same way.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblUserGroups-Folders]            ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , 128S)
                            ' The security tables in this batch add Access Type, SID, Account Type
                            ' and a max-length Member of column on top of the folder-security
                            ' columns used by the Resources Case.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblUserGroups-FolderSecurity]     ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Access Type] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders-UserGroups]([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders-UserGroups-FolderSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Access Type] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max))", , 128S)

                            ' Same columns as the Filter group's tblSharedFoldersList but in a
                            ' different order, with ReportID after Include subFolders. Any INSERT
                            ' without an explicit column list depends on this order.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSharedFoldersList] ([TaskName] nvarchar(255), [Server Name] nvarchar(255),  [Folder Path] nvarchar(255), [Folder Level] int, [Include subFolders] bit, ReportID nvarchar(50),DomainName nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblAccountsList]        ([TaskName] nvarchar(255), [Server Name] nvarchar(255),  [Account Name] nvarchar(255), ReportID nvarchar(50))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders-Users-FolderPermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , 128S)
                            ' This column is [Type(Inherited & Explicit)] with no space, while the
                            ' Effective Permissions tables below use [Type (Inherited & Explicit)]
                            ' with a space. Queries must use the exact name of the table they
                            ' target.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders-User-FolderPermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type(Inherited & Explicit)] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders-Specific-EffectivePermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , 128S)
                            ' The Effective Permissions security tables replace Security with
                            ' [User/Group Name] and a max-length [Effective Permissions] column.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders-Specific-EffectivePermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User/Group Name] nvarchar(255), [Effective Permissions] nvarchar(max), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type (Inherited & Explicit)] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFiles-Specific-EffectivePermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFiles-Specific-EffectivePermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255),[User/Group Name] nvarchar(255), [Effective Permissions] nvarchar(max),[Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type (Inherited & Explicit)] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders-Users-EffectivePermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolders-User-EffectivePermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User/Group Name] nvarchar(255), [Effective Permissions] nvarchar(max), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type (Inherited & Explicit)] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFiles-Users-EffectivePermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFiles-User-EffectivePermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255),[User/Group Name] nvarchar(255), [Effective Permissions] nvarchar(max),[Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type (Inherited & Explicit)] nvarchar(max))", , 128S)
                            ' tblServers1 and tblDomains1 use narrow widths (25, 65, 15), unlike
                            ' the 255-wide tblServers and tblDomains earlier in this batch.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers1]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFolderPermReportLevelOptions] ([TaskName] nvarchar(255), ReportID nvarchar(50), [Hide Identical Permissions] nvarchar(3),[Include Membership] nvarchar(3),[Include SID] nvarchar(3),[CanValidate] nvarchar(6),[SkipCollection] nvarchar(6),[ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max))", , 128S)
                            ' SNo is Int here, so it sorts numerically, unlike the text SNo in the
                            ' Resources tblFiles.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblUserGroups-Files]        ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255), [Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255), [SNo] Int)", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblUserGroups-FileSecurity] ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Access Type] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFiles-UserGroups]        ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255), [Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255), [SNo] Int)", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblFiles-UserGroups-FileSecurity] ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Access Type] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomains1]       (DomainName nvarchar(25))", , 128S)
                            ' This version of tblReportHostInputSettings has no TaskName column,
                            ' unlike the Filter and TempScheduleInfo versions. Writers must supply
                            ' the five columns listed here.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblReportHostInputSettings] (DomainName nvarchar(255), [Report Name] nvarchar(55), [Host Input Option] int, [Profile Name] nvarchar(150), [Profile Type] Int)", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Int,[ProfileName] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Int, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            'GroupMembership
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblGroupMembers] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Group Name] nvarchar(255), [Group SID] nvarchar(255), [Members] nvarchar(255), [Member SID] nvarchar(255), [Member Type] nvarchar(255), [Sub-group members] nvarchar(255))")
                        End If

                    ' DHCP lease, logon and protocol dates are DateTime columns in this batch.
                    ' Values written must convert to dates, or the insert fails.
                    Case "NetworkConfigurations"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblIPConfiguration] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Network Adapter Name] nvarchar(255), [IP Address] nvarchar(60), [Subnet Mask] nvarchar(60), [DHCP Enabled] nvarchar(6), [Default Gateway] nvarchar(60), [DHCP Server] nvarchar(60), [DNS Domain] nvarchar(255), [DNS Servers] nvarchar(60), [DHCP Lease Obtained] DateTime, [DHCP Lease Expires] DateTime)", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblLoginProfiles] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Account Name] nvarchar(255), [Last Logon to Computer] DateTime)", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblNetworkAdapter] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Adapter Name] nvarchar(255), [Adapter Type] nvarchar(255), [Adapter ID] nvarchar(255), [Description] nvarchar(255), [Physical Address] nvarchar(60))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblNetworkProtocols] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Protocol Name] nvarchar(255), [Description] nvarchar(255), [Installed Date] DateTime)", , 128S)
                            ' Server Type is 15 characters here, while domain and host are 255.
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                            ' Runs after all of this resource's tables are created, so a failure
                            ' here leaves them in place.
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If

                    ' Installed Date is a DateTime in the OS configuration table but nvarchar(15)
                    ' in tblHotFixes. The two are written and compared differently.
                    Case "OSInfos"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' Total Virtual Memory and the page file locations are stored as text,
                            ' not numbers.
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblOperatingSystemConfiguration] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Operating System] nvarchar(100), [Version] nvarchar(55), [Build Type] nvarchar(100), [Service Pack] nvarchar(55), [Total Virtual Memory (MB)] nvarchar(35), [Installed Date] DateTime, [Time Zone] nvarchar(255), [Page File Location(s)] nvarchar(255), [Product ID] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblHotFixes] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Hot Fix] nvarchar(255), [Description] nvarchar(255), [Installed By] nvarchar(100), [Installed Date] nvarchar(15),[Fix Comments] nvarchar(255),[Service Pack] nvarchar(55))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                            ' As in NetworkConfigurations, the default-table helper runs after
                            ' every table in this batch.
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If

                    ' The same server, host-list, profile and AD-server tables as the other Infos
                    ' Cases, plus tblEnvironmentInfo.
                    Case "EnvironmentInfos"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            ' Most path-like columns are nvarchar(max), while System Root is
                            ' limited to 55 characters and System Drive to 50.
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblEnvironmentInfo](DomainName nvarchar(255), [Host Name] nvarchar(255),[OS] nvarchar(50),[Path Extension] nvarchar(max),[Temp(System)] nvarchar(max),[Tmp(System)] nvarchar(max),[Default User Domain] nvarchar(100),[User DNS Domain] nvarchar(100),[Common Program Files] nvarchar(max),[Program Files] nvarchar(max),[System Root] nvarchar(55),[System Drive] nvarchar(50),[All Users APP Data] nvarchar(max),[Computer Name] nvarchar(200),[Path] nvarchar(max),[All User Profile] nvarchar(max),[Command Prompt Location] nvarchar(max))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If
                    ' The same common tables as the other Infos Cases plus tblPrinters. The
                    ' default-table helper runs last.
                    Case "PrinterInfos"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblPrinters] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Printer Name] nvarchar(255), [Description] nvarchar(255), [Location] nvarchar(255), [Share Name] nvarchar(255), [Port Name] nvarchar(255), [Driver Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If
                    ' In this Case and the next three, MakeDefaultSQLTablesWithRes runs before
                    ' tblADServers. An exception in it leaves the resource without tblADServers,
                    ' because that Create is then skipped.
                    Case "HardwareInfos"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' The counts of processors and partitions are Integer, while memory
                            ' and disk capacity are stored as text. The same layout is created
                            ' again in the Inventory Summary Case.
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblHardwareSummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Number of Processor(s)] Integer, [System Model] nvarchar(255), [System Manufacturer] nvarchar(255), [System Type] nvarchar(55), [Total Physical Memory (MB)] nvarchar(55), [Processor(s)] nvarchar(255), [BIOS Version] nvarchar(55), [Network Adapter(s)] nvarchar(255), [IP Address] nvarchar(60), [Disk(s)] nvarchar(255), [Number of Partitions in Disk] Integer, [Disk Capacity (GB)] nvarchar(25) , [Boot Device] nvarchar(255), [Windows Directory] nvarchar(255), [System Directory] nvarchar(255), [System Locale] nvarchar(255))", , 128S)
                            ' Release Date is DateTime, so BIOS dates must convert to a date on
                            ' insert.
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblBIOSInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [BIOS Name] nvarchar(255), [Version] nvarchar(55), [Release Date] DateTime)", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProcessors] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Processor] nvarchar(255), [Type] nvarchar(50), [Description] nvarchar(255), [Version] nvarchar(255), [Number Of Processors] Integer)", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblPhysicalMemory] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Memory Identifier] nvarchar(255), [Type] nvarchar(55), [Capacity (MB)] nvarchar(55), [Speed] nvarchar(55), [Memory Bank] nvarchar(55))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDiskDrives] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Drive] nvarchar(55), [File System] nvarchar(100), [Capacity (GB)] nvarchar(25), [Space Used (GB)] nvarchar(25), [Space Free (GB)] nvarchar(25))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                        End If

                    ' The same common tables as HardwareInfos, plus tblIESummary, with the
                    ' default-table helper placed before tblADServers.
                    Case "IEConfigurations"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblIESummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Build Number] nvarchar(25), [Content Advisor] nvarchar(15), [Location] nvarchar(255), [Product ID] nvarchar(100), [Version] nvarchar(55), [Language] nvarchar(255), [Cipher Strength] nvarchar(25))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                        End If

                    ' tblMonitorInfo and tblVideoAdapterInfo hold display data. Driver Date is a
                    ' DateTime and Memory Size is text of up to 10 characters.
                    Case "DisplayConfigurations"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblMonitorInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Monitor Name] nvarchar(255), [DPI Setting] nvarchar(15), [Screen Resolution] nvarchar(55), [Manufacturer] nvarchar(255), [Screen Refresh Rate] nvarchar(55) )", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblVideoAdapterInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Adapter Name] nvarchar(255), [Video Mode] nvarchar(255), [Color Quality] nvarchar(15), [DAC Type] nvarchar(255), [Driver Date] DateTime, [Driver Version] nvarchar(55), [Memory Size (MB)] nvarchar(10) )", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                        End If

                    ' tblCurrentStatus mixes DateTime columns (boot, logon, local and recorded
                    ' times) with text columns for uptime, elapsed time and the percentages.
                    Case "ComputerStatusInfos"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblCurrentStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Last Boot Up Time] DateTime, [System Uptime] nvarchar(55), [Currently Logged on User] nvarchar(255), [User Logged on Since] DateTime, [Time Elapsed Since Logon] nvarchar(55), [Current Local Time] DateTime, [Status Recorded as on] DateTime,  [Percentage of Memory Used] nvarchar(15), [CPU Busy (in percentage)] nvarchar(15),[Logon Server] nvarchar(200))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                        End If

                    ' This Case creates no DomainName column in tblServices or tblDependencies, so
                    ' rows are told apart by Host Name alone.
                    Case "Services"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' Path is max-length text, and every other column is limited to 255
                            ' characters.
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServices] ([Host Name] nvarchar(255), [Display Name] nvarchar(255), [Service Name] nvarchar(255), [StartUp] nvarchar(255), [Service Type] nvarchar(255), [Error Control] nvarchar(255), [Path] nvarchar(max), [Current State] nvarchar(255), [Account] nvarchar(255), [Group] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDependencies] ([Host Name] nvarchar(255), [Display Name] nvarchar(255), Dependencies nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If

                    ' tblGroups has an Account Name column that tblUserGroups lacks. Otherwise the
                    ' two share their layout.
                    Case "Users", "Users and Groups"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' Dates such as Account Expiry, Last Logon and Last Logoff are kept as
                            ' 40-character text, not DateTime.
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblUserMain]      ([Host Name] nvarchar(255), [User Name] nvarchar(255), [Full Name] nvarchar(255), [Description] nvarchar(max), [User Type] nvarchar(255), [Home Path] nvarchar(255), [Logon Script] nvarchar(255), [User Profile Path] nvarchar(255), [Account Expiry] nvarchar(40), [Password Editable] nvarchar(3), [Password Age] nvarchar(100), [Account Locked] nvarchar(3), [Account Disabled] nvarchar(5), [Logon Machines] nvarchar(255), [Last Logon] nvarchar(40), [Last Logoff] nvarchar(40), [Logon Server] nvarchar(255), [Logon Hours] nvarchar(max), Groups nvarchar(255),[Bad Password Count] nvarchar(25),[Number of Logons] nvarchar(50),[Max Space] nvarchar(25),[SID] nvarchar(255),[E-mail] nvarchar(255),[Distinguished Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblGroups]        ([Host Name] nvarchar(255), [Member of] nvarchar(255), [Membership Group Description] nvarchar(max), [Account Name] nvarchar(255), [Display Name] nvarchar(255), [Group Type] nvarchar(10))", , 128S)   'Changed column name, [Account name]
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblUserGroups]        ([Host Name] nvarchar(255), [Member of] nvarchar(255), [Membership Group Description] nvarchar(max), [Display Name] nvarchar(255), [Group Type] nvarchar(10))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblPrivileges]    ([Host Name] nvarchar(255), [Privilege] nvarchar(255), [User Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblUsers]      ([Server Name] nvarchar(255), [User Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblAllGroups]      ([Server Name] nvarchar(255), [Group Name] nvarchar(255), [Description] nvarchar(max))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If
                    ' tblPrivileges here names its second column [Account Name], while the Users
                    ' Case's tblPrivileges calls it [User Name].
                    Case "Policies"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' The policy values are stored as 25-character text, so numeric
                            ' settings such as password age are kept as strings.
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblPasswordPolicy] ([Host Name] nvarchar(255), [Enforce password history (passwords remembered)] nvarchar(25), [Maximum password age (days)] nvarchar(25), [Minimum password age (days)] nvarchar(25), [Minimum password length (characters)] nvarchar(25), [Password must meet complexity requirements] nvarchar(25), [Store password using reversible encryption for all domain users] nvarchar(25))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblLockoutPolicy] ([Host Name] nvarchar(255), [Account lockout duration (minutes)] nvarchar(35), [Account lockout threshold (invalid logon attempts)] nvarchar(25), [Reset Account Lockout Counter After (minutes)] nvarchar(25))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblAuditPolicy]  ([Host Name] nvarchar(255), [Policy Name] nvarchar(255), [Log Success] nvarchar(3), [Log Failure] nvarchar(3))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblPrivileges]   ([Host Name] nvarchar(255), Privilege nvarchar(255), [Account Name] nvarchar(255))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblIpPolicy]     ([Host Name] nvarchar(255), [Policy Name] nvarchar(255), [Description] nvarchar(max), [Policy Assigned] nvarchar(4), [Last Modified] nvarchar(40))", , 128S)
                            lObjDbConnection.Execute("create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSecPolicy]          ([Host Name] nvarchar(255), [Policy Name] nvarchar(255), [Value] nvarchar(max))", , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If

                    ' The four log tables are built from lsub1, so changing that string changes
                    ' all of them together.
                    Case "Events"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            ' Event Date uses the DATE type, which holds no time of day. The time
                            ' is kept separately as text in Event Time.
                            lsub1 = "([Host Name] nvarchar(255), [Source] nvarchar(255), [Computer Name] nvarchar(255), [User Name] nvarchar(255), [Event Date] DATE, [Event Time] nvarchar(15), [Event ID] nvarchar(15), [Event Type] nvarchar(15), Category nvarchar(255), Description nvarchar(max))"
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblApplication] " & lsub1, , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSecurity]    " & lsub1, , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSystem]      " & lsub1, , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblSaved_Logs]  " & lsub1, , 128S)
                            lObjDbConnection.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If

                    ' Builds a summary set: the common host-list and server tables, a software
                    ' summary, and a hardware summary with the same columns as HardwareInfos.
                    Case "Inventory Summary"
                        If ResourceTableExists(lObjDbConnection, ADConnectionManager.GetSQLTablesName() & lAStr_ResName) = False Then
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , 128S)
                            ' tblServers here is narrow (25, 65, 15), while tblADServers in this
                            ' Case uses 255-wide columns, the reverse of the pattern in the Infos
                            ' Cases.
                            lObjDbConnection.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblServers](DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , 128S)
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblADServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblInventorySoftwareReports](DomainName nvarchar(255), [Host Name] nvarchar(255), [Operating System information] nvarchar(255), [Internet Explorer information] nvarchar(255), [MS Office information] nvarchar(255))", , 128S)
                            lObjDbConnection.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & lAStr_ResName & "tblHardwareSummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Number of Processor(s)] Integer, [System Model] nvarchar(255), [System Manufacturer] nvarchar(255), [System Type] nvarchar(55), [Total Physical Memory (MB)] nvarchar(55), [Processor(s)] nvarchar(255), [BIOS Version] nvarchar(55), [Network Adapter(s)] nvarchar(255), [IP Address] nvarchar(60), [Disk(s)] nvarchar(255), [Number of Partitions in Disk] Integer, [Disk Capacity (GB)] nvarchar(25) , [Boot Device] nvarchar(255), [Windows Directory] nvarchar(255), [System Directory] nvarchar(255), [System Locale] nvarchar(255))", , 128S)
                            ' Runs last, after the hardware summary table exists.
                            MakeDefaultSQLTablesWithRes(lObjDbConnection, lAStr_SqlDB, lAStr_ResName)
                        End If
                End Select
            End If

            ' Normal-path close of the creation connection. It runs whether or not the open
            ' succeeded, and whether or not any batch ran.
            mGlob.CloseDBConnectionEx(lObjDbConnection)
        Catch ex As Exception
            ' Logs through the VB Err object, which a caught exception fills with a number and
            ' description, under this module's MODULE_NAME and the method's name. The function
            ' then returns whatever result was last assigned: the existence flag before the reset,
            ' or False after it.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckSQLDBTables")
            ' Both connections are closed here because the exception may have come from either
            ' stage. The first connection is already Nothing if the first stage finished normally.
            mGlob.CloseDBConnectionEx(lObjConnection)
            mGlob.CloseDBConnectionEx(lObjDbConnection)
        End Try
    End Function

End Class
