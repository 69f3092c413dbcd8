' Makes sure the Jet database file for a report resource exists and holds the tables that resource
' needs, creating the file and its tables when required. CheckDb turns "." into the current
' resource and maps the resource to a file path with DbName. For seven configuration resources it
' first inspects an existing file, running ChangeTable and, for five of them, AddDefaultSettings
' before returning early. Every other path calls clsDataHandlerAssist.CreateMDB and then issues
' CREATE TABLE statements over a late-bound ADODB connection, with MakeDefaultTables adding shared
' tables for the domain and monitoring resources. An On Error handler records the message and
' resumes at the next statement, so one failing statement does not stop the ones after it.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports System.Security
Imports System.IO
Imports System.Runtime.InteropServices


Partial Public Class DataHandler

#Region " ------- Initializer -------"

    ''' <summary>
    ''' The result comes from two places. The early return for the five configuration resources
    ''' keeps the True set at the start, and the creation path ends by setting True again once its
    ''' Select Case has run. False survives only when CreateMDB reports failure. For example,
    ''' "Favorites" with its file present returns True without creating anything, while "Memory"
    ''' always goes through CreateMDB and table creation and also returns True. Because errors
    ''' resume at the next statement, True means the steps were run to the end, not that each CREATE
    ''' TABLE succeeded.
    ''' </summary>
    Public Function CheckDb(ByVal AStr_Resource As String) As Boolean
        '         checks the db for table existance or creates the db if it doesnt exist
        '         for the given resource
        '         returns :
        '                  <- true db exists
        '                  <- false db doesnt exists
        '                  Creates the db in the background
        On Error GoTo errHandle

        ' The substitution happens before DbName and before both Select Case blocks. So with
        ' GStr_Resource holding "Schedule", CheckDb(".") follows exactly the same path as
        ' CheckDb("Schedule"), including the early return.
        If AStr_Resource = "." Then
            AStr_Resource = GStr_Resource
        End If
        ' True is set first because the early-return branch leaves through Exit Function without
        ' assigning the result again.
        CheckDb = True

        ' The connection is typed as Object and created with CreateObject, so Open, Execute and
        ' Close are bound at run time through COM. That is why the mixed spellings execute and
        ' Execute below reach the same ADO method.
        Dim LDhDbCon As Object
        Dim LStr_ErrMsg As String
        Dim LStr_MDBName As String

        ' This one path is used four ways: for the Dir existence test, as the Jet Data Source in
        ' both Open calls, and as the argument to ChangeTable and to CreateMDB.
        LStr_MDBName = DbName(AStr_Resource)

        ' Only these seven names get the existence check. Any other resource, such as "Memory" or
        ' "Snapshots", skips this block and always goes to the CreateMDB path.
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList"
                ' Dir returns the matching file name, or nothing when no file matches. A non-zero
                ' trimmed length is therefore taken to mean the database file is already on disk.
                If Len(Trim(Dir(LStr_MDBName))) <> 0 Then
                    ' The Jet 4.0 OLE DB provider opens the .mdb file directly. This first
                    ' connection is used only for the existing-file checks and is closed before
                    ' the creation phase opens its own.
                    LDhDbCon = CreateObject("ADODB.Connection")
                    LDhDbCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & LStr_MDBName)
                    ' ChangeTable gets the file path and the resource name, not this connection,
                    ' and it runs while the connection is still open on the same file.
                    Call ChangeTable(LStr_MDBName, AStr_Resource)

                    ' DomainList and ServerList match no branch here. Even with the file present
                    ' they close the connection and continue into the creation path. For example,
                    ' "ServerList" with an existing file runs ChangeTable, closes, sets False,
                    ' calls CreateMDB and issues its CREATE TABLE statements; a statement that
                    ' fails, for instance on a table that already exists, is absorbed by the error
                    ' handler.
                    Select Case AStr_Resource
                        Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                            ' Only these five categories return early, with the True set at the
                            ' start still in place. The file is left as found apart from whatever
                            ' ChangeTable and AddDefaultSettings do.
                            If Len(Trim(Dir(LStr_MDBName))) <> 0 Then
                                ' AddDefaultSettings works through the connection opened above. It
                                ' runs only if the file is still found after ChangeTable;
                                ' otherwise control falls to the Close below and then into
                                ' creation.
                                Call AddDefaultSettings(LDhDbCon)
                                LDhDbCon.Close()
                                LDhDbCon = Nothing
                                Exit Function
                            End If
                    End Select
                    ' Control reaches this Close for DomainList and ServerList, and for the five
                    ' configuration resources if the second Dir check finds no file. The
                    ' connection is released before CreateMDB is called on the same path.
                    LDhDbCon.Close()
                    LDhDbCon = Nothing

                End If
        End Select

        ' From here until the final assignment the result is False. An exit at the CreateMDB check
        ' therefore reports that the database could not be made.
        CheckDb = False

        ' If this returns False the method leaves with no connection open and no tables attempted.
        If clsDataHandlerAssist.CreateMDB(LStr_MDBName) = False Then Exit Function

        ' This is a fresh connection for the creation phase, opened on the file CreateMDB has just
        ' handled.
        LDhDbCon = CreateObject("ADODB.Connection")
        LDhDbCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & LStr_MDBName)


        ' A resource name that matches none of these cases still gets its file created and opened.
        ' The connection is then closed and True is returned, with no tables made.
        Select Case AStr_Resource

            ' All five configuration resources build the identical table set below. Which file
            ' receives it depends only on what DbName returns for each name.
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                ' The third argument is ADO's Options parameter. 128 is ADO's value for
                ' adExecuteNoRecords, which tells the provider that the statement returns no
                ' rowset. Later lines pass either this literal or the named constant in that
                ' position.
                LDhDbCon.execute("Create Table [tblFilter]" & _
                                 "        ([RLevel] Text(255), DomainName Text(255), [Host Name] Text(255), [STab] Text(255), [Sno] Integer, [Conditions] Memo)", , 128S)
                LDhDbCon.execute("Create Table [tblCustomView]" & _
                                 "    ([RLevel] Text(255), DomainName Text(255), [Host Name] Text(255), [STab] Text(255), [SFields] Memo )", , 128S)
                LDhDbCon.execute("Create Table [tblFavorites]" & _
                                 "     (DomainName Text(25), [Host Name] Text(25))", , 128S)
                LDhDbCon.execute("Create Table [tblScheduleMast]" & _
                                 "  ([TaskName] Text(255), [Src Name] Text(255), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo)", , 128S)
                ' tblTipSetting has a single one-character column, so each row is one flag.
                LDhDbCon.execute("Create Table [tblTipSetting] ([ShowTips] Text(1))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblCustomPropertySettings]" & _
                                 "       ([Property Name] Text(50), [Property Value] Text(50))", , 128S)
                LDhDbCon.execute("create table [tblUsefulKeys]" & _
                                    " ([Key Name] Text(255))", , 128S)
                LDhDbCon.execute("Create table tblCriteria1" & _
                                    " (TaskName Text(255), ReportID Text(50), [Criteria1] Text (255))", , 128S)
                LDhDbCon.execute("Create table tblCriteria2" & _
                                    " (TaskName Text(255), ReportID Text(50), [Criteria2] Text (255))", , 128S)
                LDhDbCon.execute("Create table tbltCustomList" & _
                                    " (TaskName Text(255), ReportID Text(50), [NodeText] Text (255), [NodeTag] Text(50))", , 128S)
                LDhDbCon.execute("Create table tblDomSummaryHostsList" & _
                                    " (TaskName Text(255),DomainName Text(25), [Host Name] Text(25))", , 128S)
                LDhDbCon.execute("Create table tblDomScanOption" & _
                                    " (TaskName Text(255),DomainName Text(25), [Option Number] Integer)", , 128S)
                ' These two tables sit alongside tblDomSummaryHostsList and tblDomScanOption
                ' above. The names are different and so are the columns, with added [Report Name]
                ' columns and wider text fields, so code must name the exact table whose layout it
                ' expects.
                LDhDbCon.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80),DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Scan Option] Integer)", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblHostsListForObjectEnum]" & _
                                    "     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , 128S)
                LDhDbCon.execute("Create Table [tblAccountsList]" & _
                                    "        ([TaskName] Text(255), ReportID Text(50), [Server Name] TEXT(255),  [Account Name] TEXT(255))", , 128S)
                LDhDbCon.execute("Create table [tblReportHostInputSettings] (DomainName Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , adExecuteNoRecords)
                ' AddDefaultSettings runs at this point in the sequence. Every table from
                ' tblFilter through tblReportHostInputSettings exists when it is called, while
                ' tblPrimaryKeyList and the tables after it are created only afterwards.
                Call AddDefaultSettings(LDhDbCon)
                ' tblPrimaryKeyList allows up to seven key columns per report, Key1 to Key7, each
                ' stored as text.
                LDhDbCon.execute("Create table [tblPrimaryKeyList] ([Report Name] Text(255),[Report Category] Text(255),[Key1] Text(255),[Key2] Text(255),[Key3] Text(255),[Key4] Text(255),[Key5] Text(255),[Key6] Text(255),[Key7] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblArchiveList] ([ArchiveName] Text(255),[ReportName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportCategory] Text(255),[ArchivedDate] Text(255),[ArchivedTime] Text(255))", , adExecuteNoRecords)

                LDhDbCon.execute("Create table [tblArchiveHistory] ([ArchiveName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportName] Text(255),[ReportCategory] Text(255))", , adExecuteNoRecords)


                LDhDbCon.execute("Create table [tblConfigSettings] ([Server Name] Text(255),[Email Address] Text(255))", , adExecuteNoRecords)

                ' tblScheduledReports repeats the export and mail columns of tblScheduleMast but
                ' has [Report Name] instead of [Src Name] and no Print or Printer columns. It adds
                ' CanValidate, SkipCollection and a second set of Vald mail fields.
                LDhDbCon.execute("Create Table [tblScheduledReports]" & _
                                   "  ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo,[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , 128S)
                LDhDbCon.execute("Create Table [tblSchedules]" & _
                                    "     ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number)", , 128S)
                LDhDbCon.execute("Create Table [tblScheduleTaskDetails]" & _
                                    " ([TaskName] Text(255), [Report Name] Text(100),DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [IsHostResource] Text(5), [IsScanProfile] Text(5))", , 128S)
                LDhDbCon.execute("Create Table [tblHostsCredential]" & _
                                    " ([TaskName] Text(255), [Report Name] Text(100),DomainName Text(255),[User Name] Text(255),[Password] Text(255), [IsLocal] Text(2))", , 128S)
                'IsLocal=1 Yes, 2=No
                LDhDbCon.execute("Create Table [tblScanProfile]" & _
                                    " ([TaskName] Text(255), [Report Name] Text(100),[ScanProfileName] Text(255))", , 128S)
                'Added on may 13 to create the data table for Main Schedule taskname,
                LDhDbCon.execute("Create Table [tblScheduleMain]" & _
                                     "  ([TaskName] Text(255))", , 128S)
            ' These lists spell the domain column [Domain Name] with a space, and tblADDomains and
            ' tblADServers carry an IsHost column. The monitoring resources below use DomainName
            ' and give their tblADServers no IsHost, so queries must match the resource the file
            ' was built for.
            Case "DomainList", "ServerList"
                LDhDbCon.execute("Create Table [tblDomains]" & _
                                    "       ([Domain Name] Text(25))", , 128S)
                LDhDbCon.execute("Create Table [tblServers]" & _
                                    "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
                LDhDbCon.execute("Create Table [tblADDomains]" & _
                                    "       ([Domain Name] Text(25),[Forest Name] Text(100),[IsHost] Text(5))", , 128S)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15), [IsHost] Text(5))", , 128S)
                ' tblHosts allows 255 characters for both columns, whereas tblServers above limits
                ' domain names to 25 and host names to 65.
                LDhDbCon.execute("Create Table [tblHosts] ([Host Name] Text(255),[Domain Name] Text(255))", , adExecuteNoRecords)
            Case "Domains"
                ' Domains is the only case that calls MakeDefaultTables before creating its own
                ' tables. The monitoring cases call it only after their shared lists exist, and
                ' Domains creates no tblADServers.
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblDomainSummary] (DomainName Text(255), [Host Name] Text(255), [Attribute] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table tblDomainSummaryHostsList (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)

            ' EvalSettings creates just its two tables and none of the shared server or profile
            ' lists.
            Case "EvalSettings"
                LDhDbCon.execute("Create Table [tblEvalInfo] (DomainName Text(32), [Domain DNS Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblEvalComputerInfo] (DomainName Text(255), [Server Name] Text(255))", , adExecuteNoRecords)

            ' Each case from here through VMSettings follows one pattern. It creates its own data
            ' tables, then tblServers, tblDomainSummaryHostsList and tblProfileComputerList, then
            ' calls MakeDefaultTables, and ends with tblADServers.
            Case "CurrentStatus"
                LDhDbCon.execute("Create table [tblCurrentStatus] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [CPU Usage (%)] Double, [Memory Usage (MB)] Double, [Up Time] Text(100), [Currently Logged on User] Text(100), [User Logged on Since] Text(100),  [Replication Health] Text(255), [Status Recorded as on] Date)", 128S)
                ' This tblServers has DomainName as Text(255), while the Domains case gives the
                ' same table a Text(25) domain column.
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                ' MakeDefaultTables gets the open creation connection, after the three shared
                ' lists for this resource already exist.
                Call MakeDefaultTables(LDhDbCon)
                ' Unlike the DomainList and ServerList version, this tblADServers has no IsHost
                ' column.
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' DVDDrive differs from CurrentStatus only in its single data table; the shared tables
            ' and the MakeDefaultTables call are the same.
            Case "DVDDrive"
                LDhDbCon.execute("Create table [tblVMDVDDriveInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Controller] Text(50), [Location] Text(50), [Mounted Media] Text(255), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
            ' The table name tblIntegerationServices is used as spelled here and again in the
            ' HyperVMonitor case, so any query must use the same spelling.
            Case "IntegrationServices"
                LDhDbCon.execute("Create table [tblIntegerationServices] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
            ' The disk table and its ACL table both carry DomainName, Host Name, VM Name, Hard
            ' Disk Name and Location. An ACL row can therefore be matched to its disk row by those
            ' values.
            Case "HardDisk"
                LDhDbCon.execute("Create table [tblHardDiskInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(50), [Hard Disk Name] Text(255), [Format] Text(20), [Type] Text(20), [Location] Text(255), [Maximum Disk Size (GB)] Double, [Current File Size (GB)] Double, [Parent Path] Text(255), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblHardDiskACL] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(50),[Hard Disk Name] Text(255), [Location] Text(255), [User Name] Text(255), [Access Type] Text(10), [Permission] Text(255), [Is Inherited] Text(10), [Apply To] Text(50) , [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
            ' Snapshots builds the largest single-resource set. Besides the snapshot list and its
            ' ACL table, it creates per-snapshot memory, network, replication, processor,
            ' integration and management tables, each keyed by VM Name and Snapshot Name as well
            ' as host.
            Case "Snapshots"
                LDhDbCon.execute("Create table [tblSnapshotsInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Creation Time] Text(50), [Snapshot Path] Text(100), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblSnapshotsACLInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Snapshot Path] Text(100), [User Name] Text(255), [Access Type] Text(10), [Permission] Text(255), [Is Inherited] Text(10), [Apply To] Text(50) , [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                ' Memory settings for a snapshot are stored as Text(50), while the Memory resource
                ' keeps the live values in DOUBLE columns. The two tables cannot be compared
                ' numerically without conversion.
                LDhDbCon.execute("Create Table [tblSnapshotMemoryInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255), [Startup Memory] Text(50), [Dynamic Memory Enabled] Text(50),[Minimum Memory] Text(50), [Maximum Memory] Text(50), [Memory Buffer] Text(50), [Memory Weight] Text(50), [Status Recorded as on] Date)", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblSnapshotNetworkInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255),[Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [MAC Address Spoofing] Text(50) , [DHCP Guard] Text(50) , [Router Guard] Text(50) , [Port Mirroring Mode] Text(100), [NIC Teaming] Text(50), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotReplicationInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotProcessorInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Number of Processors] Text(50), [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotIntegrationInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotManagementInfo] (DomainName Text(255), [Host Name] Text(255) , [VM Name] Text(255), [Snapshot Name] Text(255),[Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", , adExecuteNoRecords)
                ' tblSnapshotAllInfo holds the memory, processor, integration and management
                ' details in Memo columns, which allow text longer than the 255-character limit of
                ' Text columns.
                LDhDbCon.execute("Create Table [tblSnapshotAllInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Memory] memo, [Processor] memo,[Integration Services] memo,[Management Actions] memo,[Status Recorded as on] Date)", , adExecuteNoRecords)

                ' MakeDefaultTables runs here only after all nine snapshot tables and the three
                ' shared lists have been created.
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)


            ' The replication columns mirror those of tblSnapshotReplicationInfo, apart from the
            ' VM State column in place of Snapshot Name.
            Case "Replication"
                LDhDbCon.execute("Create table [tblReplicationInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(100), [Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Networking creates two data tables. tblVMNetworkingStatus holds adapter state and
            ' addresses, and tblAdvancedFeatures holds the guard, mirroring and teaming flags per
            ' VM.
            Case "Networking"
                LDhDbCon.execute("Create table [tblVMNetworkingStatus] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [IP Addresses] Text(255), [Status] Text(50), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblAdvancedFeatures] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [MAC address spoofing] Text(20), [DHCP guard] Text(20), [Router guard] Text(20), [Mirroring Mode] Text(50), [NIC Teaming] Text(20), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' The memory figures are DOUBLE columns with units in the column names, MB or %, so
            ' stored values are plain numbers without units.
            Case "Memory"
                LDhDbCon.execute("Create table [tblMemoryStatus] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Startup Memory (MB)] DOUBLE, [Dynamic Memory Enabled] Text(10),[Minimum Memory (MB)] DOUBLE, [Maximum Memory (MB)] DOUBLE, [Assigned Memory (MB)] DOUBLE, [Memory Demand (MB)] DOUBLE, [Status] Text(50), [Memory Buffer (%)] DOUBLE, [Memory Weight] DOUBLE, [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' Summary creates the general VM table and the management-actions table, whose columns
            ' match tblSnapshotManagementInfo plus [Snapshot File Location] and State.
            Case "Summary"
                LDhDbCon.execute("Create table [tblSummaryInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Created Date] Text(50), [Clustered] Text(50), [Notes] Text(255),[Heartbeat] Text(50),[Number of Processors] Text(50), [Guest Operating System] Text(50), [DNS Name] Text(255),[Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblManagementInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255),[Snapshot File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)
            ' Processor creates three tables. Counts such as Number of Processors and Number of
            ' Sockets are stored as text, not as numbers.
            Case "Processor"
                LDhDbCon.execute("Create table [tblProcessorInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Number of Processors] Text(50), [Role] Text(30), [Characteristics] Text(20), [Status] Text(50), [LoadPercentage] Text(20), [CurrentClockSpeed] Text(20), [ExternalBusClockSpeed] Text(20),  [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50),[Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblNUMATopology] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [MaxProcessorsPerNumaNode] Text(30), [MaxNumaNodesPerSocket] Text(30), [MaxMemoryPerNumaNode] Text(30),[Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblConfiguration] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255),[Number of Processors] Text(50), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50), [Processor Compatibility] Text(30),[Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' VMSettings creates no data table of its own, only the shared lists, the
            ' MakeDefaultTables set and tblADServers.
            Case "VMSettings"
                LDhDbCon.execute("Create Table [tblServers](DomainName Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                Call MakeDefaultTables(LDhDbCon)
                LDhDbCon.execute("Create Table [tblADServers]" & _
                                    "       (DomainName Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128S)

            ' SavedProfiles passes no Options argument, and [Obsolete] uses Jet's YesNo boolean
            ' type. It creates none of the shared server tables.
            Case "SavedProfiles"
                LDhDbCon.Execute("Create table [tblSavedProfiles] ([Profile Name] Text(150), [Profile Type] Number, [Version] Text(20), [Obsolete] YesNo)")

                ' Profile details are keyed by [Profile Name] and [Profile Type], the same pair
                ' used by tblProfileComputerList in the monitoring resources.
                LDhDbCon.Execute("Create table [tblSavedProfileDetails] ([Profile Name] Text(150), [Profile Type] Number, [OS Type Mask] Number, DomainName Text(255), [Host Name] Text(255), [IP Address] Text(100), [Data Source] Text(255))")

            ' HyperVMonitor creates twenty data tables, which is the combined set of the
            ' individual monitoring cases. It leaves out tblHardDiskACL, tblSnapshotsACLInfo and
            ' tblSnapshotAllInfo, creates none of the shared server or profile lists, and does not
            ' call MakeDefaultTables.
            Case "HyperVMonitor"
                LDhDbCon.execute("Create table [tblCurrentStatus] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [CPU Usage (%)] Double, [Memory Usage (MB)] Double, [Up Time] Text(100), [Currently Logged on User] Text(100), [User Logged on Since] Text(100),  [Replication Health] Text(255), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblVMDVDDriveInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Controller] Text(50), [Location] Text(50), [Mounted Media] Text(255), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblIntegerationServices] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", 128S)
                ' Here [State] is Text(255), against Text(50) in the HardDisk case's
                ' tblHardDiskInfo.
                LDhDbCon.execute("Create table [tblHardDiskInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Hard Disk Name] Text(255), [Format] Text(20), [Type] Text(20), [Location] Text(255), [Maximum Disk Size (GB)] Double, [Current File Size (GB)] Double, [Parent Path] Text(255), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblSnapshotsInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Creation Time] Text(50), [Snapshot Path] Text(100), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotMemoryInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255), [Startup Memory] Text(50), [Dynamic Memory Enabled] Text(50),[Minimum Memory] Text(50), [Maximum Memory] Text(50), [Memory Buffer] Text(50), [Memory Weight] Text(50), [Status Recorded as on] Date)", , adExecuteNoRecords)
                LDhDbCon.execute("Create Table [tblSnapshotNetworkInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255),[Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [MAC Address Spoofing] Text(50) , [DHCP Guard] Text(50) , [Router Guard] Text(50) , [Port Mirroring Mode] Text(100), [NIC Teaming] Text(50), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotReplicationInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotProcessorInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Number of Processors] Text(50), [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotIntegrationInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create Table [tblSnapshotManagementInfo] (DomainName Text(255), [Host Name] Text(255) , [VM Name] Text(255), [Snapshot Name] Text(255),[Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", , adExecuteNoRecords)
                LDhDbCon.execute("Create table [tblReplicationInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(100), [Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblVMNetworkingStatus] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [IP Addresses] Text(255), [Status] Text(50), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblAdvancedFeatures] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [MAC address spoofing] Text(20), [DHCP guard] Text(20), [Router guard] Text(20), [Mirroring Mode] Text(50), [NIC Teaming] Text(20), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblMemoryStatus] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Startup Memory (MB)] DOUBLE, [Dynamic Memory Enabled] Text(10),[Minimum Memory (MB)] DOUBLE, [Maximum Memory (MB)] DOUBLE, [Assigned Memory (MB)] DOUBLE, [Memory Demand (MB)] DOUBLE, [Status] Text(50), [Memory Buffer (%)] DOUBLE, [Memory Weight] DOUBLE, [Status Recorded as on] Date)", 128S)
                ' [Notes] is Text(50) in this copy of tblSummaryInfo but Text(255) in the Summary
                ' case, so the same notes text fits only the wider column.
                LDhDbCon.execute("Create table [tblSummaryInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Created Date] Text(50), [Clustered] Text(50), [Notes] Text(50),[Heartbeat] Text(50),[Number of Processors] Text(50), [Guest Operating System] Text(50), [DNS Name] Text(255),[Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblManagementInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255),[Snapshot File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblProcessorInfo] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Number of Processors] Text(50), [Role] Text(30), [Characteristics] Text(20), [Status] Text(50), [LoadPercentage] Text(20), [CurrentClockSpeed] Text(20), [ExternalBusClockSpeed] Text(20),  [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50),[Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblNUMATopology] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [MaxProcessorsPerNumaNode] Text(30), [MaxNumaNodesPerSocket] Text(30), [MaxMemoryPerNumaNode] Text(30),[Status Recorded as on] Date)", 128S)
                LDhDbCon.execute("Create table [tblConfiguration] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255),[Number of Processors] Text(50), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50), [Processor Compatibility] Text(30),[Status Recorded as on] Date)", 128S)

        End Select
        ' The creation connection is closed here, after every statement in the chosen case has
        ' been attempted.
        LDhDbCon.Close()
        ' True is set whether or not any single CREATE TABLE failed along the way, because
        ' failures were skipped by the handler.
        CheckDb = True
        ' Without this exit, normal flow would run into the error handler below.
        Exit Function

' Any runtime error anywhere in the method jumps here, including a failed Open, a failed CREATE
' TABLE, or a failing call to ChangeTable, AddDefaultSettings or MakeDefaultTables.
errHandle:
        ' Only the most recent error text is kept, and each new error overwrites it.
        LStr_ErrMsg = Err.Description
        ' Resume Next continues at the statement after the one that failed. A table that cannot be
        ' created is therefore passed over and creation goes on with the next statement.
        Resume Next
    End Function

#End Region



End Class
