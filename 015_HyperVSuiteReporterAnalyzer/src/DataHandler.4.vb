' Makes sure the SQL database and the tables behind one Reporter resource exist, creates whatever
' is absent, and reports whether it got that far. CheckSQLDBTables turns the resource into a
' database name and a table-name fragment, then tests whether the database exists. For some
' resources whose database already holds data, it runs CheckResourceTables, and four of them clear
' their tables with KillTableRes and stop early. Every other path creates the database if needed,
' opens a second connection and runs a resource-specific block of Create Table statements. Each
' table name joins the shared prefix from ADConnectionManager.GetSQLTablesName, the resource
' fragment and a fixed suffix. Both connections go to CloseDBConnectionEx at the end and again in
' the error handler.
Imports System.IO
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.mGlob
Imports System.Net.Mail
Partial Public Class DataHandler
#Region "CheckSQLDBTables"
    ''' <summary>
    ''' Returns True in two cases. The first is the early return for Filter, CustomView,
    ''' CustomReport and Favorites after their tables are checked and cleared. The second is when
    ''' the creation connection opened and the resource's Select Case block finished without an
    ''' exception. It returns False when either connection fails to open, or when an exception is
    ''' raised before the result is set. A resource that matches no Case still returns True once the
    ''' connection opens, even though no table is created for it.
    ''' </summary>
    Public Function CheckSQLDBTables(ByVal AStr_Resource As String) As Boolean
        Dim BConfigFileExists As Boolean
        ' Captured once, before any database is created. It stays False for the rest of the call
        ' even after CreateSQLDatabase has made the database, so every later test of it reflects
        ' the state on entry.
        Dim BSQLDBExists As Boolean
        ' Used only by the first branch, for resources whose database already exists. When that
        ' branch does not take the early return, this connection stays open until
        ' CloseDBConnectionEx runs at the end.
        Dim ADCon As Object = Nothing
        ' Every Create Table statement in the creation step runs on this connection. It is
        ' declared as Object, so each Execute call is late bound and resolved at run time. Visual
        ' Basic names are not case-sensitive, so Execute and execute reach the same member.
        Dim ADSCon As Object = Nothing
        Dim BAllOK As Boolean
        ' The check in this procedure if done during the logon phase and it only happens once when the Reporter starts.
        BAllOK = True

        'Here AstrResource is the name of the Sql db i.e the db will be named as SELLETOHyperVSuiteDataFile() (without the .sdf extension)
        'Suppose the resource is Domains then the tables begines with the Domain resource table whose name is tblDomains.
        'eg resource is SavedProfiles(which is supposed to be created during the login stage) then its table are prefixed with SCPRCOMPtblSavedProfiles.
        'Earlier during Login certain tables are created like "SCPRCOMPtblSavedProfiles". They are separately handled in this command 

        ADCon = Nothing
        ' Both connections start as Nothing, so a connection that was never opened reaches
        ' CloseDBConnectionEx as Nothing rather than as a stale object.
        ADSCon = Nothing

        ' Database name returned by SingleSQLDbName. The existence check, CreateSQLDatabase and
        ' both opens all receive this same value, so they all address one database.
        Dim lStrDsnName As String
        ' Fragment returned by GetTableResName. It sits between the shared prefix and each table
        ' suffix: with prefix P and fragment R, the domain list table is named PRtblDomains and
        ' the servers table PRtblServers.
        Dim lStrResName As String
        'ASTRRESOURCE used to check whether the dbfile exists or not.  

        Try
            ' Cleared first so the variable has a defined value even if SingleSQLDbName or
            ' CheckSQLExistence throws before GetTableResName assigns it.
            lStrResName = String.Empty

            ' A single dot stands for the current resource. The argument is replaced by the shared
            ' GStr_Resource, and every later step, including both Select Case blocks, works with
            ' that replacement.
            If AStr_Resource = "." Then AStr_Resource = GStr_Resource


            ' The database name is derived from the resolved resource, so the dot substitution has
            ' to happen before this call.
            lStrDsnName = SingleSQLDbName(AStr_Resource)

            ' Existence is tested only here. The result decides whether the first branch runs and
            ' whether CreateSQLDatabase is called below.
            BSQLDBExists = DBGlobals.SQLManager.CheckSQLExistence(lStrDsnName)
            ' Every table name built below depends on this fragment. The exception is
            ' SavedProfiles, whose tables use a fixed fragment instead.
            lStrResName = GetTableResName(AStr_Resource)


            ' The first pass applies only to the ten resources listed, and only when their
            ' database already exists. Any other resource, or any new database, goes straight to
            ' the creation step.
            Select Case AStr_Resource
                Case "Filter", "CustomView", "CustomReport", "Favorites", "DomainList", "ServerList", "Schedule", "SavedProfiles", "HardDisk", "Summary"

                    ' With an existing database, a connection is opened on ADCon, and a failed
                    ' open ends the function with False. Visual Basic's Or does not short-circuit,
                    ' so TblExists in the next condition is called even for the six names listed
                    ' beside it. For those six, CheckResourceTables always runs. For CustomView,
                    ' CustomReport, Favorites and SavedProfiles it runs only when TblExists
                    ' reports the prefixed fragment.
                    If BSQLDBExists Then
                        ' A Data File exists for this resource. 

                        If Not OpenDBConnectionEx(ADCon, lStrDsnName) Then Exit Function

                        'SavedProfiles table is created during Login process with a prefix "SCPRCOMPtblSavedProfiles". Have to be handled like that.
                        If AStr_Resource = "Filter" Or AStr_Resource = "DomainList" Or AStr_Resource = "Schedule" Or AStr_Resource = "HardDisk" Or AStr_Resource = "Summary" Or AStr_Resource = "ServerList" Or TblExists(ADCon, ADConnectionManager.GetSQLTablesName + lStrResName) Then
                            ' This means that a set of tables required are present.

                            CheckResourceTables(lStrDsnName, AStr_Resource)

                            ' Only four resources take the early return. Filter is one of the six
                            ' names that pass the condition without the TblExists test, so with an
                            ' existing database Filter returns here unless an exception
                            ' intervenes. CustomView, CustomReport and Favorites return here only
                            ' when TblExists was True; otherwise they fall through to the creation
                            ' step.
                            Select Case AStr_Resource
                                Case "Filter", "CustomView", "CustomReport", "Favorites"
                                    ' BSQLDBExists is already known to be True on this path, so
                                    ' this test passes whenever it is reached.
                                    If BSQLDBExists Then
                                        ' Resources like Filter which requires multiple query definitions within a same query.

                                        KillTableRes(ADCon, lStrResName)
                                        ' Closed directly rather than through CloseDBConnectionEx,
                                        ' because the function exits before reaching the shared
                                        ' cleanup at the end.
                                        ADCon.Close()
                                        ' Clears the reference so the closed connection object is
                                        ' not held after the function returns.
                                        ADCon = Nothing
                                        ' True here means the existing tables were checked and
                                        ' cleared, not that any table was created.
                                        CheckSQLDBTables = True
                                        ' Skips the creation step entirely, so on this path no
                                        ' missing table is added for these four resources.
                                        Exit Function
                                    End If
                            End Select
                        End If

                    End If
            End Select

            ' Every resource that did not take the early return reaches this point, including
            ' those with an existing database. Only a missing database leads to a create call.
            If BSQLDBExists = False Then
                ' CreateSQLDatabase gets the same name that CheckSQLExistence was given, so the
                ' open below targets the database just made.
                If DBGlobals.SQLManager.CreateSQLDatabase(lStrDsnName) Then
                    BAllOK = False
                End If
            End If

            BConfigFileExists = False
            ' The creation step uses its own connection. If the open fails, the whole Select Case
            ' is skipped, the result stays False, and only the cleanup below runs.
            If OpenDBConnectionEx(ADSCon, lStrDsnName) Then
                ' Open a connection to the Data File

                Select Case AStr_Resource
                    ' The domain list and server list share five tables, which are created
                    ' together under one guard. An existing set is left as it is.
                    Case "DomainList", "ServerList"

                        ' The guard passes only the prefix plus fragment, with no table suffix.
                        ' When TblExists answers True, none of the five statements run, so a
                        ' partly present set is not completed by this block.
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ' Domain names only. The width of 255 matches the DomainName column in
                            ' most tables below.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomains](DomainName nvarchar(255))", , adExecuteNoRecords)
                            ' Servers are keyed by domain and host and carry a free-text server
                            ' type of up to 255 characters.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))", , adExecuteNoRecords)
                            ' The AD domain list adds the forest name and an IsHost flag stored as
                            ' five-character text rather than bit.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADDomains](DomainName nvarchar(255),[Forest Name] nvarchar(100),[IsHost] nvarchar(5))", , adExecuteNoRecords)
                            ' AD servers repeat the servers layout and add the same text IsHost
                            ' flag.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255),[IsHost] nvarchar(5))", , adExecuteNoRecords)
                            ' Host name comes before domain here, the reverse of the column order
                            ' in the other tables, so inserts that rely on column position must
                            ' follow this order.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHosts] ([Host Name] nvarchar(255),DomainName nvarchar(255))", , adExecuteNoRecords)

                        End If

                    ' Filter, CustomView, CustomReport, Favorites and Schedule share one large
                    ' schema. As traced above, Filter reaches this case only when its database was
                    ' missing on entry. Schedule always reaches it. The other three reach it when
                    ' the database was missing or when TblExists was False in the first branch.
                    Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"

                        ' When TblExists does not report the resource, the full set of per-VM
                        ' report tables is created in one go, followed by
                        ' MakeDefaultSQLTablesWithRes. The tables after End If each have their own
                        ' guard and are handled whatever this guard returns.
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ' CPU and memory usage are FLOAT columns and the record time is
                            ' DateTime. The HyperVMonitor case below stores the same measures as
                            ' text, so values written to one layout need converting for the other.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblCurrentStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage (%)] FLOAT, [Memory Usage (MB)] FLOAT, [Up Time] nvarchar(100),  [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100),  [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", 128)

                            ' The server type is nvarchar(15) here, much narrower than the 255 in
                            ' the domain/server list schema. A longer type string fits in that
                            ' copy but not in this one.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ' This two-column table is created first. The later SQLTableExists
                            ' test for the same name therefore finds it, and the four-column
                            ' definition with TaskName and Report Name is not applied to this
                            ' resource.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ' Links a profile name and an integer profile type to each domain and
                            ' host covered by the profile.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ' AD servers here use DomainName nvarchar(25) and Host Name
                            ' nvarchar(65), narrower than the servers table just above. Writers
                            ' must respect these lengths.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ' One row per DVD drive of a VM: controller, location and mounted
                            ' media, stamped with the time the status was recorded.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblVMDVDDriveInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' The table suffix is spelled tblIntegerationServices, and the
                            ' IntegrationServices and HyperVMonitor cases use the same spelling.
                            ' Code that reads or writes this table must match it exactly.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblIntegerationServices] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ' Disk sizes are FLOAT values in GB. The HyperVMonitor variant keeps
                            ' them as 20-character text without the unit in the column name.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHardDiskInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20),  [Location] nvarchar(255), [Maximum Disk Size (GB)] FLOAT, [Current File Size (GB)] FLOAT, [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' One row per access rule on a VM's hard disk file. Is Inherited is
                            ' ten-character text, and Access Type allows 255 characters.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHardDiskACL] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(50),[Hard Disk Name] nvarchar(255), [Location] nvarchar(255), [User Name] nvarchar(255), [Access Type] nvarchar(255), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            ' Snapshot creation time is text, not DateTime. Only the Status
                            ' Recorded as on column is a real date here.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotsInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ' Same rule layout as the disk ACL but keyed by snapshot. Access Type
                            ' is limited to ten characters here instead of 255.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotsACLInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(255), [Snapshot Name] nvarchar(255), [Snapshot Path] nvarchar(100), [User Name] nvarchar(255), [Access Type] nvarchar(10), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", 128)

                            ' The snapshot detail tables that follow are each keyed by domain,
                            ' host, VM and snapshot name, and hold every setting as text.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotMemoryInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotNetworkInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), [Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotReplicationInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotProcessorInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotIntegrationInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotManagementInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)

                            ' The combined snapshot view stores whole sections (memory, processor,
                            ' integration services, management actions) as nvarchar(max) text
                            ' blocks.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotAllInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [State] nvarchar(100) , [Memory] nvarchar(max), [Processor] nvarchar(max), [Integration Services] nvarchar(max), [Management Actions] nvarchar(max), [Status Recorded as on] DateTime)", , adExecuteNoRecords)

                            ' Replication rows give type, state, health and the current primary
                            ' and replica servers. The last synchronization time is text.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblReplicationInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ' One row per network adapter, with its connection, connection type,
                            ' IP addresses and status.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblVMNetworkingStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50),  [Status Recorded as on] DateTime)", 128)
                            ' Advanced adapter features hold each guard and mirroring setting as
                            ' short text. This table has no State column, unlike the neighbouring
                            ' tables.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblAdvancedFeatures] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            ' Memory figures are FLOAT in MB and the buffer is a FLOAT percentage.
                            ' Dynamic Memory Enabled is ten-character text.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblMemoryStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Startup Memory (MB)] FLOAT, [Dynamic Memory Enabled] nvarchar(10),[Minimum Memory (MB)] FLOAT, [Maximum Memory (MB)] FLOAT, [Assigned Memory (MB)] FLOAT, [Memory Demand (MB)] FLOAT, [Status] nvarchar(50), [Memory Buffer (%)] FLOAT, [Memory Weight] FLOAT, [Status Recorded as on] DateTime)", 128)
                            ' The per-VM summary. Notes allows 255 characters here, against 50 in
                            ' the HyperVMonitor copy.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSummaryInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(255),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), [Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ' Start and stop actions and delay, plus the smart paging and snapshot
                            ' file locations, all stored as text.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblManagementInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)

                            ' Processor details including load, clock speeds and the reserve,
                            ' limit and weight settings are all text. Numeric comparisons on them
                            ' need a conversion first.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProcessorInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20),  [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", 128)
                            ' NUMA limits per node and socket, stored as 30-character text.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblNUMATopology] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                            ' Processor count, NUMA node and socket counts, and the compatibility
                            ' flag, all as text.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblConfiguration] (DomainName nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", 128)

                            'Call to following command is to check if the other tables corresponding to the required resource is present or not.

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                        End If

                        ' From here on, each table has its own SQLTableExists guard using the full
                        ' table name. A missing table is added even when the others already exist,
                        ' and running the check again leaves existing tables untouched.
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblScheduledReports") = False Then
                            ' Each scheduled report row holds export settings, mail settings and a
                            ' zip flag. Export is one-character text, and the address and body
                            ' columns are nvarchar(max).
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), [Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblSchedules") = False Then
                            ' Links a task to its source, report level, tab and option, with an
                            ' integer host input option.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSchedules]     ([TaskName] nvarchar(255), [Src Name] nvarchar(255), [RLevel] nvarchar(25), [STab] nvarchar(50), [Option] nvarchar(50), [Host Input Option] Integer)", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblScheduleTaskDetails") = False Then
                            ' Per task and report, lists the domain, host and VM covered.
                            ' IsHostResource and IsScanProfile are five-character text flags.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblScheduleTaskDetails] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [IsHostResource] nvarchar(5), [IsScanProfile] nvarchar(5))", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblSelectedHosts") = False Then
                            ' Hosts picked for each task and report.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSelectedHosts] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Host Name] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblScanProfile") = False Then
                            ' Scan profile name chosen for each task and report.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblScanProfile] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[ScanProfileName] nvarchar(255))", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblScheduleMain") = False Then
                            ' A single-column list of task names.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblScheduleMain]  ([TaskName] nvarchar(255))", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblHostsCredential") = False Then
                            ' Credentials are stored per task, report and domain, with a
                            ' two-character IsLocal flag.
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),DomainName nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255), [IsLocal] nvarchar(2))", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblFilter") = False Then
                            ' Saved filters are keyed by report level, domain, host and tab. Sno
                            ' is an integer sequence number and Conditions is nvarchar(max) text.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblFilter]([RLevel] nvarchar(255), DomainName nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [Sno] Integer, [Conditions] nvarchar(max))", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblCustomView") = False Then
                            ' The fields chosen for a custom view are stored as one nvarchar(max)
                            ' text value per level, domain, host and tab.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblCustomView] ([RLevel] nvarchar(255), DomainName nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [SFields] nvarchar(max) )", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblFavorites") = False Then
                            ' Favorites allow only 25 characters for both domain and host names.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblFavorites](DomainName nvarchar(25), [Host Name] nvarchar(25))", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblTipSetting") = False Then
                            ' A single one-character setting.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblTipSetting] ([ShowTips] nvarchar(1))", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblUsefulKeys") = False Then
                            ' One column of key names, up to 255 characters.
                            ADSCon.Execute("create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblUsefulKeys] ([Key Name] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblCustomPropertySettings") = False Then
                            ' Name/value pairs, each limited to 50 characters.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblCustomPropertySettings]       ([Property Name] nvarchar(50), [Property Value] nvarchar(50))", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblCriteria1") = False Then
                            ' The two criteria tables share the same layout: task, report ID and
                            ' one criteria string.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblCriteria1] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria1] nvarchar (255))", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblCriteria2") = False Then
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblCriteria2] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria2] nvarchar (255))", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tbltCustomList") = False Then
                            ' The suffix is tbltCustomList, and one column is literally named
                            ' Nodenvarchar. Any query on this table must use these exact names.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tbltCustomList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Nodenvarchar] nvarchar (255), [NodeTag] nvarchar(50))", , adExecuteNoRecords)
                        End If
                        'ADS - changes begin
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomSummaryHostsList") = False Then
                            ' Distinct from tblDomainSummaryHostsList further down. This variant
                            ' is keyed by task only and limits domain and host to 25 characters.
                            ADSCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomSummaryHostsList] ([TaskName] nvarchar(255),DomainName nvarchar(25), [Host Name] nvarchar(25))", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomScanOption") = False Then
                            ' Stores an integer option number per task and domain. It is separate
                            ' from tblDomainScanOption, which also carries the report name.
                            ADSCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomScanOption] ([TaskName] nvarchar(255),DomainName nvarchar(25), [Option Number] Integer)", , adExecuteNoRecords)
                        End If
                        'ADS- changes end

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList") = False Then
                            ' For the five resources of this case, the earlier block may already
                            ' have made a two-column table with this name. This guard then finds
                            ' it, and the four-column layout is created only when that block did
                            ' not run.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] ([TaskName] nvarchar(255), [Report Name] nvarchar(80),DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainScanOption") = False Then
                            ' Integer scan option per task, report and domain.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainScanOption] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), DomainName nvarchar(255), [Scan Option] Integer)", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblHostsListForObjectEnum") = False Then
                            ' Hosts queued for object enumeration, with the object type, an
                            ' integer host option and a profile name.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))", , adExecuteNoRecords)
                        End If
                        'ADS- changes begin
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblSharedFoldersList") = False Then
                            ' Shared folder entries store Include subFolders as bit, and Folder
                            ' Level is an integer depth.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSharedFoldersList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Server Name] nvarchar(255),  [Folder Path] nvarchar(255), [Folder Level] Integer, [Include subFolders] bit,DomainName nvarchar(255))", , adExecuteNoRecords)
                        End If
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblAccountsList") = False Then
                            ' Account names per task, report and server.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblAccountsList]([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Server Name] nvarchar(255),  [Account Name] nvarchar(255))", , adExecuteNoRecords)
                        End If
                        'ADS- changes end

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblReportHostInputSettings") = False Then
                            ' Records how hosts were supplied for a report: an integer option plus
                            ' an optional profile name and type.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblReportHostInputSettings] (DomainName nvarchar(255), [TaskName] nvarchar(255), [Report Name] nvarchar(55), [Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)", , adExecuteNoRecords)
                        End If

                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblConfigSettings") = False Then
                            ' A server name and an e-mail address, as plain text.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblConfigSettings] ([Server Name] nvarchar(255),[Email Address] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        ' The earlier guard for tblHostsCredential has already created it when
                        ' missing, so this test normally finds the table and the statement below
                        ' does not run.
                        If SQLTableExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName & "tblHostsCredential") = False Then
                            ADCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Host Name] nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        ' Checks the resource again after all creation. If TblExists still does
                        ' not report it, KillTableRes runs on the creation connection.
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            KillTableRes(ADSCon, lStrResName)
                        End If

                    ' For Domains, MakeDefaultSQLTablesWithRes runs first, before the four Domains
                    ' tables. The per-VM resources below call it after their own tables.
                    Case "Domains"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ' Domain summary rows store one attribute string per domain and host.
                            ADSCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Attribute] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ' Servers for Domains use the narrow 25/65/15 widths, unlike the
                            ' 255-wide servers table in the per-VM cases.
                            ADSCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                        End If
                    ' Evaluation settings need only one table.
                    Case "EvalSettings"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ' Domain name is limited to 32 characters here, while the DNS name
                            ' allows 255.
                            ADSCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblEvalInfo] (DomainName nvarchar(32), [Domain DNS Name] nvarchar(255))", , adExecuteNoRecords)
                        End If

                    ' Each per-VM resource from here on follows the same pattern under one
                    ' TblExists guard. It creates its own report tables, then the servers, domain
                    ' summary hosts list and profile computer list tables, then calls
                    ' MakeDefaultSQLTablesWithRes, then creates the AD servers table.
                    Case "CurrentStatus"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ' Same FLOAT-based layout as the current status table in the shared
                            ' schema above, so both resources can be written the same way.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblCurrentStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage (%)] FLOAT, [Memory Usage (MB)] FLOAT, [Up Time] nvarchar(100),  [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100),  [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", 128)

                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Runs after the resource's own tables and before the AD servers
                            ' table. In the Domains case it runs first instead.
                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                        End If

                    ' DVD drive data gets only its drive table plus the shared host tables.
                    Case "DVDDrive"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblVMDVDDriveInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", 128)

                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                        End If

                    ' Uses the same tblIntegerationServices spelling as the other cases.
                    Case "IntegrationServices"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblIntegerationServices] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' HardDisk is also in the first branch's list. With an existing database,
                    ' CheckResourceTables has already run and control still arrives here, where
                    ' the TblExists guard prevents the set from being created again.
                    Case "HardDisk"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHardDiskInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20),  [Location] nvarchar(255), [Maximum Disk Size (GB)] FLOAT, [Current File Size (GB)] FLOAT, [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHardDiskACL] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(50),[Hard Disk Name] nvarchar(255), [Location] nvarchar(255), [User Name] nvarchar(255), [Access Type] nvarchar(255), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' Snapshots create the two snapshot tables, the shared host tables, and then
                    ' the seven snapshot detail tables ending with the combined view.
                    Case "Snapshots"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotsInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotsACLInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(255), [Snapshot Name] nvarchar(255), [Snapshot Path] nvarchar(100), [User Name] nvarchar(255), [Access Type] nvarchar(10), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotMemoryInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotNetworkInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), [Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotReplicationInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotProcessorInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotIntegrationInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotManagementInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotAllInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [State] nvarchar(100) , [Memory] nvarchar(max), [Processor] nvarchar(max), [Integration Services] nvarchar(max), [Management Actions] nvarchar(max), [Status Recorded as on] DateTime)", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' Replication creates one report table plus the shared host tables.
                    Case "Replication"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblReplicationInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' Networking creates both the adapter status table and the advanced features
                    ' table.
                    Case "Networking"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblVMNetworkingStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50),  [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblAdvancedFeatures] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' Memory uses the FLOAT layout in MB, matching the shared schema.
                    Case "Memory"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblMemoryStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Startup Memory (MB)] FLOAT, [Dynamic Memory Enabled] nvarchar(10),[Minimum Memory (MB)] FLOAT, [Maximum Memory (MB)] FLOAT, [Assigned Memory (MB)] FLOAT, [Memory Demand (MB)] FLOAT, [Status] nvarchar(50), [Memory Buffer (%)] FLOAT, [Memory Weight] FLOAT, [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' Summary is also in the first branch's list, so with an existing database it
                    ' passes through CheckResourceTables before reaching this guard.
                    Case "Summary"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSummaryInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(255),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), [Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblManagementInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' Processor creates three tables (processor info, NUMA topology and
                    ' configuration), all with text columns.
                    Case "Processor"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProcessorInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20),  [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblNUMATopology] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblConfiguration] (DomainName nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' VMSettings has no report table of its own. It creates only the shared host
                    ' tables, the defaults and the AD servers table.
                    Case "VMSettings"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then

                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            MakeDefaultSQLTablesWithRes(ADSCon, lStrDsnName, lStrResName)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblADServers] (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' SavedProfiles ignores lStrResName and uses the fixed SCPRCOMP fragment for
                    ' both the guard and the two table names. Every component that shares these
                    ' profiles therefore finds them under the same names.
                    Case "SavedProfiles"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + "SCPRCOMP" + "tblSavedProfiles") = False Then
                            ' Each saved profile row stores a name, an integer type, a version
                            ' string and an Obsolete bit. Execute is called here with the command
                            ' text alone.
                            ADSCon.Execute("Create table [" & ADConnectionManager.GetSQLTablesName + "SCPRCOMPtblSavedProfiles] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Version] nvarchar(20), [Obsolete] bit)")
                            ' Profile details add an integer OS Type Mask, an IP address and a
                            ' data source for each domain and host in a profile.
                            ADSCon.Execute("Create table [" & ADConnectionManager.GetSQLTablesName + "SCPRCOMPtblSavedProfileDetails] ([Profile Name] nvarchar(150), [Profile Type] Integer, [OS Type Mask] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255), [IP Address] nvarchar(100), [Data Source] nvarchar(255))")
                        End If

                    ' HyperVMonitor builds its own copy of most report tables. It stores usage,
                    ' disk size and memory figures as text rather than FLOAT, so numbers must be
                    ' formatted before they are written.
                    Case "HyperVMonitor"
                        If TblExists(ADSCon, ADConnectionManager.GetSQLTablesName + lStrResName) = False Then
                            ' CPU Usage and Memory Usage have no unit in their names here and are
                            ' text, unlike the FLOAT columns with units in the CurrentStatus
                            ' layout.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblCurrentStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage] nvarchar(255), [Memory Usage] nvarchar(50), [Up Time] nvarchar(100),  [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100),  [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblVMDVDDriveInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblIntegerationServices] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ' Maximum and current disk size are 20-character text here instead of
                            ' FLOAT values in GB.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblHardDiskInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20),  [Location] nvarchar(255), [Maximum Disk Size] nvarchar(20), [Current File Size] nvarchar(20),  [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotsInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotMemoryInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , adExecuteNoRecords)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotNetworkInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), [Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotReplicationInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotProcessorInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotIntegrationInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSnapshotManagementInfo] (DomainName nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblReplicationInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblVMNetworkingStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100),  [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50),  [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblAdvancedFeatures] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", 128)
                            ' All memory figures, including the buffer and weight, are
                            ' 50-character text in this copy.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblMemoryStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50),[Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Assigned Memory] nvarchar(50), [Memory Demand] nvarchar(50), [Status] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", 128)
                            ' Notes is limited to 50 characters here, against 255 in the Summary
                            ' resource's table.
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblSummaryInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(50),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), [Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblManagementInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblProcessorInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20),  [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblNUMATopology] (DomainName nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                            ADSCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName + lStrResName & "tblConfiguration] (DomainName nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255),[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", 128)
                        End If

                End Select
                ' Set only after the Select Case finishes without an exception. A resource with no
                ' matching Case still returns True here because the connection opened.
                CheckSQLDBTables = True

            End If
            ' Also reached when ADSCon never opened, in which case it is still Nothing.
            CloseDBConnectionEx(ADSCon)
            ' ADCon is still open here for resources such as DomainList, HardDisk or Summary that
            ' took the first branch without the early return, so it is closed here as well.
            CloseDBConnectionEx(ADCon)

            ' Leaves before the error handler so the cleanup there does not repeat the cleanup
            ' above.
            Exit Function

        Catch Err1 As Exception
            ' Logs the error through the Visual Basic Err object, which the runtime fills from the
            ' caught exception, under this function's name. The result stays False unless it was
            ' set to True before the failure.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckSQLDBTables")
            ' Both connections are closed here because the exception may have come before the
            ' normal cleanup ran. A connection that was never opened arrives as Nothing.
            CloseDBConnectionEx(ADSCon)
            CloseDBConnectionEx(ADCon)
        End Try
        Exit Function

    End Function
#End Region

End Class
