' Resolves bracketed SQL table names for VM-info tabs, turns internal tab names into display
' names, compares configured host counts with license limits, removes a host from the connection
' list, and rebuilds a scan profile from stored favorites. InitializeForAppChanges is the start-up
' path. It makes sure the folders and database settings exist and chooses the MDB or SQL backend
' on ADConnectionManager. It then converts favorites through CreateScanProfileFromFavorites,
' clears the domain and server tables, fills the domain list through an ARKInfo COM object, and
' reloads saved connections. Tab names follow the form "VMName-Entity", and the code reads the
' part after the first hyphen.
Imports System.Xml
Imports VssLic
Imports System.Deployment.Application
Imports VyNewsLatest
Imports Pelvera.Hyper_V.UI.ADODB
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Hyper_V_Suite_Monitor_Analyzer
Imports Hyper_V_Suite_DomainScanner
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.CommonUtilities
Imports System.Data.SqlClient
Imports System.IO

Partial Public Module mGlob
    ''' <summary>
    ''' Returns a one-element array holding the bracketed table name for a resource and tab pair,
    ''' built as "[" plus the result of GetSQLTablesPrefixName for that resource and timestamp plus
    ''' the table name. For example, resourcename "Memory" with tabname "Host1-VMMemConfig" gives
    ''' "[&lt;prefix&gt;tblVMMemConfig]". A resourcename outside the listed cases leaves the
    ''' property at its default of Nothing.
    ''' </summary>
    Public ReadOnly Property GetWMITables(ByVal resourcename As String, ByVal tabname As String, ByVal TimeStampName As String) As String()
        Get
            On Error GoTo ErrHandler


            Dim gstrLocalTable() As String
            gstrLocalTable = Nothing

            'Get vm info name
            Dim gstrtab As String = Mid(tabname, InStr(tabname, "-") + 1)
            ' Each resource branch returns straight away with Exit Property. Only Networking and
            ' Summary accept two different tab entities.
            Select Case resourcename
                Case "NetworkConfigurations"
                    Select Case gstrtab       'Network Configuration's tables
                        Case "VMConfiguration"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("NetworkConfigurations", TimeStampName) & "tblVMConfiguration]"
                    End Select
                    ' Clone hands the caller a separate array rather than the local one.
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "Memory"

                    Select Case gstrtab       'Memory tables
                        Case "VMMemConfig"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("Memory", TimeStampName) & "tblVMMemConfig]"
                    End Select

                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "CurrentStatus"

                    Select Case gstrtab       'Current Status tables
                        Case "VMCurrentStatus"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("CurrentStatus", TimeStampName) & "tblVMCurrentStatus]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "DVDDrive"
                    Select Case gstrtab
                        Case "VMDVDDriveInfo"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("DVDDrive", TimeStampName) & "tblVMDVDDriveInfo]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "IntegrationServices"
                    Select Case gstrtab
                        Case "VMIntegerationServicesInfo"
                            ReDim gstrLocalTable(0)
                            ' The table name is built from the exact text
                            ' "tblIntegerationServices", which must match the table that is
                            ' created elsewhere.
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("IntegrationServices", TimeStampName) & "tblIntegerationServices]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "HardDisk"
                    Select Case gstrtab
                        Case "VMHardDiskInfo"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("HardDisk", TimeStampName) & "tblVMHardDiskInfo]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "Snapshots"
                    Select Case gstrtab
                        Case "VMSnapshotsInfo"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("Snapshots", TimeStampName) & "tblVMSnapshotsInfo]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "Replication"
                    Select Case gstrtab       'Replication
                        Case "VMReplicationInfo"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("Replication", TimeStampName) & "tblVMReplicationInfo]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "Networking"
                    Select Case gstrtab       'Networking tables
                        Case "VMNetworkingStatus"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("Networking", TimeStampName) & "tblVMNetworkingStatus]"
                        ' This entity contains a space, so the tab name must read "Host-Advanced
                        ' Features" for this case to match.
                        Case "Advanced Features"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("Networking", TimeStampName) & "tblAdvancedFeatures]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "Summary"
                    Select Case gstrtab   'Summary
                        Case "VMSummaryInfo"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("Summary", TimeStampName) & "tblVMSummaryInfo]"
                        Case "Management"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("Summary", TimeStampName) & "tblVMManagementInfo]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
                Case "Processor"
                    Select Case gstrtab   'Processor
                        Case "VMProcessorInfo"
                            ReDim gstrLocalTable(0)
                            gstrLocalTable(0) = "[" & GetSQLTablesPrefixName("Processor", TimeStampName) & "tblVMProcessorInfo]"
                    End Select
                    GetWMITables = gstrLocalTable.Clone
                    Exit Property
            End Select
            Exit Property
ErrHandler:
            ' Logged errors leave the property returning whatever it held at the moment of
            ' failure, which is normally Nothing.
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "GetWMITables")
        End Get
    End Property
    ''' <summary>
    ''' Replaces the VM-name prefix with the fixed label "VM Info". For example, "Server01-HardDisk"
    ''' becomes "VM Info-HardDisk". Names that are blank or contain no hyphen come back unchanged.
    ''' </summary>
    Public Function GetDisplayTabNameFromInternalTabName(ByVal strTabName As String) As String
        On Error GoTo ErrHandler
        GetDisplayTabNameFromInternalTabName = strTabName
        Dim intPosition As Short
        Dim strVMName As String
        Dim strEntityName As String
        ' ISEmpty on the trimmed value means a name made only of spaces is returned as given.
        If ISEmpty(Trim(strTabName)) = False Then
            'Seperate Entities name and VM Name
            intPosition = InStr(strTabName, "-")
            ' Only the first hyphen splits the name, so "A-B-C" becomes "VM Info-B-C".
            If intPosition <> 0 Then
                strVMName = Mid(strTabName, 1, intPosition - 1)
                strEntityName = Mid(strTabName, intPosition + 1)
                GetDisplayTabNameFromInternalTabName = "VM Info" & "-" & strEntityName
            End If
        End If
ResumeHere:
        Exit Function
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDisplayTabNameFromInternalTabName")
        ' Any error, such as InStr's position not fitting in the Short variable, falls back to
        ' returning the original name.
        GetDisplayTabNameFromInternalTabName = strTabName
        Resume ResumeHere
    End Function
    ''' <summary>
    ''' Returns True when the configured host count exceeds the license limit for the named module,
    ''' and writes that limit back through licenseLimit. For example, a limit of 5 with 7 configured
    ''' hosts returns True and sets licenseLimit to 5.
    ''' </summary>
    Public Function CheckHostLimit(ByVal strModuleName As String, ByVal intConfiguredHost As Integer, ByRef licenseLimit As Integer)
        Dim blnhostlimit As Boolean = False
        Try
            Dim ihostlimit As Integer

            ' The Analyzer comparison uses the current culture, while the Reports and Monitor
            ' comparisons use the invariant culture. All three ignore case.
            If String.Equals(strModuleName, "VM Reports", StringComparison.InvariantCultureIgnoreCase) Then
                ihostlimit = gstrReportHostLimit
            ElseIf String.Equals(strModuleName, "VM Performance Analyzer", StringComparison.CurrentCultureIgnoreCase) Then
                ihostlimit = gstrAnalyzerHostLimit
            ElseIf String.Equals(strModuleName, "VM Performance Monitor", StringComparison.InvariantCultureIgnoreCase) Then
                ihostlimit = gstrMonitorHostLimit
            End If
            ' A limit of -1 skips the check entirely, so the result stays False and licenseLimit
            ' is left unchanged. A module name that matches no branch leaves ihostlimit at 0, so
            ' any positive host count returns True with licenseLimit set to 0.
            If ihostlimit <> -1 Then
                If ihostlimit < intConfiguredHost Then
                    blnhostlimit = True
                Else
                    blnhostlimit = False
                End If
                licenseLimit = ihostlimit
            End If
        Catch ex As Exception

        End Try
        ' Exceptions are swallowed, so the result is whatever blnhostlimit held when the failure
        ' happened.
        CheckHostLimit = blnhostlimit
    End Function
    ''' <summary>
    ''' Removes every connection row whose Domain Name equals HostName, deletes the host from the
    ''' database, and then rewrites ConnectionDetails.xml so the file matches the in-memory table.
    ''' </summary>
    Public Sub DeleteHostEntry(ByVal HostName As String)
        Dim ArrFound As DataRow()
        Try
            ' An empty connection table ends the call early, so neither the database delete nor
            ' the XML rewrite runs in that case.
            If ADConnectionManager.ConnectionTable.Rows.Count <= 0 Then
                Exit Sub
            End If
            Dim DeletedRow As DataRow
            ' Select returns a separate array of matching rows. This lets the loop remove rows
            ' from the table without changing the collection it is iterating.
            ArrFound = ADConnectionManager.ConnectionTable.Select("[Domain Name]=" & Quotes(HostName))
            For Each DeletedRow In ArrFound
                ADConnectionManager.ConnectionTable.Rows.Remove(DeletedRow)
            Next
            ' The database delete runs even when no row matched.
            ADConnectionManager.DeleteHostEntryInDB(HostName)
            WriteExistingConnection(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "DeleteHostEntry")
        Finally
            ArrFound = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reads every Host Name from tblFavorites in HyperVInfo.src and turns the list into a scan
    ''' profile named "Favorites". It returns True only when that profile was created.
    ''' </summary>
    Public Function CreateScanProfileFromFavorites() As Boolean
        On Error GoTo ErrorHandler
        Dim strConn As Object
        Dim rsData As Object
        rsData = Nothing
        Dim arrComputers() As String
        Dim blnComputerListCreated As Boolean
        Dim blnReturn As Boolean
        arrComputers = Nothing
        blnReturn = False
        blnComputerListCreated = False
        Dim x As Integer

        Dim objScanProfile As Hyper_V_Suite_DomainScanner.ScanProfile

        Dim strMainPath As String
        strMainPath = CurrentPath("HyperVInfo.src", True)
        ' The ADODB objects are created late-bound, so their members are resolved at run time.
        strConn = CreateObject("ADODB.Connection")
        If OpenConnection(strConn, strMainPath) Then
            rsData = CreateObject("ADODB.Recordset")
            ' A client-side cursor (3) makes recordcount available, and the host array is sized
            ' from that count.
            rsData.CursorLocation = 3
            If OpenRecordSet(rsData, "SELECT [Host Name] from [tblFavorites]", strConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                ' With no rows, blnComputerListCreated stays False, so no profile is built and the
                ' function returns False.
                If Not rsData.EOF Then
                    ' For example, three favorites give arrComputers(0..2), filled in row order by
                    ' the loop below.
                    ReDim arrComputers(rsData.recordcount - 1)
                    blnComputerListCreated = True
                    x = 0
                End If

                Do While Not rsData.EOF
                    arrComputers(x) = rsData("Host Name").Value
                    x = x + 1
                    rsData.MoveNext()

                Loop
            End If
        End If
        If blnComputerListCreated = True Then
            objScanProfile = New Hyper_V_Suite_DomainScanner.ScanProfile
            ' The favorites table is cleared only when a host list was read and the profile is
            ' created.
            If objScanProfile.Initialize(CurrentPath(Nothing, True), CurrentPath("ARKWEHyperVErrorLog.Log", True), "2.0") Then
                ' CreateAlways is passed as the disposition for the "Favorites" profile, which is
                ' built from the host array read above.
                blnReturn = objScanProfile.CreateProfileFromComputerList("Favorites", ScanProfile.ScanProfileTypeEnum.HyperV, ScanProfile.ScanProfileCreationDispositionEnum.CreateAlways, arrComputers)
            End If
            'delete entries from the favorites table as favorites are restored as a scan profile
            If blnReturn Then Zap("tblFavorites", strMainPath, "")
        End If
' Both success and the error handler arrive here, so the connection and recordset are closed on
' every path before the result is returned.
ResumeHere:
        Call CloseConnection(strConn)
        CloseRecordset(rsData, True)
        objScanProfile = Nothing
        If blnComputerListCreated Then arrComputers = Nothing
        CreateScanProfileFromFavorites = blnReturn
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "CreateScanProfileFromFavorites")
        Resume ResumeHere
    End Function
    ''' <summary>
    ''' Runs the start-up sequence. Because of On Error Resume Next, a failing step does not stop
    ''' the steps that follow it.
    ''' </summary>
    Public Sub InitializeForAppChanges()
        On Error Resume Next
        Dim blnDBFileExists, blnSchemaChange As Boolean
        Dim rsSQLConnct, strConn As Object

        Dim DBType As String

        Dim strArkInfo As Object
        rsSQLConnct = Nothing
        strConn = Nothing

        ' The Export and Settings folders are created before any settings file in them is read or
        ' written.
        If Not Directory.Exists(CurrentPath("Export", True)) Then MkDir(CurrentPath("Export", True))
        If Not Directory.Exists(CurrentPath("Settings", True)) Then MkDir(CurrentPath("Settings", True))
        'if sql server details doesn’t exist ieserver name, win auth, backend details create and set to First time load
        If Not File.Exists(Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml")) Then
            ' A missing SQLServerDetails.xml is created with an MDB backend and blank server and
            ' user, and the start is then marked as a first-time load.
            CheckandCreateDatabaseSettings(Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", False, "", "", ADConnectionManager.EnumerationMode, False, IIf(ADConnectionManager.DisplayModules = ADConnection.DisplayModule.ShowAll, "ShowAll", "LicensedOnly"))
            IsFirstTimeLoad = True
        End If
        blnDBFileExists = False
        blnSchemaChange = False

        Dim strFileName As String
        strFileName = Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml")

        ' FindDatabase returns the backend type string and also fills, through its arguments, the
        ' file-exists and schema-change flags along with the server and user names.
        strFileName = FindDatabase(strFileName, blnDBFileExists, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, blnSchemaChange)
        DBType = strFileName

        'Initialize ADCONNECTION backend and instance variables
        Select Case DBType
            ' Only the exact string "MDB" selects the MDB backend. Any other value selects SQL.
            Case "MDB"
                ADConnectionManager.BackEndDatabase = ADConnection.Database.MDB
            Case Else
                ADConnectionManager.BackEndDatabase = ADConnection.Database.SQL
        End Select
        ' A schema change marks the SQL database as already existing. Otherwise it is set to be
        ' created new.
        If blnSchemaChange Then
            ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.FileExists
        Else
            ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.CreateNew
        End If

        If blnDBFileExists Then
            ' When blnDBFileExists is True the mode is integrated security. Otherwise SQL
            ' authentication is used, with the password taken from the stored profile for that
            ' user name.
            ADConnectionManager.CurrentAuthMode = ADConnection.AuthenticationMode.IntegratedSecurity
        Else
            ADConnectionManager.CurrentAuthMode = ADConnection.AuthenticationMode.SQLServerAuthentication
            ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(ADConnectionManager.SQLServerUserName)
        End If

        'SQL server configuration is messed up
        If ADConnectionManager.BackEndDatabase = ADConnection.Database.SQL Then
            ' With the SQL backend and SQL authentication, a blank server, user or password forces
            ' the first-time-load path.
            If blnDBFileExists = False Then
                If String.IsNullOrEmpty(ADConnectionManager.SQLServerName) = True Or String.IsNullOrEmpty(ADConnectionManager.SQLServerUserName) = True Or String.IsNullOrEmpty(ADConnectionManager.SQLServerUserPassword) = True Then
                    IsFirstTimeLoad = True
                End If
            End If
        End If

        ' delete entries in favorites if entries are there and create a scan profile
        CreateScanProfileFromFavorites()

        ' GObj_DataHandler is created here, and the table checks further down depend on it.
        GObj_DataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler
        ' Remove entries  from main ini  file
        Zap("tblDomains", CurrentPath("HyperVMain.lst", True), "")
        Zap("tblServers", CurrentPath("HyperVMain.lst", True), "")

        Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
        Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "")

        If ADConnectionManager.BackEndDatabase = ADConnection.Database.SQL Then
            ' The SQL support tables are checked only when the server and credentials pass
            ' IsValidDBInputs. The IIf converts the authentication mode into the
            ' integrated-security flag that IsValidDBInputs expects.
            If IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnection.AuthenticationMode.IntegratedSecurity, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                ' Check and setup environment  for database
                GObj_DataHandler.CheckSQLDBTables("DomainList")
                GObj_DataHandler.CheckSQLDBTables("Filter")
                GObj_DataHandler.CheckSQLDBTables("Schedule")
                GObj_DataHandler.CheckSQLDBTables("EvalSettings")
            End If
        End If
        TreeLastRefreshed = Now
        ' The ARKInfo COM object fills the domain list. It reads from HyperVMain.lst for MDB, or
        ' through the recordset supplied to it for SQL.
        strArkInfo = CreateObject("HyperVSuiteSupport.ARKInfo")
        strArkInfo.ErrorLogFileName = CurrentPath("ARKWEHyperVErrorLog.Log", True)

        'Fill the  CONNECTION dictionary object for the main form
        If ADConnectionManager.BackEndDatabase = ADConnection.Database.MDB Then
            strArkInfo.IsMDB = True
            strArkInfo.GetDomainList(CurrentPath("HyperVMain.lst", True))
        ElseIf ADConnectionManager.BackEndDatabase = ADConnection.Database.SQL Then
            If IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnection.AuthenticationMode.IntegratedSecurity, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                strArkInfo.IsMDB = False
                GObj_DataHandler.CheckSQLDBTables("DomainList")
                ' The condition "where 1=2" returns no rows, only an empty recordset with the
                ' table's columns, which is then passed to ARKInfo. If this query fails, the sub
                ' exits at once, skipping the cleanup, the table checks and the connection reload
                ' below.
                If Not GetSQLRecordSet(strConn, rsSQLConnct, ADConnectionManager.GetSQLDBName, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains] where 1=2") Then
                    Exit Sub
                End If
                strArkInfo.rsSQLConnct = (rsSQLConnct)
                strArkInfo.GetDomainList(CurrentPath("HyperVMain.lst", True))
            End If
        End If

        'End filling the CONNECTION  object
        If ADConnectionManager.BackEndDatabase = ADConnection.Database.SQL Then
            ' The SQL recordset and connection are closed only for the SQL backend, since the MDB
            ' path never opens them.
            CloseRecordsetEx(rsSQLConnct)
            CloseDBConnectionEx(strConn)
        End If
        strArkInfo = Nothing

        'Check if the DB exists and have necessary tabs
        GObj_DataHandler.GStr_Path = CurrentPath("", True)
        GObj_DataHandler.CheckDb("Filter")
        GObj_DataHandler.CheckDb("DomainList")
        GObj_DataHandler.CheckDb("Schedule")
        GObj_DataHandler.CheckDb("Enumerator")
        GObj_DataHandler.CheckDb("Schedule")
        GObj_DataHandler.CheckDb("Reports")

        If ADConnectionManager.BackEndDatabase = ADConnection.Database.SQL Then
            ' Remove entries  from main database domain list table
            If IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ADConnection.AuthenticationMode.IntegratedSecurity, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                ' The SQL copies of the domain and server tables are cleared in the same way as
                ' the HyperVMain.lst tables above.
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName, "")
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]", ADConnectionManager.GetSQLDBName, "")


                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADDomains]", ADConnectionManager.GetSQLDBName, "")
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName, "")
            End If

        End If
        ' Saved connections are reloaded last, after the backend and tables have been set up.
        ReadExistingConnection(Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))
    End Sub

End Module
