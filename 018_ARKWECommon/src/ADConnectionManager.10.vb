' Enumerates the domains of Active Directory forests and records each domain's NetBIOS name in a
' domains table, kept either in a local ADO data source or in a SQL database as chosen by
' BackEndDatabase. It also manages connections to forest domain controllers listed in the shared
' ForestConnectionTable. Grid and dialog methods bind to a DC and mark its row Connected.
' GetConnectedForestEntries then walks the Connected rows, looks up their credentials and calls
' GetADDomainListForConnectedEntries for each DC, so a DC must be marked Connected before its
' domains are picked up. The invisible-mode methods rebind saved entries without UI, and failures
' are logged through WriteToLog rather than rethrown.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Pelvera.Windows.Management
Imports System.Data.OleDb
Imports System.Runtime.CompilerServices
Imports System.Drawing
Imports System.drawing.drawing2d
Imports System.Windows.Forms
Imports Pelvera.Windows.Application

Partial Public Class ADConnectionManager
    Private Shared au As String
#Region "Reading Connection Info From Connect Manager"
    ''' <summary>
    ''' Fills the domains table from the forest of the process's own logon context, using the same
    ''' open-empty-recordset-then-AddNew pattern as GetADDomainListForConnectedEntries but with no
    ''' target DC, no credentials and no clearing of the table first, so existing rows are kept and
    ''' only missing names are added.
    ''' </summary>
    Public Sub LoadADDomainListFromConnectedEntries()
        Dim blnOpened As Boolean
        Dim objConnection As Object
        Dim objRecordset As Object
        Dim objDirectoryEntry As New DirectoryServices.DirectoryEntry()
        objConnection = Nothing
        objRecordset = Nothing
        blnOpened = False
        Dim blnIsDataPresent As Boolean = False
        Dim strSql As String = String.Empty
        Dim objADForest As ActiveDirectory.Forest
        Dim objADDomainCollection As ActiveDirectory.DomainCollection
        Dim objADDomain As ActiveDirectory.Domain
        Dim strDomainName As String
        Try
            ' BackEndDatabase picks the store: 0 creates late-bound ADODB COM objects and opens
            ' the data source at the path from CurrentPath, 1 passes the still-Nothing connection
            ' to OpenDBConnectionEx with the SQL database name. The same split recurs for every
            ' open, probe and close below, and any other value leaves blnOpened False so nothing
            ' is written.
            If BackEndDatabase = 0 Then
                objConnection = CreateObject("ADODB.Connection")
                objRecordset = CreateObject("ADODB.Recordset")
                blnOpened = OpenConnection(objConnection, CurrentPath("ARKMain.lst"))
            ElseIf BackEndDatabase = 1 Then
                blnOpened = OpenDBConnectionEx(objConnection, GetSQLDBName)
            End If

            If blnOpened Then
                If BackEndDatabase = 0 Then
                    ' The where 1=2 filter matches no rows, so the recordset carries only the
                    ' table's columns and serves as an insert cursor for AddNew; the returned flag
                    ' gates the insert loop below.
                    blnIsDataPresent = OpenRecordSet(objRecordset, "select * from [tblADDomains] where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    ' SQL table names are built per call from the GetSQLTablesName prefix followed
                    ' by MainDBtblADDomains and wrapped in brackets, for example a prefix X_ gives
                    ' [X_MainDBtblADDomains].
                    blnIsDataPresent = OpenRecordsetEx(objConnection, objRecordset, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If

                If blnIsDataPresent Then
                    ' GetCurrentForest resolves the forest of the account the process runs under,
                    ' and each domain's DNS name is then passed to GetNetBiosDomainName with empty
                    ' DC, user and password.
                    objADForest = ActiveDirectory.Forest.GetCurrentForest()
                    objADDomainCollection = objADForest.Domains()
                    For Each objADDomain In objADDomainCollection
                        strDomainName = String.Empty
                        strDomainName = GetNetBiosDomainName(objADDomain.Name.ToString(), String.Empty, String.Empty, String.Empty)
                        If BackEndDatabase = 0 Then
                            ' Quotes wraps the name as a SQL literal; this select serves only as
                            ' an existence probe for HasData, which receives either the local file
                            ' path or the SQL database name through IIf.
                            strSql = "Select * from [tblADDomains] where DomainName=" & Quotes(strDomainName)
                        Else
                            strSql = "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where DomainName=" & Quotes(strDomainName)
                        End If

                        ' A row is added only when the probe finds no match and a non-empty
                        ' NetBIOS name came back, so a domain already stored is not added again
                        ' and a failed name lookup is skipped. Example: forest root corp.local
                        ' with child sales.corp.local, child already stored, adds one row for the
                        ' root, with the short name in DomainName and the DNS name in Forest Name.
                        If (Not HasData(strSql, IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName))) AndAlso (Not String.IsNullOrEmpty(strDomainName)) Then
                            objRecordset.Addnew()
                            objRecordset("DomainName") = strDomainName
                            objRecordset("Forest Name") = objADDomain.Name.ToString()
                            objRecordset.Update()
                        End If
                    Next
                End If

                ' The recordset is closed only inside the blnOpened branch, while the connection
                ' below is closed whether or not the open succeeded.
                If BackEndDatabase = 0 Then
                    CloseRecordset(objRecordset)
                Else
                    CloseRecordsetEx(objRecordset)
                End If
            End If

            If BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        Catch ex As System.Exception
            ' VB fills Err from the caught exception, so the log gets its number and text; both
            ' objects are then closed with the helpers of the active backend and the method
            ' returns without rethrowing.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadADDomainListFromConnectedEntries")
            If BackEndDatabase = 0 Then
                CloseRecordset(objRecordset)
                CloseConnection(objConnection)
            Else
                CloseRecordsetEx(objRecordset)
                CloseDBConnectionEx(objConnection)
            End If
        Finally
            ' Only drops the local references; the actual closing already happened on the Try or
            ' Catch path.
            If objConnection IsNot Nothing Then
                objConnection = Nothing
            End If
            If objRecordset IsNot Nothing Then
                objRecordset = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Walks ForestConnectionTable and, for each row whose status reads Connected, looks up stored
    ''' credentials and enumerates that DC's forest into the domains table. Columns are read by
    ''' position: 0 DC name, 2 local flag, 3 user name, 5 status.
    ''' </summary>
    Public Shared Sub GetConnectedForestEntries()
        Dim blnIsLocal As Boolean = False
        Dim strStatus As String = String.Empty
        Dim strDcName As String = String.Empty
        Try
            If ForestConnectionTable.Rows.Count > 0 Then
                For Each item As DataRow In ForestConnectionTable.Rows
                    If Not item Is Nothing Then

                        ' ForestEnumUserName and ForestEnumPassword are shared fields reused as
                        ' scratch for every row; the password is reset before the lookup so one
                        ' row's password cannot carry into the next.
                        ForestEnumUserName = item(3).ToString()
                        strStatus = item(5).ToString()
                        ' The text in column 2 is converted implicitly to Boolean, so it must read
                        ' True or False; other text throws, and the Catch below then ends the
                        ' whole loop.
                        blnIsLocal = item(2).ToString()
                        strDcName = item(0).ToString()
                        ForestEnumPassword = String.Empty
                        ' String.Equals without a comparison argument is ordinal and
                        ' case-sensitive, so only the exact text Connected qualifies, unlike
                        ' IsDomainControlerConnected, which ignores case.
                        If String.Equals(strStatus, "Connected") Then
                            FindCredentialsofForestConnectionManager(strDcName, ForestEnumUserName, ForestEnumPassword)
                            ' A row is enumerated only when both a user name and a password came
                            ' back, whatever its local flag; blnCleanUp is passed as False, so
                            ' results from all qualifying DCs accumulate in the table.
                            If (Not String.IsNullOrEmpty(ForestEnumUserName)) AndAlso (Not String.IsNullOrEmpty(ForestEnumPassword)) Then
                                GetADDomainListForConnectedEntries(False, blnIsLocal, strDcName, ForestEnumUserName, ForestEnumPassword)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetConnectedForestEntries")
        End Try
    End Sub

    ''' <summary>
    ''' Enumerates one forest's domains into the domains table. With a DC name it binds to that
    ''' server, otherwise it falls back to the current forest. blnCleanUp first empties the table
    ''' through Zap or ZapSQLTable so the table then holds only this forest's domains.
    ''' </summary>
    Public Shared Sub GetADDomainListForConnectedEntries(ByVal blnCleanUp As Boolean, ByVal blnIsLocalConnection As Boolean, ByVal strDcName As String, ByVal UserName As String, ByVal Password As String)
        Dim blnOpened As Boolean
        Dim objConnection As Object
        Dim objRecordset As Object
        Dim objDirectoryEntry As New DirectoryServices.DirectoryEntry()
        objConnection = Nothing
        objRecordset = Nothing
        blnOpened = False
        Dim objADForest As ActiveDirectory.Forest
        Dim objADDomainCollection As ActiveDirectory.DomainCollection
        Dim objADDomain As ActiveDirectory.Domain
        Dim blnIsDataPresent As Boolean = False
        Dim strDomainName As String
        Dim strCheckSql As String = String.Empty
        Dim strConditionString As String
        Dim strTableName As String
        Dim objADContext As ActiveDirectory.DirectoryContext
        Try
            ' Clearing runs before the connection is opened, so a later failure to open or bind
            ' leaves the table empty.
            If blnCleanUp Then
                If BackEndDatabase = 0 Then
                    Zap("tblADDomains", CurrentPath("ARKMain.lst"))
                Else
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName)
                End If
            End If
            If BackEndDatabase = 0 Then
                objConnection = CreateObject("ADODB.Connection")
                objRecordset = CreateObject("ADODB.Recordset")
                blnOpened = OpenConnection(objConnection, CurrentPath("ARKMain.lst"))
            ElseIf BackEndDatabase = 1 Then
                blnOpened = OpenDBConnectionEx(objConnection, GetSQLDBName)
            End If
            If blnOpened Then
                If BackEndDatabase = 0 Then
                    blnIsDataPresent = OpenRecordSet(objRecordset, "Select * from [tblADDomains] where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    blnIsDataPresent = OpenRecordsetEx(objConnection, objRecordset, "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnIsDataPresent Then
                    If Not String.IsNullOrEmpty(strDcName) Then
                        ' Credentials go into DirectoryContext only for non-local connections with
                        ' both values present; a non-local entry missing either one binds with the
                        ' process identity instead.
                        If (Not blnIsLocalConnection) AndAlso (Not String.IsNullOrEmpty(UserName)) AndAlso (Not String.IsNullOrEmpty(Password)) Then
                            objADContext = New ActiveDirectory.DirectoryContext(ActiveDirectory.DirectoryContextType.DirectoryServer, strDcName, UserName, Password)
                        Else
                            objADContext = New ActiveDirectory.DirectoryContext(ActiveDirectory.DirectoryContextType.DirectoryServer, strDcName)
                        End If
                        ' Forest.GetForest resolves the forest that the named server belongs to,
                        ' so naming a DC of any child domain still yields all domains of the whole
                        ' forest.
                        objADForest = ActiveDirectory.Forest.GetForest(objADContext)
                    Else
                        objADForest = ActiveDirectory.Forest.GetCurrentForest()
                    End If

                    objADDomainCollection = objADForest.Domains()
                    For Each objADDomain In objADDomainCollection
                        strDomainName = String.Empty
                        strTableName = String.Empty
                        strConditionString = String.Empty
                        ' Unlike the current-forest variant, the DC name and credentials are
                        ' forwarded to GetNetBiosDomainName so the name lookup can reach the
                        ' remote forest.
                        strDomainName = GetNetBiosDomainName(objADDomain.Name.ToString, strDcName, UserName, Password)
                        If BackEndDatabase = 0 Then
                            strTableName = "[tblADDomains]"
                            strConditionString = "DomainName=" & Quotes(strDomainName.ToUpper)
                            ' The existence probe selects distinct DomainName and compares against
                            ' the upper-cased NetBIOS name.
                            strCheckSql = "Select distinct DomainName from [tblADDomains] where DomainName=" & Quotes(strDomainName.ToUpper)
                        Else
                            strTableName = "[" & GetSQLTablesName() & "MainDBtblADDomains]"
                            strCheckSql = "Select distinct DomainName from [" & GetSQLTablesName() & "MainDBtblADDomains] where DomainName=" & Quotes(strDomainName.ToUpper)
                            strConditionString = "DomainName=" & Quotes(strDomainName.ToUpper)
                        End If
                        ' Same insert rule as the current-forest variant: add only when the probe
                        ' finds nothing and the name is non-empty. Example: a DC in a forest of
                        ' three domains, two already stored, adds one row.
                        If (Not HasData(strCheckSql, IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName))) AndAlso (Not String.IsNullOrEmpty(strDomainName)) Then
                            objRecordset.Addnew()
                            objRecordset("DomainName") = strDomainName
                            objRecordset("Forest Name") = objADDomain.Name.ToString()
                            objRecordset.Update()
                        End If
                    Next
                End If
                If BackEndDatabase = 0 Then
                    CloseRecordset(objRecordset)
                Else
                    CloseRecordsetEx(objRecordset)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListForConnectedEntries")
            If BackEndDatabase = 0 Then
                CloseRecordset(objRecordset)
                CloseConnection(objConnection)
            Else
                CloseRecordsetEx(objRecordset)
                CloseDBConnectionEx(objConnection)
            End If
        Finally
            If objConnection IsNot Nothing Then
                objConnection = Nothing
            End If
            If objRecordset IsNot Nothing Then
                objRecordset = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether ForestConnectionTable has a row for the DC whose Connection Status equals
    ''' Connected ignoring case, and then returns that row's User Name through strUserName, which is
    ''' otherwise left unchanged. Rows.Find looks up by the table's primary key, and IndexOf turns a
    ''' missing row into -1. After a logged exception the function ends without a Return and so
    ''' yields False.
    ''' </summary>
    Public Shared Function IsDomainControlerConnected(ByVal strDCName As String, ByRef strUserName As String) As Boolean
        Dim intIDx As Integer
        Dim blnIsConnected As Boolean = False
        Try
            If (Not String.IsNullOrEmpty(strDCName)) AndAlso ForestConnectionTable.Rows.Count > 0 Then
                intIDx = ForestConnectionTable.Rows.IndexOf(ForestConnectionTable.Rows.Find(strDCName))
                If intIDx > -1 Then
                    If (String.Equals(ForestConnectionTable.Rows(intIDx)("Connection Status"), "Connected", StringComparison.InvariantCultureIgnoreCase)) Then
                        blnIsConnected = True
                        strUserName = ForestConnectionTable.Rows(intIDx)("User Name")
                    End If
                End If
            End If
            Return blnIsConnected
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsDomainControlerConnected")
        End Try
    End Function

    'Method Mainly used to Enumerate the Domain Controller  Connected from forest ManageConnect Screen
    'And fill the Table tblADDomains with the Netbios Domainnames.  
    Public Shared Function EnumerateDomainsInForest_temp() As Boolean
        ' Shows the forest manager dialog modally and, once it closes by any means, runs
        ' GetConnectedForestEntries so each entry left Connected gets enumerated; returns True
        ' unless something threw.
        Dim objfrmForestManager As frmForestManager
        Dim blnStatus As Boolean = False
        Try
            objfrmForestManager = New frmForestManager()
            objfrmForestManager.ShowDialog()
            GetConnectedForestEntries()
            objfrmForestManager.Dispose()
            objfrmForestManager = Nothing
            blnStatus = True
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateDomainsInForest")
        End Try
        Return blnStatus
    End Function
    ''' <summary>
    ''' Shows the add-domains dialog and returns True only when it closes with OK; the form is
    ''' disposed on either answer.
    ''' </summary>
    Public Shared Function EnumerateDomainsInForest() As Boolean
        Dim objfrmAddDomainsFromForest As frmAddDomainsFromForest
        Dim blnStatus As Boolean = False
        Try
            objfrmAddDomainsFromForest = New frmAddDomainsFromForest()
            If objfrmAddDomainsFromForest.ShowDialog() = DialogResult.OK Then
                blnStatus = True
            End If
            objfrmAddDomainsFromForest.Dispose()
            objfrmAddDomainsFromForest = Nothing
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateDomainsInForest")
        End Try
        Return blnStatus
    End Function
    ''' <summary>
    ''' Binds with the credentials held in the shared ForestEnumUserName and ForestEnumPassword, so
    ''' callers set those first, as EstablishLDAPForestConnection does. On success the selected grid
    ''' row turns green and reads Connected, the credentials go to SaveInForestTempTable and
    ''' ForestConnectionTable is updated; on failure the row turns red and the table is untouched.
    ''' </summary>
    Public Shared Sub ConnectToForest(ByVal strDCName As String, ByVal IsLocal As Boolean, ByVal parent As System.Windows.Forms.IWin32Window, dgConnectEntries As System.Windows.Forms.DataGridView)
        Try
            If MakeForestBinding(strDCName, ForestEnumUserName, ForestEnumPassword, IsLocal, parent) Then
                ' SelectedRows(0) requires a selected grid row; with none the indexer throws and
                ' the Catch logs it.
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Connected"
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Green
                SaveInForestTempTable(strDCName, ForestEnumUserName, ForestEnumPassword, IsLocal)
                UpdateForestConnectionTable(strDCName, "Connected")
            Else
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Not Connected"
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Red
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToForest")
        End Try
    End Sub

    ''' <summary>
    ''' Connects the DC in the selected grid row. If a stored profile exists for the row's user
    ''' name, its password is used directly and a successful bind returns True. Otherwise
    ''' credentials come from ForestTempProfileTable or a password prompt and ConnectToForest binds,
    ''' but blnStatus is never set on that path, so it returns False even when the bind succeeds.
    ''' </summary>
    Public Shared Function EstablishLDAPForestConnection(dgConnectEntries As System.Windows.Forms.DataGridView) As Boolean
        Dim strDCName As String
        Dim strUserName As String
        Dim strPassword As String
        Dim blnStatus As Boolean = False
        Dim blnIsLocal As Boolean = False
        Try
            processupdater.OnProcessStatusUpdate("Connecting...")
            processupdater.OnProcessStatusUpdate("Initializing connection....")
            ' Shared credentials are cleared first so values from an earlier connection are not
            ' reused.
            ForestEnumUserName = String.Empty
            ForestEnumPassword = String.Empty
            If dgConnectEntries.Rows.Count > 0 Then
                'Pass DC Name & Check for the Profile Or Get Credentials From Forest Connection Manager Table
                If dgConnectEntries.SelectedRows.Count > 0 Then
                    strDCName = dgConnectEntries.SelectedRows(0).Cells("forestDCName").Value.ToString()
                    strUserName = dgConnectEntries.SelectedRows(0).Cells("forestUserName").Value.ToString()
                    strPassword = String.Empty
                    If ProfileManagment.IsProfileExists(strUserName) Then
                        strPassword = ProfileManagment.GetPasswordForProfile(strUserName)

                        ' The profile branch always binds as non-local, whatever the entry's local
                        ' flag says.
                        If MakeForestBinding(strDCName, strUserName, strPassword, False, processupdater.UpdaterUI) Then
                            processupdater.OnProcessStatusUpdate("Binding to domain controller:" & Space(1) & strDCName)
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Connected"
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Green
                            ForestEnumUserName = strUserName
                            ForestEnumPassword = strPassword
                            processupdater.OnProcessStatusUpdate("Updating connection information....")
                            ' Writes the Connected text that IsDomainControlerConnected tests for.
                            UpdateForestConnectionTable(strDCName, "Connected")
                            blnStatus = True
                        Else
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Not Connected"
                            dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Red
                        End If
                    Else
                        'Find the Connect info by DC Name
                        FindLogonContextFromForestConnectionTable(strDCName, blnIsLocal)
                        ForestEnumUserName = strUserName
                        ' ForestTempProfileTable is keyed by DC name: column 1 holds the user, 2
                        ' the password and 3 a local flag compared to TRUE ignoring case. A found
                        ' row overrides the grid's user name; any other flag text leaves
                        ' blnIsLocal as it was.
                        If ForestTempProfileTable IsNot Nothing Then
                            If ForestTempProfileTable.Rows.Count > 0 Then
                                Dim objRow As System.Data.DataRow = ForestTempProfileTable.Rows.Find(strDCName)
                                If objRow IsNot Nothing Then
                                    ForestEnumUserName = objRow(1).ToString
                                    ForestEnumPassword = objRow(2).ToString
                                    If String.Equals(objRow(3).ToString, "TRUE", StringComparison.InvariantCultureIgnoreCase) Then
                                        blnIsLocal = True
                                    End If
                                End If
                            End If
                        Else
                            FindLogonContextFromForestConnectionTable(strDCName, blnIsLocal)
                        End If
                        ' A non-local entry still without a password prompts the user; on OK the
                        ' grid's user name and the typed password become the shared credentials,
                        ' while Cancel leaves the password empty so the check below skips the
                        ' connect.
                        If (Not blnIsLocal) AndAlso String.IsNullOrEmpty(ForestEnumPassword) Then
                            Dim objfrmPasswordConnect As frmPasswordConnect = New frmPasswordConnect(strDCName, strUserName)
                            objfrmPasswordConnect.IsForestEnum = True
                            If objfrmPasswordConnect.ShowDialog(processupdater.UpdaterUI) = Windows.Forms.DialogResult.OK Then
                                ForestEnumUserName = strUserName
                                ForestEnumPassword = objfrmPasswordConnect.txtPassword.Text
                            End If
                            objfrmPasswordConnect.Dispose()
                        End If
                        ' Local entries connect without credentials; non-local ones only when both
                        ' user name and password are present. Example: non-local, temp table row
                        ' without password, prompt cancelled: no bind is attempted and the grid
                        ' status is left as it was.
                        If (Not blnIsLocal) Then
                            If (Not String.IsNullOrEmpty(ForestEnumUserName)) AndAlso (Not String.IsNullOrEmpty(ForestEnumPassword)) Then
                                ConnectToForest(strDCName, blnIsLocal, processupdater.UpdaterUI, dgConnectEntries)
                            End If
                        Else
                            ConnectToForest(strDCName, blnIsLocal, processupdater.UpdaterUI, dgConnectEntries)
                        End If
                    End If
                End If
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EstablishLDAPForestConnection")
        End Try
        Return blnStatus
    End Function
    ''' <summary>
    ''' After a Yes, removes every ForestConnectionTable row whose DC Name matches. Select returns a
    ''' separate array, so removing rows while looping over it does not disturb the loop. The grid
    ''' is reloaded from the table after either answer.
    ''' </summary>
    Public Shared Sub DeleteForestConnectionEntry(ByVal DCName As String, dgGrid As System.Windows.Forms.DataGridView)
        Dim objDataRow As DataRow
        Dim objDataRowColl() As DataRow
        Try
            If ForestConnectionTable.Rows.Count > 0 Then
                If MessageBox.Show("Do you want to delete '" & DCName & "' from the list?", "ARKWE", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    objDataRowColl = ForestConnectionTable.Select("[DC Name]=" & Quotes(DCName))
                    For Each objDataRow In objDataRowColl
                        ForestConnectionTable.Rows.Remove(objDataRow)
                    Next
                End If

                LoadExistingForestConnection(dgGrid)
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "DeleteForestConnectionEntry")
        Finally
            objDataRowColl = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Opens the forest enumeration dialog in edit mode, filled from the first
    ''' ForestConnectionTable row with this DC name; Exit For stops after that row. The DC name is
    ''' copied only when column 1 is not 1, columns 2 and 4 set Connect and StoreApplet when they
    ''' read True ignoring case, and column 3 supplies the user name. The grid is reloaded
    ''' afterwards from the table.
    ''' </summary>
    Public Shared Sub EditExistingForestConnection(ByVal strDCName As String, ByVal dgConnectEntries As System.Windows.Forms.DataGridView)
        Dim objDatarowColl() As DataRow
        Dim objdatarow As DataRow
        Dim ConnectInfo As New ForestConnectSelInfo
        Dim objFrmForestEnum As New frmForestEnumeration
        Try
            If ForestConnectionTable.Rows.Count > 0 Then
                processupdater.OnProcessStatusUpdate("Collecting existing connection information...")
                objDatarowColl = ForestConnectionTable.Select("[DC Name]=" & Quotes(strDCName))
                For Each objdatarow In objDatarowColl
                    processupdater.OnProcessStatusUpdate("Loading connection information...")
                    ConnectInfo.OperationMode = frmForestEnumeration.Mode.Edit
                    If Not String.Equals(objdatarow(1).ToString, "1", StringComparison.InvariantCultureIgnoreCase) Then
                        ConnectInfo.DCName = objdatarow(0).ToString
                    End If
                    If String.Equals(objdatarow(2).ToString, "True", StringComparison.InvariantCultureIgnoreCase) Then
                        ConnectInfo.Connect = True
                    Else
                        ConnectInfo.Connect = False
                    End If
                    If String.Equals(objdatarow(4), "True", StringComparison.InvariantCultureIgnoreCase) Then
                        ConnectInfo.StoreApplet = True
                    Else
                        ConnectInfo.StoreApplet = False
                    End If

                    ConnectInfo.UserName = objdatarow(3).ToString
                    objFrmForestEnum.ConnectInfo = ConnectInfo
                    objFrmForestEnum.ShowDialog()
                    objFrmForestEnum.Dispose()
                    objFrmForestEnum = Nothing
                    Exit For
                Next
                LoadExistingForestConnection(dgConnectEntries)
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EditExistingForestConnection")
        Finally
            objFrmForestEnum = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' When this is not the first load, rebinds ConnectionTable entries without UI. Column 0 gives
    ''' the DC name, 4 the profile name, and 3 and 5 a domain flag and a saved-credential flag
    ''' converted from text to Boolean. Domain-flagged rows bind through MakeBindingInvisibleMode
    ''' with the shared au value and True. Other rows bind only when credentials are saved and the
    ''' profile exists, using the profile's password, and are then marked Connected; rows with
    ''' neither flag are skipped.
    ''' </summary>
    Public Shared Sub ConnectUsingInVisibleMode()
        Dim blnIsProfile As Boolean = True
        Dim strDCName As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim blnIsDomain As Boolean = False
        Dim BlnIsAppletSaved As Boolean = False
        Dim strProfileName As String = String.Empty
        Dim objRow As DataRow
        Dim strPassword As String
        Try
            If Not IsFirstTimeLoad AndAlso ConnectionTable.Rows.Count > 0 Then
                For Each objRow In ConnectionTable.Rows
                    strDCName = objRow(0).ToString()
                    strUserName = objRow(0).ToString()
                    blnIsDomain = objRow(3).ToString()
                    strProfileName = objRow(4).ToString()
                    BlnIsAppletSaved = objRow(5).ToString()

                    ' Domain-flagged rows are not marked Connected here, whatever
                    ' MakeBindingInvisibleMode returns.
                    If blnIsDomain Then
                        MakeBindingInvisibleMode(strDCName, strProfileName, au, True, processupdater.UpdaterUI)
                    Else
                        If BlnIsAppletSaved Then
                            strPassword = String.Empty
                            If ProfileManagment.IsProfileExists(strProfileName) Then

                                strPassword = ProfileManagment.GetPasswordForProfile(strProfileName)

                                If MakeBindingInvisibleMode(strDCName, strProfileName, strPassword, False, processupdater.UpdaterUI) Then
                                    UpdateConnectionTable(strDCName, "Connected")
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectUsingInVisible")
        End Try
    End Sub
    ''' <summary>
    ''' Copies the Is LogonContext and Is Credential Saved columns of the ConnectionTable row whose
    ''' primary key equals strDomainName into the ByRef flags. With an empty name, an empty table or
    ''' no match, both flags keep the values the caller passed in, so callers initialize them first.
    ''' </summary>
    Public Shared Sub FindLogonContextAndAppletStatus(ByVal strDomainName As String, ByRef blnIsLocal As Boolean, ByRef blnIsSavedApplet As Boolean)
        Dim intIDx As Integer
        Try
            If (Not String.IsNullOrEmpty(strDomainName)) AndAlso ConnectionTable.Rows.Count > 0 Then
                intIDx = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
                If intIDx > -1 Then
                    blnIsLocal = ConnectionTable.Rows(intIDx)("Is LogonContext")
                    blnIsSavedApplet = ConnectionTable.Rows(intIDx)("Is Credential Saved")
                End If
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindLogonContextAndAppletStatus")
        End Try
    End Sub
    ''' <summary>
    ''' ForestConnectionTable counterpart of ConnectUsingInVisibleMode, with column 2 as the local
    ''' flag, 3 as profile name and 4 as saved-credential flag. Locally flagged rows bind through
    ''' MakeForestBindingInvisibleMode with au and True; other rows need the saved flag and an
    ''' existing profile, and only a successful bind updates the row to Connected.
    ''' </summary>
    Public Shared Sub ConnectUsingInVisibleModeForDomains()
        Dim blnIsProfile As Boolean = True
        Dim strDCName As String
        Dim strPassword As String
        Dim strProfileName As String
        Dim blnIsDomain As Boolean
        Dim objRow As DataRow
        Try
            Dim BlnIsAppletSaved As Boolean
            If Not IsFirstTimeLoad AndAlso ForestConnectionTable.Rows.Count > 0 Then
                For Each objRow In ForestConnectionTable.Rows
                    strDCName = String.Empty
                    blnIsDomain = False
                    BlnIsAppletSaved = False
                    strProfileName = String.Empty
                    strDCName = objRow(0).ToString()
                    ' Text-to-Boolean conversions here throw on anything but True or False, and
                    ' the Catch then stops the remaining rows.
                    blnIsDomain = objRow(2).ToString()
                    strProfileName = objRow(3).ToString()
                    BlnIsAppletSaved = objRow(4).ToString()
                    If blnIsDomain Then
                        MakeForestBindingInvisibleMode(strDCName, strProfileName, au, True, processupdater.UpdaterUI)
                    Else
                        If BlnIsAppletSaved Then
                            strPassword = String.Empty
                            If ProfileManagment.IsProfileExists(strProfileName) Then
                                strPassword = ProfileManagment.GetPasswordForProfile(strProfileName)
                                If MakeForestBindingInvisibleMode(strDCName, strProfileName, strPassword, False, processupdater.UpdaterUI) Then
                                    UpdateForestConnectionTable(strDCName, "Connected")
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectUsingInVisibleModeForDomains")
        End Try
    End Sub
    Public Shared Sub MakeBackGroundConnections()
        Try

        Catch ex As System.Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeBackGroundConnections")
        End Try
    End Sub
#End Region
End Class
