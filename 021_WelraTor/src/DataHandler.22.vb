Option Strict Off
Option Explicit On

Partial Public Class DataHandler
    ''' <summary>
    ''' Makes sure the database file for one resource exists and has its tables. Returns True when
    ''' the file was kept or the creation pass ran without an error. Returns False when CreateMDB
    ''' reports failure or any step raised an error. Count is passed through to DbNameWithCount, so
    ''' it decides which file path is used.
    ''' </summary>
    Public Function CheckDbWithCount(ByVal AStr_Resource As String, ByVal Count As Integer) As Boolean
        ' Every runtime error goes to ErrorHandler, which resumes at the next statement. A failing
        ' Open, Execute or helper call therefore never stops the function, but makes it return
        ' False.
        On Error GoTo ErrorHandler
        'checks for the Database
        Dim conn As Object
        Dim ooDb As String
        Dim blnFailed As Boolean

        ' "." stands for the current resource held in GStr_Resource. It is resolved before the
        ' name is used to build the path or choose tables.
        If AStr_Resource = "." Then
            AStr_Resource = GStr_Resource
        End If

        CheckDbWithCount = True


        'converts the resource name to db name
        ooDb = DbNameWithCount(AStr_Resource, Count)


        ' Only these resources check for an existing file. Every other resource name always goes
        ' through CreateMDB and the creation section below, whether or not a file is already
        ' there.
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", "Power Search", "Domains"
                ' Dir returns an empty string when no file matches, so a non-zero length means the
                ' file is present.
                If Len(Trim(Dir(ooDb))) <> 0 Then

                    conn = CreateObject("ADODB.Connection") 'create new object for Connection

                    ' The Jet 4.0 OLE DB provider exists only for 32-bit processes, so the host
                    ' has to run as x86 for this Open to succeed.
                    conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ooDb)

                    ' The schema upgrade for an existing file runs before the early-return check,
                    ' so every resource in the list above gets it. EnsureSchema receives the path
                    ' and the resource name, not the open connection.
                    Call EnsureSchema(ooDb, AStr_Resource)


                    ' "DomainList", "ServerList", "Power Search" and "Domains" have no early
                    ' return. After EnsureSchema they continue into the creation section even
                    ' though the file exists. Create Table statements for tables that already
                    ' exist fail there and are skipped by the error handler.
                    Select Case AStr_Resource
                        Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"


                            ' The file is checked again after EnsureSchema. If it is gone at this
                            ' point, execution falls through to create a new file with the full
                            ' table set.
                            If Len(Trim(Dir(ooDb))) <> 0 Then

                                ' This must run before Close because it works through this
                                ' connection. New files get the same step at the matching call in
                                ' the creation branch.
                                Call EnsureDefaultSettings(conn)
                                conn.Close()
                                conn = Nothing

                                'database is there so no need to create OLd TABLES
                                CheckDbWithCount = Not blnFailed
                                Exit Function
                            End If
                    End Select
                    conn.Close()
                    conn = Nothing
                End If
        End Select


        ' From here until the end, False is returned for a failed CreateMDB or any step that
        ' raised an error.
        CheckDbWithCount = False


        ' If the file cannot be made, the function stops before opening a connection or creating
        ' any table.
        If Not Utilities.DatabaseHelpers.CreateMDB(ooDb) Then
            Exit Function
        End If

        ' Late-bound ADO through CreateObject; Option Strict Off lets the calls on the Object
        ' resolve at run time.
        conn = CreateObject("ADODB.Connection") 'create new object for Connection


        ' The Select below has no Case Else. A resource name not listed there still gets a
        ' database file with no tables, and the function returns True.
        conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ooDb)


        'This Section contains table formats for the all forms.

        Select Case AStr_Resource
            ' The schedule tables for this resource are always created fresh. tblScheduledReports
            ' matches tblScheduleMast except that it has [Report Name] in place of [Src Name] and
            ' adds the validation columns (CanValidate, SkipCollection, Vald...).
            Case "TempScheduleInfo"
                ' 128 is adExecuteNoRecords, which tells ADO that the statement returns no rows.
                ' The empty second argument skips the records-affected count.
                conn.execute("Create Table [tblScheduledReports]  ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo,[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128S)
                conn.execute("Create Table [tblSchedules]     ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number)", , 128S)
                conn.execute("Create table tblCriteria1 (TaskName Text(255), ReportID Text(50), [Criteria1] Text (255))", , 128S)
                conn.execute("Create table tblCriteria2 (TaskName Text(255), ReportID Text(50), [Criteria2] Text (255))", , 128S)
                conn.execute("Create table tbltCustomList (TaskName Text(255), ReportID Text(50), [NodeText] Text (255), [NodeTag] Text(50))", , 128S)
                conn.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Host Name] Text(255))", , 128S)
                conn.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Scan Option] Integer)", , 128S)
                conn.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128S)
                conn.execute("Create Table [tblSharedFoldersList] ([TaskName] Text(255), ReportID Text(50), [Server Name] TEXT(255),  [Folder Path] TEXT(255), [Folder Level] Integer, [Include subFolders] YesNo,DomainName text(255))", , 128S)
                conn.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), ReportID Text(50), [Server Name] TEXT(255),  [Account Name] TEXT(255))", , 128S)
                ' This layout of tblFolderPermReportLevelOptions matches the one used for "Filter"
                ' and "Reports". The "Power Search" file uses a different column set under the
                ' same table name.
                conn.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] Text(255), ReportID Text(50), [Hide Identical Permissions] Text(3),[Include Membership] Text(3),[Include SID] Text(3),[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128S)
                conn.execute("Create table [tblReportHostInputSettings] (DomainName Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , 128S)
            ' Same resource list as the early-return check. This branch runs for a new file, or
            ' when the file vanished during EnsureSchema.
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"

                'Filter tables
                conn.execute("Create Table [tblFilter]        ([RLevel] Text(255), DomainName Text(255), [Host Name] Text(255), [STab] Text(255), [Sno] Integer, [Conditions] Memo)", , 128S)

                'CustomView tables
                conn.execute("Create Table [tblCustomView]    ([RLevel] Text(255), DomainName Text(255), [Host Name] Text(255), [STab] Text(255), [SFields] Memo )", , 128S)

                'Favorites tables
                conn.execute("Create Table [tblFavorites]     (DomainName Text(25), [Host Name] Text(25))", , 128S)


                'Schedule tables
                conn.execute("Create Table [tblSchedules]     ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number )", , 128S)
                conn.execute("Create Table [tblScheduleMast]  ([TaskName] Text(255), [Src Name] Text(255), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo)", , 128S)
                conn.execute("Create Table [tblScheduleMain]  ([TaskName] Text(255), [TaskType] Text(50))", , 128S)

                'Registry table
                conn.execute("Create Table [tblRegKeyHistory] ([SNo] Number, [Key Root] Number, [Key Name] Memo)", , 128S)

                'Tips table
                conn.execute("Create Table [tblTipSetting]       ([ShowTips] Text(1))", , 128S)

                'Custom Table
                conn.execute("Create Table [tblCustomPropertySettings]       ([Property Name] Text(50), [Property Value] Text(50))", , 128S)

                'UsefulKeys Table
                conn.execute("create table [tblUsefulKeys] ([Key Name] Text(255))", , 128S)

                'Used for Criteria1
                conn.execute("Create table tblCriteria1 (TaskName Text(255), ReportID Text(50), [Criteria1] Text (255))", , 128S)

                'Used for Criteria2
                conn.execute("Create table tblCriteria2 (TaskName Text(255), ReportID Text(50), [Criteria2] Text (255))", , 128S)

                'Used for Customlist
                conn.execute("Create table tbltCustomList (TaskName Text(255), ReportID Text(50), [NodeText] Text (255), [NodeTag] Text(50))", , 128S)

                'tblDomSummaryHostsList used for Domain Summary(Data collection from Domains)
                conn.execute("Create table tblDomSummaryHostsList (TaskName Text(255),DomainName Text(25), [Host Name] Text(25))", , 128S)
                'tblDomScanOption(added new) used for Domain Summary(Data collection from Domains)
                conn.execute("Create table tblDomScanOption (TaskName Text(255),DomainName Text(25), [Option Number] Integer)", , 128S)


                'tblDomainSummaryHostsList For tabledefinitions
                conn.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80),DomainName Text(255), [Host Name] Text(255))", , 128S)
                ' Two host-list and scan-option pairs are kept side by side.
                ' tblDomSummaryHostsList and tblDomScanOption have 25-character domain and host
                ' fields. tblDomainSummaryHostsList and tblDomainScanOption have 255-character
                ' fields plus [Report Name].
                conn.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Scan Option] Integer)", , 128S)

                'table used for storing computers list to enumerate S/w and H/W details
                conn.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128S)

                'table used for storing the list of specific folders for which we need to get shared folder info.
                conn.execute("Create Table [tblSharedFoldersList] ([TaskName] Text(255), ReportID Text(50), [Server Name] TEXT(255),  [Folder Path] TEXT(255), [Folder Level] Integer, [Include subFolders] YesNo,DomainName text(255))", , 128S)

                'Accounts List
                conn.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), ReportID Text(50), [Server Name] TEXT(255),  [Account Name] TEXT(255))", , 128S)

                'table used for storing Reportlevel options selected while saving the schedule
                conn.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] Text(255), ReportID Text(50), [Hide Identical Permissions] Text(3),[Include Membership] Text(3),[Include SID] Text(3),[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128S)

                'table used for storing Reportlevel host input option selected while saving the schedule
                conn.execute("Create table [tblReportHostInputSettings] (DomainName Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , 128S)

                ' Runs after tblTipSetting and tblCustomPropertySettings exist, and before the
                ' archive tables are made.
                Call EnsureDefaultSettings(conn)

                'Archive tables
                conn.execute("Create table [tblPrimaryKeyList] ([Report Name] Text(255),[Report Category] Text(255),[Key1] Text(255),[Key2] Text(255),[Key3] Text(255),[Key4] Text(255),[Key5] Text(255),[Key6] Text(255),[Key7] Text(255),[Key8] Text(255),[Key9] Text(255),[Key10] Text(255))", , 128S)
                ' Seeding happens right after tblPrimaryKeyList is created. This copy, like the
                ' "Archive" copy, has Key1 to Key10, the ten key slots of every row that
                ' SeedPrimaryKeyList writes into both.
                Call SeedPrimaryKeyList(conn)
                conn.execute("Create table [tblArchiveList] ([ArchiveName] Text(255),[ReportName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportCategory] Text(255),[ArchivedDate] Text(255),[ArchivedTime] Text(255))", , 128S)
                ' Unlike the "Archive" layout, this tblArchiveHistory uses [ArchiveName] and has
                ' no [Exported Date] or [Source Name] columns.
                conn.execute("Create table [tblArchiveHistory] ([ArchiveName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportName] Text(255),[ReportCategory] Text(255))", , 128S)

                'Config settings table
                conn.execute("Create table [tblConfigSettings] ([Server Name] Text(255),[Email Address] Text(255))", , 128S)


            ' Both list resources get the same four tables.
            Case "DomainList", "ServerList"
                ' The domain name is limited to 25 characters here, while the "Reports" copy of
                ' tblDomains allows 255.
                conn.execute("Create Table [tblDomains]       (DomainName Text(25))", , 128S)
                conn.execute("Create Table [tblServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
                conn.execute("Create Table [tblADDomains]       (DomainName Text(25),[Forest Name] Text(100))", , 128S)
                conn.execute("Create Table [tblADServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
            Case "Domains"
                ' The default tables are made before this resource's own tables. "Enumerator"
                ' calls the same helper after its tables instead.
                Call MakeDefaultTables(conn)
                'tblDomainSummary table used for Domain Summary(Data collection from Domains)
                conn.execute("Create Table [tblDomainSummary] (DomainName Text(255), [Host Name] Text(255), [Attribute] Text(255))", , 128S)
                'tblDomainSummaryHostsList used for Domain Summary(Data collection from Domains)
                conn.execute("Create table tblDomainSummaryHostsList (DomainName Text(255), [Host Name] Text(255))", , 128S)
                'table used for storing default domain or Local server path
                conn.execute("Create Table [tblServers]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

                ' This tblDisk carries DomainName and [IP Address]; the "Resources" layout has
                ' neither.
                conn.execute("Create Table [tblDisk]               (DomainName Text(255),[Host Name] TEXT(255), [Share Name] TEXT(255), [Share Type] Text(30), Comment Memo, Provider TEXT(255), Path MEMO, [Current Uses] TEXT(15), [Maximum Uses] TEXT(15),[IP Address] TEXT(255))", , 128S)
                conn.execute("Create Table [tblDiskSecurity]       (DomainName Text(255),[Server Name] TEXT(255), [SecShareName] TEXT(255), [User Name] TEXT(255), [Security] TEXT(255))", , 128S)
                conn.execute("Create Table [tblOther]              (DomainName Text(255),[Host Name] TEXT(255), [Resource Name] TEXT(255), [Source Type] TEXT(100), [Maximum Uses] TEXT(100), Path MEMO)", , 128S)
                conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128S)
            ' Both names build the same share and resource schema.
            Case "Resources", "Shares and Resources"
                Call MakeDefaultTables(conn)

                conn.execute("Create Table [tblDisk]               ([Host Name] TEXT(255), [Share Name] TEXT(255), [Share Type] Text(30), Comment Memo, Provider TEXT(255), Path MEMO, [Current Uses] TEXT(15), [Maximum Uses] TEXT(15))", , 128S)
                conn.execute("Create Table [tblDiskSecurity]       ([Host Name] TEXT(255), [SecShareName] TEXT(255), [User Name] TEXT(255), [Security] TEXT(255))", , 128S)
                conn.execute("Create Table [tblOther]              ([Host Name] TEXT(255), [Resource Name] TEXT(255), [Source Type] TEXT(100), [Maximum Uses] TEXT(100), Path MEMO)", , 128S)
                conn.execute("Create Table [tblPrinter]            ([Host Name] TEXT(255), [Printer Name] TEXT(255), [Port Name] TEXT(255), [Driver Name] TEXT(255), Comment TEXT(255), [Share Name] TEXT(255), Location MEMO)", , 128S)
                ' Counts and times are stored as Long, while most numeric-looking columns
                ' elsewhere are Text.
                conn.execute("Create Table [tblCurrent]            ([Host Name] TEXT(255), [Client] TEXT(25), [User] TEXT(255), [Opens] LONG, [Time] LONG, [Idle Time] LONG)", , 128S)
                conn.execute("Create Table [tblOpenFiles]          ([Host Name] TEXT(255), [Open File] TEXT(255), [Accessed By] TEXT(255), [Locks] Long, [Read] TEXT(3), [Write] TEXT(3), [Create] TEXT(3))", , 128S)


                ' [Shares Name] and [Shares Path] differ from the [Share Name] and [Share Path]
                ' columns in the "Enumerator" tblShares. Queries must use the spelling of the file
                ' they open.
                conn.execute("Create Table [tblShares]             ([Host Name] Text(255), [Shares Name] Text(255), [Shares Path] Text(255))", , 128S)
                conn.execute("Create Table [tblFolders]            ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128S)
                conn.execute("Create Table [tblFolderSecurity]     ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255))", , 128S)
                conn.execute("Create Table [tblFiles]        ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255), [SNo] Number)", , 128S)
                conn.execute("Create Table [tblFileSecurity] ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255), [User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255))", , 128S)
                ' The same tblProfileComputerList layout is created for "Domains", "Resources" and
                ' "Reports".
                conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128S)

            Case "Enumerator"
                conn.execute("Create Table [tblAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] Text(255), [Account Type] Text(25),[Account SID] Text(255))", , 128S)
                conn.execute("Create Table [tblDCAllAccounts] (DomainName Text(255),[Server Name] Text(255), [Account Name] memo, [Account Type] Text(25),[Account SID] Text(255))", , 128S)
                ' This tblShares is keyed by DomainName and [Server Name], not [Host Name] as in
                ' "Resources".
                conn.execute("Create Table [tblShares]      (DomainName Text(255), [Server Name] Text(255), [Share Name] Text(255), [Share Path] Text(255))", , 128S)
                Call MakeDefaultTables(conn)

            ' Report data tables are created fresh whether or not the file already exists.
            Case "Reports"
                'table used for Domain master report

                conn.execute("Create table tblDomainMaster (DomainName text(255),[Server Name]   text(255),ServerType text(255),OSType text(255), [ErrorNumber] long)", , 128S)
                conn.execute("Create table tblOSDetails ( DomainName text(255),[Server Name] text(255), SPack text(255),BNumber text(255) )", , 128S)
                conn.execute("Create table tblReportConfig (TaskName Text(255), ReportID text(50), Name text(255), Detail text(255), Detail1 text(255), [AccountName] Text(255), [All Domains] Text(255))", , 128S)
                conn.execute("Create table tblUser(DomainName text(255),[Server Name] text(255),GroupName memo,UserName text(255),Type text(50),Status text(100),AccountStatus text(100),Exist text(100),Profile text(100),PwdStatus text(100),Privilege Text(255), ReportID Text(50))", , 128S)
                conn.execute("Create table tblAudit (DomainName text(255),[Server Name]   text(255),AuditStatus text(255))", , 128S)
                ' In this tblStatus, ReportStatus is held in a two-character text field. The
                ' "Power Search" copy adds [TaskName] in front.
                conn.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2), [Folder Path] Memo,[CurrentWindowHandle] text(255),[ReportDate] Text(100))", , 128S)

                ' The 255-character DomainName here is wider than the 25-character field in the
                ' "DomainList" file.
                conn.execute("Create Table [tblDomains]       (DomainName Text(255))", , 128S)
                conn.execute("Create Table [tblServers]       (DomainName Text(255), [Host Name] Text(255))", , 128S)
                conn.execute("Create Table [tblShare]               (DomainName text(255),[Server Name] text(255), [ShareName] TEXT(255), [ShareType] Text(30), Comment Memo, Path MEMO, [MaximumUses] TEXT(15))", , 128S)
                conn.execute("Create Table [tblShareSecurity]       (DomainName text(255),[Server Name] text(255), [SecShareName] TEXT(255), [UserName] TEXT(255), [Security] TEXT(255))", , 128S)
                'table used for Logged on users
                conn.execute("Create Table [tblLoggedOnUsers]    (DomainName text(255), [Server Name] text(255), UserName text(255))", , 128S)
                'table used for Printer report
                conn.execute("Create Table [tblPrinter]          (DomainName Text(255),  [Server Name] TEXT(255),  PrinterName TEXT(255), ShareName TEXT(255), PortName TEXT(255),  DriverName TEXT(255), Comment TEXT(255))", , 128S)
                'table used for drive report
                conn.execute("Create Table [tblDrive](DomainName Text(255), [Server Name] TEXT(255), [Drive] TEXT(255), [Capacity] SINGLE, [UsedSpace] Text(50), [FreeSpace] Text(50))", , 128S)
                'table used for Privilege report
                conn.execute("Create Table [tblPrivileges] (DomainName Text(255),[Server Name] Text(255), [Privilege] Text(255), [AccountName] Text(255))", , 128S)
                'table used for Users by groups - folders report
                conn.execute("Create Table [tblUserGroups-Folders]            ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Users by groups - folder security report
                conn.execute("Create Table [tblUserGroups-FolderSecurity]     ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Access Type] Text(255),[SID] Text(255),[Account Type] Text(255),[Member of] memo)", , 128S)

                'table used for Folders by users - folders report
                conn.execute("Create Table [tblFolders-UserGroups]([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Folders by users - folder security report
                conn.execute("Create Table [tblFolders-UserGroups-FolderSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Access Type] Text(255),[SID] Text(255),[Account Type] Text(255),[Member of] memo)", , 128S)
                'table used for storing the list of specific folders for which we need to get shared folder info.
                conn.execute("Create Table [tblSharedFoldersList] ([TaskName] Text(255), [Server Name] TEXT(255),  [Folder Path] TEXT(255), [Folder Level] Integer, [Include subFolders] YesNo, ReportID Text(50),DomainName text(255))", , 128S)
                'table used for Accounts from computers list details work sheet
                conn.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), [Server Name] TEXT(255),  [Account Name] TEXT(255), ReportID Text(50))", , 128S)
                'table used for Folders by users - Permissions report
                conn.execute("Create Table [tblFolders-Users-FolderPermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Folders by users - Permissions Folder Security report
                conn.execute("Create Table [tblFolders-User-FolderPermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Type(Inherited & Explicit)] memo)", , 128S)
                'table used for Folders by specific account - Effective permissions report
                conn.execute("Create Table [tblFolders-Specific-EffectivePermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Folders by specific account - Effective Permissions Folder Security report
                conn.execute("Create Table [tblFolders-Specific-EffectivePermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User/Group Name] TEXT(255), [Effective Permissions] memo, [Inherited] Text(6), [Apply To] Text(255),[Type (Inherited & Explicit)] memo)", , 128S)
                'table used for Files by specific account - Effective permissions report
                conn.execute("Create Table [tblFiles-Specific-EffectivePermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255),[Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Files by specific account - Effective Permissions File Security report
                conn.execute("Create Table [tblFiles-Specific-EffectivePermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255),[User/Group Name] TEXT(255), [Effective Permissions] memo,[Inherited] Text(6), [Apply To] Text(255),[Type (Inherited & Explicit)] memo)", , 128S)

                'table used for Folders by users - Effective Permissions report
                conn.execute("Create Table [tblFolders-Users-EffectivePermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Sub-Folders] TEXT(255), [Folder Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Folders by users - Effective Permissions Folder Security report
                conn.execute("Create Table [tblFolders-User-EffectivePermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolderName] TEXT(255), [SecFolderPath] Text(255),[User/Group Name] TEXT(255), [Effective Permissions] memo, [Inherited] Text(6), [Apply To] Text(255),[Type (Inherited & Explicit)] memo)", , 128S)
                'table used for Files by users - Effective permissions report
                conn.execute("Create Table [tblFiles-Users-EffectivePermissions] ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255),[Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Files by users - Effective Permissions File Security report
                conn.execute("Create Table [tblFiles-User-EffectivePermissionsSecurity]([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255),[User/Group Name] TEXT(255), [Effective Permissions] memo,[Inherited] Text(6), [Apply To] Text(255),[Type (Inherited & Explicit)] memo)", , 128S)

                'table used for storing the Components list for which we need to get shared folder info.
                conn.execute("Create Table [tblServers1]       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

                'Folder Report and Folder Permission Report LevelOptions
                conn.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] Text(255), ReportID Text(50), [Hide Identical Permissions] Text(3),[Include Membership] Text(3),[Include SID] Text(3),[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128S)
                'table used for Users and Groups (with files level settings)
                conn.execute("Create Table [tblUserGroups-Files]        ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255), [SNo] Number)", , 128S)
                ' The files-level security tables for users and groups share one column set with
                ' the folder-security ones. Only the folder and file name columns differ.
                conn.execute("Create Table [tblUserGroups-FileSecurity] ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255), [User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Access Type] Text(255),[SID] Text(255),[Account Type] Text(255),[Member of] memo)", , 128S)

                'table used for Folders by users - files level settings
                conn.execute("Create Table [tblFiles-UserGroups]        ([Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Type] TEXT(35), [Folder or File Path] Text(255), [Owner] Text(255), [SNo] Number)", , 128S)
                'table used for Folders by users - files level security
                conn.execute("Create Table [tblFiles-UserGroups-FileSecurity] ([Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255), [User Name] TEXT(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255),[Access Type] Text(255),[SID] Text(255),[Account Type] Text(255),[Member of] memo)", , 128S)

                'table used for other report (details for domains)
                conn.execute("Create Table [tblDomains1]       (DomainName Text(25))", , 128S)
                'table used for storing Reportlevel host input option selected while saving the schedule
                conn.execute("Create table [tblReportHostInputSettings] (DomainName Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , 128S)
                ' The same layout is created for "Filter", "TempScheduleInfo" and "Power Search".
                conn.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128S)
                conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , 128S)

            ' Both tables hold only domain and computer names.
            Case "EvalSettings" 'case for creating table to save properties for Eval version
                conn.execute("Create Table [tblEvalInfo] (DomainName Text(32), [Domain DNS Name] Text(255))", , 128S)
                conn.execute("Create Table [tblEvalComputerInfo] (DomainName Text(255), [Server Name] Text(255))", , 128S)
            ' This copy of tblPrimaryKeyList has ten key columns, and its tblArchiveHistory uses
            ' [Archive Name] with a space.
            Case "Archive"
                'table used for archive
                conn.execute("Create table [tblPrimaryKeyList] ([Report Name] Text(255),[Report Category] Text(255),[Key1] Text(255),[Key2] Text(255),[Key3] Text(255),[Key4] Text(255),[Key5] Text(255),[Key6] Text(255),[Key7] Text(255),[Key8] Text(255),[Key9] Text(255),[Key10] Text(255))", , 128S)
                conn.execute("Create table [tblArchiveList] ([ArchiveName] Text(255),[ReportName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportCategory] Text(255),[ArchivedDate] Text(255),[ArchivedTime] Text(255))", , 128S)
                conn.execute("Create table [tblArchiveHistory] ([Archive Name] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportName] Text(255),[ReportCategory] Text(255),[Exported Date] text(255),[Source Name] text(255))", , 128S)
                ' Here seeding runs after all three archive tables are created, not straight after
                ' tblPrimaryKeyList as in the "Filter" branch.
                Call SeedPrimaryKeyList(conn)

            ' This branch also runs on an existing "Power Search" file, because that resource
            ' never takes the early return. Tables already present are left as they are, and only
            ' missing ones get created.
            Case "Power Search"
                'table used for storing the list of specific folders for which we need to get shared folder info.
                conn.execute("Create Table [tblSharedFoldersList] ([TaskName] Text(255), [Server Name] TEXT(255),  [Folder Path] TEXT(255), [Folder Level] Integer, [Include subFolders] YesNo, ReportID Text(50),DomainName text(255))", , 128S)
                'table used for Accounts from computers list details work sheet
                conn.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), [Server Name] TEXT(255),  [Account Name] TEXT(255), ReportID Text(50))", , 128S)
                'table used for saving Folder Permission ReportLevelOptions
                conn.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] Text(255), ReportID Text(50), [Hide Identical Permissions] Text(3),[Include Files] Text(3),[Show Exact Permissions] Text(3))", , 128S)
                'table used for storing Reportlevel host input option selected while saving the schedule
                conn.execute("Create table [tblReportHostInputSettings] ([TaskName] Text(255),DomainName Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , 128S)
                ' [TaskName] leads most tables in this file, so each saved search keeps its rows
                ' apart by task name.
                conn.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128S)
                conn.execute("Create Table [tblStatus] ([TaskName] Text(255),Src Text(255), ReportName Text(255), ReportStatus Text(2), [Folder Path] Memo,[CurrentWindowHandle] text(255),[ReportDate] Text(100))", , 128S)
                ' Errors are stored per task, with a numeric ErrorNumber and a Memo message so
                ' long texts are not cut off.
                conn.execute("Create Table [tblError]  ([TaskName] Text(255),Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)", , 128S)

                'table used for storing the Selected Ace Types
                conn.execute("Create Table [tblSelectedAceTypes]    ([TaskName] Text(255), [Name] Text(25))", , 128S)

                'table used for storing the Selected Common Permissions
                conn.execute("Create Table [tblSelectedCommonPermissions]    ([TaskName] Text(255), [Name] Text(255),[Type] Text(5))", , 128S)
                'table used for storing the Selected Basic Permissions
                conn.execute("Create Table [tblSelectedBasicPermissions]    ([TaskName] Text(255), [Name] Text(255),[Type] Text(5))", , 128S)

                'table used for storing the Selected Advanced Permissions
                conn.execute("Create Table [tblSelectedAdvancedPermissions]    ([TaskName] Text(255), [Name] Text(255),[Type] Text(5))", , 128S)

                'table used for Folders by power search - Effective Permissions report
                conn.execute("Create Table [tblFolders-PowerSearch-Property] ([TaskName] text(255),[Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Folders by users - Effective Permissions Folder Security report
                conn.execute("Create Table [tblFolders-PowerSearch-Security]([TaskName] text(255),[Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255),[User/Group Name] TEXT(255), [Permissions] memo,[Extra Permissions] memo,[Special Permissions] memo,[Special Extra Permissions] memo, [Access Control Type] Text(25),[Inherited] Text(6),[SID] Text(255),[Object Type] Text(10))", , 128S)
                'table used for  Enumerating the accounts
                conn.execute("Create Table [tblAccountEnumerationInfo]([TaskName] text(255),[DCDomainName] TEXT(255), [DCServerName] Text(255),[DCOption] Number,[WkDomainName] TEXT(255), [WkServerName] Text(255),[WkOption] Number)", , 128S)
                'table used for storing the Selected SearchReports
                conn.Execute("Create Table [tblSearchReports]    ([TaskName] Text(255), [Description] Text(255),[Type] Text(5),[Inheritance Mode] Integer,[UserProfile] Text(255),[User] Text(5),[LocalGroup] Text(5),[GlobalGroup] Text(5),[ReportType] Text(10),[IsBasic] text(10))", , 128S)
                'table used for storing the Selected Audit Types
                conn.execute("Create Table [tblSelectedAuditTypes]    ([TaskName] Text(255), [Name] Text(25))", , 128S)
                'table used for storing the Selected Permissions selected
                conn.execute("Create Table [tblAuditSelectedPermissions]    ([TaskName] Text(255), [Name] Text(255),[Type] Text(5))", , 128S)

                'table used for Folders by users - Effective Permissions report
                conn.execute("Create Table [tblFolders-AuditPowerSearch-Property] ([TaskName] text(255),[Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Path] Text(255), [Owner] Text(255))", , 128S)
                'table used for Folders by users - Effective Permissions Folder Security report
                conn.execute("Create Table [tblFolders-AuditPowerSearch-Security]([TaskName] text(255),[Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255),[User/Group Name] TEXT(255), [Permissions] memo,[Additional Permissions] memo, [Access Control Type] Text(25),[Inherited] Text(6),[SID] Text(255),[Object Type] Text(10))", , 128S)

        End Select

        ' Only the connection opened for the creation pass is closed here.
        conn.Close()


        ' True means the creation pass finished and every statement in it succeeded.
        CheckDbWithCount = Not blnFailed

        Exit Function
' Resume Next skips whichever statement raised. When a Create Table fails because the table
' already exists, only that table is skipped, and the remaining statements in the branch still
' run; the function then returns False.
ErrorHandler:
        blnFailed = True
        CheckDbWithCount = False
        Resume Next

    End Function


End Class
