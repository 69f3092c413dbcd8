' Makes sure the Jet database file for a named resource exists and holds the tables that resource
' uses, and returns a Boolean for success. CheckDb turns the resource name into a file path with
' DbName and then takes one of two routes. For Filter, CustomView, CustomReport, Favorites and
' Schedule, an existing file is brought up to date through EnsureSchema and EnsureDefaultSettings,
' and the function returns early. DomainList, ServerList and Domains also pass through
' EnsureSchema when their file exists, but then carry on. Every remaining path calls CreateMDB and
' runs the Create Table statements listed under that resource name. All work goes through one
' late-bound ADO connection, and one handler resumes after any error, so the Boolean says whether
' some step failed but not which one.
Partial Public Class DataHandler

    ''You want to check everything about your resource
    Public Function CheckDb(Optional ByVal AStr_Resource As String = ".") As Boolean

        ' All errors go to ErrHandler, which skips the failing statement, carries on and makes the
        ' function return False. AcnDB is a late-bound Object, so a misspelled ADO member or a
        ' wrong argument also shows up only at run time and is handled the same way. The Jet 4.0
        ' OLE DB provider used below exists only as a 32-bit component, so this code needs a
        ' 32-bit process.
        On Error GoTo ErrHandler

        ''Variables Initialized
        Dim strDataBase As String
        ' Set only in ErrHandler and read only once, at the end of the creation path. The
        ' early-return path never reads it; there the handler writes False to CheckDb directly.
        Dim blnFailed As Boolean

        ''Store the functionality of adoconnection
        Dim AcnDB As Object

        ' A call with no argument, or with ".", works on the current resource held in
        ' GStr_Resource. Any other value is used as given for both DbName and the case labels
        ' below, so the path and the table set always come from the same name.
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource

        'initially assume that everything is ok
        CheckDb = True

        ''To check the name of the database
        strDataBase = DbName(AStr_Resource)

        ' Only the eight names below look for an existing file first. Every other name skips
        ' straight to CreateMDB, whether or not its file is already on disk. The matching follows
        ' the project's Option Compare setting, so under the default binary compare a label must
        ' match in case as well as in spelling.
        Select Case AStr_Resource

            ' When Dir finds no file, nothing in this block runs and the resource falls through to
            ' the creation path. That is how a first run gets its tables.
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", "Domains"

                ''checking the existance of database
                If Len(Trim$(Dir(strDataBase))) > 0 Then

                    ''Create a new adoconnection
                    AcnDB = CreateObject("ADODB.Connection")

                    ''To open the updated database
                    AcnDB.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDataBase)

                    ''To get the updated database
                    EnsureSchema(strDataBase, AStr_Resource)

                    ' This inner Select splits the eight resources. The five settings resources
                    ' finish inside it. DomainList, ServerList and Domains only get EnsureSchema,
                    ' then leave the outer If and continue to CreateMDB and their Create Table
                    ' statements.
                    Select Case AStr_Resource

                        ' The file is tested again after EnsureSchema, so defaults are written
                        ' only if it is still present at that point. EnsureDefaultSettings
                        ' receives the connection that was opened before EnsureSchema ran. The
                        ' function then exits with CheckDb still True unless the handler has set
                        ' it to False, and blnFailed is not consulted on this path.
                        Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"

                            ''checking the existance of database
                            If Len(Trim$(Dir(strDataBase))) > 0 Then

                                ''make sure the default settings exist
                                EnsureDefaultSettings(AcnDB)

                                ''close the connection
                                AcnDB.Close()
                                ''Delete the connection
                                AcnDB = Nothing

                                ''exit the function
                                Exit Function
                            End If

                    End Select

                    ''close the connection before a new one is opened below
                    AcnDB.Close()
                    ' Reached only by DomainList, ServerList and Domains when their file exists.
                    ' Once the connection is released, they go on to CreateMDB exactly as they
                    ' would if the file were missing.
                    AcnDB = Nothing
                End If

        End Select

        ' Set to False before CreateMDB so that a False from CreateMDB makes the function return
        ' False. It is set back to True only after table creation has run without an error.
        CheckDb = False

        ''calling the function to create the MDB database
        If Utilities.DatabaseHelpers.CreateMDB(strDataBase) = False Then

            ' CheckDb is already False at this point, so a failed CreateMDB ends the call with
            ' False before any connection is opened.
            Exit Function
        End If

        ''Create a new adoconnection
        AcnDB = CreateObject("ADODB.Connection")

        ''To open the updated database
        AcnDB.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDataBase)

        ' Each case sends its DDL through the connection opened just above. Because the handler
        ' resumes at the next statement, every table in a case is attempted even after an earlier
        ' one fails, and any single failure makes the result False. A name that has no case here
        ' still gets its file from CreateMDB, and the call returns True if nothing raised.
        Select Case AStr_Resource

            ' TempScheduleInfo is not among the names checked at the top, so it always goes
            ' through CreateMDB first. Its tblScheduledReports has the export, print and mail
            ' columns of tblScheduleMast in the settings file, keyed by [Report Name] instead of
            ' [Src Name], plus the CanValidate, SkipCollection and Vald* columns.
            Case "TempScheduleInfo"
                ''tblScheduledReports Table
                Call AcnDB.execute("Create Table [tblScheduledReports]  ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo,[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128)

                ''tblSchedules Table
                Call AcnDB.execute("Create Table [tblSchedules]     ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number)", , 128)

                ' The value 128 in the third argument is ADO's adExecuteNoRecords option, so
                ' Execute builds no recordset for this DDL. Rows are keyed by TaskName and
                ' ReportID, and each row holds one Criteria1 value of up to 255 characters.
                Call AcnDB.execute("Create table tblCriteria1 ([TaskName] Text(255), [ReportID] Text(50), [Criteria1] Text (255))", , 128)

                ' Same layout as tblCriteria1, except that the value column is named Criteria2.
                ' Code reading both tables must use the column name that belongs to each one.
                Call AcnDB.execute("Create table tblCriteria2 ([TaskName] Text(255), [ReportID] Text(50), [Criteria2] Text (255))", , 128)

                ' Each row pairs a node's text with its tag, under the same TaskName and ReportID
                ' key as the criteria tables. The table name has to be used exactly as spelled
                ' here.
                Call AcnDB.execute("Create table tbltCustomList ([TaskName] Text(255), [ReportID] Text(50), [NodeText] Text (255), [NodeTag] Text(50))", , 128)

                ''Domain Exclusion
                Call AcnDB.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Host Name] Text(255))", , 128)
                ''Domain Scan Option
                Call AcnDB.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Scan Option] Integer)", , 128)

                ''tblHostsListForObjectEnum Table
                Call AcnDB.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128)

                ' table 'tblSharedFoldersList' added on 23/08/12 as per scanario 9337
                Call AcnDB.execute("Create Table [tblSharedFoldersList] ([TaskName] Text(255), [ReportID] Text(50), [Server Name] TEXT(255),  [Folder Path] TEXT(255), [Folder Level] Integer, [Include subFolders] YesNo,DomainName text(255))", , 128)

                ' table 'tblAccountsList' added on 23/08/12 as per scanario 9337
                Call AcnDB.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), [ReportID] Text(50), [Server Name] TEXT(255),  [Account Name] TEXT(255))", , 128)

                ' Hide Identical Permissions, Include Membership and Include SID are Text(3), and
                ' CanValidate and SkipCollection are Text(6), rather than YesNo columns. Any value
                ' code writes to them has to fit those widths.
                Call AcnDB.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] Text(255), [ReportID] Text(50), [Hide Identical Permissions] Text(3),[Include Membership] Text(3),[Include SID] Text(3),[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128)

                ' This version has a TaskName column, as does the one in the settings file. The
                ' Reports database creates the same table without TaskName, so a query that
                ' filters on TaskName works only against the first two.
                Call AcnDB.execute("Create table [tblReportHostInputSettings] (DomainName Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , 128)

            ' Reached only when the settings file was missing, because an existing one returned
            ' early after EnsureSchema. A table added here therefore reaches existing files only
            ' through whatever EnsureSchema does.
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                ''tblFilter Table
                Call AcnDB.execute("Create Table [tblFilter]        ([RLevel] Text(255), DomainName Text(255), [Host Name] Text(255), [STab] Text(255), [Sno] Integer, [Conditions] Memo)", , 128)

                ''tblCustomView Table
                Call AcnDB.execute("Create Table [tblCustomView]    ([RLevel] Text(255), DomainName Text(255), [Host Name] Text(255), [STab] Text(255), [SFields] Memo )", , 128)

                ''tblFavorites Table
                Call AcnDB.execute("Create Table [tblFavorites]     (DomainName Text(25), [Host Name] Text(25))", , 128)

                ''tblSchedules Table
                Call AcnDB.execute("Create Table [tblSchedules]     ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number )", , 128)

                ''tblScheduleMast Table
                Call AcnDB.execute("Create Table [tblScheduleMast]  ([TaskName] Text(255), [Src Name] Text(255), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo)", , 128)

                ' Each row pairs a TaskName with a TaskType of up to 50 characters. tblSchedules
                ' and tblScheduleMast use the same TaskName column.
                Call AcnDB.execute("Create Table [tblScheduleMain]  ([TaskName] Text(255), [TaskType] Text(50))", , 128)

                ''tblRegKeyHistory Table
                Call AcnDB.execute("Create Table [tblRegKeyHistory] ([SNo] Number, [Key Root] Number, [Key Name] Memo)", , 128)

                ''tblTipSetting Table
                Call AcnDB.execute("Create Table [tblTipSetting]       ([ShowTips] Text(1))", , 128)

                ' Free-form name and value pairs, each limited to 50 characters.
                Call AcnDB.execute("Create Table [tblCustomPropertySettings]       ([Property Name] Text(50), [Property Value] Text(50))", , 128)

                ' Holds one key name of up to 255 characters per row, with no root column.
                ' tblRegKeyHistory above stores the root separately as a number.
                Call AcnDB.execute("create table [tblUsefulKeys] ([Key Name] Text(255))", , 128)

                ' Same definition as in the TempScheduleInfo case, so criteria rows have the same
                ' shape in both files.
                Call AcnDB.execute("Create table tblCriteria1 ([TaskName] Text(255), [ReportID] Text(50), [Criteria1] Text (255))", , 128)

                ' Same definition as the TempScheduleInfo copy, with the value column named
                ' Criteria2.
                Call AcnDB.execute("Create table tblCriteria2 ([TaskName] Text(255), [ReportID] Text(50), [Criteria2] Text (255))", , 128)

                Call AcnDB.execute("Create table tbltCustomList ([TaskName] Text(255), [ReportID] Text(50), [NodeText] Text (255), [NodeTag] Text(50))", , 128)

                ''Domain Exclusion
                Call AcnDB.execute("Create table tblDomSummaryHostsList ([TaskName] Text(255),DomainName Text(25), [Host Name] Text(25))", , 128)

                ' This narrower pair, tblDomSummaryHostsList and tblDomScanOption, uses
                ' 25-character domain and host columns and has no Report Name. It sits beside the
                ' wider tblDomain... tables created next, so each reader must use the table whose
                ' columns it expects.
                Call AcnDB.execute("Create table tblDomScanOption ([TaskName] Text(255),DomainName Text(25), [Option Number] Integer)", , 128)


                ' Matches the TempScheduleInfo definition. Report Name holds up to 80 characters,
                ' so a row carries the same task, report, domain and host as a row there.
                Call AcnDB.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80),DomainName Text(255), [Host Name] Text(255))", , 128)

                ''Domain Scan Option
                Call AcnDB.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Scan Option] Integer)", , 128)


                ''tblHostsListForObjectEnum Table
                Call AcnDB.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128)

                ''tblSharedFoldersList table added on 18/07/13 as per Scenario 9337
                Call AcnDB.execute("Create Table [tblSharedFoldersList] ([TaskName] Text(255), ReportID Text(50), [Server Name] TEXT(255),  [Folder Path] TEXT(255), [Folder Level] Integer, [Include subFolders] YesNo,DomainName text(255))", , 128)
                ''tblAccountsList table added on 18/07/13 as per Scenario 9337
                Call AcnDB.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), ReportID Text(50), [Server Name] TEXT(255),  [Account Name] TEXT(255))", , 128)
                ' Same columns as the TempScheduleInfo version, so report-level options can be
                ' copied between the two files column for column.
                Call AcnDB.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] Text(255), [ReportID] Text(50), [Hide Identical Permissions] Text(3),[Include Membership] Text(3),[Include SID] Text(3),[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128)
                ' Matches the TempScheduleInfo definition, including TaskName.
                Call AcnDB.execute("Create table [tblReportHostInputSettings] (DomainName Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , 128)

                ' Runs after the tables above exist, so a new settings file gets the same
                ' EnsureDefaultSettings call that an existing file gets on the early-return path.
                ' If the call raises an error, the handler resumes at the Create table that
                ' follows.
                EnsureDefaultSettings(AcnDB)

                ' primary key functionality
                Call AcnDB.execute("Create table [tblPrimaryKeyList] ([Report Name] Text(255),[Report Category] Text(255),[Key1] Text(255),[Key2] Text(255),[Key3] Text(255),[Key4] Text(255),[Key5] Text(255),[Key6] Text(255),[Key7] Text(255),[Key8] Text(255),[Key9] Text(255),[Key10] Text(255))", , 128)

                ' Must follow the Create table just above, since it works on tblPrimaryKeyList.
                ' This version, like the Archive database version, has Key1 to Key10, the ten
                ' key slots of every row that SeedPrimaryKeyList writes. It is called on both.
                SeedPrimaryKeyList(AcnDB)

                ' Same definition as in the Archive database. ArchivedDate and ArchivedTime are
                ' text, so sorting on them compares strings, not dates.
                Call AcnDB.execute("Create table [tblArchiveList] ([ArchiveName] Text(255),[ReportName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportCategory] Text(255),[ArchivedDate] Text(255),[ArchivedTime] Text(255))", , 128)

                ' Here the table has [ArchiveName] and five columns. The Archive database's
                ' version has [Archive Name] with a space, plus Exported Date and Source Name.
                ' Code must use the column names of whichever file it has open.
                Call AcnDB.execute("Create table [tblArchiveHistory] ([ArchiveName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportName] Text(255),[ReportCategory] Text(255))", , 128)

                ' Each row pairs a server name with an email address, each up to 255 characters.
                Call AcnDB.execute("Create table [tblConfigSettings] ([Server Name] Text(255),[Email Address] Text(255))", , 128)

            ' Runs whether or not the file already existed, because these two resources fall
            ' through after EnsureSchema. DomainName is 25 characters wide in all four tables
            ' here, narrower than the 255 used by most other resources.
            Case "DomainList", "ServerList"
                ''tblDomains Table
                Call AcnDB.execute("Create Table [tblDomains]       (DomainName Text(25))", , 128)

                ''tblServers Table
                Call AcnDB.execute("Create Table [tblServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

                ''tlbADDomains Table for scenario:9077
                Call AcnDB.execute("Create Table [tblADDomains]       (DomainName Text(25),[Forest Name] Text(100))", , 128)

                ''tlbADServers Table for scenario:9077
                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

            ' Also runs for an existing file, after EnsureSchema. MakeDefaultTables uses the same
            ' connection. An error it does not handle itself comes back to ErrHandler here, and
            ' the Create Table after it still runs.
            Case "Domains"

                ''tblDomains Table initial settings
                Call MakeDefaultTables(AcnDB)

                ''tblDomainSummary Table
                Call AcnDB.execute("Create Table [tblDomainSummary] (DomainName Text(255), [Host Name] Text(255), [Attribute] Text(255))", , 128)

                ''tblDomainSummaryHostsList table to store excluded  items
                Call AcnDB.execute("Create table tblDomainSummaryHostsList (DomainName Text(255), [Host Name] Text(255))", , 128)

                ''tblServers Table
                Call AcnDB.execute("Create Table [tblServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

                ''tblDisk table
                Call AcnDB.execute("Create Table [tblDisk]               (DomainName Text(255),[Host Name] TEXT(255), [Share Name] TEXT(255), [Share Type] Text(30), Comment Memo, Provider TEXT(255), Path MEMO, [Current Uses] TEXT(15), [Maximum Uses] TEXT(15), [IP Address] TEXT(255))", , 128)

                ''tblDiskSecurity table
                Call AcnDB.execute("Create Table [tblDiskSecurity]       (DomainName Text(255),[Server Name] TEXT(255), [SecShareName] TEXT(255), [User Name] TEXT(255), [Security] TEXT(255))", , 128)

                ''tblOther Table
                Call AcnDB.execute("Create Table [tblOther]              (DomainName Text(255),[Host Name] TEXT(255), [Resource Name] TEXT(255), [Source Type] TEXT(100), [Maximum Uses] TEXT(100), Path MEMO)", , 128)

                ''tblprofileComputerList
                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                ''tblApplicationSummary
                Call AcnDB.execute("Create table [tblApplicationSummary] (DomainName TEXT(255), [Host Name] TEXT(255), [Application Name] TEXT(255), [Version] TEXT(255), [Path] Memo, [Installed Date] Text(50),[Publisher] TEXT(100),[Readme] TEXT(100), [Size (KB)] Integer , [IP Address] TEXT(255))", , 128)

                ''tblTrust table 
                Call AcnDB.execute("Create Table [tblTrust] (DomainName TEXT(255), [Domain Names] TEXT(255), [Trusted] Text(3), [Trusting] Text(3))", , 128)
                ' added this table for scenario:9077
                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)


            ' Both names share one layout. Unlike the Domains tables of the same names, tblDisk,
            ' tblDiskSecurity and tblOther here have no DomainName column and are keyed by [Host
            ' Name]. tblDiskSecurity uses [Host Name] where the Domains version uses [Server
            ' Name].
            Case "Resources", "Shares and Resources"
                ''tblDomains Table initial settings
                Call MakeDefaultTables(AcnDB)

                ''tblDisk table
                Call AcnDB.execute("Create Table [tblDisk]               ([Host Name] TEXT(255), [Share Name] TEXT(255), [Share Type] Text(30), Comment Memo, Provider TEXT(255), Path MEMO, [Current Uses] TEXT(15), [Maximum Uses] TEXT(15))", , 128)

                ''tblDiskSecurity table
                Call AcnDB.execute("Create Table [tblDiskSecurity]       ([Host Name] TEXT(255), [SecShareName] TEXT(255), [User Name] TEXT(255), [Security] TEXT(255))", , 128)

                ''tblOther Table
                Call AcnDB.execute("Create Table [tblOther]              ([Host Name] TEXT(255), [Resource Name] TEXT(255), [Source Type] TEXT(100), [Maximum Uses] TEXT(100), Path MEMO)", , 128)

                ''tblPrinter Table
                Call AcnDB.execute("Create Table [tblPrinter]            ([Host Name] TEXT(255), [Printer Name] TEXT(255), [Port Name] TEXT(255), [Driver Name] TEXT(255), Comment TEXT(255), [Share Name] TEXT(255), Location MEMO)", , 128)

                ''tblCurrent Table
                Call AcnDB.execute("Create Table [tblCurrent]            ([Host Name] TEXT(255), [Client] TEXT(25), [User] TEXT(255), [Opens] LONG, [Time] LONG, [Idle Time] LONG)", , 128)

                ''tblOpenFiles Table
                Call AcnDB.execute("Create Table [tblOpenFiles]          ([Host Name] TEXT(255), [Open File] TEXT(255), [Accessed By] TEXT(255), [Locks] Long, [Read] TEXT(3), [Write] TEXT(3), [Create] TEXT(3))", , 128)

                ''tblShares Table
                Call AcnDB.execute("Create Table [tblShares]             ([Host Name] Text(255), [Shares Name] Text(255), [Shares Path] Text(255))", , 128)

                ''tblFolders Table
                Call AcnDB.execute("Create Table [tblFolders]            ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128)

                ''tblFolderSecurity Table
                Call AcnDB.execute("Create Table [tblFolderSecurity]     ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255))", , 128)

                ''tblFile Table
                Call AcnDB.execute("Create Table [tblFiles]        ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255), [SNo] Number)", , 128)

                ''tblFileSecurity Table
                Call AcnDB.execute("Create Table [tblFileSecurity] ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255), [User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255))", , 128)

                ''tblprofileComputerList
                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

            ' tblDCAllAccounts differs from tblAllAccounts only in storing Account Name as memo
            ' instead of Text(255). The tblShares here has DomainName and [Share Name]/[Share
            ' Path], unlike the Resources version with [Shares Name]/[Shares Path].
            ' MakeDefaultTables runs last in this case.
            Case "Enumerator"

                ''tblAllAccounts Table
                Call AcnDB.execute("Create Table [tblAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] Text(255), [Account Type] Text(25),[Account SID] Text(255))", , 128)

                ''tblDCAllAccounts Table
                Call AcnDB.execute("Create Table [tblDCAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] memo, [Account Type] Text(25),[Account SID] Text(255))", , 128)

                ''tblShares Table for Excluding Hosts
                Call AcnDB.execute("Create Table [tblShares]      (DomainName Text(255), [Server Name] Text(255), [Share Name] Text(255), [Share Path] Text(255))", , 128)

                ''tblDomains Table
                Call MakeDefaultTables(AcnDB)

            ' The largest set: every table below goes into the single file DbName returns for this
            ' resource. Several names also appear in other databases with different columns, so
            ' queries written for one file do not carry over unchanged.
            Case "Reports"
                ''Table to store all the facts about domains
                Call AcnDB.execute("Create table tblDomainMaster (DomainName text(255),[ServerName]   text(255),[ServerType] text(255),[OSType] text(255), [ErrorNumber] long)", , 128)

                ''Table to store the operating system information
                Call AcnDB.execute("Create table tblOSDetails (DomainName text(255),[ServerName] text(255), [SPack] text(255),[BNumber] text(255) )", , 128)

                ' Rows are keyed by TaskName and ReportID, like the criteria tables in the
                ' schedule files, with three generic detail text columns.
                Call AcnDB.execute("Create table tblReportConfig ([TaskName] Text(255), [ReportID] text(50), [Name] text(255), [Detail] text(255), [Detail1] text(255), [AccountName] Text(255), [All Domains] Text(255))", , 128)

                ''Table to store the user information
                Call AcnDB.execute("Create table tblUser(DomainName text(255),[ServerName] text(255),GroupName memo,UserName text(255),Type text(50),Status text(100),AccountStatus text(100),Exist text(100),Profile text(100),PwdStatus text(100),Privilege Text(255), ReportID Text(50))", , 128)

                ''Table to store the audit status
                Call AcnDB.execute("Create table tblAudit (DomainName text(255),[ServerName]   text(255),AuditStatus text(255))", , 128)

                ''Table to store the service status
                Call AcnDB.execute("Create table tblService(DomainName text(255),[ServerName]   text(255),TCPService  text(255),TelnetService  text(255),FTPService  text(255))", , 128)

                ' One row per server, with SQLServer, IIS and EXCH held as text columns of up to
                ' 255 characters each.
                Call AcnDB.execute("Create table tblAppServers(DomainName text(255),[ServerName] text(255),SQLServer text(255),IIS text(255),EXCH Text(255))", , 128)

                ' Here the column is [DomainNames] without a space, while the Domains database's
                ' tblTrust uses [Domain Names]. SQL written for one of these tables fails against
                ' the other.
                Call AcnDB.execute("Create Table [tblTrust]         (DomainName TEXT(255), [DomainNames] TEXT(255), [Trusted] Text(3), [Trusting] Text(3))", , 128)


                ' ReportStatus holds at most two characters. The folder path is memo, so long
                ' paths fit.
                Call AcnDB.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2), [Folder Path] Memo,[CurrentWindowHandle] text(255),[ReportDate] Text(100))", , 128)

                ''tblDomains table 
                Call AcnDB.execute("Create Table [tblDomains]       (DomainName Text(255))", , 128)

                ''tblServers Table
                Call AcnDB.execute("Create Table [tblServers]       (DomainName Text(255), [Host Name] Text(255))", , 128)

                ''tblShare Table
                Call AcnDB.execute("Create Table [tblShare]               (DomainName text(255),[Server Name] text(255), [ShareName] TEXT(255), [ShareType] Text(30), Comment Memo, Path MEMO, [MaximumUses] TEXT(15))", , 128)

                ''tblShareSecurity Table
                Call AcnDB.execute("Create Table [tblShareSecurity]       (DomainName text(255),[Server Name] text(255), [SecShareName] TEXT(255), [UserName] TEXT(255), [Security] TEXT(255))", , 128)

                ''tblLoggedOnUsers Table
                Call AcnDB.execute("Create Table [tblLoggedOnUsers]    (DomainName text(255), [Server Name] text(255), UserName text(255))", , 128)

                ''tblPrinter Table
                Call AcnDB.execute("Create Table [tblPrinter]          (DomainName Text(255),  [Server Name] TEXT(255),  PrinterName TEXT(255), ShareName TEXT(255), PortName TEXT(255),  DriverName TEXT(255), Comment TEXT(255))", , 128)

                ''tblDrive Table
                Call AcnDB.execute("Create Table [tblDrive](DomainName Text(255), [Server Name] TEXT(255), [Drive] TEXT(255), [Capacity] SINGLE, [UsedSpace] Text(50), [FreeSpace] Text(50))", , 128)

                ''tblScheduledTasks Table
                Call AcnDB.execute("Create Table [tblScheduledTasks](DomainName TEXT(255),[Server Name] TEXT(255),[TaskName] Text(255),[Application] Text(255),[Startin] Text(255),[Comments] Memo,[RunAs] Text(255),[Enabled] Text(3),[ScheduleDescription] Memo,[NextRunTime] Date,[LastRunTime] Date,[Status] Text(255),[LastResult] Text(100),[Creator] Text(255),[Delete If Not Scheduled Again] Text(5),[Start If Idle] Text(5),[Stop If Ceases To Idle]Text(5),[Dont Start If On Batteries]Text(5),[Stop If Going On Batteries]Text(5),[Wake Computer To Run Task]Text(5) )", , 128)

                ''tblInstalledApps Table
                Call AcnDB.execute("Create Table [tblInstalledApps]  (DomainName TEXT(255),[Server Name] TEXT(255), [ApplicationName] TEXT(255), [Version] TEXT(255), [Path] TEXT(255), [InstalledDate] Date,[Publisher] TEXT(100),[Read Me] TEXT(100),[Size] Long)", , 128)

                ''tblPrivileges Table
                Call AcnDB.execute("Create Table [tblPrivileges] (DomainName Text(255),[ServerName] Text(255), [Privilege] Text(255), [AccountName] Text(255))", , 128)

                ' This table and [tblFolders-UserGroups] reuse the five-column layout of
                ' tblFolders in the Resources database. Because the names contain hyphens, Jet
                ' needs them in brackets in every query.
                Call AcnDB.execute("Create Table [tblUserGroups-Folders]            ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128)

                ' The security variants add Access Type, SID, Account Type and a memo Member of
                ' column to the tblFolderSecurity layout.
                Call AcnDB.execute("Create Table [tblUserGroups-FolderSecurity]     ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Access Type] Text(255),[SID] Text(255),[Account Type] Text(255),[Member of] memo)", , 128)

                ' Same five columns as [tblUserGroups-Folders].
                Call AcnDB.execute("Create Table [tblFolders-UserGroups]([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128)

                ' Same columns as [tblUserGroups-FolderSecurity].
                Call AcnDB.execute("Create Table [tblFolders-UserGroups-FolderSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Access Type] Text(255),[SID] Text(255),[Account Type] Text(255),[Member of] memo)", , 128)

                ' table 'tblSharedFoldersList' added on 15/09/12 as per scanario 9337
                Call AcnDB.execute("Create Table [tblSharedFoldersList] ([TaskName] Text(255), [Server Name] TEXT(255),  [Folder Path] TEXT(255), [Folder Level] Integer, [Include subFolders] YesNo, ReportID Text(50),DomainName text(255))", , 128)

                ' table 'tblAccountsList' added on 15/09/12 as per scanario 9337
                Call AcnDB.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), [Server Name] TEXT(255),  [Account Name] TEXT(255), ReportID Text(50))", , 128)

                ' Each permission report below is a pair: a folder or file listing with the
                ' tblFolders or tblFiles columns, and a matching Security table. The listing name
                ' says Users while its Security table says User, so both names must be written
                ' exactly as created.
                Call AcnDB.execute("Create Table [tblFolders-Users-FolderPermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128)

                ' [Type(Inherited & Explicit)] has no space before the parenthesis, unlike the
                ' effective-permission tables below. Column references have to match each table.
                Call AcnDB.execute("Create Table [tblFolders-User-FolderPermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Type(Inherited & Explicit)] memo)", , 128)

                Call AcnDB.execute("Create Table [tblFolders-Specific-EffectivePermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128)

                ' The effective-permission security tables replace [User Name] and [Security] with
                ' [User/Group Name] and a memo [Effective Permissions].
                Call AcnDB.execute("Create Table [tblFolders-Specific-EffectivePermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User/Group Name] TEXT(255), [Effective Permissions] memo, [Inherited] Text(6), [Apply To] Text(255),[Type (Inherited & Explicit)] memo)", , 128)

                ' The file listing adds Folder or File Name and Type to the folder layout, without
                ' the SNo column that tblFiles has.
                Call AcnDB.execute("Create Table [tblFiles-Specific-EffectivePermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255),[Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblFiles-Specific-EffectivePermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255),[User/Group Name] TEXT(255), [Effective Permissions] memo,[Inherited] Text(6), [Apply To] Text(255),[Type (Inherited & Explicit)] memo)", , 128)

                Call AcnDB.execute("Create Table [tblFolders-Users-EffectivePermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128)

                ' Same columns as [tblFolders-Specific-EffectivePermissionsSecurity].
                Call AcnDB.execute("Create Table [tblFolders-User-EffectivePermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User/Group Name] TEXT(255), [Effective Permissions] memo, [Inherited] Text(6), [Apply To] Text(255),[Type (Inherited & Explicit)] memo)", , 128)

                Call AcnDB.execute("Create Table [tblFiles-Users-EffectivePermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255),[Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255))", , 128)

                ' Same columns as [tblFiles-Specific-EffectivePermissionsSecurity].
                Call AcnDB.execute("Create Table [tblFiles-User-EffectivePermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255),[User/Group Name] TEXT(255), [Effective Permissions] memo,[Inherited] Text(6), [Apply To] Text(255),[Type (Inherited & Explicit)] memo)", , 128)

                ' tblServers1 and tblDomains1 keep the 25-character DomainName layout of the
                ' DomainList database. They sit beside the 255-wide tblServers and tblDomains
                ' created earlier in this case.
                Call AcnDB.execute("Create Table [tblServers1]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

                ' Same columns as the versions in the settings and TempScheduleInfo files.
                Call AcnDB.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] Text(255), ReportID Text(50), [Hide Identical Permissions] Text(3),[Include Membership] Text(3),[Include SID] Text(3),[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128)

                ' Carries the numeric [SNo] column of the tblFiles layout, which the
                ' effective-permission file listings above do not have.
                Call AcnDB.execute("Create Table [tblUserGroups-Files]        ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255), [SNo] Number)", , 128)

                Call AcnDB.execute("Create Table [tblUserGroups-FileSecurity] ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255), [User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Access Type] Text(255),[SID] Text(255),[Account Type] Text(255),[Member of] memo)", , 128)


                ' Same columns as [tblUserGroups-Files].
                Call AcnDB.execute("Create Table [tblFiles-UserGroups]        ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255), [SNo] Number)", , 128)

                Call AcnDB.execute("Create Table [tblFiles-UserGroups-FileSecurity] ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255), [User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Access Type] Text(255),[SID] Text(255),[Account Type] Text(255),[Member of] memo)", , 128)

                Call AcnDB.execute("Create Table [tblDomains1]       (DomainName Text(25))", , 128)

                ' This version has no TaskName column, unlike the settings and TempScheduleInfo
                ' versions. Rows here are tied only by domain and report name.
                Call AcnDB.execute("Create table [tblReportHostInputSettings] (DomainName Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , 128)

                ' Same definition as in the settings and TempScheduleInfo files.
                Call AcnDB.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128)

                ' Every case that creates tblProfileComputerList uses this same four-column
                ' definition, so profile rows have one shape in every file.
                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                ' Each row links a group and its SID to one member and that member's SID and type.
                ' All columns are at most 255 characters.
                Call AcnDB.execute("Create Table [tblGroupMembers] (DomainName Text(255), [Host Name] nvarchar(255), [Group Name] Text(255), [Group SID] Text(255), [Members] Text(255), [Member SID] Text(255), [Member Type] Text(255), [Sub-group members] Text(255))", , 128)

            ' Two small tables. tblEvalInfo limits DomainName to 32 characters, while
            ' tblEvalComputerInfo allows 255.
            Case "EvalSettings"

                Call AcnDB.execute("Create Table [tblEvalInfo] (DomainName Text(32), [Domain DNS Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblEvalComputerInfo] (DomainName Text(255), [Server Name] Text(255))", , 128)

            ' Uses the same tblPrimaryKeyList and tblArchiveList definitions as the settings file.
            ' Only tblArchiveHistory differs between the two.
            Case "Archive"

                ' primary key functionality
                Call AcnDB.execute("Create table [tblPrimaryKeyList] ([Report Name] Text(255),[Report Category] Text(255),[Key1] Text(255),[Key2] Text(255),[Key3] Text(255),[Key4] Text(255),[Key5] Text(255),[Key6] Text(255),[Key7] Text(255),[Key8] Text(255),[Key9] Text(255),[Key10] Text(255))", , 128)

                ' Archive functionality
                Call AcnDB.execute("Create table [tblArchiveList] ([ArchiveName] Text(255),[ReportName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportCategory] Text(255),[ArchivedDate] Text(255),[ArchivedTime] Text(255))", , 128)

                ' Exported Date is text here, so ordering on it compares strings.
                Call AcnDB.execute("Create table [tblArchiveHistory] ([Archive Name] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportName] Text(255),[ReportCategory] Text(255),[Exported Date] text(255),[Source Name] text(255))", , 128)

                ' Runs after tblPrimaryKeyList exists in this file, which here has ten key columns,
                ' as in the settings database.
                SeedPrimaryKeyList(AcnDB)

            ' NetworkConfigurations and the inventory cases after it, through ComputerStatusInfos,
            ' each create their own tblServers, tblDomainSummaryHostsList, tblProfileComputerList
            ' and tblADServers next to their data tables, and each calls MakeDefaultTables. Each
            ' inventory file therefore carries its own host lists.
            Case "NetworkConfigurations"

                ' The DHCP lease times are Date columns, while addresses, masks, gateways and DNS
                ' servers are text of up to 60 characters.
                Call AcnDB.execute("Create table [tblIPConfiguration] (DomainName Text(255), [Host Name] Text(255), [Network Adapter Name] Text(255), [IP Address] Text(60), [Subnet Mask] Text(60), [DHCP Enabled] Text(6), [Default Gateway] Text(60), [DHCP Server] Text(60), [DNS Domain] Text(255), [DNS Servers] Text(60), [DHCP Lease Obtained] Date, [DHCP Lease Expires] Date)", , 128)

                Call AcnDB.execute("Create table [tblLoginProfiles] (DomainName Text(255), [Host Name] Text(255), [Account Name] Text(255), [Last Logon to Computer] date)", , 128)

                Call AcnDB.execute("Create table [tblNetworkAdapter] (DomainName Text(255), [Host Name] Text(255), [Adapter Name] Text(255), [Adapter Type] Text(255), [Adapter ID] Text(255), [Description] Text(255), [Physical Address] Text(60))", , 128)

                Call AcnDB.execute("Create table [tblNetworkProtocols] (DomainName Text(255), [Host Name] Text(255), [Protocol Name] Text(255), [Description] Text(255), [Installed Date] Date)", , 128)

                ' tblServers here allows 255 characters for domain and host, where the DomainList
                ' version allows 25 and 65.
                Call AcnDB.execute("Create Table [tblServers] (DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                ' Two columns only, like the Domains version, with no TaskName or Report Name as
                ' in the settings-file table of the same name.
                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                ' Every case that creates tblADServers uses this same 25, 65 and 15 character
                ' layout.
                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

                ' Here MakeDefaultTables runs after the creates. Its position varies from case to
                ' case, and since errors resume at the next statement, every Create Table in a
                ' case is attempted either way.
                MakeDefaultTables(AcnDB)

            Case "OSInfos"

                Call AcnDB.execute("Create table [tblOperatingSystemConfiguration] (DomainName Text(255), [Host Name] Text(255), [Operating System] Text(100), [Version] Text(55), [Build Type] Text(100), [Service Pack] Text(55), [Total Virtual Memory (MB)] Text(35), [Installed Date] Date, [Time Zone] Text(255), [Page File Location(s)] Text(255), [Product ID] Text(255))", , 128)

                ' Installed Date is Text(15) here, whereas most other Installed Date columns are
                ' Date.
                Call AcnDB.execute("Create table [tblHotFixes] (DomainName Text(255), [Host Name] Text(255), [Hot Fix] Text(255), [Description] Text(255), [Installed By] Text(100), [Installed Date] Text(15),[Fix Comments] Text(255),[Service Pack] Text(55))", , 128)

                Call AcnDB.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

                MakeDefaultTables(AcnDB)

            ' Only one data table, tblEnvironmentInfo, next to the common host-list tables.
            Case "EnvironmentInfos"

                Call AcnDB.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                ' Paths and directory values are memo, so long PATH-style strings fit. Names such
                ' as System Root and System Drive stay short text.
                Call AcnDB.Execute("Create Table [tblEnvironmentInfo](DomainName Text(255), [Host Name] Text(255),[OS] Text(50),[Path Extension] memo,[Temp(System)] memo,[Tmp(System)] memo,[Default User Domain] Text(100),[User DNS Domain]Text(100),[Common Program Files] memo,[Program Files] memo,[System Root]Text(55),[System Drive]text(50),[All Users APP Data]memo,[Computer Name] Text(200),[Path] memo,[All User Profile] memo,[Command Prompt Location] memo)", , 128)

                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

                MakeDefaultTables(AcnDB)

            Case "PrinterInfos"
                ' One row per printer, with all text columns up to 255 characters.
                Call AcnDB.execute("Create table [tblPrinters] (DomainName Text(255), [Host Name] Text(255), [Printer Name] Text(255), [Description] Text(255), [Location] Text(255), [Share Name] Text(255), [Port Name] Text(255), [Driver Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

                MakeDefaultTables(AcnDB)

            Case "HardwareInfos"

                ' Same definition as tblHardwareSummary in the Inventory Summary case. Only the
                ' two Number columns are numeric, and sizes and memory are text.
                Call AcnDB.execute("Create table [tblHardwareSummary] (DomainName Text(255), [Host Name] Text(255), [Number of Processor(s)] Number, [System Model] Text(255), [System Manufacturer] Text(255), [System type] Text(55), [Total Physical Memory (MB)] Text(55), [Processor(s)] Text(255), [BIOS Version] Text(55), [Network Adapter(s)] Text(255), [IP Address] Text(60), [Disk(s)] Text(255), [Number of Partitions in Disk] Number, [Disk Capacity (GB)] Text(25) , [Boot Device] Text(255), [Windows Directory] Text(255), [System Directory] Text(255), [System Locale] Text(255))", , 128)

                ' Release Date is a Date column. Name and version are text.
                Call AcnDB.execute("Create table [tblBIOSInfo] (DomainName Text(255), [Host Name] Text(255), [BIOS Name] Text(255), [Version] Text(55), [Release Date] Date)", , 128)

                Call AcnDB.execute("Create table [tblProcessors] (DomainName Text(255), [Host Name] Text(255), [Processor] Text(255), [Type] Text(50), [Description] Text(255), [Version] Text(255), [Number Of Processors] Number)", , 128)

                ' Capacity and speed are text, not numbers, so arithmetic on them needs a
                ' conversion first.
                Call AcnDB.execute("Create table [tblPhysicalMemory] (DomainName Text(255), [Host Name] Text(255), [Memory Identifier] Text(255), [Type] Text(55), [Capacity (MB)] Text(55), [Speed] Text(55), [Memory Bank] Text(55))", , 128)

                ' Disk sizes in GB are text of up to 25 characters.
                Call AcnDB.execute("Create table [tblDiskDrives] (DomainName Text(255), [Host Name] Text(255), [Drive] Text(55), [File System] Text(100), [Capacity (GB)] Text(25), [Space Used (GB)] Text(25), [Space Free (GB)] Text(25))", , 128)

                Call AcnDB.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                ' In this case MakeDefaultTables runs before tblADServers is created. A failure in
                ' either one still lets the other run.
                MakeDefaultTables(AcnDB)

                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

            Case "IEConfigurations"

                ' One row per host, with all values stored as text.
                Call AcnDB.execute("Create table [tblIESummary] (DomainName Text(255), [Host Name] Text(255), [Build Number] Text(25), [Content Advisor] Text(15), [Location] Text(255), [Product ID] Text(100), [Version] Text(55), [Language] Text(255), [Cipher Strength] Text(25))", , 128)

                Call AcnDB.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                MakeDefaultTables(AcnDB)

                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

            Case "DisplayConfigurations"

                ' Screen resolution, refresh rate and DPI are kept as text.
                Call AcnDB.execute("Create table [tblMonitorInfo] (DomainName Text(255), [Host Name] Text(255), [Monitor Name] Text(255), [DPI Setting] Text(15), [Screen Resolution] Text(55), [Manufacturer] Text(255), [Screen Refresh Rate] Text(55) )", 128)

                ' Driver Date is the only Date column. Memory size is text of up to 10 characters.
                Call AcnDB.execute("Create table [tblVideoAdapterInfo] (DomainName Text(255), [Host Name] Text(255), [Adapter Name] Text(255), [Video Mode] Text(255), [Color Quality] Text(15), [DAC Type] Text(255), [Driver Date] Date, [Driver Version] Text(55), [Memory Size (MB)] Text(10) )", , 128)

                Call AcnDB.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                MakeDefaultTables(AcnDB)

                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

            Case "ComputerStatusInfos"

                ' Boot, logon and local times are Date columns. Uptime, elapsed time and both
                ' percentages are text.
                Call AcnDB.execute("Create table [tblCurrentStatus] (DomainName Text(255), [Host Name] Text(255), [Last Boot Up Time] Date, [System Uptime] Text(55), [Currently Logged on User] Text(255), [User Logged on Since] Date, [Time Elapsed Since Logon] Text(55), [Current Local Time] Date,[Status Recorded as on] Date,  [Percentage of Memory Used] Text(15), [CPU Busy (in percentage)] Text(15),[Logon Server] text(200))", 128)

                Call AcnDB.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                MakeDefaultTables(AcnDB)

                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

            ' Services tables are keyed by [Host Name] with no DomainName. Unlike the inventory
            ' cases above, this case creates no tblServers.
            Case "Services"

                MakeDefaultTables(AcnDB)

                ' Path is memo, so long service command lines fit. All other columns are text of
                ' up to 255 characters.
                Call AcnDB.execute("Create Table tblServices ([Host Name] TEXT(255), [Display Name] TEXT(255), [Service Name] TEXT(255), [StartUp] TEXT(255), [Service Type] TEXT(255), [Error Control] TEXT(255), [Path] MEMO, [Current State] TEXT(255), [Account] TEXT(255), [Group] TEXT(255))", , 128)

                ' Dependencies are joined back to tblServices by [Host Name] and [Display Name].
                Call AcnDB.execute("Create Table tblDependencies ([Host Name] TEXT(255), [Display Name] TEXT(255), Dependencies Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

            ' Both names share one layout, keyed by [Host Name] or [Server Name], with no
            ' DomainName.
            Case "Users", "Users and Groups"
                MakeDefaultTables(AcnDB)
                ' Dates, counts and flags such as Last Logon, Password Age and Account Locked are
                ' all text. Reading them as dates or numbers needs a conversion.
                Call AcnDB.execute("Create Table [tblUserMain]      ([Host Name] text(255), [User Name] Text(255), [Full Name] text(255), [Description] Memo, [User Type] Text(255), [Home Path] Text(255), [Logon Script] Text(255), [User Profile Path] Text(255), [Account Expiry] Text(30), [Password Editable] Text(3), [Password Age] Text(100), [Account Locked] Text(3), [Account Disabled] Text(5), [Logon Machines] Text(255), [Last Logon] Text(40), [Last Logoff] Text(40), [Logon Server] Text(255), [Logon Hours] memo, Groups Text(255),[Bad Password Count]Text(25),[Number of Logons]Text(50),[Max Space] Text(25),[SID] Text(255),[E-mail] Text(255),[Distinguished Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblGroups]        ([Host Name] Text(255), [Member of] Text(255), [Membership Group Description] Memo, [Account Name] Text(255), [Display Name] Text(255), [Group Type] Text(10))", , 128)

                ' Same as tblGroups without the Account Name column.
                Call AcnDB.execute("Create Table [tblUserGroups]        ([Host Name] Text(255), [Member of] Text(255), [Membership Group Description] Memo, [Display Name] Text(255), [Group Type] Text(10))", , 128)

                ' Here the account column is [User Name]. The Policies version uses [Account Name]
                ' and the Reports version [AccountName], so each file needs its own column name.
                Call AcnDB.execute("Create Table [tblPrivileges]    ([Host Name] Text(255), [Privilege] Text(255), [User Name] Text(255))", , 128)

                Call AcnDB.execute("Create Table [tblUsers]      ([Server Name] Text(255), [User Name] Text(255))", , 128)

                ' Each row holds one group per server with a memo description.
                Call AcnDB.execute("Create Table [tblAllGroups]      ([Server Name] Text(255), [Group Name] Text(255), [Description] Memo)", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

            ' Policy values are stored as text, not numbers, in the password and lockout tables.
            Case "Policies"
                MakeDefaultTables(AcnDB)

                'Scenario-8992
                Call AcnDB.Execute("Create Table [tblPasswordPolicy] ([Host Name] TEXT(255), [Enforce password history (passwords remembered)] Text(25), [Maximum password age (days)] Text(25), [Minimum password age (days)] Text(25), [Minimum password length (characters)] Text(25), [Password must meet complexity requirements] Text(25), [Store password using reversible encryption for all domain users] Text(25))", , 128)

                ' Lockout duration allows 35 characters, and the other two settings 25.
                Call AcnDB.execute("Create Table [tblLockoutPolicy] ([Host Name] TEXT(255), [Account lockout duration (minutes)] Text(35), [Account lockout threshold (invalid logon attempts)] Text(25), [Reset Account Lockout Counter After (minutes)] Text(25))", , 128)

                ' Success and failure logging are three-character text flags.
                Call AcnDB.execute("Create Table [tblAuditPolicy]  ([Host Name] Text(255), [Policy Name] Text(255), [Log Success] Text(3), [Log Failure] Text(3))", , 128)

                ' Same shape as the Users version, except that the third column is [Account Name].
                Call AcnDB.execute("Create Table [tblPrivileges]   ([Host Name] Text(255), [Privilege] Text(255), [Account Name] Text(255))", , 128)

                ' Policy Assigned holds at most four characters, and Last Modified is text.
                Call AcnDB.execute("Create Table [tblIpPolicy]     ([Host Name] Text(255), [Policy Name] Text(255), [Description] Memo, [Policy Assigned] Text(4), [Last Modified] Text(40))", , 128)

                ' Each row holds one named policy with its value as memo, so long values fit.
                Call AcnDB.Execute("create table [tblSecPolicy]          ([Host Name] TEXT(255), [Policy Name] Text(255), [Value] Memo)", 128)

                ' added this table for Scenario-8992
                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

            ' The four event-log tables share one column list. MakeDefaultTables is called first.
            Case "Events"
                MakeDefaultTables(AcnDB)

                ' Changing this string changes all four event tables at once. Event Date is a Date
                ' column, while Event Time and Event ID are short text.
                Dim cLSt_TblSchema As String = "([Host Name] TEXT(255), [Source] TEXT(255), [Computer Name] TEXT(255), [User Name] TEXT(255), [Event Date] DATE, [Event Time] TEXT(15), [Event ID] Text(15), [Event Type] TEXT(15), Category TEXT(255), Description MEMO)"

                ' The table name is padded with spaces before the shared column list, and Jet
                ' ignores that whitespace.
                Call AcnDB.execute("Create Table [tblApplication] " & cLSt_TblSchema, , 128)

                Call AcnDB.execute("Create Table [tblSecurity]    " & cLSt_TblSchema, , 128)

                Call AcnDB.execute("Create Table [tblSystem]      " & cLSt_TblSchema, , 128)

                ' Uses the same columns as the three live-log tables.
                Call AcnDB.execute("Create Table [tblSaved_Logs]  " & cLSt_TblSchema, , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

            ' Reuses definitions from the other inventory cases: tblServers as in
            ' NetworkConfigurations, and tblHardwareSummary as in HardwareInfos.
            Case "Inventory Summary"

                MakeDefaultTables(AcnDB)

                Call AcnDB.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)

                Call AcnDB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128)

                ' Each row holds one text summary per software area for one host.
                Call AcnDB.execute("Create Table [tblInventorySoftwareReports] (DomainName Text(255), [Host Name] Text(255), [Operating System information] Text(255), [Internet Explorer information] Text(255), [MS Office information] Text(255))", , 128)

                Call AcnDB.execute("Create table [tblHardwareSummary] (DomainName Text(255), [Host Name] Text(255), [Number of Processor(s)] Number, [System Model] Text(255), [System Manufacturer] Text(255), [System type] Text(55), [Total Physical Memory (MB)] Text(55), [Processor(s)] Text(255), [BIOS Version] Text(55), [Network Adapter(s)] Text(255), [IP Address] Text(60), [Disk(s)] Text(255), [Number of Partitions in Disk] Number, [Disk Capacity (GB)] Text(25) , [Boot Device] Text(255), [Windows Directory] Text(255), [System Directory] Text(255), [System Locale] Text(255))", , 128)

                ' Two-column host list, as in the other inventory files.
                Call AcnDB.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , 128)

        End Select

        ''Close the connection
        AcnDB.Close()

        ''If there is no problem in setting the value, then go to end of the function
        CheckDb = Not blnFailed

        ' Keeps success from flowing into ErrHandler below, which would set the result to False.
        Exit Function

    ' Every runtime error lands here, whether from Open, from a late-bound call, or from a Create
    ' Table on a table that already exists. Execution resumes at the statement after the one that
    ' failed, and the function returns False, so True means that every step succeeded.
    ErrHandler:
        ''Resume the next after assigning
        blnFailed = True
        ' This assignment matters on the early-return path, where blnFailed is never read. On the
        ' creation path, the final CheckDb = Not blnFailed works out the result again.
        CheckDb = False
        ' If CreateObject or Open is what failed, every later call on AcnDB also raises and comes
        ' back here one statement at a time. The function still finishes and returns False.
        Resume Next

    End Function

End Class
