' Creates, finds and upgrades the storage each named resource uses: a Jet file reached through
' late-bound ADO and ADOX, or prefixed tables in one SQL Server database. DbName maps a resource
' to a file path, and SingleSQLDbName and GetTableResName map it to a database name and a
' table-name part; all of them treat "." as the resource held in GStr_Resource. CheckDb and
' CheckSQLDBTables are the entry points: an existing store is upgraded by the CheckNewTables pair
' and seeded with defaults, and otherwise its schema is built. The existence probes open their own
' connections. Public fields carry the caller's current domain, host, VM, tab and task.
Option Strict Off
Option Explicit On
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports Hyper_V_Suite_Common
''' <summary>
''' The ProgId gives COM callers the name to create this class by. With Option Strict Off, the ADO
''' and ADOX objects made with CreateObject are called late-bound.
''' </summary>
<System.Runtime.InteropServices.ProgId("DataHandler_NET.DataHandler")> Public Class DataHandler
#Region "Properties & Members"
    'Publics
    Public GStrDomain As String
    ''' <summary>
    ''' The GStr_Host property reads and writes this same field, so code that uses either name sees
    ''' one host value.
    ''' </summary>
    Public GStrHost As String
    ''' <summary>
    ''' This is the backing field of Gstr_VM, so assigning either name changes the value the other
    ''' returns.
    ''' </summary>
    Public GstrVM As String
    ''' <summary>
    ''' CollectionKey reads the current tab to build its key. When the resource is Applications it
    ''' also overwrites this field with "Applications-Installed".
    ''' </summary>
    Public GStr_Tab As String
    Public GStr_FileName As String
    Public GFrm As Object
    Public Gstr_ExportFormat As String
    Public Gstr_ExportPath As String
    Public GStr_Interactive As String
    Public GGrid As Object
    Public IsComparison As Boolean
    Public Processing As Boolean
    Public GstrCustomDomainName As String
    Public Gstr_TableTimeStamp As String
    Private MblnDataCollected As Boolean
    Dim LStr_Menu As String
    Const MaxEvalRecords As Short = 10
    ''' <summary>
    ''' Passed as the source to WriteToLog by every handler in this class.
    ''' </summary>
    Public Const MODULE_NAME As String = "PelveraHyperVManagementSuite-MonitorAnalyzer-DataHandler"
    ''' <summary>
    ''' This is the backing field of EnumMode. Any integer is stored exactly as given, with no range
    ''' check on either side.
    ''' </summary>
    Private iEnumMode As Integer
    ''' <summary>
    ''' The list starts empty rather than as Nothing, so callers can add accounts through the getter
    ''' before they ever assign a list.
    ''' </summary>
    Private _Gstr_SelectedAccount As New List(Of String)
    ''' <summary>
    ''' DbName reads this field through Gstr_TaskName to build the per-task collector file name. It
    ''' must be set before the DataCollector path is requested.
    ''' </summary>
    Public GstrTaskName As String

    ''' <summary>
    ''' The getter returns the live list, so callers can add to it in place, while the setter
    ''' replaces the reference.
    ''' </summary>
    Public Property Gstr_SelectedAccount() As List(Of String)
        Get
            Return _Gstr_SelectedAccount
        End Get
        Set(ByVal value As List(Of String))
            ' After this assignment the caller and this instance hold the same list object, so
            ' later changes made on either side are seen by both.
            _Gstr_SelectedAccount = value
        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            ' This is a plain pass-through of iEnumMode, with no validation on read or write.
            EnumMode = iEnumMode
        End Get
        Set(ByVal value As Integer)
            iEnumMode = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps the public field GStrHost, so both names reach the same value.
    ''' </summary>
    Public Property GStr_Host() As String
        Get
            GStr_Host = GStrHost
        End Get
        Set(ByVal value As String)
            GStrHost = value
        End Set
    End Property

    Public Property GStr_Domain() As String
        Get
            GStr_Domain = GStrDomain
        End Get
        Set(ByVal value As String)
            GStrDomain = value
        End Set
    End Property

    Public Property Gstr_VM() As String
        Get
            ' This returns the public GstrVM field, so the property and the field always agree.
            Gstr_VM = GstrVM
        End Get
        Set(ByVal value As String)
            GstrVM = value
        End Set
    End Property

    ''' <summary>
    ''' Path and resource are kept in modGlob, not in this instance, so setting them here changes
    ''' what every other reader of modGlob sees.
    ''' </summary>
    Public Property GStr_Path() As String
        Get
            GStr_Path = modGlob.GStr_AppPath
        End Get
        Set(ByVal value As String)
            modGlob.GStr_AppPath = value
        End Set
    End Property

    Public Property Gstr_TaskName() As String
        Get
            ' DbName reads this for the DataCollector resource. With an empty task name the
            ' collector file becomes GStr_Path & "_HyperVCollector.lst", so every task without a
            ' name shares that one file.
            Gstr_TaskName = GstrTaskName
        End Get
        Set(ByVal value As String)
            GstrTaskName = value
        End Set
    End Property

    Public Property GStr_Resource() As String
        Get
            ' Each "." argument passed to CheckDb, DbName, GetTableResName, SingleSQLDbName or
            ' CheckSQLDBTables is replaced by this value at call time. Changing it therefore
            ' redirects all of those calls at once.
            GStr_Resource = modGlob.GStr_ResourceName
        End Get
        Set(ByVal value As String)
            modGlob.GStr_ResourceName = value
        End Set
    End Property
#End Region

#Region "Database related functions"
    ''' <summary>
    ''' Brings an existing Jet list file up to the layout CheckDb creates, adding only what is
    ''' missing. Errors are logged, not raised.
    ''' </summary>
    Private Sub CheckNewTables(ByRef strDBName As String, ByRef strResource As String)
        Dim LObj_Cn As Object = Nothing
        Try
            ' Only the file back end (value 0) is upgraded here, and every statement in this
            ' branch goes through the Jet provider.
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' This connection runs only the ALTER and CREATE statements. TableExists and
                ' FieldExists each open a second connection to the same file while this one stays
                ' open, so the file must allow more than one open connection.
                LObj_Cn = VB.CreateObject("ADODB.Connection")
                LObj_Cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBName)
                ' Both list resources share HyperVMain.lst, so they get the same upgrade: the
                ' IsHost column on the two AD tables and a tblHosts table, each added only when
                ' missing.
                If strResource = "DomainList" Then
                    ' The column is added only to a table that already exists. A file that lacks
                    ' tblADDomains is left without it, because this step never creates the AD
                    ' tables.
                    If Me.TableExists(strDBName, "tblADDomains") Then
                        If Me.FieldExists(strDBName, "tblADDomains", "IsHost") = False Then
                            ' 128 is adExecuteNoRecords: the statement returns no rows, so ADO
                            ' builds no recordset for it.
                            LObj_Cn.execute("ALTER TABLE [tblADDomains] ADD COLUMN  [IsHost] Text(5)", , adExecuteNoRecords)
                        End If
                    End If
                    If Me.TableExists(strDBName, "tblADServers") Then
                        If Me.FieldExists(strDBName, "tblADServers", "IsHost") = False Then
                            LObj_Cn.execute("ALTER TABLE [tblADServers] ADD COLUMN  [IsHost] Text(5)", , adExecuteNoRecords)
                        End If
                    End If

                    ' Unlike the two AD tables, tblHosts is created outright when absent. It gets
                    ' the same two columns that CheckDb gives it in a new file.
                    If Me.TableExists(strDBName, "tblHosts") = False Then
                        LObj_Cn.execute("Create Table [tblHosts] ([Host Name] Text(255),[Domain Name] Text(255))", , adExecuteNoRecords)
                    End If

                    ' Closing and returning here end the call, so the ServerList test below is
                    ' never reached for DomainList.
                    LObj_Cn.Close()
                    LObj_Cn = Nothing
                    Return
                End If
                ' This branch runs the same three steps as the DomainList branch, against the same
                ' file.
                If strResource = "ServerList" Then
                    If Me.TableExists(strDBName, "tblADDomains") Then
                        If Me.FieldExists(strDBName, "tblADDomains", "IsHost") = False Then
                            LObj_Cn.execute("ALTER TABLE [tblADDomains] ADD COLUMN  [IsHost] Text(5)", , adExecuteNoRecords)
                        End If
                    End If
                    If Me.TableExists(strDBName, "tblADServers") Then
                        If Me.FieldExists(strDBName, "tblADServers", "IsHost") = False Then
                            LObj_Cn.execute("ALTER TABLE [tblADServers] ADD COLUMN  [IsHost] Text(5)", , adExecuteNoRecords)
                        End If
                    End If

                    If Me.TableExists(strDBName, "tblHosts") = False Then
                        LObj_Cn.execute("Create Table [tblHosts] ([Host Name] Text(255),[Domain Name] Text(255))", , adExecuteNoRecords)
                    End If

                    LObj_Cn.Close()
                    LObj_Cn = Nothing
                    Return
                End If
            End If
        Catch L_Ex As Exception
            ' Inside a Catch block the VB Err object holds the caught exception's number and
            ' description. Any failure stops the remaining steps, and statements already run stay
            ' applied. A later call finds those changes already in place and skips them.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckNewTables")
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection to the file on each call rather than using one from the caller.
    ''' </summary>
    Private Function TableExists(ByVal strDBName As String, ByRef AStr_Table As String) As Boolean
        Dim LObj_Catalog As Object
        Dim LObj_Cn As Object = Nothing
        Dim LObj_Table As Object
        Dim LBln_TableFound As Boolean = False
        ' An empty path returns False without opening anything.
        If Len(strDBName) Then
            ' The ADOX.Table created here only holds the variable. The For Each below replaces it
            ' with each catalog entry in turn.
            LObj_Catalog = VB.CreateObject("ADOX.Catalog")
            LObj_Table = VB.CreateObject("ADOX.Table")
            LObj_Cn = VB.CreateObject("ADODB.Connection")
            LObj_Cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBName)
            ' Binding the catalog to the open connection lets ADOX read the file's schema through
            ' that connection.
            LObj_Catalog.ActiveConnection = LObj_Cn
            ' The loop does not stop at a match. It visits every entry, and the result is True
            ' when any one of them matched.
            For Each LObj_Table In LObj_Catalog.Tables
                ' Only entries of type "TABLE" count, so views and system tables are ignored. The
                ' name comparison uses the default binary compare, so it is case-sensitive.
                If LObj_Table.Type = "TABLE" Then
                    If LObj_Table.Name = AStr_Table Then
                        LBln_TableFound = True
                    End If
                End If
            Next
            LObj_Catalog = Nothing
            LObj_Table = Nothing
            CloseConnection(LObj_Cn)
            LObj_Cn = Nothing
        End If
        Return LBln_TableFound
    End Function

    ''' <summary>
    ''' Reports whether the column can be selected from the table in the Jet file. The result starts
    ''' as True.
    ''' </summary>
    Private Function FieldExists(ByVal strDBName As String, ByRef AStr_Table As String, ByRef AStr_Field As String) As Boolean
        ' From here on, any runtime error jumps to L_ErrorHandler, which sets the result from the
        ' error number.
        On Error GoTo L_ErrorHandler
        Dim LObj_Cn As Object = Nothing
        Dim LObj_Rec As Object = Nothing
        ' The default is True, because only specific error codes in the handler turn the result to
        ' False.
        Dim LBln_FieldExists As Boolean = True
        ' With the file back end and no path, the column is reported as present, so no ALTER TABLE
        ' is attempted.
        If ADConnectionManager.BackEndDatabase = 0 AndAlso Len(strDBName) = 0 Then Return LBln_FieldExists
        LObj_Cn = VB.CreateObject("ADODB.Connection")
        LObj_Rec = VB.CreateObject("ADODB.Recordset")
        LObj_Cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBName)
        ' The probe selects the column. If it does not exist, opening the recordset raises an
        ' error, which is handled below.
        LObj_Rec.Open("Select " & AStr_Field & " from " & AStr_Table, LObj_Cn, 3, 2)
        CloseRecordset(LObj_Rec, True)
        CloseConnection(LObj_Cn)
        LObj_Cn = Nothing
        LObj_Rec = Nothing
        ' Returning here keeps the success path from falling through into the handler below.
        Return LBln_FieldExists
L_ErrorHandler:
        ' Only these two error codes mark the column as missing. Any other error leaves the result
        ' True, so the caller skips the ALTER TABLE.
        If Err.Number = -2147217904 Or Err.Number = -2147217900 Then
            LBln_FieldExists = False
        End If
        ' The cleanup closes only the objects that were created and are still open, because the
        ' error may occur before either object exists.
        If Not LObj_Rec Is Nothing Then
            If LObj_Rec.State <> 0 Then
                LObj_Rec.Close()
            End If
            LObj_Rec = Nothing
        End If
        If Not LObj_Cn Is Nothing Then
            If LObj_Cn.State <> 0 Then
                LObj_Cn.Close()
            End If
            LObj_Cn = Nothing
        End If
        Return LBln_FieldExists
    End Function

    ''' <summary>
    ''' Makes sure the Jet file for a resource exists with its tables. An existing file is upgraded
    ''' and, for settings resources, seeded and returned as True; otherwise a new file is created
    ''' and filled.
    ''' </summary>
    Public Function CheckDb(ByVal AStr_Resource As String) As Boolean
        ' Every error below goes to L_ErrorHandler. Its Resume Next continues with the statement
        ' after the one that failed, so one bad statement never ends the function.
        On Error GoTo L_ErrorHandler
        Dim LObj_DB As Object
        Dim LStr_Err As String
        ' "." stands for the resource currently held in GStr_Resource. DbName, GetTableResName and
        ' SingleSQLDbName follow the same rule.
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        ' This True is the result of the early exit taken for existing settings files.
        CheckDb = True
        Dim lstr_DBPath As String
        ' For a resource that DbName does not list, this path is empty.
        lstr_DBPath = DbName(AStr_Resource)
        Select Case AStr_Resource
            ' Only these resources are upgraded in place. Every other resource goes straight to
            ' the creation steps below, whether or not its file already exists.
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList"
                ' Dir returns an empty string when the file is absent, so this branch runs only
                ' for an existing database file.
                If Len(Trim(Dir(lstr_DBPath))) Then
                    LObj_DB = VB.CreateObject("ADODB.Connection")
                    ' This connection stays open across CheckNewTables, which opens its own
                    ' connections to the same file. It is then handed to InsertDefaultRows for
                    ' seeding.
                    LObj_DB.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & lstr_DBPath)
                    CheckNewTables(lstr_DBPath, AStr_Resource)
                    Select Case AStr_Resource
                        Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                            If Len(Trim(Dir(lstr_DBPath))) Then
                                ' An existing settings file is seeded only when its tip or
                                ' property table is empty, so repeated calls add no duplicate
                                ' rows. Exit Function then returns the True set at the top.
                                InsertDefaultRows(LObj_DB)
                                LObj_DB.Close()
                                LObj_DB = Nothing
                                Exit Function
                            End If
                    End Select
                    ' DomainList and ServerList continue past this point into the creation steps
                    ' below. There, a CREATE TABLE for a table that already exists fails and the
                    ' handler passes over it.
                    LObj_DB.Close()
                    LObj_DB = Nothing
                End If
        End Select
        ' The result is set to False before creation, so an early exit after CreateMDB fails
        ' reports False.
        CheckDb = False
        If CreateMDB(lstr_DBPath) = False Then Exit Function
        ' The schema connection is opened only after CreateMDB has succeeded on the path.
        LObj_DB = VB.CreateObject("ADODB.Connection")
        LObj_DB.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & lstr_DBPath)
        Select Case AStr_Resource
            ' These four settings resources share HyperVMonitorInfo.src, so they get one combined
            ' schema holding filter, view, favorites, schedule, report-setting and archive tables.
            Case "Filter", "CustomView", "CustomReport", "Favorites"
                LObj_DB.execute("Create Table [tblFilter]        ([RLevel] Text(255), [Domain Name] Text(255), [Host Name] Text(255), [STab] Text(255), [Sno] Integer, [Conditions] Memo)")
                LObj_DB.execute("Create Table [tblCustomView]    ([RLevel] Text(255), [Domain Name] Text(255), [Host Name] Text(255), [STab] Text(255), [SFields] Memo )")
                LObj_DB.execute("Create Table [tblFavorites]     ([Domain Name] Text(25), [Host Name] Text(25))")
                LObj_DB.execute("Create Table [tblScheduleMast]  ([TaskName] Text(255), [Src Name] Text(255), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo)")
                LObj_DB.execute("Create Table [tblTipSetting] ([ShowTips] Text(1))")
                LObj_DB.execute("Create Table [tblCustomPropertySettings]       ([Property Name] Text(50), [Property Value] Text(50))")
                LObj_DB.execute("create table [tblUsefulKeys] ([Key Name] Text(255))")
                LObj_DB.execute("Create table tblCriteria1 (TaskName Text(255), ReportID Text(50), [Criteria1] Text (255))")
                LObj_DB.execute("Create table tblCriteria2 (TaskName Text(255), ReportID Text(50), [Criteria2] Text (255))")
                LObj_DB.execute("Create table tbltCustomList (TaskName Text(255), ReportID Text(50), [NodeText] Text (255), [NodeTag] Text(50))")
                LObj_DB.execute("Create table tblDomSummaryHostsList (TaskName Text(255),[Domain Name] Text(25), [Host Name] Text(25))")
                LObj_DB.execute("Create table tblDomScanOption (TaskName Text(255),[Domain Name] Text(25), [Option Number] Integer)")
                LObj_DB.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80),[Domain Name] Text(255), [Host Name] Text(255))")
                LObj_DB.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), [Domain Name] Text(255), [Scan Option] Integer)")
                LObj_DB.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))")
                LObj_DB.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), ReportID Text(50), [Server Name] TEXT(255),  [Account Name] TEXT(255))")
                LObj_DB.execute("Create table [tblReportHostInputSettings] ([Domain Name] Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)")
                'Archive DB
                InsertDefaultRows(LObj_DB)
                LObj_DB.execute("Create table [tblPrimaryKeyList] ([Report Name] Text(255),[Report Category] Text(255),[Key1] Text(255),[Key2] Text(255),[Key3] Text(255),[Key4] Text(255),[Key5] Text(255),[Key6] Text(255),[Key7] Text(255))")
                LObj_DB.execute("Create table [tblArchiveList] ([ArchiveName] Text(255),[ReportName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportCategory] Text(255),[ArchivedDate] Text(255),[ArchivedTime] Text(255))")
                LObj_DB.execute("Create table [tblArchiveHistory] ([ArchiveName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportName] Text(255),[ReportCategory] Text(255))")
                LObj_DB.execute("Create table [tblConfigSettings] ([Server Name] Text(255),[Email Address] Text(255))")
                LObj_DB.execute("Create Table [tblScheduledReports]  ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo,[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)")
                LObj_DB.execute("Create Table [tblSchedules]     ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number)")
                LObj_DB.execute("Create Table [tblScheduleTaskDetails] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [IsHostResource] Text(5), [IsScanProfile] Text(5))")
                LObj_DB.execute("Create Table [tblHostsCredential] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255),[User Name] Text(255),[Password] Text(255), [IsLocal] Text(2))")
                LObj_DB.execute("Create Table [tblScanProfile] ([TaskName] Text(255), [Report Name] Text(100),[ScanProfileName] Text(255))")
                LObj_DB.execute("Create Table [tblScheduleMain]  ([TaskName] Text(255))")

            ' A new list file gets the IsHost columns and tblHosts from the start. This is the
            ' same layout that CheckNewTables brings older list files up to.
            Case "DomainList", "ServerList"
                LObj_DB.execute("Create Table [tblDomains]       ([Domain Name] Text(25))")
                LObj_DB.execute("Create Table [tblServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))")
                LObj_DB.execute("Create Table [tblADDomains]       ([Domain Name] Text(25),[Forest Name] Text(100),[IsHost] Text(5))")
                LObj_DB.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15),[IsHost] Text(5))")
                LObj_DB.execute("Create Table [tblHosts] ([Host Name] Text(255),[Domain Name] Text(255))")
            Case "Domains"
                ' Every Domains file gets the shared error, status and comparison tables first.
                MakeDefaultTables(LObj_DB)
                LObj_DB.execute("Create Table [tblDomainSummary] ([Domain Name] Text(255), [Host Name] Text(255), [Attribute] Text(255))")
                LObj_DB.execute("Create table tblDomainSummaryHostsList ([Domain Name] Text(255), [Host Name] Text(255))")
                LObj_DB.execute("Create Table [tblServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))")
                LObj_DB.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))")
            ' This file holds the schedule definitions. Its tblHostsCredential has a Host Name
            ' column that the settings file's version of the table does not have.
            Case "MonitorSchedule"
                LObj_DB.execute("Create Table [tblScheduledReports]  ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo,[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)")
                LObj_DB.execute("Create Table [tblSchedules]     ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number)")
                LObj_DB.execute("Create Table [tblScheduleTaskDetails] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [IsHostResource] Text(5), [IsScanProfile] Text(5))")
                LObj_DB.execute("Create Table [tblHostsCredential] ([TaskName] Text(255), [Report Name] Text(100),[Host Name] Text(255),[Domain Name] Text(255),[User Name] Text(255),[Password] Text(255), [IsLocal] Text(2))")
                LObj_DB.execute("Create Table [tblScanProfile] ([TaskName] Text(255), [Report Name] Text(100),[ScanProfileName] Text(255))")
                LObj_DB.execute("Create Table [tblScheduleMain]  ([TaskName] Text(255))")
                LObj_DB.execute("Create Table [tblScheduleInterval] ([TaskName] Text(255),[Interval] Integer ,[Unit] Text(255),[IsSystemStartup] Text(5))")
                LObj_DB.execute("Create Table [tblSelectedCounters] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Task Name] Text(255),[Counter Name] memo,[Counter Variable] memo,[Counters] Text(255),[Counter Path] memo)")
            Case "EvalSettings"
                LObj_DB.execute("Create Table [tblEvalInfo] ([Domain Name] Text(32), [Domain DNS Name] Text(255))")
                LObj_DB.execute("Create Table [tblEvalComputerInfo] ([Domain Name] Text(255), [Server Name] Text(255))")
            ' Each monitor table pairs the domain and host columns with a Date column for the
            ' sample time and FLOAT or Integer counter columns. The VM tables add a VM Name column
            ' between them.
            Case "LiveMonitor"
                LObj_DB.execute("Create Table [tblLiveMonitor] ([Domain Name] Text(255), [Host Name] Text(255), [Variables] Text(255))")
                LObj_DB.execute("Create Table [tblVMMonitorProcessor] ([Domain Name] Text(255), [Host Name] Text(255),[VM Name] Text(255),[Time Stamped Recorded] Date,[Instance Name] memo, [Guest Run Time (%)] FLOAT,[Hypervisor Run Time (%)] FLOAT,[Idle Run Time (%)] FLOAT,[Total Run Time (%)] FLOAT)")
                LObj_DB.execute("Create Table [tblVMMonitorMemory] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255) , [Time Stamped Recorded] Date,[Instance Name] memo, [Average Pressure (%)] FLOAT, [Current Pressure (%)] FLOAT, [Maximum Pressure (%)] FLOAT,[Minimum Pressure (%)] FLOAT,[Guest Visible Physical Memory] FLOAT, [Memory Available(%)] FLOAT, [Memory Usuage] FLOAT)")
                LObj_DB.execute("Create Table [tblVMMonitorNetwork] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Time Stamped Recorded] Date,[Instance Name] memo, [Bytes (sec)] FLOAT,[Bytes Sent (sec)] FLOAT, [Bytes Received (sec)] FLOAT)")
                LObj_DB.execute("Create Table [tblVMMonitorStorage] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Time Stamped Recorded] Date,[Instance Name] memo, [Read Bytes (sec)] FLOAT, [Write Bytes (sec)] FLOAT, [Read Count] FLOAT,[Write Count] FLOAT,[Maximum Disk Size (GB)] Integer, [Availiable Disk Size (GB)] Integer, [Free Disk Size (%)] Integer)")
                LObj_DB.execute("Create Table [tblHostMonitorProcessor] ([Domain Name] Text(255),[Host Name] Text(255),[Time Stamped Recorded] Date,[Instance Name] memo, [Guest Run Time (%)] FLOAT, [Hypervisor Run Time (%)] FLOAT, [Idle Run Time (%)] FLOAT, [Total Run Time (%)] FLOAT)")
                LObj_DB.execute("Create Table [tblHostMonitorMemory] ([Domain Name] Text(255),[Host Name] Text(255),[Time Stamped Recorded] Date,[Instance Name] memo, [Available Memory] FLOAT,[Pages Sec] FLOAT,[Total Physical Memory] Integer, [Physical Memory(in use)] Integer, [Memory Usage (%)] Integer, [Available Memory (%)] Integer)")
                LObj_DB.execute("Create Table [tblHostMonitorNetworking] ([Domain Name] Text(255),[Host Name] Text(255),[Time Stamped Recorded] Date,[Instance Name] memo, [Bytes Total (sec)] FLOAT,[Output Queue Length] FLOAT,[Network Usage (%)] Integer, [Current BandWidth] Integer, [Bytes Sent(sec)] FLOAT, [Bytes Recieved(sec)] FLOAT)")
                LObj_DB.execute("Create Table [tblHostMonitorStorage] ([Domain Name] Text(255), [Host Name] Text(255), [Time Stamped Recorded] Date, [Instance Name] memo, [Current Disk Queue Length] FLOAT, [Average Disk Read (sec)] FLOAT,[Average Disk Transfers (sec)] FLOAT,[Average Disk Write (sec)] FLOAT, [Disk Bytes(sec)] FLOAT, [Disk Transfer(sec)] FLOAT, [Total Space] Integer, [Available Space] Integer, [Free Space (%)] Integer)")
            ' The Obsolete column uses the Jet YesNo type, while the SQL Server version of this
            ' table uses bit.
            Case "SavedProfiles"
                LObj_DB.Execute("Create table [tblSavedProfiles] ([Profile Name] Text(150), [Profile Type] Number, [Version] Text(20), [Obsolete] YesNo)")
                LObj_DB.Execute("Create table [tblSavedProfileDetails] ([Profile Name] Text(150), [Profile Type] Number, [OS Type Mask] Number, [Domain Name] Text(255), [Host Name] Text(255), [IP Address] Text(100), [Data Source] Text(255))")
        End Select
        ' This close runs only on the creation path. A statement that failed inside the Select
        ' still leads here through Resume Next.
        LObj_DB.Close()
        ' This line is reached even when individual statements failed, because Resume Next skips
        ' them. From this result alone, a caller cannot tell a complete schema from a partial one.
        CheckDb = True
        Exit Function
' Resume Next skips any failing statement, such as a CREATE TABLE for a table that already exists,
' and runs the next one. Only an explicit False from CreateMDB makes this function return False.
L_ErrorHandler:
        LStr_Err = Err.Description
        Resume Next
    End Function

    ''' <summary>
    ''' Maps a resource name to the full path of its Jet file, which is GStr_Path followed by a
    ''' fixed file name. Resources that map to the same file share it, so their table names must not
    ''' clash.
    ''' </summary>
    Function DbName(ByVal AStr_Resource As String) As String
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites"
                ' Each path is GStr_Path plus a fixed file name with no separator added, so
                ' GStr_Path must end with one. For example, "Data\" gives
                ' "Data\HyperVMonitorInfo.src".
                DbName = GStr_Path & "HyperVMonitorInfo.src"
            ' Both list resources point to one file, which is why CheckNewTables gives them the
            ' same upgrade.
            Case "DomainList", "ServerList"
                DbName = GStr_Path & "HyperVMain.lst"
            ' The .ark, .lst, .src and .dat endings are only file names here. CheckDb and the
            ' probes open every file with the same Jet provider.
            Case "Domains"
                DbName = GStr_Path & "HyperVMonitorDom.ark"
            Case "Applications"
                DbName = GStr_Path & "HyperVMonitorApplication.ark"
            Case "TempScheduleInfo"
                DbName = GStr_Path & "MonitortmpSchduleInfo.ark"
            Case "Enumerator"
                DbName = GStr_Path & "Enumeration.ark"
            Case "DataCollector"
                ' The collector file is per task. With GStr_Path "Data\" and Gstr_TaskName
                ' "Nightly", the name is "Data\Nightly_HyperVCollector.lst".
                DbName = GStr_Path & Gstr_TaskName & "_HyperVCollector.lst"
            Case "MonitorSchedule"
                DbName = GStr_Path & "ScheduleMonitor.lst"
            Case "LiveMonitor"
                DbName = GStr_Path & "HyperVLiveMonitorInfo.lst"
            Case "PerformanceReports"
                DbName = GStr_Path & "MonitorPerfReport.ark"
            Case "EvalSettings"
                ' EvalSettings has no file name, so callers get the same empty result as for a
                ' resource that is not listed.
                DbName = ""
            Case "SavedProfiles"
                DbName = GStr_Path & "SavedProfiles.dat"
            ' Unknown resources, like EvalSettings above, map to an empty name.
            Case Else
                DbName = ""
        End Select
    End Function

    ''' <summary>
    ''' Seeds the tip flag and the default custom properties through a connection the caller opened
    ''' and still owns.
    ''' </summary>
    Private Sub InsertDefaultRows(ByRef AConnection As Object)
        ' One recordset object is reused for both tables and closed between the two reads.
        Dim LObj_Rec As Object = Nothing
        ' With the file back end, the recordset is opened directly on the caller's connection. Any
        ' other back end goes through mGlob.OpenRecordsetEx.
        If ADConnectionManager.BackEndDatabase = 0 Then
            LObj_Rec = VB.CreateObject("ADODB.Recordset")
            ' A forward-only recordset is enough, because only EOF and BOF are read from it.
            LObj_Rec.Open("Select * from [tblTipSetting]", AConnection, modGlob.CursorTypeEnum.adOpenForwardOnly, modGlob.LockTypeEnum.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(AConnection, LObj_Rec, "Select * from [tblTipSetting]")
        End If
        ' EOF and BOF both True means the table has no rows.
        If LObj_Rec.EOF And LObj_Rec.bof Then
            ' The insert names no columns, so it relies on tblTipSetting having exactly one
            ' column. The property rows below rely in the same way on two columns, name then
            ' value.
            AConnection.execute("insert into [tblTipSetting] values ('Y')")
        End If
        ' Closing the recordset first lets the same object open tblCustomPropertySettings next.
        LObj_Rec.Close()
        If ADConnectionManager.BackEndDatabase = 0 Then
            LObj_Rec.Open("Select * from [tblCustomPropertySettings]", AConnection, modGlob.CursorTypeEnum.adOpenForwardOnly, modGlob.LockTypeEnum.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(AConnection, LObj_Rec, "Select * from tblCustomPropertySettings")
        End If
        ' All five checks read the same recordset, opened before any insert and never requeried.
        ' So the five default properties are added together when the table was empty at open, and
        ' none are added if it held any row at all.
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into tblCustomPropertySettings values ('ShowActionPane','Y')")
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into tblCustomPropertySettings values ('AutoHideMode','Y')")
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into tblCustomPropertySettings values ('ActionPaneAlertMSG','Y')")
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into tblCustomPropertySettings values ('ShowConfigPane','Y')")
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into tblCustomPropertySettings values ('Startup','Y')")
        ' The connection itself is left open, because it belongs to the caller, who closes it.
        LObj_Rec.Close()
        LObj_Rec = Nothing
    End Sub

    ''' <summary>
    ''' Creates the error, status and comparison tables on the caller's connection without building
    ''' recordsets.
    ''' </summary>
    Public Sub MakeDefaultTables(ByRef AObj_Cn As Object)
        ' There is no handler here, so a failure goes back to the caller. Under CheckDb's Resume
        ' Next, execution continues after the MakeDefaultTables call itself. A failing tblError
        ' statement therefore also skips tblStatus and tblComparison.
        AObj_Cn.execute("Create Table [tblError]  (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)", , adExecuteNoRecords)
        AObj_Cn.execute("Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2),[ReportDate] Text(100))", , adExecuteNoRecords)
        AObj_Cn.execute("Create Table [tblComparison] (Category Text(255), Property Text(255), Value1 Memo, Value2 Memo, Value3 Memo, Value4 Memo, Value5 Memo, Value6 Memo, Sno Integer)", , adExecuteNoRecords)
    End Sub
#End Region

#Region "Collection Key"

    ''' <summary>
    ''' Maps GStr_Resource and GStr_Tab to the collection key. Services and Applications ignore the
    ''' tab.
    ''' </summary>
    Public Function CollectionKey() As String
        ' The key is built from the shared fields, not from arguments, so GStr_Resource and
        ' GStr_Tab must be set before the call.
        Dim LStr_Tab As String
        ' For Services the result is always "Services", whatever the current tab holds.
        If GStr_Resource = "Services" Then
            LStr_Tab = "Services"
        ElseIf GStr_Resource = "Applications" Then
            ' Side effect: for Applications the current tab is overwritten, so callers see
            ' GStr_Tab changed after this call.
            GStr_Tab = "Applications-Installed"
            LStr_Tab = "Applications"
        Else
            Select Case GStr_Tab
                ' Three user tabs share one key, so "Users-General", "Users-Status" and
                ' "Users-Logon" all give "General".
                Case "Users-General", "Users-Status", "Users-Logon"
                    LStr_Tab = "General"
                ' The group tabs keep the part after "Users-", which the Case Else rule would also
                ' give. Listing them here fixes the key even if the tab text changes.
                Case "Users-User-Groups"
                    LStr_Tab = "User-Groups"
                Case "Users-Group-Members"
                    LStr_Tab = "Group-Members"
                ' The three resource tabs collapse to the single key "Resources", so they share
                ' one collection.
                Case "Resources-Shares", "Resources-Disks", "Resources-Others"
                    LStr_Tab = "Resources"
                ' The two codec tabs share "Components-Codecs". Other component tabs fall to the
                ' Case Else rule and keep their own name, for example "Components-Processors".
                Case "SystemInfos-Components-Audio Codecs", "SystemInfos-Components-Video Codecs"
                    LStr_Tab = "Components-Codecs"
                Case Else
                    ' Everything after the first "-" is kept. "SystemInfos-Components-Processors"
                    ' gives "Components-Processors" and "Hardware-Disks" gives "Disks". With no
                    ' "-", InStr returns 0 and the whole tab is returned.
                    LStr_Tab = Mid(GStr_Tab, InStr(GStr_Tab, "-") + 1)
            End Select
        End If
        CollectionKey = LStr_Tab
    End Function

#End Region

#Region "New Database related functions"

    ''' <summary>
    ''' SQL Server counterpart of CheckNewTables, where table names carry GetSQLTablesName plus the
    ''' resource prefix. Errors are logged, not raised.
    ''' </summary>
    Private Sub CheckNewTablesSQL(ByRef strDBName As String, ByRef strResource As String)
        ' The connection starts as Nothing, so the Finally block has a defined value to pass to
        ' CloseDBConnectionEx even when no connection was opened.
        Dim LObj_Cn As Object = Nothing
        Dim lStr_ResName As String = String.Empty
        Try
            ' This is the resource part of every table name. "DomainList" and "ServerList" both
            ' give "MainDB", so both upgrade the same set of tables.
            lStr_ResName = GetTableResName(strResource)
            ' A resource without a table prefix has nothing to upgrade.
            If String.IsNullOrEmpty(lStr_ResName) Then Exit Sub
            ' Only the SQL Server back end is handled. For any other back end the call does
            ' nothing.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                ' Here strDBName is a database name, not a file path. A connection that will not
                ' open ends the call without logging.
                If Not mGlob.OpenDBConnectionEx(LObj_Cn, strDBName) Then Exit Sub
                If strResource = "DomainList" Then
                    ' TableExistsSQL compares the plain name. FieldExistsSQL receives the name in
                    ' brackets because it places the table name straight into a SELECT.
                    If Me.TableExistsSQL(strDBName, ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADDomains") Then
                        If Me.FieldExistsSQL(strDBName, "[" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADDomains]", "IsHost") = False Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADDomains] add [IsHost] nvarchar(5)")
                        End If
                    End If
                    If Me.TableExistsSQL(strDBName, ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADServers") Then
                        If Me.FieldExistsSQL(strDBName, "[" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADServers]", "IsHost") = False Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADServers] add [IsHost] nvarchar(5)")
                        End If
                    End If
                    ' tblHosts is looked up by the same prefixed name that is used to create it.
                    If Me.TableExistsSQL(strDBName, ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblHosts") = False Then
                        LObj_Cn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblHosts] ([Host Name] nvarchar(255),[Domain Name] nvarchar(255))")
                    End If
                    ' The connection is closed here, and the Finally block still runs on the way
                    ' out.
                    LObj_Cn.Close()
                    LObj_Cn = Nothing
                    Return
                End If
                If strResource = "ServerList" Then
                    If Me.TableExistsSQL(strDBName, ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADDomains") Then
                        If Me.FieldExistsSQL(strDBName, "[" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADDomains]", "IsHost") = False Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADDomains] add [IsHost] nvarchar(5)")
                        End If
                    End If
                    If Me.TableExistsSQL(strDBName, ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADServers") Then
                        If Me.FieldExistsSQL(strDBName, "[" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADServers]", "IsHost") = False Then
                            LObj_Cn.execute("alter Table [" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblADServers] add [IsHost] nvarchar(5)")
                        End If
                    End If
                    If Me.TableExistsSQL(strDBName, ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblHosts") = False Then
                        LObj_Cn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & lStr_ResName & "tblHosts] ([Host Name] nvarchar(255),[Domain Name] nvarchar(255))")
                    End If
                    LObj_Cn.Close()
                    LObj_Cn = Nothing
                    Return
                End If
            End If
        Catch ex As Exception
            ' Any failure stops the remaining steps and is only logged. Changes already executed
            ' stay in the database.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckNewTablesSQL")
        Finally
            ' Finally runs after the Return and Exit Sub paths too, so the close step runs on
            ' every exit under SQL Server.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                CloseDBConnectionEx(LObj_Cn)
                LObj_Cn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Looks the table up through ADOX on a SQL connection opened by database name. Only entries of
    ''' type "TABLE" with the exact name match.
    ''' </summary>
    Private Function TableExistsSQL(ByVal strDBName As String, ByRef AStr_Table As String) As Boolean
        Dim LObj_Catalog As Object
        Dim LObj_Cn As Object = Nothing
        Dim LObj_Table As Object
        Dim LBln_TableFound As Boolean = False
        ' An empty database name skips the lookup and returns False.
        If Len(strDBName) Then
            LObj_Catalog = VB.CreateObject("ADOX.Catalog")
            LObj_Table = VB.CreateObject("ADOX.Table")
            ' A connection that cannot be opened reports the table as absent.
            If mGlob.OpenDBConnectionEx(LObj_Cn, strDBName) = False Then GoTo L_Exit
            LObj_Catalog.ActiveConnection = LObj_Cn
            ' As in TableExists, every entry is visited, and a match on any one sets the result.
            For Each LObj_Table In LObj_Catalog.Tables
                If LObj_Table.Type = "TABLE" Then
                    If LObj_Table.Name = AStr_Table Then
                        LBln_TableFound = True
                    End If
                End If
            Next
            LObj_Catalog = Nothing
            LObj_Table = Nothing
        End If
L_Exit:
        CloseDBConnectionEx(LObj_Cn)
        LObj_Cn = Nothing
        Return LBln_TableFound
    End Function

    ''' <summary>
    ''' Probes a column in the named SQL database. If the connection or the recordset cannot be
    ''' opened, the column is reported as missing.
    ''' </summary>
    Private Function FieldExistsSQL(ByVal strDBName As String, ByRef AStr_Table As String, ByRef AStr_Field As String) As Boolean
        On Error GoTo L_ErrorHandler
        Dim LObj_Cn As Object = Nothing
        Dim LObj_Rec As Object = Nothing
        Dim LBln_FieldExists As Boolean = True
        ' Unlike FieldExists, a connection that will not open reports the column as missing.
        ' CheckNewTablesSQL then goes on to run its ALTER TABLE.
        If mGlob.OpenDBConnectionEx(LObj_Cn, strDBName) Then
            ' The field and table go into the SELECT as given, so the caller brackets any table
            ' name that needs it.
            If mGlob.OpenRecordsetEx(LObj_Cn, LObj_Rec, "Select " & AStr_Field & " from " & AStr_Table) Then
                LBln_FieldExists = True
            Else
                LBln_FieldExists = False
            End If
        Else
            LBln_FieldExists = False
        End If
        ' The success path closes both objects through the mGlob helpers and returns before
        ' reaching the handler.
        CloseRecordsetEx(LObj_Rec)
        CloseDBConnectionEx(LObj_Cn)
        LObj_Cn = Nothing
        LObj_Rec = Nothing
        Return LBln_FieldExists
L_ErrorHandler:
        ' Within the handler only this code clears the result, and an error with any other code
        ' leaves it True. A recordset that simply fails to open already set False above.
        If Err.Number = -2147217904 Then
            LBln_FieldExists = False
        End If
        If Not LObj_Rec Is Nothing Then
            If LObj_Rec.State <> 0 Then
                LObj_Rec.Close()
            End If
            LObj_Rec = Nothing
        End If
        If Not LObj_Cn Is Nothing Then
            If LObj_Cn.State <> 0 Then
                LObj_Cn.Close()
            End If
            LObj_Cn = Nothing
        End If
        Return LBln_FieldExists
    End Function

    ''' <summary>
    ''' Makes sure the shared SQL Server database and this resource's prefixed tables exist,
    ''' creating the database when missing.
    ''' </summary>
    Public Function CheckSQLDBTables(ByVal AStr_Resource As String) As Boolean
        ' Two connections are kept apart: LObj_ResSqlConn serves the upgrade path and
        ' LObj_SingleSqlConn serves the creation path. Both are closed at L_Exit or in the Catch.
        Dim LObj_SingleSqlConn As Object = Nothing
        Dim LObj_ResSqlConn As Object = Nothing
        Dim LStr_SingleSQLDbName As String
        Dim lstr_Err As String = String.Empty
        ' True is the result for the upgrade path's early exits, including a connection that fails
        ' to open at the start.
        CheckSQLDBTables = True
        Try
            If AStr_Resource = "." Then AStr_Resource = GStr_Resource
            LStr_SingleSQLDbName = SingleSQLDbName(AStr_Resource)
            ' Existence is checked once here, and the upgrade decision below uses this value.
            Dim lBln_SINGLESQLDBExists As Boolean = CheckSQLExistence(LStr_SingleSQLDbName)
            ' For a resource with no mapping this is empty. The prefix checks below then look for
            ' any object whose name starts with GetSQLTablesName alone.
            Dim Lstr_ResName As String = GetTableResName(AStr_Resource)
            Select Case AStr_Resource
                ' Only these resources can take the upgrade path. The rest go straight to the
                ' creation steps, which skip their table set when the prefix already exists.
                Case "Filter", "CustomView", "CustomReport", "Favorites", "DomainList", "ServerList", "SavedProfiles"
                    If lBln_SINGLESQLDBExists Then
                        ' If the connection fails, the jump to L_Exit returns True without
                        ' creating anything.
                        If mGlob.OpenDBConnectionEx(LObj_ResSqlConn, LStr_SingleSQLDbName) = False Then GoTo L_Exit
                        ' Filter, DomainList and ServerList are upgraded whenever the database
                        ' exists. The other resources are upgraded only when an object whose name
                        ' starts with their prefix is already there.
                        If AStr_Resource = "Filter" Or AStr_Resource = "DomainList" Or AStr_Resource = "ServerList" Or ResourceTableExistsSQL(LObj_ResSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName) Then
                            ' CheckNewTablesSQL acts only for DomainList and ServerList. For the
                            ' other resources here it returns without changing anything.
                            CheckNewTablesSQL(LStr_SingleSQLDbName, AStr_Resource)
                            Select Case AStr_Resource
                                Case "Filter", "CustomView", "CustomReport", "Favorites"
                                    ' Settings resources get their default rows here and leave
                                    ' with True, skipping the creation steps below.
                                    If lBln_SINGLESQLDBExists Then
                                        ' Seeding an existing database adds defaults only to empty
                                        ' tables, so calling this again adds no duplicates.
                                        InsertDefaultRowsWithRes(LObj_ResSqlConn, Lstr_ResName)
                                        LObj_ResSqlConn.Close()
                                        LObj_ResSqlConn = Nothing
                                        GoTo L_Exit
                                    End If
                            End Select
                        End If
                    End If
            End Select
            ' The result is reset here and set back to True only once the tables are in place.
            CheckSQLDBTables = False
            If Not lBln_SINGLESQLDBExists Then
                ' A missing database is created first, and if that fails the function ends with
                ' False.
                If CreateSQLDatabase(LStr_SingleSQLDbName) = False Then Exit Function
            End If
            lBln_SINGLESQLDBExists = CheckSQLExistence(LStr_SingleSQLDbName)
            ' If this connection cannot be opened, the function returns the False set above.
            If mGlob.OpenDBConnectionEx(LObj_SingleSqlConn, LStr_SingleSQLDbName) Then
                Select Case AStr_Resource
                    Case "DomainList", "ServerList"
                        ' The whole set is created only when no object with this resource's prefix
                        ' exists yet.
                        If ResourceTableExistsSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName) = False Then
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomains]([Domain Name] nvarchar(255))")
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))")
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblADDomains]([Domain Name] nvarchar(255),[Forest Name] nvarchar(100),[IsHost] nvarchar(5))")
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblADServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255),[IsHost] nvarchar(5))")
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblHosts] ([Host Name] nvarchar(255),[Domain Name] nvarchar(255))")
                        End If
                    ' The settings resources share the "Info" prefix, so this set is built once
                    ' per database and skipped by every later settings resource.
                    Case "Filter", "CustomView", "CustomReport", "Favorites"
                        If ResourceTableExistsSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName) = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))")
                            LObj_SingleSqlConn.execute("Create table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))")
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))")
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))")
                            LObj_SingleSqlConn.execute("Create table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblIntegerationServices] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)")
                            ' The reporter's readers share these "Info" tables and ask for DomainName.
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblFilter]([RLevel] nvarchar(255), DomainName nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [Sno] Integer, [Conditions] nvarchar(max))")
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCustomView] ([RLevel] nvarchar(255), DomainName nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [SFields] nvarchar(max) )")
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblFavorites](DomainName nvarchar(25), [Host Name] nvarchar(25))")
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblTipSetting] ([ShowTips] nvarchar(1))")
                            LObj_SingleSqlConn.Execute("create table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblUsefulKeys] ([Key Name] nvarchar(255))")
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCustomPropertySettings]       ([Property Name] nvarchar(50), [Property Value] nvarchar(50))")
                            ' Seeding comes after tblTipSetting and tblCustomPropertySettings are
                            ' created, because it reads and fills those two tables.
                            InsertDefaultRowsWithRes(LObj_SingleSqlConn, Lstr_ResName)
                        End If
                    Case "MonitorSchedule"
                        ' The value is captured before any table is created, so at the end it
                        ' still shows whether the prefix was new on entry.
                        Dim lBln_ResTablesExist As Boolean = ResourceTableExistsSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName)
                        If lBln_ResTablesExist = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))")
                            LObj_SingleSqlConn.execute("Create table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))")
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))")
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))")
                            LObj_SingleSqlConn.execute("Create table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblIntegerationServices] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50),  [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)")
                        End If
                        ' From here each table is checked by its exact name, so a table missing
                        ' from an existing schedule database is added without touching the others.
                        ' Only the five tables above depend on the prefix check.
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblSelectedCounters") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblSelectedCounters] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255),[VM Name] nvarchar(255),[Task Name] nvarchar(255),[Counter Name] nvarchar(max),[Counter Variable] nvarchar(max),[Counters] nvarchar(255),[Counter Path] nvarchar(max))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScheduledReports") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), [Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblSchedules") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblSchedules]     ([TaskName] nvarchar(255), [Src Name] nvarchar(255), [RLevel] nvarchar(25), [STab] nvarchar(50), [Option] nvarchar(50), [Host Input Option] Integer)")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScheduleTaskDetails") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScheduleTaskDetails] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [IsHostResource] nvarchar(5), [IsScanProfile] nvarchar(5))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblSelectedHosts") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblSelectedHosts] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Host Name] nvarchar(255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScanProfile") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScanProfile] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[ScanProfileName] nvarchar(255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScheduleMain") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScheduleMain]  ([TaskName] nvarchar(255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblHostsCredential") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Host Name] nvarchar(255),[Domain Name] nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255), [IsLocal] nvarchar(2))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblFilter") = False Then
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblFilter]([RLevel] nvarchar(255), [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [Sno] Integer, [Conditions] nvarchar(max))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCustomView") = False Then
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCustomView] ([RLevel] nvarchar(255), [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [STab] nvarchar(255), [SFields] nvarchar(max) )")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblFavorites") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblFavorites]([Domain Name] nvarchar(25), [Host Name] nvarchar(25))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblTipSetting") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblTipSetting] ([ShowTips] nvarchar(1))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblUsefulKeys") = False Then
                            LObj_SingleSqlConn.Execute("create table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblUsefulKeys] ([Key Name] nvarchar(255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCustomPropertySettings") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCustomPropertySettings]       ([Property Name] nvarchar(50), [Property Value] nvarchar(50))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCriteria1") = False Then
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCriteria1] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria1] nvarchar (255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCriteria2") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblCriteria2] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria2] nvarchar (255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tbltCustomList") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tbltCustomList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Nodenvarchar] nvarchar (255), [NodeTag] nvarchar(50))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomSummaryHostsList") = False Then
                            LObj_SingleSqlConn.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomSummaryHostsList] ([TaskName] nvarchar(255),[Domain Name] nvarchar(25), [Host Name] nvarchar(25))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomScanOption") = False Then
                            LObj_SingleSqlConn.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomScanOption] ([TaskName] nvarchar(255),[Domain Name] nvarchar(25), [Option Number] Integer)")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomainSummaryHostsList") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomainSummaryHostsList] ([TaskName] nvarchar(255), [Report Name] nvarchar(80),[DomainName] nvarchar(255), [Host Name] nvarchar(255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomainScanOption") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomainScanOption] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), [DomainName] nvarchar(255), [Scan Option] Integer)")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblHostsListForObjectEnum") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblReportHostInputSettings") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblReportHostInputSettings] ([Domain Name] nvarchar(255), [TaskName] nvarchar(255), [Report Name] nvarchar(55), [Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblConfigSettings") = False Then
                            LObj_SingleSqlConn.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblConfigSettings] ([Server Name] nvarchar(255),[Email Address] nvarchar(255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblHostsCredential") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100),[Host Name] nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255))")
                        End If
                        If TableExistsScheduleSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScheduleInterval") = False Then
                            LObj_SingleSqlConn.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblScheduleInterval] ([TaskName] nvarchar(255),[Interval] Integer ,[Unit] nvarchar(255),[IsSystemStartup] nvarchar(5))")
                        End If
                        ' Defaults are seeded only when the prefix was new on entry. An existing
                        ' schedule database gets its missing tables but no new rows.
                        If lBln_ResTablesExist = False Then
                            InsertDefaultRowsWithRes(LObj_SingleSqlConn, Lstr_ResName)
                        End If
                    Case "Domains"
                        If ResourceTableExistsSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName) = False Then
                            ' MakeDefaultSQLTablesWithRes logs its own failures, so a problem with
                            ' tblError, tblStatus or tblComparison does not stop the four tables
                            ' after it.
                            MakeDefaultSQLTablesWithRes(LObj_SingleSqlConn, LStr_SingleSQLDbName, Lstr_ResName)
                            LObj_SingleSqlConn.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomainSummary] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Attribute] nvarchar(255))")
                            LObj_SingleSqlConn.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))")
                            LObj_SingleSqlConn.execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblServers]([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))")
                            LObj_SingleSqlConn.execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255))")
                        End If
                    ' The SQL layout for EvalSettings has only tblEvalInfo, created once per
                    ' prefix.
                    Case "EvalSettings"
                        If ResourceTableExistsSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & Lstr_ResName) = False Then
                            LObj_SingleSqlConn.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & Lstr_ResName & "tblEvalInfo] ([Domain Name] nvarchar(32), [Domain DNS Name] nvarchar(255))")
                        End If
                    ' LiveMonitor creates nothing here, yet it still ends with True once the
                    ' connection has opened.
                    Case "LiveMonitor"
                    Case "SavedProfiles"
                        ' These two tables carry a fixed name part instead of the resource prefix,
                        ' so the check uses that full name rather than "MonitorSavedProfiles".
                        If ResourceTableExistsSQL(LObj_SingleSqlConn, ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfiles") = False Then
                            LObj_SingleSqlConn.execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfiles] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Version] nvarchar(20), [Obsolete] bit)")
                            LObj_SingleSqlConn.execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfileDetails] ([Profile Name] nvarchar(150), [Profile Type] Integer, [OS Type Mask] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [IP Address] nvarchar(100), [Data Source] nvarchar(255))")
                        End If
                End Select
                ' This line is reached only when every statement in the chosen branch ran without
                ' raising. Any failure jumps to the Catch, which leaves the False set above.
                CheckSQLDBTables = True
            End If
' This point is reached from the upgrade path's jumps and at the end of the normal path, so either
' connection may still be Nothing here.
L_Exit:
            CloseDBConnectionEx(LObj_SingleSqlConn)
            CloseDBConnectionEx(LObj_ResSqlConn)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckSQLDBTables")
            CloseDBConnectionEx(LObj_SingleSqlConn)
            CloseDBConnectionEx(LObj_ResSqlConn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the name part placed between GetSQLTablesName and each table name, and an empty
    ''' result means the resource has no SQL tables. For example, MonitorSchedule's schedule table
    ''' is GetSQLTablesName &amp; "MonitorInfo" &amp; "tblSchedules".
    ''' </summary>
    Public Function GetTableResName(ByVal AStr_Resource As String) As String
        ' The "." rule here matches DbName, so a caller that passes "." gets the prefix for the
        ' same resource whose file DbName would name.
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        Select Case AStr_Resource
            ' Schedule, which DbName gives no file name, still has an SQL prefix here.
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                GetTableResName = "Info"
            Case "DomainList", "ServerList"
                GetTableResName = "MainDB"
            Case "Domains"
                GetTableResName = "StandardDom"
            ' TempScheduleInfo shares the "Info" prefix with the settings resources, so both use
            ' the same SQL tables.
            Case "TempScheduleInfo"
                GetTableResName = "Info"
            Case "Enumerator"
                GetTableResName = "Enumeration"
            Case "EvalSettings"
                GetTableResName = "MonitorEval"
            ' Archive has a prefix here, but SingleSQLDbName gives it no database name.
            Case "Archive"
                GetTableResName = "Archive"
            Case "SavedProfiles"
                GetTableResName = "MonitorSavedProfiles"
            Case "DataCollector"
                GetTableResName = "CollectorInfo"
            Case "MonitorSchedule"
                GetTableResName = "MonitorInfo"
            Case "LiveMonitor"
                GetTableResName = "LiveInfo"
            ' Any resource not listed gets an empty prefix, which makes CheckNewTablesSQL return
            ' at once.
            Case Else
                GetTableResName = ""
        End Select
    End Function

    ''' <summary>
    ''' Each statement has its own Try, so a failure, such as an existing tblError, is only logged
    ''' and the remaining tables are still created.
    ''' </summary>
    Public Sub MakeDefaultSQLTablesWithRes(ByRef ObjSqlConnection As Object, ByVal stDBName As String, ByVal strResourceName As String)
        ' Each table name is GetSQLTablesName, then strResourceName, then the table, inside one
        ' pair of brackets. The column types follow MakeDefaultTables, with bigint in place of
        ' Long and nvarchar(max) in place of Memo.
        Try
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & strResourceName & "tblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber bigint, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
        Try
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & strResourceName & "tblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , adExecuteNoRecords)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
        Try
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & strResourceName & "tblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
    End Sub

    ''' <summary>
    ''' Gives the SQL Server database that holds a resource's tables, or an empty name when the
    ''' resource has none.
    ''' </summary>
    Public Function SingleSQLDbName(ByVal AStr_Resource As String) As String
        Dim Lstr_SQLDbName As String = String.Empty
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        Select Case AStr_Resource
            ' All these resources share one SQL Server database and are told apart only by the
            ' table prefix from GetTableResName.
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", "Domains", "Enumerator", "EvalSettings", "SavedProfiles", "MonitorSchedule", "DataCollector", "LiveMonitor", "PerformanceReports"
                ' Every listed resource gets the same base name, so they all live in one database
                ' and are told apart only by their table prefix.
                Lstr_SQLDbName = mGlob.VIRTUALIZATIONSQLDBNAME
        End Select
        ' In per-computer mode each computer gets its own database. For a computer named WS01 the
        ' name becomes VIRTUALIZATIONSQLDBNAME & "-WS01". Resources not listed return an empty
        ' name and never get the suffix.
        If Not String.IsNullOrEmpty(Lstr_SQLDbName) AndAlso ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB Then
            ' My.Computer.Name is read at each call, so the same resource maps to a different
            ' database on each computer.
            Lstr_SQLDbName = Lstr_SQLDbName & "-" & My.Computer.Name
        End If
        Return Lstr_SQLDbName
    End Function

    ''' <summary>
    ''' Reports whether any object already carries the prefix. Callers use this to choose between
    ''' building a resource's whole table set and leaving it alone.
    ''' </summary>
    Private Function ResourceTableExistsSQL(ByVal Lobj_Cn As Object, ByRef strResourceName As String) As Boolean
        Dim Lstr_SQLQuery As String
        Dim LObj_Rec As Object = Nothing
        Dim LBln_TableFound As Boolean = False
        Try
            LBln_TableFound = False
            LObj_Rec = VB.CreateObject("ADODB.Recordset")
            ' LIKE with a trailing % counts any object whose name starts with the prefix, not only
            ' tables, and "_" or "%" inside the prefix act as wildcards too. For example, prefix
            ' "XMonitorInfo" matches "XMonitorInfotblSchedules".
            Lstr_SQLQuery = "Select count(*) as FldCount from sys.objects where name like " & modGlob.Quotes(strResourceName & "%")
            ' Execute returns its own recordset, so the one created above is replaced here.
            LObj_Rec = Lobj_Cn.Execute(Lstr_SQLQuery)
            ' A nonzero State means the recordset is open and its count can be read. A closed one
            ' leaves the result False.
            If LObj_Rec.state Then
                If LObj_Rec!FldCount.Value = 0 Then
                    LBln_TableFound = False
                ElseIf LObj_Rec!FldCount.Value > 0 Then
                    LBln_TableFound = True
                End If
            End If
            CloseRecordsetEx(LObj_Rec)
        Catch ex As Exception
            ' A failed query is logged and reported as not found, which sends callers down their
            ' table-creation path.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ResourceTableExistsSQL")
        End Try
        Return LBln_TableFound
    End Function

    ''' <summary>
    ''' Prefixed counterpart of InsertDefaultRows, with the same rule that each table is seeded only
    ''' when empty.
    ''' </summary>
    Private Sub InsertDefaultRowsWithRes(ByRef AConnection As Object, ByVal strResName As String)
        Dim LObj_Rec As Object = Nothing
        ' The file back end opens the recordset directly on the caller's connection. The SQL
        ' branch below goes through mGlob.OpenRecordsetEx.
        If ADConnectionManager.BackEndDatabase = 0 Then
            LObj_Rec = VB.CreateObject("ADODB.Recordset")
            LObj_Rec.Open("Select * from [" & strResName & "tblTipSetting]", AConnection, modGlob.CursorTypeEnum.adOpenForwardOnly, modGlob.LockTypeEnum.adLockOptimistic)
        Else
            ' On SQL Server the full name is GetSQLTablesName, then the resource part, then the
            ' table name. This is the same form CheckSQLDBTables uses to create the table.
            mGlob.OpenRecordsetEx(AConnection, LObj_Rec, "Select * from [" & ADConnectionManager.GetSQLTablesName & strResName & "tblTipSetting]")
        End If
        If LObj_Rec.EOF And LObj_Rec.bof Then
            AConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResName & "tblTipSetting] values ('Y')")
        End If
        ' The recordset object is closed here and reused to read the property table.
        LObj_Rec.Close()
        If ADConnectionManager.BackEndDatabase = 0 Then
            LObj_Rec.Open("Select * from [" & ADConnectionManager.GetSQLTablesName & strResName & "tblCustomPropertySettings]", AConnection, modGlob.CursorTypeEnum.adOpenForwardOnly, modGlob.LockTypeEnum.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(AConnection, LObj_Rec, "Select * from [" & ADConnectionManager.GetSQLTablesName & strResName & "tblCustomPropertySettings]")
        End If
        ' The five checks share one recordset opened before any insert, so the default properties
        ' go in all together or not at all.
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResName & "tblCustomPropertySettings] values ('ShowActionPane','Y')")
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResName & "tblCustomPropertySettings] values ('AutoHideMode','Y')")
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResName & "tblCustomPropertySettings] values ('ActionPaneAlertMSG','Y')")
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResName & "tblCustomPropertySettings] values ('ShowConfigPane','Y')")
        If LObj_Rec.EOF And LObj_Rec.bof Then AConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResName & "tblCustomPropertySettings] values ('Startup','Y')")
        ' The connection stays open, because the caller owns it and closes it.
        LObj_Rec.Close()
        LObj_Rec = Nothing
    End Sub

    ''' <summary>
    ''' Checks one table by exact name in sys.objects and closes its recordset before returning.
    ''' </summary>
    Private Function TableExistsScheduleSQL(ByVal Lobj_Cn As Object, ByRef AStr_Table As String) As Boolean
        Dim Lstr_SQLQuery As String
        Dim LObj_Rec As Object = Nothing
        Dim LBln_TableFound As Boolean = False
        ' This object is replaced by the recordset that Execute returns. It is created here only
        ' so the variable holds an object beforehand.
        LObj_Rec = VB.CreateObject("ADODB.Recordset")
        ' Matches the exact name, unlike ResourceTableExistsSQL. Errors are not caught here and go
        ' up to the caller's Catch.
        Lstr_SQLQuery = "Select count(*) as FldCount from sys.objects where name = " & Quotes(AStr_Table)
        LObj_Rec = Lobj_Cn.Execute(Lstr_SQLQuery)
        ' When the recordset is open, any count above zero means a table with this exact name
        ' exists.
        If LObj_Rec.state Then
            If LObj_Rec!FldCount.Value = 0 Then
                LBln_TableFound = False
            ElseIf LObj_Rec!FldCount.Value > 0 Then
                LBln_TableFound = True
            End If
        End If
        ' The recordset is closed before returning, so repeated checks in CheckSQLDBTables do not
        ' leave recordsets open on the shared connection.
        CloseRecordsetEx(LObj_Rec)
        Return LBln_TableFound
    End Function

#End Region

End Class
