' Ensures that a resource's SQL Server database exists and holds the set of CREATE TABLE
' statements chosen for that resource, and reports the outcome as a Boolean. Control moves through
' four stages. First comes a database-name lookup and an existence check. Next, existing
' settings-type databases take an upgrade-and-defaults step and return early. A missing database
' is then created. Finally, a second connection runs one Select whose cases issue guarded CREATE
' TABLE statements and call MakeDefaultScheduleSQLTables. Both connections are Objects whose calls
' are late-bound, which Option Strict Off permits. Every exception is logged inside a single Try
' rather than raised to the caller.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports Utilities
Imports Utilities.DatabaseHelpers

Partial Public Class DataHandler


#Region "Check the Schedule database and Create the Table"
    ''' <summary>
    ''' Makes sure the per-resource SQL Server database exists and holds the tables for
    ''' AStr_Resource. Tables are named from the resource prefix and strTimeStampedName. Returns
    ''' False when no database name can be resolved and on every path that reaches the table pass.
    ''' </summary>
    Public Function CheckScheduleSQLDB(ByVal AStr_Resource As String, ByVal strTimeStampedName As String) As Boolean
        ' Holds the column list shared by the event log tables. It is filled only in the Events
        ' case and stays empty on every other path.
        Dim strSchFile As String = String.Empty
        ' Connection used only in the first Select, for databases that already exist. It is typed
        ' Object, so each call on it is late-bound and a misspelt member name fails at run time,
        ' not at compile time.
        Dim rectemp1 As Object
        ' Connection for the table pass. Starting it as Nothing lets the Catch pass it to
        ' CloseDBConnectionEx even when the exception happened before it was opened.
        Dim recSchSQL As Object = Nothing
        ' Flag that gates the table pass. Its starting True is replaced before the gate reads it,
        ' so the value assigned just ahead of the table pass is the one that counts.
        Dim blnTempVar As Boolean
        ' Receives the table prefix from GetSQLTablesPrefixName. It stays empty until the table
        ' connection opens, so the prefix-named cases depend on that call having run first.
        Dim strTemp As String = String.Empty
        ' Holds the result of SingleSQLDbName. Every later existence check, create and open call
        ' addresses this one name, so the settings step and all tables use the same database.
        Dim Server_Database_name As String
        ' Set before any branch runs. The value that actually matters is assigned later, just
        ' ahead of the table pass.
        blnTempVar = True
        ' Cleared so that, if SingleSQLDbName or CheckSQLExistence throws, the Catch receives
        ' Nothing for a connection that was never opened.
        rectemp1 = Nothing
        ' Keeps the prefix empty for every path that leaves before the table connection opens.
        strTemp = String.Empty
        ' The whole body sits in one Try, so the caller never sees an exception from this method.
        ' It sees only the Boolean, whose value depends on how far the run got before failing.
        Try
            ' "." stands for the current global resource. The substitution must come before the
            ' database name lookup and both Selects, since they all read AStr_Resource.
            If AStr_Resource = "." Then AStr_Resource = GStr_Resource

            ' An empty name means no database can be addressed, so the function leaves with its
            ' default False and changes nothing.
            Server_Database_name = SingleSQLDbName(AStr_Resource)
            ' IsNullOrEmpty treats a Nothing result and a zero-length name alike, so either one
            ' ends the call here.
            If String.IsNullOrEmpty(Server_Database_name) Then
                ' No connection has been opened yet, so leaving straight from inside the Try needs
                ' no clean-up. The return value is still the default False, because nothing has
                ' been assigned to the function name.
                Exit Function
            End If

            ' The existence result is stored in the return value and then read as the flag for the
            ' branches below. Assigning the function name before this point would change which
            ' path runs.
            CheckScheduleSQLDB = DatabaseHelpers.CheckSQLExistence(Server_Database_name)

            ' Only the five settings resources end inside this block. DomainList, ServerList and
            ' Domains continue to the database check and the table pass below.
            Select Case AStr_Resource
                ' Matching uses the exact string after the "." substitution. Under VB's default
                ' binary comparison, "filter" would not match "Filter" and would fall to Case
                ' Else.
                Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", "Domains"
                    ' Only an existing database goes through the upgrade and defaults step. A
                    ' missing one skips straight to creation below. For the five settings
                    ' resources, that path then ends with no default settings written and a False
                    ' result.
                    If CheckScheduleSQLDB = True Then
                        ' If the connection cannot be opened, the function returns with the
                        ' existence result still set as its value.
                        If mGlob.OpenDBConnectionEx(rectemp1, Server_Database_name) = False Then
                            ' No creation is attempted in this case, because the database is
                            ' already known to exist; the call simply stops.
                            Exit Function
                        End If

                        ' Newer tables are added here only for a database that already existed. A
                        ' database created further down in this call does not get this step.
                        Call CheckScheduleNewTablesSql(Server_Database_name, AStr_Resource, strTimeStampedName)

                        ' The inner Select repeats the five settings names so that they can finish
                        ' here. DomainList, ServerList and Domains share the upgrade step with
                        ' them and then carry on.
                        Select Case AStr_Resource
                            ' Example: an existing Filter database gets CheckScheduleNewTablesSql,
                            ' then EnsureDefaultSettings, then its connection is closed and the
                            ' call returns True.
                            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                                ' Default settings are written through the same connection, so
                                ' this must stay before the Close below.
                                If CheckScheduleSQLDB = True Then Me.EnsureDefaultSettings(rectemp1)

                                ' These resources need none of the tables from the pass below. The
                                ' connection is released and the function returns the True
                                ' existence result.
                                rectemp1.Close()
                                ' Cleared before leaving, so the variable does not keep a
                                ' reference to the closed connection.
                                rectemp1 = Nothing
                                ' A True result can come only from this exit, from the failed-open
                                ' exit above, or from an exception raised in this block while the
                                ' existence result is still the function value.
                                Exit Function
                            ' DomainList, ServerList and Domains land here. The upgrade step has
                            ' already run for them, and they continue to the close below.
                            Case Else

                        End Select
                        ' These three resources close through CloseDBConnectionEx, whereas the
                        ' settings branch above calls Close on the connection object directly.
                        mGlob.CloseDBConnectionEx(rectemp1)
                        ' With the reference cleared, the Catch passes Nothing for this connection
                        ' if the table pass later throws.
                        rectemp1 = Nothing
                    End If
                ' Every other resource, such as Reports or the WMI resources, skips the upgrade
                ' step entirely. For them, the existence result only decides whether the database
                ' is created next.
                Case Else

            End Select

            ' A missing database is created before the connection below is opened, because the
            ' table pass needs it in place.
            If CheckScheduleSQLDB = False Then
                ' Example: for an existing Domains database the existence result is still True
                ' here, so no creation is tried. For a missing Reports database it is False, and
                ' CreateSQLDatabase is called with the name resolved above.
                If (DatabaseHelpers.CreateSQLDatabase(Server_Database_name)) Then
                    blnTempVar = False
                End If
            End If

            ' From here the return value is False on every path, even when the database already
            ' existed or was just created. A True result comes only from the exits in the first
            ' Select, which are taken after the existence check succeeded.
            CheckScheduleSQLDB = False

            ' blnTempVar is set to False unconditionally, so the table pass below runs whether or
            ' not CreateSQLDatabase reported success. Only the OpenDBConnectionEx result decides
            ' whether it goes ahead.
            blnTempVar = False

            If blnTempVar = False Then
                ' If this connection fails, no tables are created and the function returns False.
                If mGlob.OpenDBConnectionEx(recSchSQL, Server_Database_name) = True Then
                    ' The prefix is computed once, for the cases that name tables from strTemp.
                    ' Reports and the WMI cases build their names from GetSQLTablesName and
                    ' strTimeStampedName instead, so a change to the naming rule must be made in
                    ' both styles.
                    strTemp = mGlob.GetSQLTablesPrefixName(AStr_Resource, strTimeStampedName)

                    ' There is no Case Else. A resource that matches none of these cases still
                    ' gets its database but no tables, and the call returns False.
                    Select Case AStr_Resource
                        ' These resources get a database but no resource tables. TempScheduleInfo
                        ' reaches this point only through the database check, because the first
                        ' Select does not list it.
                        Case "DomainList", "ServerList", "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "TempScheduleInfo"
                            '-->Do nothing
                        Case "Domains"
                            ' Here MakeDefaultScheduleSQLTables runs before the resource tables,
                            ' the opposite order to the WMI cases further down.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                            ' Each table is created only when ObjectExists reports it missing.
                            ' Repeated calls are therefore harmless, and a run stopped by an
                            ' exception is completed by the next call. It also means a changed
                            ' column list here never reaches a table that already exists.
                            If Not (ObjectExists(recSchSQL, strTemp & "tblDomainSummary")) Then recSchSQL.Execute("Create Table   [" & strTemp & "tblDomainSummary] " & "(DomainName nvarchar(255), [Host Name] nvarchar(255), [Attribute] nvarchar(255))", , adExecuteNoRecords)

                            ' The table name is the prefix followed by the suffix, so for a prefix
                            ' P the statement creates [PtblDomainSummaryHostsList]. ObjectExists
                            ' is asked about the same name without brackets.
                            If Not ObjectExists(recSchSQL, strTemp & "tblDomainSummaryHostsList") Then recSchSQL.Execute("Create Table   [" & strTemp & "tblDomainSummaryHostsList] " & "(DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' In this table DomainName is limited to 25 characters and Host Name
                            ' to 65, unlike the 255 used elsewhere. Under SQL Server defaults, a
                            ' longer value makes the insert fail with a truncation error.
                            If Not ObjectExists(recSchSQL, strTemp & "tblServers") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblServers](DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' This tblDisk has DomainName and IP Address columns that the
                            ' Resources layout of the same suffix does not have. Code reading it
                            ' must match the layout of the resource that created it.
                            If Not ObjectExists(recSchSQL, strTemp & "tblDisk") Then recSchSQL.Execute("Create Table   [" & strTemp & "tblDisk](DomainName nvarchar(255),[Host Name] nvarchar(255), [Share Name] nvarchar(255), [Share Type] nvarchar(30), Comment nvarchar(max), Provider nvarchar(255), Path nvarchar(max), [Current Uses] nvarchar(15), [Maximum Uses] nvarchar(15), [IP Address] nvarchar(255))", , adExecuteNoRecords)

                            ' In this layout the security table carries DomainName and names the
                            ' machine Server Name. The Resources layout with the same suffix uses
                            ' Host Name and has no DomainName.
                            If Not ObjectExists(recSchSQL, strTemp & "tblDiskSecurity") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblDiskSecurity](DomainName nvarchar(255),[Server Name] nvarchar(255), [SecShareName] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255))", , adExecuteNoRecords)

                            ' tblOther starts with DomainName here. The Resources case builds a
                            ' table with the same suffix without that column, so column positions
                            ' differ by one between the two layouts.
                            If Not ObjectExists(recSchSQL, strTemp & "tblOther") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblOther](DomainName nvarchar(255),[Host Name] nvarchar(255), [Resource Name] nvarchar(255), [Source Type] nvarchar(100), [Maximum Uses] nvarchar(100), Path nvarchar(max))", , adExecuteNoRecords)

                            ' tblProfileComputerList is created with the same four columns in
                            ' nearly every case. A change to its columns has to be repeated in
                            ' each case to keep them alike.
                            If Not ObjectExists(recSchSQL, strTemp & "tblProfileComputerList") Then recSchSQL.Execute("Create Table   [" & strTemp & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Size (KB) is an Integer, so application sizes sort and sum as
                            ' numbers. Installed Date is text of up to 50 characters and sorts as
                            ' a string.
                            If Not (ObjectExists(recSchSQL, strTemp & "tblApplicationSummary")) Then recSchSQL.Execute("Create table [" & strTemp & "tblApplicationSummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Application Name] nvarchar(255), [Version] nvarchar(255), [Path] nvarchar(max), [Installed Date] nvarchar(50),[Publisher] nvarchar(100),[Readme] nvarchar(100),[Size (KB)] Integer,[IP Address] nvarchar(255))", , adExecuteNoRecords)

                            ' Trusted and Trusting hold at most 3 characters, for example "Yes" or
                            ' "No".
                            If Not ObjectExists(recSchSQL, strTemp & "tblTrust") Then recSchSQL.Execute("Create Table [" & strTemp & "tblTrust]         (DomainName nvarchar(255), [Domain Names] nvarchar(255), [Trusted] nvarchar(3), [Trusting] nvarchar(3))", , adExecuteNoRecords)

                            ' tblADServers uses the same 25, 65 and 15 widths as tblServers in
                            ' this case, so the same length limits apply to both tables.
                            If Not ObjectExists(recSchSQL, strTemp & "tblADServers") Then recSchSQL.Execute("Create Table [" & strTemp & "tblADServers]         (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                        ' Both resource names take this branch and run identical statements. Their
                        ' tables can differ only through what GetSQLTablesPrefixName returns for
                        ' each name.
                        Case "Resources", "Shares and Resources"
                            ' The default schedule tables are made before the resource tables, so
                            ' they already exist even if one of the creates below throws.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                            ' Resources and Shares and Resources share this layout, which has no
                            ' DomainName column, unlike the Domains case.
                            If Not ObjectExists(recSchSQL, strTemp & "tblDisk") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblDisk]     ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Share Type] nvarchar(30), Comment nvarchar(max), Provider nvarchar(255), Path nvarchar(max), [Current Uses] nvarchar(15), [Maximum Uses] nvarchar(15))", , adExecuteNoRecords)

                            ' This security table identifies rows by Host Name and SecShareName.
                            ' The account column is User Name, not the unspaced UserName used in
                            ' the report share security table.
                            If Not ObjectExists(recSchSQL, strTemp & "tblDiskSecurity") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblDiskSecurity]       ([Host Name] nvarchar(255), [SecShareName] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255))", , adExecuteNoRecords)

                            ' Maximum Uses is text of up to 100 characters here, while tblDisk
                            ' keeps it at 15. Path is nvarchar(max), so long paths are not cut.
                            If Not ObjectExists(recSchSQL, strTemp & "tblOther") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblOther]              ([Host Name] nvarchar(255), [Resource Name] nvarchar(255), [Source Type] nvarchar(100), [Maximum Uses] nvarchar(100), Path nvarchar(max))", , adExecuteNoRecords)

                            ' Location is nvarchar(max), but Comment is capped at 255 characters,
                            ' unlike the nvarchar(max) Comment of tblDisk.
                            If Not ObjectExists(recSchSQL, strTemp & "tblPrinter") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblPrinter]            ([Host Name] nvarchar(255), [Printer Name] nvarchar(255), [Port Name] nvarchar(255), [Driver Name] nvarchar(255), Comment nvarchar(255), [Share Name] nvarchar(255), Location nvarchar(max))", , adExecuteNoRecords)

                            ' Opens, Time and Idle Time are bigint, so they must be written as
                            ' numbers, not as formatted text.
                            If Not ObjectExists(recSchSQL, strTemp & "tblCurrent") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblCurrent]            ([Host Name] nvarchar(255), [Client] nvarchar(25), [User] nvarchar(255), [Opens] bigint, [Time] bigint, [Idle Time] bigint)", , adExecuteNoRecords)

                            ' Locks is bigint, while Read, Write and Create are three-character
                            ' text flags.
                            If Not ObjectExists(recSchSQL, strTemp & "tblOpenFiles") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblOpenFiles]          ([Host Name] nvarchar(255), [Open File] nvarchar(255), [Accessed By] nvarchar(255), [Locks] bigint, [Read] nvarchar(3), [Write] nvarchar(3), [Create] nvarchar(3))", , adExecuteNoRecords)

                            ' The columns are spelt Shares Name and Shares Path, not Share Name,
                            ' so a query written for tblDisk cannot be reused here unchanged.
                            If Not ObjectExists(recSchSQL, strTemp & "tblShares") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblShares]             ([Host Name] nvarchar(255), [Shares Name] nvarchar(255), [Shares Path] nvarchar(255))", , adExecuteNoRecords)

                            ' Folder Path is limited to 255 characters here, unlike the
                            ' nvarchar(max) paths of tblDisk and tblOther, so a deeper folder path
                            ' must fit in 255.
                            If Not ObjectExists(recSchSQL, strTemp & "tblFolders") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblFolders]            ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , adExecuteNoRecords)

                            ' Inherited is six characters wide, which holds "Yes", "No", "True" or
                            ' "False". Apply To stops at 255 characters.
                            If Not ObjectExists(recSchSQL, strTemp & "tblFolderSecurity") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblFolderSecurity]     ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255))", , adExecuteNoRecords)

                            ' SNo is text here but Int in the report file tables, so ordering by
                            ' it here is textual: "10" sorts before "9".
                            If Not ObjectExists(recSchSQL, strTemp & "tblFiles") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblFiles]        ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255), [Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255), [SNo] nvarchar(10) )", , adExecuteNoRecords)

                            ' File security mirrors folder security but uses the slashed names
                            ' SecFolder/FileName and SecFolder/FilePath. The brackets are what let
                            ' a slash appear in a column name.
                            If Not ObjectExists(recSchSQL, strTemp & "tblFileSecurity") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblFileSecurity] ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile Type is an Integer, so profile types are stored as numbers,
                            ' while Profile Name is text of at most 150 characters.
                            If Not ObjectExists(recSchSQL, strTemp & "tblProfileComputerList") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                        ' Like the settings resources, EvalSettings gets a database without
                        ' resource tables.
                        Case "EvalSettings"
                            '-->Do Nothing

                        Case "Reports"
                            ' Report tables are named from GetSQLTablesName and strTimeStampedName
                            ' only, so they do not depend on GetSQLTablesPrefixName.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblDomainMaster") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblDomainMaster] (DomainName nvarchar(255),[Server Name]   nvarchar(255),ServerType nvarchar(255),OSType nvarchar(255), [ErrorNumber] bigint)", , adExecuteNoRecords)

                            ' For a given strTimeStampedName, all report tables share one name
                            ' stem, GetSQLTablesName() followed by that string, and differ only by
                            ' suffix.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblOSDetails") Then recSchSQL.Execute("Create Table  " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblOSDetails] " & "( DomainName nvarchar(255),[Server Name] nvarchar(255), SPack nvarchar(255),BNumber nvarchar(255) )", , adExecuteNoRecords)

                            ' GetSQLTablesName is called once for the existence check and again
                            ' for the statement. Both calls must return the same value, or the
                            ' check tests one table while the create makes another.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblReportConfig") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblReportConfig] " & "(TaskName nvarchar(255), ReportID nvarchar(50), Name nvarchar(255), Detail nvarchar(255), Detail1 nvarchar(255), [AccountName] nvarchar(255), [All Domains] nvarchar(255))", , adExecuteNoRecords)

                            ' ReportStatus holds at most two characters. ReportDate is text rather
                            ' than a date type, so it sorts by its text form.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblStatus") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2), [Folder Path] nvarchar(max),[CurrentWindowHandle] nvarchar(255),[ReportDate] nvarchar(100))", , adExecuteNoRecords)

                            ' tblDomains has only DomainName, at 255 characters. The narrower copy
                            ' is tblDomains1 further down.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblDomains") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblDomains]       (DomainName nvarchar(255))", , adExecuteNoRecords)

                            ' The report tblServers has no Server Type column and uses
                            ' 255-character widths, unlike tblServers in Domains or tblServers1
                            ' below.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblServers") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblServers]       (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Report share tables use unspaced column names such as ShareName,
                            ' ShareType and MaximumUses. The Domains and Resources layouts use
                            ' Share Name and Maximum Uses instead.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblShare") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblShare](DomainName nvarchar(255),[Server Name] nvarchar(255), [ShareName] nvarchar(255), [ShareType] nvarchar(30), Comment nvarchar(max), Path nvarchar(max), [MaximumUses] nvarchar(15))", , adExecuteNoRecords)

                            ' UserName here is written without a space, while the Domains security
                            ' table uses User Name.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblShareSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblShareSecurity]       (DomainName nvarchar(255),[Server Name] nvarchar(255), [SecShareName] nvarchar(255), [UserName] nvarchar(255), [Security] nvarchar(255))", , adExecuteNoRecords)

                            ' PrinterName, ShareName, PortName and DriverName are unspaced here.
                            ' Code that also reads the Resources tblPrinter has to map between the
                            ' two spellings.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblPrinter") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblPrinter]          (DomainName nvarchar(255),  [Server Name] nvarchar(255),  PrinterName nvarchar(255), ShareName nvarchar(255), PortName nvarchar(255),  DriverName nvarchar(255), Comment nvarchar(255))", , adExecuteNoRecords)

                            ' The hyphen in this table name works only because the name is
                            ' bracketed in the CREATE statement, and any later query must bracket
                            ' it too.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblUserGroups-Folders") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblUserGroups-Folders]            ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , adExecuteNoRecords)

                            ' On top of the folder security columns, this layout adds Access Type,
                            ' SID, Account Type and Member of. Member of is nvarchar(max), so long
                            ' group lists are not cut.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblUserGroups-FolderSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblUserGroups-FolderSecurity]     ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Access Type] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max))", , adExecuteNoRecords)

                            ' Same columns as tblUserGroups-Folders; only the suffix changes, so
                            ' the two reports keep their folder rows in separate tables.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-UserGroups") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-UserGroups]([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , adExecuteNoRecords)

                            ' Same columns as tblUserGroups-FolderSecurity, under a different
                            ' suffix.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-UserGroups-FolderSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-UserGroups-FolderSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Access Type] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max))", , adExecuteNoRecords)

                            ' Include subFolders is a bit column, so it holds 0 or 1 rather than
                            ' Yes or No text.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblSharedFoldersList") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblSharedFoldersList] ([TaskName] nvarchar(255), [Server Name] nvarchar(255),  [Folder Path] nvarchar(255), [Folder Level] int, [Include subFolders] bit, ReportID nvarchar(50),DomainName nvarchar(255))", , adExecuteNoRecords)

                            ' Account selections are stored per TaskName and ReportID. ReportID is
                            ' limited to 50 characters, as in tblReportConfig.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblAccountsList") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblAccountsList]        ([TaskName] nvarchar(255), [Server Name] nvarchar(255),  [Account Name] nvarchar(255), ReportID nvarchar(50))", , adExecuteNoRecords)

                            ' Another copy of the five folder columns used by
                            ' tblUserGroups-Folders, here under the folder permissions suffix.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-Users-FolderPermissions") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-Users-FolderPermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , adExecuteNoRecords)

                            ' The last column here is spelt Type(Inherited & Explicit), with no
                            ' space before the parenthesis. The effective-permission tables below
                            ' spell it with a space, so a query must use the spelling of the table
                            ' it reads.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-User-FolderPermissionsSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-User-FolderPermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type(Inherited & Explicit)] nvarchar(max))", , adExecuteNoRecords)

                            ' The same five folder columns again, under the specific
                            ' effective-permissions suffix.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-Specific-EffectivePermissions") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-Specific-EffectivePermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , adExecuteNoRecords)

                            ' Effective Permissions is nvarchar(max), and the account column is
                            ' User/Group Name rather than the User Name of the plain security
                            ' tables.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-Specific-EffectivePermissionsSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-Specific-EffectivePermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User/Group Name] nvarchar(255), [Effective Permissions] nvarchar(max), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type (Inherited & Explicit)] nvarchar(max))", , adExecuteNoRecords)

                            ' File tables add Folder or File Name and a 35-character Folder or
                            ' File Type, and drop Sub-Folders. This one has no SNo column.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-Specific-EffectivePermissions") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-Specific-EffectivePermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255))", , adExecuteNoRecords)

                            ' Same columns as the folder effective-permission security table, but
                            ' with the slashed file column names.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-Specific-EffectivePermissionsSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-Specific-EffectivePermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255),[User/Group Name] nvarchar(255), [Effective Permissions] nvarchar(max),[Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type (Inherited & Explicit)] nvarchar(max))", , adExecuteNoRecords)

                            ' Per-user folder table, with the same five columns as its specific
                            ' counterpart.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-Users-EffectivePermissions") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-Users-EffectivePermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Sub-Folders] nvarchar(255), [Folder Path] nvarchar(255), [Owner] nvarchar(255))", , adExecuteNoRecords)

                            ' Per-user counterpart of
                            ' tblFolders-Specific-EffectivePermissionsSecurity, with the same
                            ' columns.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-User-EffectivePermissionsSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolders-User-EffectivePermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolderName] nvarchar(255), [SecFolderPath] nvarchar(255),[User/Group Name] nvarchar(255), [Effective Permissions] nvarchar(max), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type (Inherited & Explicit)] nvarchar(max))", , adExecuteNoRecords)

                            ' Per-user file table, with the same columns as
                            ' tblFiles-Specific-EffectivePermissions.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-Users-EffectivePermissions") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-Users-EffectivePermissions] ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255))", , adExecuteNoRecords)

                            ' Per-user file security table, with the same columns as the specific
                            ' file security table above.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-User-EffectivePermissionsSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-User-EffectivePermissionsSecurity]([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255),[User/Group Name] nvarchar(255), [Effective Permissions] nvarchar(max),[Inherited] nvarchar(6), [Apply To] nvarchar(255),[Type (Inherited & Explicit)] nvarchar(max))", , adExecuteNoRecords)

                            ' tblServers1 keeps the narrow 25, 65 and 15 widths and has a Server
                            ' Type column, in contrast to the report tblServers above.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblServers1") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblServers1]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' The flag columns are 3 characters wide, enough for "Yes" but not for
                            ' "True". Canvalidate and SkipCollection allow 6 characters.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolderPermReportLevelOptions") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFolderPermReportLevelOptions] ([TaskName] nvarchar(255), ReportID nvarchar(50), [Hide Identical Permissions] nvarchar(3),[Include Membership] nvarchar(3),[Include SID] nvarchar(3),[Canvalidate] nvarchar(6),[SkipCollection] nvarchar(6),[ValdSMTPServer] nvarchar(50),[ValdMailBody]nvarchar(max),[ValdMailSubject]nvarchar(255),[ValdFromAddress] nvarchar(max),[ValdToAddress] nvarchar(max))", , adExecuteNoRecords)

                            ' SNo is Int here, so rows sort numerically, unlike the text SNo of
                            ' tblFiles.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblUserGroups-Files") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblUserGroups-Files]        ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255), [Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255), [SNo] Int)", , adExecuteNoRecords)

                            ' User-group file security adds Access Type, SID, Account Type and
                            ' Member of to the file security columns.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblUserGroups-FileSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblUserGroups-FileSecurity] ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Access Type] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max))", , adExecuteNoRecords)

                            ' Same columns as tblUserGroups-Files, including the Int SNo.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-UserGroups") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-UserGroups]        ([Host Name] nvarchar(255), [Share Name] nvarchar(255), [Folder or File Name] nvarchar(255), [Folder or File Type] nvarchar(35), [Folder or File Path] nvarchar(255), [Owner] nvarchar(255), [SNo] Int)", , adExecuteNoRecords)

                            ' Same columns as tblUserGroups-FileSecurity, under the Files-first
                            ' name.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-UserGroups-FileSecurity") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblFiles-UserGroups-FileSecurity] ([Host Name] nvarchar(255), [SecShareName] nvarchar(255),[SecFolder/FileName] nvarchar(255), [SecFolder/FilePath] nvarchar(255), [User Name] nvarchar(255), [Security] nvarchar(255), [Inherited] nvarchar(6), [Apply To] nvarchar(255),[Access Type] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max))", , adExecuteNoRecords)

                            ' tblDomains1 keeps the 25-character DomainName, which is narrower
                            ' than the 255 of tblDomains above.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblDomains1") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblDomains1]       (DomainName nvarchar(25))", , adExecuteNoRecords)

                            ' Host Input Option and Profile Type are ints, and Report Name is
                            ' capped at 55 characters.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblReportHostInputSettings") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblReportHostInputSettings] (DomainName nvarchar(255), [Report Name] nvarchar(55), [Host Input Option] int, [Profile Name] nvarchar(150), [Profile Type] Int)", , adExecuteNoRecords)

                            ' Report Name is 50 wide here against 55 in
                            ' tblReportHostInputSettings. A 52-character report name therefore
                            ' fits there but not here. Enum Object Type is limited to 40
                            ' characters.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblHostsListForObjectEnum") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Int,[ProfileName] nvarchar(255))", , adExecuteNoRecords)

                            ' This copy writes Int instead of Integer. Both are SQL Server
                            ' spellings of the same int type, so the layout matches the other
                            ' profile list tables.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblProfileComputerList") Then recSchSQL.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Int, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                        ' Power Search also gets the database only.
                        Case "Power Search"
                            '-->Do Nothing

                        Case "NetworkConfigurations"
                            ' In the WMI cases the table name adds GetSQLWMIResourceName between
                            ' strTimeStampedName and the table suffix. An IP column of 60
                            ' characters is wide enough for a full IPv6 text address, which is at
                            ' most 45 characters.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblIPConfiguration") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblIPConfiguration] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Network Adapter Name] nvarchar(255), [IP Address] nvarchar(60), [Subnet Mask] nvarchar(60), [DHCP Enabled] nvarchar(6), [Default Gateway] nvarchar(60), [DHCP Server] nvarchar(60), [DNS Domain] nvarchar(255), [DNS Servers] nvarchar(60), [DHCP Lease Obtained] DateTime, [DHCP Lease Expires] DateTime)", , adExecuteNoRecords)

                            ' Last Logon to Computer is DateTime, so the value written must be a
                            ' date SQL Server can convert, not free text.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblLoginProfiles") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblLoginProfiles] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Account Name] nvarchar(255), [Last Logon to Computer] DateTime)", , adExecuteNoRecords)

                            ' Physical Address is 60 characters wide; adapter names and
                            ' descriptions are capped at 255.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblNetworkAdapter") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblNetworkAdapter] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Adapter Name] nvarchar(255), [Adapter Type] nvarchar(255), [Adapter ID] nvarchar(255), [Description] nvarchar(255), [Physical Address] nvarchar(60))", , adExecuteNoRecords)

                            ' Installed Date is DateTime here, unlike the 15-character text
                            ' Installed Date of tblHotFixes.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblNetworkProtocols") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblNetworkProtocols] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Protocol Name] nvarchar(255), [Description] nvarchar(255), [Installed Date] DateTime)", , adExecuteNoRecords)

                            ' Each WMI case creates its own tblServers under its own name stem.
                            ' NetworkConfigurations and OSInfos therefore keep separate server
                            ' lists whenever GetSQLWMIResourceName returns different parts for
                            ' them.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Host list with the same two columns as the Domains and Inventory
                            ' Summary copies, but under the WMI name stem.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for this resource, in the common four-column layout.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblADServers keeps the 25 and 65 widths in the WMI cases, so a
                            ' longer domain or host name fails on insert.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' In the WMI cases MakeDefaultScheduleSQLTables runs after the
                            ' resource tables. If a create above throws, the default tables are
                            ' not made in this call.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                        ' Each WMI case from here follows one order: its own tables first, then
                        ' tblServers, tblDomainSummaryHostsList, tblProfileComputerList and
                        ' tblADServers, then MakeDefaultScheduleSQLTables.
                        Case "OSInfos"
                            ' Total Virtual Memory (MB) is text and sorts as a string, while
                            ' Installed Date here is a real DateTime.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblOperatingSystemConfiguration") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblOperatingSystemConfiguration] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Operating System] nvarchar(100), [Version] nvarchar(55), [Build Type] nvarchar(100), [Service Pack] nvarchar(55), [Total Virtual Memory (MB)] nvarchar(35), [Installed Date] DateTime, [Time Zone] nvarchar(255), [Page File Location(s)] nvarchar(255), [Product ID] nvarchar(255))", , adExecuteNoRecords)

                            ' Installed Date is text of up to 15 characters here, while the other
                            ' WMI dates are DateTime. It therefore compares and sorts as a string.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblHotFixes") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblHotFixes] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Hot Fix] nvarchar(255), [Description] nvarchar(255), [Installed By] nvarchar(100), [Installed Date] nvarchar(15),[Fix Comments] nvarchar(255),[Service Pack] nvarchar(55))", , adExecuteNoRecords)

                            ' Same tblServers layout as in NetworkConfigurations, under the
                            ' OSInfos name stem.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Host list for OSInfos, with the same two columns as the other WMI
                            ' cases.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for OSInfos. Profile Type is stored as an Integer.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Same narrow tblADServers as in NetworkConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Runs on the connection that is still open, so it must stay before
                            ' the close at the end of the Try.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                        ' Some statements call Execute with a capital E and others with a
                        ' lower-case e. VB member names are case-insensitive and the late-bound
                        ' call resolves either spelling.
                        Case "EnvironmentInfos"
                            ' Most path-like columns are nvarchar(max), but System Root is capped
                            ' at 55 characters and System Drive at 50.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblEnvironmentInfo") Then recSchSQL.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblEnvironmentInfo](DomainName nvarchar(255), [Host Name] nvarchar(255),[OS] nvarchar(50),[Path Extension] nvarchar(max),[Temp(System)] nvarchar(max),[Tmp(System)] nvarchar(max),[Default User Domain] nvarchar(100),[User DNS Domain] nvarchar(100),[Common Program Files] nvarchar(max),[Program Files] nvarchar(max),[System Root] nvarchar(55),[System Drive] nvarchar(50),[All Users APP Data] nvarchar(max),[Computer Name] nvarchar(200),[Path] nvarchar(max),[All User Profile] nvarchar(max),[Command Prompt Location] nvarchar(max))", , adExecuteNoRecords)

                            ' Server list for EnvironmentInfos under its own name stem.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Host list for EnvironmentInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for EnvironmentInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblADServers for EnvironmentInfos, with the 25 and 65 widths.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Default tables come last for EnvironmentInfos, following the WMI
                            ' order.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                        ' PrinterInfos keeps its printers in tblPrinters (plural) under the WMI
                        ' stem, separate from the tblPrinter of the Resources and Reports layouts.
                        Case "PrinterInfos"
                            ' Every printer text column is 255 characters wide, including
                            ' Location, which is nvarchar(max) in the Resources tblPrinter.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblPrinters") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblPrinters] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Printer Name] nvarchar(255), [Description] nvarchar(255), [Location] nvarchar(255), [Share Name] nvarchar(255), [Port Name] nvarchar(255), [Driver Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Server list for PrinterInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Host list for PrinterInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for PrinterInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblADServers for PrinterInfos, with the narrow widths.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Default tables last, as in the other WMI cases.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                        ' Hardware data is split across summary, BIOS, processor, memory and disk
                        ' tables before the common server and host tables.
                        Case "HardwareInfos"
                            ' Counts are Integer, but memory and disk sizes are text, so sizes
                            ' sort as strings: "512" comes after "2048".
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblHardwareSummary") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblHardwareSummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Number of Processor(s)] Integer, [System Model] nvarchar(255), [System Manufacturer] nvarchar(255), [System Type] nvarchar(55), [Total Physical Memory (MB)] nvarchar(55), [Processor(s)] nvarchar(255), [BIOS Version] nvarchar(55), [Network Adapter(s)] nvarchar(255), [IP Address] nvarchar(60), [Disk(s)] nvarchar(255), [Number of Partitions in Disk] Integer, [Disk Capacity (GB)] nvarchar(25) , [Boot Device] nvarchar(255), [Windows Directory] nvarchar(255), [System Directory] nvarchar(255), [System Locale] nvarchar(255))", , adExecuteNoRecords)

                            ' Release Date is DateTime, so BIOS dates have to reach SQL Server as
                            ' convertible dates.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblBIOSInfo") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblBIOSInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [BIOS Name] nvarchar(255), [Version] nvarchar(55), [Release Date] DateTime)", , adExecuteNoRecords)

                            ' Number Of Processors is an Integer here, matching Number of
                            ' Processor(s) in the summary table.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProcessors") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProcessors] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Processor] nvarchar(255), [Type] nvarchar(50), [Description] nvarchar(255), [Version] nvarchar(255), [Number Of Processors] Integer)", , adExecuteNoRecords)

                            ' Capacity (MB) and Speed are text, so they compare and sort as
                            ' strings.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblPhysicalMemory") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblPhysicalMemory] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Memory Identifier] nvarchar(255), [Type] nvarchar(55), [Capacity (MB)] nvarchar(55), [Speed] nvarchar(55), [Memory Bank] nvarchar(55))", , adExecuteNoRecords)

                            ' Capacity, Space Used and Space Free are 25-character text, so a
                            ' value such as "931.51" is stored as written and ordered textually.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDiskDrives") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDiskDrives] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Drive] nvarchar(55), [File System] nvarchar(100), [Capacity (GB)] nvarchar(25), [Space Used (GB)] nvarchar(25), [Space Free (GB)] nvarchar(25))", , adExecuteNoRecords)

                            ' Server list for HardwareInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Host list for HardwareInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for HardwareInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblADServers for HardwareInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Default tables last for HardwareInfos.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                        ' IE details go into one summary table before the common ones.
                        Case "IEConfigurations"
                            ' Content Advisor holds at most 15 characters, Cipher Strength 25 and
                            ' Build Number 25; the other columns allow up to 255.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblIESummary") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblIESummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Build Number] nvarchar(25), [Content Advisor] nvarchar(15), [Location] nvarchar(255), [Product ID] nvarchar(100), [Version] nvarchar(55), [Language] nvarchar(255), [Cipher Strength] nvarchar(25))", , adExecuteNoRecords)

                            ' Server list for IEConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Host list for IEConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for IEConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblADServers for IEConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Default tables last for IEConfigurations.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                        ' Monitor and video adapter data go into two tables before the common
                        ' ones.
                        Case "DisplayConfigurations"
                            ' Screen Resolution and Screen Refresh Rate are text of up to 55
                            ' characters, and DPI Setting up to 15, so they are stored in their
                            ' formatted form.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblMonitorInfo") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblMonitorInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Monitor Name] nvarchar(255), [DPI Setting] nvarchar(15), [Screen Resolution] nvarchar(55), [Manufacturer] nvarchar(255), [Screen Refresh Rate] nvarchar(55) )", adExecuteNoRecords)

                            ' Driver Date is DateTime, while Memory Size (MB) is text of at most
                            ' 10 characters.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblVideoAdapterInfo") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblVideoAdapterInfo] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Adapter Name] nvarchar(255), [Video Mode] nvarchar(255), [Color Quality] nvarchar(15), [DAC Type] nvarchar(255), [Driver Date] DateTime, [Driver Version] nvarchar(55), [Memory Size (MB)] nvarchar(10) )", , adExecuteNoRecords)

                            ' Server list for DisplayConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Host list for DisplayConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for DisplayConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblADServers for DisplayConfigurations.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Default tables last for DisplayConfigurations.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                        ' Computer status goes into one wide table before the common ones.
                        Case "ComputerStatusInfos"
                            ' Last Boot Up Time, User Logged on Since, Current Local Time and
                            ' Status Recorded as on are DateTime. Uptime and elapsed time are text
                            ' of up to 55 characters, and the percentages are text of up to 15.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblCurrentStatus") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblCurrentStatus] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Last Boot Up Time] DateTime, [System Uptime] nvarchar(55), [Currently Logged on User] nvarchar(255), [User Logged on Since] DateTime, [Time Elapsed Since Logon] nvarchar(55), [Current Local Time] DateTime, [Status Recorded as on] DateTime,  [Percentage of Memory Used] nvarchar(15), [CPU Busy (in percentage)] nvarchar(15),[Logon Server] nvarchar(200))", adExecuteNoRecords)

                            ' Server list for ComputerStatusInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Host list for ComputerStatusInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList") Then recSchSQL.execute("Create table " & "[" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblDomainSummaryHostsList] (DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for ComputerStatusInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblADServers for ComputerStatusInfos.
                            If Not ObjectExists(recSchSQL, ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers") Then recSchSQL.execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strTimeStampedName & mGlob.GetSQLWMIResourceName(AStr_Resource) & "tblADServers]       (DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' Default tables last, on the same open connection.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                        ' Both user resources share this table layout. The default schedule tables
                        ' are made first.
                        Case "Users", "Users and Groups"
                            ' If this call throws, none of the user tables below are created in
                            ' this call. A later call finds them missing and creates them then.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                            ' Account Expiry, Last Logon and Last Logoff are text of up to 40
                            ' characters, not dates. Account Disabled is 5 wide, enough for
                            ' "False", while Password Editable and Account Locked are 3 wide.
                            If Not ObjectExists(recSchSQL, strTemp & "tblUserMain") Then recSchSQL.execute("Create Table [" & strTemp & "tblUserMain]      ([Host Name] nvarchar(255), [User Name] nvarchar(255), [Full Name] nvarchar(255), [Description] nvarchar(max), [User Type] nvarchar(255), [Home Path] nvarchar(255), [Logon Script] nvarchar(255), [User Profile Path] nvarchar(255), [Account Expiry] nvarchar(40), [Password Editable] nvarchar(3), [Password Age] nvarchar(100), [Account Locked] nvarchar(3), [Account Disabled] nvarchar(5), [Logon Machines] nvarchar(255), [Last Logon] nvarchar(40), [Last Logoff] nvarchar(40), [Logon Server] nvarchar(255), [Logon Hours] nvarchar(max), Groups nvarchar(255),[Bad Password Count] nvarchar(25),[Number of Logons] nvarchar(50),[Max Space] nvarchar(25),[SID] nvarchar(255),[E-mail] nvarchar(255),[Distinguished Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Membership rows record the member's Account Name and Display Name.
                            ' Group Type is capped at 10 characters.
                            If Not ObjectExists(recSchSQL, strTemp & "tblGroups") Then recSchSQL.execute("Create Table [" & strTemp & "tblGroups]        ([Host Name] nvarchar(255), [Member of] nvarchar(255), [Membership Group Description] nvarchar(max), [Account Name] nvarchar(255), [Display Name] nvarchar(255), [Group Type] nvarchar(10))", , adExecuteNoRecords)

                            ' tblUserGroups has the tblGroups columns minus Account Name.
                            If Not ObjectExists(recSchSQL, strTemp & "tblUserGroups") Then recSchSQL.execute("Create Table [" & strTemp & "tblUserGroups]        ([Host Name] nvarchar(255), [Member of] nvarchar(255), [Membership Group Description] nvarchar(max), [Display Name] nvarchar(255), [Group Type] nvarchar(10))", , adExecuteNoRecords)

                            ' Privilege rows here name the account in User Name.
                            If Not ObjectExists(recSchSQL, strTemp & "tblPrivileges") Then recSchSQL.execute("Create Table [" & strTemp & "tblPrivileges]    ([Host Name] nvarchar(255), [Privilege] nvarchar(255), [User Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblUsers and tblAllGroups identify the machine by Server Name rather
                            ' than Host Name.
                            If Not ObjectExists(recSchSQL, strTemp & "tblUsers") Then recSchSQL.execute("Create Table [" & strTemp & "tblUsers]      ([Server Name] nvarchar(255), [User Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Group descriptions are nvarchar(max), while group names stop at 255
                            ' characters.
                            If Not ObjectExists(recSchSQL, strTemp & "tblAllGroups") Then recSchSQL.execute("Create Table [" & strTemp & "tblAllGroups]      ([Server Name] nvarchar(255), [Group Name] nvarchar(255), [Description] nvarchar(max))", , adExecuteNoRecords)

                            ' This copy writes lower-case integer. SQL Server type names are
                            ' case-insensitive, so the column is the same int as elsewhere.
                            If Not ObjectExists(recSchSQL, strTemp & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & strTemp & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                        ' Policies creates one table per policy area, after the default tables.
                        Case "Policies"
                            ' Runs first, as for the user resources, so a failing policy create
                            ' does not stop the default tables from being made.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                            ' Policy values are stored as text of up to 25 characters, not as
                            ' numbers, so comparisons on them are textual.
                            If Not ObjectExists(recSchSQL, strTemp & "tblPasswordPolicy") Then recSchSQL.Execute("Create Table [" & strTemp & "tblPasswordPolicy] ([Host Name] nvarchar(255), [Enforce password history (passwords remembered)] nvarchar(25), [Maximum password age (days)] nvarchar(25), [Minimum password age (days)] nvarchar(25), [Minimum password length (characters)] nvarchar(25), [Password must meet complexity requirements] nvarchar(25), [Store password using reversible encryption for all domain users] nvarchar(25))", , adExecuteNoRecords)

                            ' Lockout duration allows 35 characters, and the threshold and reset
                            ' values 25 each.
                            If Not ObjectExists(recSchSQL, strTemp & "tblLockoutPolicy") Then recSchSQL.execute("Create Table [" & strTemp & "tblLockoutPolicy] ([Host Name] nvarchar(255), [Account lockout duration (minutes)] nvarchar(35), [Account lockout threshold (invalid logon attempts)] nvarchar(25), [Reset Account Lockout Counter After (minutes)] nvarchar(25))", , adExecuteNoRecords)

                            ' Log Success and Log Failure are three-character flags.
                            If Not ObjectExists(recSchSQL, strTemp & "tblAuditPolicy") Then recSchSQL.execute("Create Table [" & strTemp & "tblAuditPolicy]  ([Host Name] nvarchar(255), [Policy Name] nvarchar(255), [Log Success] nvarchar(3), [Log Failure] nvarchar(3))", , adExecuteNoRecords)

                            ' Here tblPrivileges names its account column Account Name. The user
                            ' resources create a table with the same suffix but use User Name, so
                            ' readers must know which resource made it.
                            If Not ObjectExists(recSchSQL, strTemp & "tblPrivileges") Then recSchSQL.execute("Create Table [" & strTemp & "tblPrivileges]   ([Host Name] nvarchar(255), Privilege nvarchar(255), [Account Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Policy Assigned is four characters wide, enough for "Yes", "No" or
                            ' "True" but not "False". Last Modified is text, not a date.
                            If Not ObjectExists(recSchSQL, strTemp & "tblIpPolicy") Then recSchSQL.execute("Create Table [" & strTemp & "tblIpPolicy]     ([Host Name] nvarchar(255), [Policy Name] nvarchar(255), [Description] nvarchar(max), [Policy Assigned] nvarchar(4), [Last Modified] nvarchar(40))", , adExecuteNoRecords)

                            ' Value is nvarchar(max), so a security setting of any length fits.
                            If Not ObjectExists(recSchSQL, strTemp & "tblSecPolicy") Then recSchSQL.Execute("create table [" & strTemp & "tblSecPolicy] ([Host Name] nvarchar(255), [Policy Name] nvarchar(255), [Value] nvarchar(max))", adExecuteNoRecords)

                            ' Profile list in the common layout, for Policies.
                            If Not ObjectExists(recSchSQL, strTemp & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & strTemp & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                        ' Services stores the service list and its dependencies in two tables.
                        Case "Services"
                            ' Default tables are made before the service tables.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                            ' GROUP is a reserved word in SQL, and the brackets around [Group] are
                            ' what let it be used as a column name.
                            If Not ObjectExists(recSchSQL, strTemp & "tblServices") Then recSchSQL.execute("Create Table [" & strTemp & "tblServices] ([Host Name] nvarchar(255), [Display Name] nvarchar(255), [Service Name] nvarchar(255), [StartUp] nvarchar(255), [Service Type] nvarchar(255), [Error Control] nvarchar(255), [Path] nvarchar(max), [Current State] nvarchar(255), [Account] nvarchar(255), [Group] nvarchar(255))", , adExecuteNoRecords)

                            ' Dependency rows share Host Name and Display Name with tblServices,
                            ' which is how they can be matched to their service.
                            If Not ObjectExists(recSchSQL, strTemp & "tblDependencies") Then recSchSQL.execute("Create Table [" & strTemp & "tblDependencies] ([Host Name] nvarchar(255), [Display Name] nvarchar(255), Dependencies nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for Services.
                            If Not ObjectExists(recSchSQL, strTemp & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & strTemp & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                        ' Events builds four log tables from one shared column string.
                        Case "Events"
                            ' Made before the log tables, like the other prefix-named cases.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                            ' One column list is shared by the four event log tables below, so a
                            ' change here changes all four. Event Date uses the SQL Server DATE
                            ' type, which holds no time of day; the time is kept separately as
                            ' text in Event Time.
                            strSchFile = "([Host Name] nvarchar(255), [Source] nvarchar(255), [Computer Name] nvarchar(255), [User Name] nvarchar(255), [Event Date] DATE, [Event Time] nvarchar(15), [Event ID] nvarchar(15), [Event Type] nvarchar(15), Category nvarchar(255), Description nvarchar(max))"

                            ' Application log table: the shared column list is appended after the
                            ' bracketed name.
                            If Not ObjectExists(recSchSQL, strTemp & "tblApplication") Then recSchSQL.execute("Create Table [" & strTemp & "tblApplication] " & strSchFile, , adExecuteNoRecords)

                            ' The padding spaces between the bracketed name and the column list
                            ' are ignored by SQL Server.
                            If Not ObjectExists(recSchSQL, strTemp & "tblSecurity") Then recSchSQL.execute("Create Table [" & strTemp & "tblSecurity]    " & strSchFile, , adExecuteNoRecords)

                            ' System log table, with the same columns.
                            If Not ObjectExists(recSchSQL, strTemp & "tblSystem") Then recSchSQL.execute("Create Table [" & strTemp & "tblSystem]      " & strSchFile, , adExecuteNoRecords)

                            ' This table name contains a space, which is why every name here is
                            ' wrapped in square brackets.
                            If Not ObjectExists(recSchSQL, strTemp & "tblSaved Logs") Then recSchSQL.execute("Create Table [" & strTemp & "tblSaved Logs]  " & strSchFile, , adExecuteNoRecords)

                            ' Profile list for Events.
                            If Not ObjectExists(recSchSQL, strTemp & "tblProfileComputerList") Then recSchSQL.execute("Create Table [" & strTemp & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                        ' Inventory Summary gathers host lists, server lists and summary tables
                        ' under the prefix naming.
                        Case "Inventory Summary"
                            ' Default tables first, before the inventory tables.
                            Call MakeDefaultScheduleSQLTables(recSchSQL, Server_Database_name, strTimeStampedName, AStr_Resource)

                            ' Same two-column host list as in Domains.
                            If Not ObjectExists(recSchSQL, strTemp & "tblDomainSummaryHostsList") Then recSchSQL.Execute("Create Table   [" & strTemp & "tblDomainSummaryHostsList] " & "(DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Profile list for Inventory Summary.
                            If Not ObjectExists(recSchSQL, strTemp & "tblProfileComputerList") Then recSchSQL.Execute("Create Table   [" & strTemp & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, DomainName nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' Inventory Summary's tblServers keeps the narrow 25 and 65 widths,
                            ' but its tblADServers below uses 255 for every column.
                            If Not ObjectExists(recSchSQL, strTemp & "tblServers") Then recSchSQL.Execute("Create Table  [" & strTemp & "tblServers](DomainName nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                            ' A host name that fits this 255-wide column can still be too long for
                            ' the 65-character tblServers above.
                            If Not ObjectExists(recSchSQL, strTemp & "tblADServers") Then recSchSQL.Execute("Create Table [" & strTemp & "tblADServers](DomainName nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))", , adExecuteNoRecords)

                            ' Each information column is capped at 255 characters, so a longer
                            ' description fails on insert under SQL Server defaults.
                            If Not ObjectExists(recSchSQL, strTemp & "tblInventorySoftwareReports") Then recSchSQL.Execute("Create Table [" & strTemp & "tblInventorySoftwareReports](DomainName nvarchar(255), [Host Name] nvarchar(255), [Operating System information] nvarchar(255), [Internet Explorer information] nvarchar(255), [MS Office information] nvarchar(255))", , adExecuteNoRecords)

                            ' These are the same columns as the HardwareInfos tblHardwareSummary,
                            ' named without the WMI name part.
                            If Not ObjectExists(recSchSQL, strTemp & "tblHardwareSummary") Then recSchSQL.Execute("Create table [" & strTemp & "tblHardwareSummary] (DomainName nvarchar(255), [Host Name] nvarchar(255), [Number of Processor(s)] Integer, [System Model] nvarchar(255), [System Manufacturer] nvarchar(255), [System Type] nvarchar(55), [Total Physical Memory (MB)] nvarchar(55), [Processor(s)] nvarchar(255), [BIOS Version] nvarchar(55), [Network Adapter(s)] nvarchar(255), [IP Address] nvarchar(60), [Disk(s)] nvarchar(255), [Number of Partitions in Disk] Integer, [Disk Capacity (GB)] nvarchar(25) , [Boot Device] nvarchar(255), [Windows Directory] nvarchar(255), [System Directory] nvarchar(255), [System Locale] nvarchar(255))", , adExecuteNoRecords)

                    End Select
                End If
            End If
            ' The connection for the table pass is closed here on the normal path, and in the
            ' Catch when an exception occurs.
            mGlob.CloseDBConnectionEx(recSchSQL)

        Catch ex As Exception
            ' Err holds the number and text of the caught exception. The function returns whatever
            ' was last assigned to its name before the failure.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckScheduleSQLDB")
            ' rectemp1 is still open here only if the exception came between opening and closing
            ' it in the first block, for example from CheckScheduleNewTablesSql or
            ' EnsureDefaultSettings. Otherwise it is Nothing.
            mGlob.CloseDBConnectionEx(rectemp1)
            ' Closes the table-pass connection after an exception there. On the normal path it was
            ' already closed just before the Catch.
            mGlob.CloseDBConnectionEx(recSchSQL)
        End Try

    End Function
#End Region

End Class
