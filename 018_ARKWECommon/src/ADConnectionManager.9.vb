' Fills a back-end domain table with the domains of an Active Directory forest, each stored under
' its NetBIOS name alongside its DNS name, and keeps in-memory tables of forest connection
' profiles that a grid displays. Both loaders open a connection and an empty recordset on the
' domain table for whichever back end BackEndDatabase selects, walk Forest.Domains, resolve each
' name through GetNetBiosDomainName and append rows. The forest-connection region works on the
' shared ForestConnectionTable and ForestTempProfileTable. SaveInForestConnectionTable adds or
' replaces a profile keyed by DC Name and, when credentials are not kept in a saved profile, hands
' the password to SaveInForestTempTable. LoadExistingForestConnection renders the table into a
' grid, and the Find methods read values back through Rows.Find and Rows.Contains, which need the
' DC Name primary key that the save and remove methods assign.
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.ActiveDirectory
Imports System.Windows.Forms
Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Adds the domains of the forest this machine belongs to, skipping names already present in
    ''' the domain table, then calls GetConnectedForestEntries. Unlike GetADDomainListUsingContext
    ''' it never clears the table and passes no DC or credentials, so NetBIOS names resolve through
    ''' the default RootDSE. Errors are logged and swallowed.
    ''' </summary>
    Public Shared Sub LoadADDomainList_te()
        Dim objConnection, objRecordSet As Object
        Dim ADDomain As DirectoryServices.DirectoryEntry = New DirectoryEntry
        Dim blnOpenConnection, blnOpenRecordSet As Boolean
        Dim strSql, strDomainName As String
        Dim currentForest As Forest = Nothing
        Dim domainCol As DomainCollection = Nothing
        Dim objDomain As Domain = Nothing
        objConnection = Nothing
        objRecordSet = Nothing
        blnOpenConnection = False
        blnOpenRecordSet = False
        strSql = String.Empty
        Try
            ' Only the Access branch creates the ADODB objects here; on the SQL branch
            ' OpenDBConnectionEx and OpenRecordsetEx receive them by reference and fill them.
            If BackEndDatabase = OperatingMode.ACCESS Then
                objConnection = CreateObject("ADODB.Connection")
                objRecordSet = CreateObject("ADODB.Recordset")
                blnOpenConnection = OpenConnection(objConnection, CurrentPath("ARKMain.lst", True))
            ElseIf BackEndDatabase = OperatingMode.SQL Then
                blnOpenConnection = OpenDBConnectionEx(objConnection, GetSQLDBName())
            End If
            If blnOpenConnection Then

                If BackEndDatabase = OperatingMode.ACCESS Then
                    ' The condition 1=2 is never true, so the recordset is empty but carries the
                    ' table's columns, which is all AddNew needs to append rows.
                    blnOpenRecordSet = OpenRecordSet(objRecordSet, "select * from [tblADDomains] where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = OperatingMode.SQL Then
                    blnOpenRecordSet = OpenRecordsetEx(objConnection, objRecordSet, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnOpenRecordSet Then
                    ' The forest is enumerated only after the recordset opened, so a failed open
                    ' writes nothing and skips GetConnectedForestEntries.
                    currentForest = Forest.GetCurrentForest()
                    domainCol = (CType(currentForest.Domains, DomainCollection))
                    For Each objDomain In domainCol
                        strDomainName = String.Empty
                        ' With empty DC, user and password, GetNetBiosDomainName binds to the
                        ' default RootDSE. On failure it returns an empty string, which the check
                        ' below turns into a skipped domain.
                        strDomainName = GetNetBiosDomainName(objDomain.Name.ToString, String.Empty, String.Empty, String.Empty)
                        If BackEndDatabase = OperatingMode.ACCESS Then
                            strSql = "Select * from [tblADDomains] where DomainName=" & Quotes(strDomainName)
                        Else
                            strSql = "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where DomainName=" & Quotes(strDomainName)
                        End If
                        ' HasData runs a separate query against the same back end for each domain.
                        ' A domain whose NetBIOS name is already stored is not added again, so
                        ' repeated calls do not create duplicates.
                        If Not HasData(strSql, IIf(BackEndDatabase = OperatingMode.ACCESS, CurrentPath("ARKMain.lst", True), GetSQLDBName())) Then
                            If Not String.IsNullOrEmpty(strDomainName) Then
                                objRecordSet.Addnew()
                                objRecordSet("DomainName") = strDomainName
                                objRecordSet("Forest Name") = objDomain.Name.ToString
                                objRecordSet.Update()
                            End If
                        End If
                    Next
                    ' Runs only on the path where the recordset opened, after all new domains have
                    ' been written.
                    GetConnectedForestEntries()
                End If
                ' The recordset is closed before the connection below, matching the order used in
                ' the Catch block.
                If BackEndDatabase = OperatingMode.ACCESS Then
                    CloseRecordset(objRecordSet, True)
                Else
                    CloseRecordsetEx(objRecordSet)
                End If
            End If
            If BackEndDatabase = OperatingMode.ACCESS Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        Catch ex As Exception
            ' The log entry is tagged with the method name without its suffix. Both objects are
            ' closed here as well, because an exception skips the normal close calls above.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadADDomainList")
            If BackEndDatabase = OperatingMode.ACCESS Then
                CloseRecordset(objRecordSet, True)
                CloseConnection(objConnection)
            Else
                CloseRecordsetEx(objRecordSet)
                CloseDBConnectionEx(objConnection)
            End If
        Finally
            ' Only the local references are dropped here; the closing itself happens in the Try or
            ' Catch path.
            If (Not objConnection Is Nothing) Then
                objConnection = Nothing
            End If
            If (Not objRecordSet Is Nothing) Then
                objRecordSet = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds or extends the domain table from either the local forest or the forest reachable
    ''' through a named domain controller, optionally with explicit credentials. The strDcName,
    ''' UserName and Password values flow both into the forest lookup and into every NetBIOS
    ''' resolution, so all names come from the same server. blnIsCurrentDomain is accepted but not
    ''' read.
    ''' </summary>
    Public Shared Sub GetADDomainListUsingContext(ByVal blnCleanUp As Boolean, blnIsCurrentDomain As Boolean, ByVal strDcName As String, ByVal UserName As String, ByVal Password As String)
        Dim objConnection, objRecordSet As Object
        Dim ADDomain As DirectoryServices.DirectoryEntry = New DirectoryEntry
        Dim blnOpenConnection, blnOpenRecordSet As Boolean
        Dim strDomainName As String

        objConnection = Nothing
        objRecordSet = Nothing
        blnOpenConnection = False
        blnOpenRecordSet = False
        Dim currentForest As Forest = Nothing
        Dim domainCol As DomainCollection = Nothing
        Dim objDomain As Domain = Nothing
        Try
            ' When blnCleanUp is True the whole domain table is emptied first, so the loop below
            ' needs no duplicate check. When it is False, rows are appended even if the name
            ' already exists.
            If blnCleanUp Then
                If BackEndDatabase = OperatingMode.ACCESS Then
                    Zap("tblADDomains", CurrentPath("ARKMain.lst", True), "")
                Else
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                End If
            End If
            If BackEndDatabase = OperatingMode.ACCESS Then
                objConnection = CreateObject("ADODB.Connection")
                objRecordSet = CreateObject("ADODB.Recordset")
                blnOpenConnection = OpenConnection(objConnection, CurrentPath("ARKMain.lst", True))
            ElseIf BackEndDatabase = OperatingMode.SQL Then
                blnOpenConnection = OpenDBConnectionEx(objConnection, GetSQLDBName())
            End If
            If blnOpenConnection Then
                If BackEndDatabase = OperatingMode.ACCESS Then
                    blnOpenRecordSet = OpenRecordSet(objRecordSet, "select * from [tblADDomains] where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = OperatingMode.SQL Then
                    blnOpenRecordSet = OpenRecordsetEx(objConnection, objRecordSet, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If

                If blnOpenRecordSet Then
                    Dim forestDirectoryCon As DirectoryContext = Nothing
                    ' The DC name decides the forest: with a name, a DirectoryServer context
                    ' targets that server, using credentials only when both user and password are
                    ' non-empty; without one, the local forest is used. For example, a DC name
                    ' with an empty password falls back to the current user's identity on that
                    ' server.
                    If Not String.IsNullOrEmpty(strDcName) Then
                        If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                            forestDirectoryCon = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName, UserName, Password)
                        Else
                            forestDirectoryCon = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName)
                        End If
                        currentForest = Forest.GetForest(forestDirectoryCon)
                    Else
                        currentForest = Forest.GetCurrentForest()
                    End If
                    domainCol = (CType(currentForest.Domains, DomainCollection))

                    For Each objDomain In domainCol
                        strDomainName = String.Empty
                        ' strDcName is passed as GetNetBiosDomainName's forest argument; there it
                        ' is turned into a PDC name via GetPDCName before any binding.
                        strDomainName = GetNetBiosDomainName(objDomain.Name.ToString, strDcName, UserName, Password)

                        ' An empty result means the lookup failed and already showed a message, so
                        ' that domain is left out of the table.
                        If Not String.IsNullOrEmpty(strDomainName) Then

                            objRecordSet.Addnew()
                            objRecordSet("DomainName") = strDomainName
                            objRecordSet("Forest Name") = objDomain.Name.ToString
                            objRecordSet.Update()

                        End If
                    Next
                End If
                If BackEndDatabase = OperatingMode.ACCESS Then
                    CloseRecordset(objRecordSet, True)
                Else
                    CloseRecordsetEx(objRecordSet)
                End If
            End If
            If BackEndDatabase = OperatingMode.ACCESS Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListUsingContext")
            If BackEndDatabase = OperatingMode.ACCESS Then
                CloseRecordset(objRecordSet, True)
                CloseConnection(objConnection)
            Else
                CloseRecordsetEx(objRecordSet)
                CloseDBConnectionEx(objConnection)
            End If
        Finally
            If (Not objConnection Is Nothing) Then
                objConnection = Nothing
            End If
            If (Not objRecordSet Is Nothing) Then
                objRecordSet = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps a DNS domain name to its NetBIOS name by reading the crossRef objects under
    ''' cn=Partitions in the configuration naming context. When strForestName is given, all binds go
    ''' to that forest's PDC; otherwise the default server is used. Returns the DNS name unchanged
    ''' when no crossRef matches, and an empty string after an error, which it also shows in a
    ''' message box owned by ParentWindow when supplied.
    ''' </summary>
    Public Shared Function GetNetBiosDomainName(ByVal dnsDomainName As String, ByVal strForestName As String, ByVal UserName As String, ByVal Password As String, Optional ByVal ParentWindow As System.Windows.Forms.IWin32Window = Nothing) As String
        Dim res As String = String.Empty
        Dim ds As DirectorySearcher = Nothing
        Dim dirEntry As DirectoryEntry = Nothing
        Dim adDomain As DirectoryEntry = Nothing
        Dim configurationNamingContextPath As String = String.Empty
        Dim PDCName As String = String.Empty
        Try
            ' GetPDCName is called with no credentials even when UserName and Password are
            ' supplied. Backslash pairs are removed so the name can sit in an LDAP path, for
            ' example "\\DC01" becomes "DC01".
            If Not String.IsNullOrEmpty(strForestName) Then
                PDCName = GetPDCName(strForestName, Nothing, Nothing, Nothing)
                If Not String.IsNullOrEmpty(PDCName) Then
                    PDCName = PDCName.Replace("\\", "").Trim
                End If
            End If
            ' The first bind uses ServerBind and Secure only when both credential strings are
            ' non-empty; an empty password alone falls back to the caller's identity.
            If Not String.IsNullOrEmpty(PDCName) Then
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    adDomain = New DirectoryEntry("LDAP://" & PDCName & "/RootDSE", UserName, Password, AuthenticationTypes.ServerBind Or AuthenticationTypes.Secure)
                Else
                    adDomain = New DirectoryEntry("LDAP://" & PDCName & "/RootDSE")
                End If
            Else
                adDomain = New DirectoryEntry("LDAP://RootDSE")
            End If
            ' Reading a property forces the bind, so a missing server or rejected logon throws
            ' here and lands in the Catch block with res still empty.
            configurationNamingContextPath = adDomain.Properties("configurationNamingContext").Item(0).ToString
            If Not String.IsNullOrEmpty(PDCName) Then
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    dirEntry = New DirectoryEntry("LDAP://" & PDCName & "/cn=Partitions," + configurationNamingContextPath, UserName, Password)
                Else
                    dirEntry = New DirectoryEntry("LDAP://" & PDCName & "/cn=Partitions," + configurationNamingContextPath)
                End If
            Else
                dirEntry = New DirectoryEntry("LDAP://cn=Partitions," + configurationNamingContextPath)
            End If
            ' Create the search object.
            ds = New DirectorySearcher(dirEntry)
            ds.SearchScope = SearchScope.OneLevel
            ds.PropertiesToLoad.Add("netbiosname")
            ' OneLevel scope limits the search to direct children of cn=Partitions. The
            ' netBIOSName=* term drops crossRefs without a NetBIOS name. For dnsDomainName
            ' "corp.example.com" the filter is
            ' (&(objectcategory=Crossref)(dnsRoot=corp.example.com)(netBIOSName=*)) and a match
            ' returns a value such as "CORP".
            ds.Filter = "(&(objectcategory=Crossref)(dnsRoot=" & dnsDomainName & ")(netBIOSName=*))"

            Dim r As SearchResult = ds.FindOne()
            If Not r Is Nothing Then
                res = r.Properties("netbiosname")(0).ToString
            Else
                res = dnsDomainName
            End If
        Catch ex As Exception
            ' A message box is shown before logging, so this method blocks on user input even when
            ' called from the domain-table loaders.
            If Not ParentWindow Is Nothing Then
                MessageBox.Show(ParentWindow, ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetNetbiosDomainName")
        Finally
            If Not ds Is Nothing Then
                ds.Dispose()
            End If
            If Not dirEntry Is Nothing Then
                dirEntry.Dispose()
            End If
            If Not adDomain Is Nothing Then
                adDomain.Dispose()
            End If
        End Try
        ' res is returned from outside the Try, so the empty initial value is what callers get
        ' after any exception.
        Return res
    End Function

#Region "FOREST CONNECTION TABLE CODE"

    ''' <summary>
    ''' Shows the forest enumeration dialog in Create mode. Only an OK result refreshes the grid
    ''' from ForestConnectionTable; Cancel leaves the grid untouched.
    ''' </summary>
    Public Shared Sub MakeNewForestConnection(ByVal dgGrid As DataGridView)
        Try

            Dim frmForestEnum As New frmForestEnumeration
            frmForestEnum.OperationMode = frmForestEnumeration.Mode.Create
            Dim Dr As Windows.Forms.DialogResult = frmForestEnum.ShowDialog
            If Dr = Windows.Forms.DialogResult.OK Then
                LoadExistingForestConnection(dgGrid)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeNewForestConnection")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from ForestConnectionTable, one grid row per table row with a non-empty DC
    ''' Name, showing status in green for "Connected" and red otherwise. An empty table just clears
    ''' the grid.
    ''' </summary>
    Public Shared Sub LoadExistingForestConnection(ByRef dgStore As DataGridView)
        Dim Row As DataRow
        Dim Is_Local As String
        Dim AllRows() As DataRow
        Dim Index As Integer
        Try
            If ForestConnectionTable.Rows.Count > 0 Then
                ' Clearing first makes the grid's row indexes start at zero, so Index always
                ' points at the row that Rows.Add just appended.
                dgStore.Rows.Clear()
                ' Rows with an empty DC Name are skipped, so the grid can hold fewer rows than the
                ' table.
                AllRows = ForestConnectionTable.Select("[DC Name]<>" & Quotes(""))
                Index = 0
                For Each Row In AllRows
                    dgStore.Rows.Add()
                    dgStore.Rows(Index).Cells("forestDCName").Value = Row("DC Name").ToString
                    dgStore.Rows(Index).Cells("forestUserName").Value = Row("User Name").ToString
                    Is_Local = String.Empty
                    ' The password column is not read from the table. SetPassWordChar fills
                    ' Is_Local by reference from the user and DC names, and whatever it produces
                    ' is displayed.
                    SetPassWordChar(Row("User Name").ToString, Is_Local, Row("DC Name").ToString)
                    dgStore.Rows(Index).Cells("forestPassword").Value = Is_Local
                    dgStore.Rows(Index).Cells("forestConnectionStatus").Value = Row("Connection Status").ToString

                    ' The comparison is exact and case-sensitive, so any other status text,
                    ' including "connected", is shown in red.
                    If String.Equals(Row("Connection Status").ToString, "Connected") Then
                        dgStore.Rows(Index).Cells("forestConnectionStatus").Style.ForeColor = Color.Green
                    Else
                        dgStore.Rows(Index).Cells("forestConnectionStatus").Style.ForeColor = Color.Red
                    End If
                    Index += 1
                Next
                dgStore.Refresh()
            Else
                dgStore.Rows.Clear()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingForestConnection")
        Finally
            AllRows = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Tests whether a RootDSE bind to the given DC succeeds and returns True on success. Failures
    ''' show a message (two known error numbers get fixed texts, others the exception text), are
    ''' logged with the DC name and return False.
    ''' </summary>
    Public Shared Function MakeForestBinding(ByVal strDCName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As System.Windows.Forms.IWin32Window = Nothing) As Boolean

        Dim ent As DirectoryEntry = Nothing
        MakeForestBinding = False
        Try
            ' Credentials are used only when IsLocal is False, a DC name is given and both user
            ' and password are non-empty. With IsLocal True the DC path is always used with the
            ' caller's identity, even if credentials were supplied.
            If Not IsLocal Then
                If Not String.IsNullOrEmpty(strDCName) Then
                    If Not String.IsNullOrEmpty(Username) AndAlso Not String.IsNullOrEmpty(Password) Then
                        ent = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE", Username, Password, AuthenticationTypes.ServerBind Or AuthenticationTypes.Secure)
                    Else
                        ent = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE")
                    End If
                Else
                    ent = New DirectoryEntry("LDAP://RootDSE")
                End If
            Else
                ent = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE")
            End If
            If Not ent Is Nothing Then
                ' Reading Guid forces the LDAP bind, so success depends on this read not throwing;
                ' any bind failure goes straight to the Catch block.
                If Not ent.Guid.ToString Is Nothing Then
                    If Not String.IsNullOrEmpty(ent.Guid.ToString) Then
                        MakeForestBinding = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Err.Number reflects the exception just caught, so it is used to pick one of two
            ' fixed messages before falling back to ex.Message.
            If (Err.Number = -2147467259) Then
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, "The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            ElseIf (Err.Number = -2147023677) Then
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, "Logon failure : unknown username or bad password", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Logon failure : unknown username or bad password", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeForestBinding for DC=" & strDCName)
            ' Restated because the Catch path must report failure even if an earlier step had
            ' already set the result.
            MakeForestBinding = False
        Finally
            If Not ent Is Nothing Then
                ent.Dispose()
            End If
        End Try
    End Function

    '<summary>this function used to remove the entry from forest temp profile table</summary>
    '<param name="DomainName">Domain name to be deleted </param>
    '<remarks></remarks>

    Public Shared Sub RemoveEntryFromForestTempTable(ByVal DomainName As String)

        ' The DomainName argument is matched against the DC Name column, not a domain column.
        Dim ok As Boolean
        Dim AllRows() As DataRow
        Dim Rowz As DataRow
        Try
            ok = True
            If Not ForestTempProfileTable Is Nothing Then
                If ForestTempProfileTable.Rows.Count > 0 Then
                    ' The primary key is reassigned on every call because Rows.Contains throws
                    ' when a table has no key; assigning it again on an existing key column has no
                    ' further effect.
                    ForestTempProfileTable.PrimaryKey = New DataColumn() {ForestTempProfileTable.Columns("DC Name")}
                    ' Contains does a keyed lookup first, so Select and removal run only when a
                    ' matching row exists. Since DC Name is the key, at most one row is removed.
                    If ForestTempProfileTable.Rows.Contains(DomainName) Then
                        AllRows = Nothing
                        AllRows = ForestTempProfileTable.Select("[DC Name]=" + Quotes(DomainName))
                        For Each Rowz In AllRows
                            ForestTempProfileTable.Rows.Remove(Rowz)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RemoveEntryFromForestTempTable")
        End Try
    End Sub

    '=======================================================================
    '=======================================================================
    'NOTE: IF the User Tries to edit the existing entry in Forest Connection Manager only then Isedit mode is set to true 
    ' else it is false by default ,As while loading the existing entries in Forest connection Manager from the database 
    ' we are using this function to load the already stored entries in Grid .
    '=======================================================================
    '=======================================================================

    '<summary>Save the connected domain into databse table to find out whether it is connected or not.Return status is used to determine whether the domain is to be attempted for connection or not during next attempt.</summary>
    '<param name="parent"></param>
    '<param name="DomainName">Domain name to be saved</param>
    '<param name="OptionSelected">Domain control method selected</param>
    '<param name="IsLogonContext">Is logon context binded or not</param>
    '<param name="Username">user name selected</param>
    '<param name="IsSaveAplet">Is aplet is to be saved or not</param>
    '<param name="Status">Connection status </param>
    '<param name="password">Password to be saved</param>
    '<param name="IsEditMode">Is entry was for editing</param>
    '<returns>Whether the save has been success or not 
    '</returns>
    '<remarks></remarks>

    Public Shared Function SaveInForestConnectionTable(ByVal parent As Windows.Forms.IWin32Window, ByVal DomainName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean, ByVal Username As String, ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, Optional ByVal IsEditMode As Boolean = False) As Boolean

        ' ok starts True and becomes False only when the user declines the update prompt.
        Dim ok As Boolean
        Dim newrow As DataRow
        Dim newrowAsRunTime As DataRow
        Dim AllRows() As DataRow
        Dim Rowz As DataRow
        Dim AllRowsAsRunTime() As DataRow
        Dim RowzAsRunTime As DataRow
        ok = True
        Try
            ' An empty table needs no duplicate check, so the row is added directly. The schema
            ' and its DC Name key are created only once, the first time the table has no columns.
            If ForestConnectionTable.Rows.Count <= 0 Then
                If ForestConnectionTable.Columns.Count = 0 Then
                    ForestConnectionTable.Columns.Add("DC Name", System.Type.GetType("System.String"))
                    ForestConnectionTable.PrimaryKey = New DataColumn() {ForestConnectionTable.Columns("DC Name")}
                    ForestConnectionTable.Columns.Add("Option Selected", System.Type.GetType("System.Int32"))
                    ForestConnectionTable.Columns.Add("Is LogonContext", System.Type.GetType("System.Boolean"))
                    ForestConnectionTable.Columns.Add("User Name", System.Type.GetType("System.String"))
                    ForestConnectionTable.Columns.Add("Is Credential Saved", System.Type.GetType("System.Boolean"))
                    ForestConnectionTable.Columns.Add("Connection Status", System.Type.GetType("System.String"))
                End If
                newrow = ForestConnectionTable.NewRow()
                newrow("DC Name") = DomainName
                newrow("Option Selected") = OptionSelected
                newrow("Is LogonContext") = IsLogonContext
                newrow("User Name") = Username
                newrow("Is Credential Saved") = IsSaveAplet
                newrow("Connection Status") = Status
                ForestConnectionTable.Rows.Add(newrow)
                newrow = Nothing

                ' The password is kept in the temp table only when credentials are not saved as a
                ' profile. FindCredentialsofForestConnectionManager mirrors this by checking
                ' ProfileManagment first and the temp table second.
                If Not IsSaveAplet Then
                    SaveInForestTempTable(DomainName, Username, password, IsLogonContext)
                End If
            Else
                ' The key is reapplied before Rows.Contains, which needs a primary key on the
                ' table.
                ForestConnectionTable.PrimaryKey = New DataColumn() {ForestConnectionTable.Columns("DC Name")}
                If ForestConnectionTable.Rows.Contains(DomainName) Then
                    ' In edit mode the existing row is replaced without asking; otherwise the user
                    ' must confirm the overwrite.
                    If IsEditMode Then
                        AllRowsAsRunTime = Nothing
                        AllRowsAsRunTime = ForestConnectionTable.Select("[DC Name]=" + Quotes(DomainName))
                        For Each RowzAsRunTime In AllRowsAsRunTime
                            ForestConnectionTable.Rows.Remove(RowzAsRunTime)

                        Next
                    Else
                        ' Answering No leaves the existing row in place and skips the insert
                        ' below, so the function returns False without changing either table.
                        If MessageBox.Show(parent, "The profile already exist. Do you want to update it?", "ARKWE", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.No Then
                            ok = False
                        Else
                            AllRows = Nothing
                            AllRows = ForestConnectionTable.Select("[DC Name]=" + Quotes(DomainName))
                            For Each Rowz In AllRows
                                ForestConnectionTable.Rows.Remove(Rowz)
                            Next
                        End If
                    End If
                End If
                ' Reached either after an old row was removed or when no row existed yet, so the
                ' key never meets a duplicate on Rows.Add.
                If ok Then

                    newrowAsRunTime = ForestConnectionTable.NewRow()
                    newrowAsRunTime("DC Name") = DomainName
                    newrowAsRunTime("Option Selected") = OptionSelected
                    newrowAsRunTime("Is LogonContext") = IsLogonContext
                    newrowAsRunTime("User Name") = Username
                    newrowAsRunTime("Is Credential Saved") = IsSaveAplet
                    newrowAsRunTime("Connection Status") = Status
                    ForestConnectionTable.Rows.Add(newrowAsRunTime)
                    newrowAsRunTime = Nothing

                    If Not IsSaveAplet Then
                        SaveInForestTempTable(DomainName, Username, password, IsLogonContext)
                    End If

                End If
            End If
            ' AcceptChanges marks every row Unchanged, so the table holds no pending added or
            ' deleted state afterwards.
            ForestConnectionTable.AcceptChanges()
            ' Assigned only at the end of the Try, so an exception leaves the function's default
            ' result, False.
            SaveInForestConnectionTable = ok
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInForestConnectionTable")
        End Try
    End Function

    '<summary>this function used to save the entry into forest temp profile table</summary>
    '<param name="DcName">DC Name in backend table</param>
    '<param name="Username">Username other than current user if chosen through this domain controller method</param>
    '<param name="strpassword">Password of the user</param>
    '<param name="IsLocal">Is logon context binded or not</param>
    '<remarks></remarks>

    Public Shared Sub SaveInForestTempTable(ByVal DcName As String, ByVal Username As String, ByVal strpassword As String, ByVal IsLocal As Boolean)
        ' ok is set to True and never changed, so the insert in the Else branch always runs.
        Dim newrow As DataRow
        Dim ok As Boolean
        Dim NewRowsAsRunTime As DataRow
        Dim AllRows() As DataRow
        Dim Rowz As DataRow
        Try
            ' Same shape as SaveInForestConnectionTable but with no prompt: a new DcName is
            ' inserted, and an existing one is removed and re-added with the new user, password
            ' and IsLocal values. Column order (DC Name, User Name, Password, IsLocal) is relied
            ' on by index elsewhere.
            If ForestTempProfileTable.Rows.Count <= 0 Then
                If ForestTempProfileTable.Columns.Count <= 0 Then
                    ForestTempProfileTable.Columns.Add("DC Name", System.Type.GetType("System.String"))
                    ForestTempProfileTable.PrimaryKey = New DataColumn() {ForestTempProfileTable.Columns("DC Name")}

                    ForestTempProfileTable.Columns.Add("User Name", System.Type.GetType("System.String"))
                    ForestTempProfileTable.Columns.Add("Password", System.Type.GetType("System.String"))
                    ForestTempProfileTable.Columns.Add("IsLocal", System.Type.GetType("System.String"))
                End If
                newrow = ForestTempProfileTable.NewRow()
                newrow("DC Name") = DcName
                newrow("User Name") = Username
                newrow("Password") = strpassword
                newrow("IsLocal") = IsLocal
                ForestTempProfileTable.Rows.Add(newrow)
                newrow = Nothing
            Else
                ok = True
                ' Reapplied so that Rows.Contains below has a primary key to search.
                ForestTempProfileTable.PrimaryKey = New DataColumn() {ForestTempProfileTable.Columns("DC Name")}
                If ForestTempProfileTable.Rows.Contains(DcName) Then
                    AllRows = Nothing
                    AllRows = ForestTempProfileTable.Select("[DC Name]=" + Quotes(DcName))
                    For Each Rowz In AllRows
                        ForestTempProfileTable.Rows.Remove(Rowz)
                    Next
                End If
                If ok Then
                    NewRowsAsRunTime = ForestTempProfileTable.NewRow()
                    NewRowsAsRunTime("DC Name") = DcName
                    NewRowsAsRunTime("User Name") = Username
                    NewRowsAsRunTime("Password") = strpassword
                    NewRowsAsRunTime("IsLocal") = IsLocal
                    ForestTempProfileTable.Rows.Add(NewRowsAsRunTime)
                    NewRowsAsRunTime = Nothing
                End If
            End If
            ' Runs on both the first-insert and the replace paths, leaving the temp table with no
            ' pending changes.
            ForestTempProfileTable.AcceptChanges()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInForestTempTable")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the Is LogonContext flag of the profile whose DC Name matches into blnIsLocal. For an
    ''' empty name, an empty table or no match, blnIsLocal keeps the value the caller passed in.
    ''' </summary>
    Public Shared Sub FindLogonContextFromForestConnectionTable(strDcName As String, ByRef blnIsLocal As Boolean)
        Try
            If Not String.IsNullOrEmpty(strDcName) Then
                If ForestConnectionTable.Rows.Count > 0 Then
                    ' Rows.Find relies on the DC Name primary key assigned by
                    ' SaveInForestConnectionTable; on a table without that key it throws, and the
                    ' error is only logged.
                    Dim i As Integer = ForestConnectionTable.Rows.IndexOf(ForestConnectionTable.Rows.Find(strDcName))
                    ' Any index of zero or more means a matching row was found.
                    If i > -1 Then
                        blnIsLocal = CBool(ForestConnectionTable.Rows(i)("Is LogonContext"))
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindLogonContextFromForestConnectionTable")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the password for a forest connection. A saved profile for strUserName takes
    ''' priority; otherwise the password stored for strDcName in ForestTempProfileTable is used. If
    ''' neither source has one, strPassword is left unchanged.
    ''' </summary>
    Public Shared Sub FindCredentialsofForestConnectionManager(strDcName As String, strUserName As String, ByRef strPassword As String)
        Try
            ' The profile lookup uses only the user name, so the same saved password serves every
            ' DC that uses that account.
            If ProfileManagment.IsProfileExists(strUserName) Then
                strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
            Else
                If ForestTempProfileTable.Rows.Count > 0 Then
                    ' Contains and Find use the DC Name key that SaveInForestTempTable sets when
                    ' it creates the columns.
                    If ForestTempProfileTable.Rows.Contains(strDcName) Then
                        Dim objDataRow = ForestTempProfileTable.Rows.Find(strDcName)
                        If Not objDataRow Is Nothing Then
                            ' Index 2 is the Password column, given the column order built in
                            ' SaveInForestTempTable: DC Name, User Name, Password, IsLocal.
                            strPassword = objDataRow.Item(2).ToString
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindCredentialsofForestConnectionManager")
        End Try
    End Sub
#End Region

End Class
