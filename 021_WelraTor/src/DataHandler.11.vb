' Brings an Access back-end database up to the schema that a given report type needs. It creates
' missing tables and adds or widens columns in place. Only the Access back end is handled, and any
' other back end leaves the file untouched. A single ADODB connection to the Jet file is opened,
' and the report type string picks one of four groups of Create, Alter and Update statements to
' run through it. Existence checks go through TableExists and QueryJetTable using the file path,
' and the general branch hands newly created tables to the migration helpers before adding the
' remaining tables.
Imports ARKWECommon

Partial Public Class DataHandler
    ''' <summary>
    ''' psLine is the path of the Jet database file and psReportType selects the branch. "Power
    ''' Search", "DomainList", "ServerList" and "Domains" each have their own group, and any other
    ''' value, including an empty string, falls through to the general schema.
    ''' </summary>
    Private Sub EnsureSchema(ByRef psLine As String, ByRef psReportType As String)
        Dim objCon As Object
        Dim blnHostTableExist As Boolean
        objCon = Nothing
        ' For any back end other than Access, the method returns without opening a connection.
        If ADConnectionManager.BackEndDatabase = Databases.Access Then
            objCon = CreateObject("ADODB.Connection")
            ' ADODB is late-bound through CreateObject, so the execute calls are resolved at run
            ' time; adExecuteNoRecords tells ADO that a statement returns no recordset.
            objCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & psLine)
            Try

            ' Each table is created only when TableExists reports it absent, so calling this again
            ' on the same file leaves existing tables and their rows alone.
            If psReportType = "Power Search" Then
                If (Not TableExists(psLine, "tblSelectedAuditTypes")) Then
                    objCon.execute("Create Table [tblSelectedAuditTypes]    ([TaskName] Text(255), [Name] Text(25))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblAuditSelectedPermissions")) Then
                    objCon.execute("Create Table [tblAuditSelectedPermissions]    ([TaskName] Text(255), [Name] Text(255),[Type] Text(5))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblFolders-AuditPowerSearch-Property")) Then
                    objCon.execute("Create Table [tblFolders-AuditPowerSearch-Property] ([TaskName] text(255),[Host Name] TEXT(255), [Share Name] Text(255), [Folder or File Name] TEXT(255), [Folder or File Path] Text(255), [Owner] Text(255))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblFolders-AuditPowerSearch-Security")) Then
                    objCon.execute("Create Table [tblFolders-AuditPowerSearch-Security]([TaskName] text(255),[Host Name] TEXT(255), [SecShareName] Text(255),[SecFolder/FileName] TEXT(255), [SecFolder/FilePath] Text(255),[User/Group Name] TEXT(255), [Permissions] memo,[Additional Permissions] memo, [Access Control Type] Text(25),[Inherited] Text(6),[SID] Text(255),[Object Type] Text(10))", , adExecuteNoRecords)
                End If
                ' Columns are added only to a tblSearchReports that already exists. When the
                ' column check returns False, the Alter adds the column, so an older file gains
                ' ReportType and IsBasic while a file that has them is left as it is.
                If TableExists(psLine, "tblSearchReports") Then
                    If (Not QueryJetTable(psLine, "tblSearchReports", "[ReportType]")) Then
                        objCon.execute("alter table tblSearchReports Add [ReportType] text(10)", , adExecuteNoRecords)
                    End If
                    If (Not QueryJetTable(psLine, "tblSearchReports", "[IsBasic]")) Then
                        objCon.execute("alter table tblSearchReports Add [IsBasic] text(10)", , adExecuteNoRecords)
                    End If
                End If
                ' Each branch closes and releases the connection itself once its statements have
                ' run.
                objCon.Close()
                objCon = Nothing

            ElseIf psReportType = "DomainList" Or psReportType = "ServerList" Then
                ' Server Type is added to tblServers only when the column check reports it
                ' missing.
                If TableExists(psLine, "tblServers") Then
                    If QueryJetTable(psLine, "tblServers", "[Server Type]") = False Then
                        objCon.execute("alter table tblServers Add [Server Type] Text(15)", , adExecuteNoRecords)
                    End If
                    If QueryJetTable(psLine, "tblServers", "[Server Type]") = False Then
                        objCon.execute("alter table tblServers Add [Server Type] Text(15)", , adExecuteNoRecords)
                    End If
                End If
                ' These ALTER COLUMN statements have no size check, so they run on each call
                ' whenever the table exists and set the column to Text(255) whatever its current
                ' size.
                If TableExists(psLine, "tblDomains") = True Then
                    objCon.execute("ALTER TABLE [tblDomains] ALTER COLUMN DomainName Text(255)", , adExecuteNoRecords)
                End If
                If TableExists(psLine, "tblServers") = True Then
                    objCon.execute("ALTER TABLE [tblServers] ALTER COLUMN DomainName Text(255)", , adExecuteNoRecords)
                    objCon.execute("ALTER TABLE [tblServers] ALTER COLUMN [Host Name] Text(255)", , adExecuteNoRecords)
                End If
                objCon.Close()
                objCon = Nothing

            ElseIf psReportType = "Domains" Then
                ' tblApplicationSummary and tblDisk each get an IP Address column only when the
                ' table exists and lacks it; this branch does not create missing tables.
                If TableExists(psLine, "tblApplicationSummary") = True Then
                    If QueryJetTable(psLine, "tblApplicationSummary", "[IP Address]") = False Then
                        objCon.execute("alter table tblApplicationSummary ADD [IP Address] TEXT(255)", , adExecuteNoRecords)
                    End If
                End If
                If TableExists(psLine, "tblDisk") = True Then
                    If QueryJetTable(psLine, "tblDisk", "[IP Address]") = False Then
                        objCon.execute("alter table tblDisk  ADD [IP Address] TEXT(255)", , adExecuteNoRecords)
                    End If
                End If
                objCon.Close()
                objCon = Nothing

            Else
                ' This general branch serves every other report type. It creates the task-list
                ' tables, patches older option and schedule tables, and then handles the domain
                ' and host tables whose creation triggers data migration.
                If (Not TableExists(psLine, "tbltCustomList")) Then
                    objCon.execute("Create table tbltCustomList ([TaskName] Text(255), [ReportID] Text(50), [NodeText] Text (255), [NodeTag] Text(50))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblHostsListForObjectEnum")) Then
                    objCon.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblSharedFoldersList")) Then
                    objCon.execute("Create Table [tblSharedFoldersList] ([TaskName] Text(255), [ReportID] Text(50), [Server Name] TEXT(255),  [Folder Path] TEXT(255), [Folder Level] Integer, [Include subFolders] YesNo,DomainName text(255))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblAccountsList")) Then
                    objCon.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), [ReportID] Text(50), [Server Name] TEXT(255),  [Account Name] TEXT(255))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblFolderPermReportLevelOptions")) Then
                    objCon.execute("Create Table [tblFolderPermReportLevelOptions] ([TaskName] Text(255), [ReportID] Text(50), [Hide Identical Permissions] Text(3),[Include Membership] Text(3),[Include SID] Text(3),[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , adExecuteNoRecords)
                End If
                ' A newly created tblFolderPermReportLevelOptions already has every column, so
                ' these Alters fire only for an older table. For example, a table lacking
                ' CanValidate gets both CanValidate and SkipCollection in one statement, and one
                ' lacking ValdSMTPServer gets all five mail columns.
                If TableExists(psLine, "tblFolderPermReportLevelOptions") Then
                    If QueryJetTable(psLine, "tblFolderPermReportLevelOptions", "[CanValidate]") = False Then
                        objCon.execute("alter Table [tblFolderPermReportLevelOptions] Add [CanValidate] Text(6),[SkipCollection] Text(6)", , adExecuteNoRecords)
                    End If
                End If
                If TableExists(psLine, "tblFolderPermReportLevelOptions") Then
                    If QueryJetTable(psLine, "tblFolderPermReportLevelOptions", "[ValdSMTPServer]") = False Then
                        objCon.execute("alter Table [tblFolderPermReportLevelOptions] Add [ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo", , adExecuteNoRecords)
                    End If
                End If
                If TableExists(psLine, "tblScheduleMain") Then
                    If QueryJetTable(psLine, "tblScheduleMain", "[TaskType]") = False Then
                        objCon.execute("alter table tblScheduleMain Add [TaskType] Text(50)", , adExecuteNoRecords)
                    End If
                End If
                If TableExists(psLine, "tblSchedules") Then
                    If QueryJetTable(psLine, "tblSchedules", "[Option]") = False Then
                        objCon.execute("alter table tblSchedules Add [Option] Text(50)", , adExecuteNoRecords)
                    End If
                End If
                ' The flag becomes True when any of the next three tables had to be created in
                ' this call, which marks a file on the older layout whose settings need moving
                ' over.
                blnHostTableExist = False
                If (Not TableExists(psLine, "tblDomainSummaryHostsList")) Then
                    blnHostTableExist = True
                    objCon.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblDomainScanOption")) Then
                    blnHostTableExist = True
                    objCon.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), DomainName Text(255), [Scan Option] Integer)", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblScheduledReports")) Then
                    blnHostTableExist = True
                    objCon.execute("Create Table [tblScheduledReports]  ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo)", , adExecuteNoRecords)
                End If
                If blnHostTableExist = True Then
                    ' Each helper receives the file path and a pair of table names, the older name
                    ' first and the newer one second. The schedules are rebuilt only after the
                    ' report tasks have been processed.
                    MoveDomainScanSettingsToNewTable(psLine, "tblDomScanOption", "tblDomainScanOption")
                    MoveHostScanSettingsToNewTable(psLine, "tblDomSummaryHostsList", "tblDomainSummaryHostsList")
                    ProcessReportTasks(psLine, "tblScheduleMast", "tblScheduledReports")
                    RebuildSchedules(psLine)
                    ' Existing criteria rows with the "(ex: ...)" wording are rewritten to the
                    ' "(e.g. ...)" wording, and Quotes wraps each literal for the SQL. The
                    ' existence check matters because tblCriteria1 is created further down, so a
                    ' file without it has no rows to rewrite yet.
                    If TableExists(psLine, "tblCriteria1") Then
                    objCon.execute("Update tblcriteria1 set criteria1 = " & Utilities.DatabaseHelpers.Quotes("OS type (e.g. Windows 2000 Server)") & " where criteria1 = " & Utilities.DatabaseHelpers.Quotes("OS type (ex: Windows 2000 Server)"), , adExecuteNoRecords)
                    objCon.execute("update tblcriteria1 set criteria1 = " & Utilities.DatabaseHelpers.Quotes("Server type (e.g. Domain Controller, Member Server)") & " where criteria1 = " & Utilities.DatabaseHelpers.Quotes("Server type (ex: Domain Controller, Member Server)"), , adExecuteNoRecords)
                    End If
                Else
                    ' When none of the three tables were new, the existing domain and host tables
                    ' are widened to Text(255) instead of being migrated.
                    If TableExists(psLine, "tblDomainSummaryHostsList") = True Then
                        objCon.execute("ALTER TABLE [tblDomainSummaryHostsList] ALTER COLUMN DomainName Text(255)")
                        objCon.execute("ALTER TABLE [tblDomainSummaryHostsList] ALTER COLUMN [Host Name] Text(255)")
                    End If
                    If TableExists(psLine, "tblDomainScanOption") = True Then
                        objCon.execute("ALTER TABLE [tblDomainScanOption] ALTER COLUMN DomainName Text(255)")
                    End If
                End If

                ' The remaining tables do not depend on the migration above and are created
                ' whenever they are absent.
                If (Not TableExists(psLine, "tblRegKeyHistory")) Then
                    objCon.execute("Create Table [tblRegKeyHistory] ([SNo] Number, [Key Root] Number, [Key Name] Memo)", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblTipSetting")) Then
                    objCon.execute("Create Table [tblTipSetting]       ([ShowTips] Text(1))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblCustomPropertySettings")) Then
                    objCon.execute("Create Table [tblCustomPropertySettings] ([Property Name] Text(50), [Property Value] Text(50))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblUsefulKeys")) Then
                    objCon.execute("create table [tblUsefulKeys] ([Key Name] Text(255))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblCriteria1")) Then
                    objCon.execute("Create table tblCriteria1 ([TaskName] Text(255), [ReportID] Text(50), [Criteria1] Text (255))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblCriteria2")) Then
                    objCon.execute("Create table tblCriteria2 ([TaskName] Text(255), [ReportID] Text(50), [Criteria2] Text (255))", , adExecuteNoRecords)
                End If
                If (Not TableExists(psLine, "tblReportHostInputSettings")) Then
                    objCon.execute("Create table [tblReportHostInputSettings] (DomainName Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , adExecuteNoRecords)
                End If
                ' The Host Input Option column is added to tblSchedules when the column check
                ' reports it missing.
                If (Not QueryJetTable(psLine, "tblSchedules", "[Host Input Option]")) Then
                    objCon.Execute("ALTER TABLE tblSchedules ADD [Host Input Option] Number", , adExecuteNoRecords)
                End If
                If TableExists(psLine, "tblFilter") Then
                    objCon.Execute("ALTER TABLE [tblFilter] ALTER COLUMN [Host Name] Text(255)")
                End If
                If TableExists(psLine, "tblCustomView") Then
                    objCon.Execute("ALTER TABLE [tblCustomView] ALTER COLUMN [Host Name] Text(255)")
                End If
                objCon.Close()
                objCon = Nothing
            End If
            Finally
                ' The Finally runs even if a statement throws partway through a branch. On the
                ' normal path objCon is already Nothing here, while after an exception the
                ' still-open connection object is passed instead.
                Utilities.DatabaseHelpers.CloseConnection(objCon)
            End Try
        End If
    End Sub
End Class
