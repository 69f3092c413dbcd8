' Keeps a shared table of Active Directory domain connection profiles and discovers the domains of
' a forest to fill it. ReadExistingDomainConnections loads ConnectionTable from an XML profile
' file, and SaveInConnectionTableForEnumDomains adds or replaces rows keyed by domain name. The
' forest enumerators reach a forest through a domain controller, a forest name or the current
' forest, then resolve each domain's NetBIOS name with GetNetBiosDomainName.
' GetADDomainListUsingContextFromForest also writes each domain to the tblADDomains store and
' feeds ConnectionTable, while the two dictionary variants only return NetBIOS-to-forest pairs.
' MakeBindingWithoutDCName checks that a domain's PDC can be bound over LDAP and reports its
' forest name.
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Management
Imports System.Security.Principal
Imports System.Windows.Forms
Imports Pelvera.Common
Imports Pelvera.Common.CryptoManager
Imports ARKWECommon.ProfileManagment
Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Replaces the shared ConnectionTable with the "Profile Details" table from the XML file at
    ''' strFilePath. If the file is absent or yields no tables, ConnectionTable keeps whatever it
    ''' held before. Any read or parse error is logged and swallowed, so callers get no signal of
    ''' failure.
    ''' </summary>
    Public Shared Sub ReadExistingDomainConnections(ByVal strFilePath As String)
        Dim dsConnections As New DataSet("CONNECTIONPROFILE")
        Dim arrRows() As DataRow
        Try
            Dim drRow As DataRow
            If Not System.IO.File.Exists(strFilePath) Then
                Exit Sub
            End If
            dsConnections.ReadXml(strFilePath)
            If dsConnections.Tables.Count <= 0 Then
                Exit Sub
            End If
            If dsConnections.Tables.Count > 0 Then
                ' When the file has no "Profile Details" table, the lookup gives Nothing and the
                ' following Columns access throws into the Catch, which only logs it.
                ConnectionTable = dsConnections.Tables("Profile Details")
                ' Domain Name becomes the key only when that column exists in the loaded file.
                If ConnectionTable.Columns.Contains("Domain Name") Then
                    ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                End If
                ' Only rows whose Domain Name is not the empty string are selected.
                arrRows = ConnectionTable.Select("[Domain Name]<>''")
                For Each drRow In arrRows
                Next
            End If
            If ConnectionTable.Rows.Count <= 0 Then
                Exit Sub
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ReadExistingDomainConnections")
            Exit Sub
        Finally
            arrRows = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds one domain profile row to ConnectionTable and returns True when the row was written, or
    ''' False when the domain already exists outside edit mode or an exception occurred. The
    ''' password is never put in ConnectionTable; it is passed to SaveInTempTable only when
    ''' IsSaveAplet is False. Example: with a "CORP" row present, a call for "CORP" with IsEditMode
    ''' False returns False and changes nothing, while IsEditMode True removes the old row and adds
    ''' the new one.
    ''' </summary>
    Public Shared Function SaveInConnectionTableForEnumDomains(ByVal DomainName As String, ByVal ForestName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean, ByVal Username As String, ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, Optional ByVal IsEditMode As Boolean = False) As Boolean
        Dim blnCanAdd As Boolean = True
        Dim blnResult As Boolean
        Dim drFirst As DataRow, drNew As DataRow
        Dim arrRows() As DataRow
        Dim drExisting As DataRow
        Try
            ' An empty table takes this branch without a duplicate check, since there is nothing
            ' yet to collide with.
            If ConnectionTable.Rows.Count <= 0 Then
                ' The schema is built only when the table has no columns at all, so a table loaded
                ' by ReadExistingDomainConnections keeps its own columns and key.
                If ConnectionTable.Columns.Count = 0 Then
                    ConnectionTable.Columns.Add("Domain Name", Type.GetType("System.String"))
                    ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                    ConnectionTable.Columns.Add("Option Selected", Type.GetType("System.Int32"))
                    ConnectionTable.Columns.Add("Is LogonContext", Type.GetType("System.Boolean"))
                    ConnectionTable.Columns.Add("User Name", Type.GetType("System.String"))
                    ConnectionTable.Columns.Add("Is Credential Saved", Type.GetType("System.Boolean"))
                    ConnectionTable.Columns.Add("Connection Status", Type.GetType("System.String"))
                    ConnectionTable.Columns.Add("Forest Name", Type.GetType("System.String"))
                End If
                drFirst = ConnectionTable.NewRow()
                drFirst("Domain Name") = DomainName
                drFirst("Option Selected") = OptionSelected
                drFirst("Is LogonContext") = IsLogonContext
                drFirst("User Name") = Username
                drFirst("Is Credential Saved") = IsSaveAplet
                drFirst("Connection Status") = Status
                drFirst("Forest Name") = ForestName
                ConnectionTable.Rows.Add(drFirst)
                drFirst = Nothing
                If Not IsSaveAplet Then
                    SaveInTempTable(DomainName, Username, password, IsLogonContext)
                End If
            Else
                ' Rows.Contains needs a primary key, so the key is set again here in case the
                ' loaded table lacked a Domain Name key.
                ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                If ConnectionTable.Rows.Contains(DomainName) Then
                    If IsEditMode Then
                        arrRows = Nothing
                        ' In edit mode every row matching the name is removed before the
                        ' replacement is added, so adding it does not break the primary key.
                        arrRows = ConnectionTable.Select("[Domain Name]=" & mGlob.Quotes(DomainName))
                        For Each drExisting In arrRows
                            ConnectionTable.Rows.Remove(drExisting)
                        Next
                    Else
                        blnCanAdd = False
                    End If
                End If
                If blnCanAdd Then
                    drNew = ConnectionTable.NewRow()
                    drNew("Domain Name") = DomainName
                    drNew("Option Selected") = OptionSelected
                    drNew("Is LogonContext") = IsLogonContext
                    drNew("User Name") = Username
                    drNew("Is Credential Saved") = IsSaveAplet
                    drNew("Connection Status") = Status
                    drNew("Forest Name") = ForestName
                    ConnectionTable.Rows.Add(drNew)
                    drNew = Nothing
                    If Not IsSaveAplet Then
                        SaveInTempTable(DomainName, Username, password, IsLogonContext)
                    End If
                End If
            End If
            ' Commits all pending adds and removals so the rows show as unchanged for later
            ' callers.
            ConnectionTable.AcceptChanges()
            ' blnResult keeps its default of False when the Try fails, so an exception always
            ' returns False.
            blnResult = blnCanAdd
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInConnectionTableForEnumDomains")
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Fills the tblADDomains store with the domains of a forest and mirrors each one into
    ''' ConnectionTable. With blnCleanUp the store is emptied first. BackEndDatabase 0 uses the
    ''' ARKMain.lst file through late-bound ADODB objects, and 1 uses the SQL database with the
    ''' prefixed table name. Errors are logged and both recordset and connection are closed.
    ''' </summary>
    Public Shared Sub GetADDomainListUsingContextFromForest(ByVal blnCleanUp As Boolean, ByVal blnIsCurrentDomain As Boolean, ByVal strDcName As String, ByVal UserName As String, ByVal Password As String, ByVal IsLogonContext As Boolean)
        Dim blnConnected As Boolean
        Dim colDomains As DomainCollection
        Dim objDomain As Domain
        Dim objConn As Object, objRs As Object
        Dim objEntry As New DirectoryEntry()
        objConn = Nothing
        objRs = Nothing
        blnConnected = False
        Dim objForest As Forest
        Dim blnRsOpened As Boolean = False
        Dim objContext As DirectoryContext
        Dim strNetBiosName As String
        Try
            If blnCleanUp Then
                If BackEndDatabase = 0 Then
                    mGlob.Zap("tblADDomains", mGlob.CurrentPath("ARKMain.lst", True), "")
                Else
                    mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                End If
            End If
            If BackEndDatabase = 0 Then
                objConn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                blnConnected = mGlob.OpenConnection(objConn, mGlob.CurrentPath("ARKMain.lst", True))
            ElseIf BackEndDatabase = 1 Then
                blnConnected = mGlob.OpenDBConnectionEx(objConn, GetSQLDBName())
            End If
            If blnConnected Then
                If BackEndDatabase = 0 Then
                    ' The "where 1=2" query returns no rows, only the column layout, giving an
                    ' empty recordset that is used only to append new rows.
                    blnRsOpened = mGlob.OpenRecordSet(objRs, "select * from [tblADDomains] where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    blnRsOpened = mGlob.OpenRecordsetEx(objConn, objRs, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnRsOpened Then
                    ' A domain controller name picks a DirectoryServer context, which carries
                    ' explicit credentials only when both user name and password are non-empty;
                    ' otherwise the caller's own credentials are used. With no controller name,
                    ' the current machine's forest is used.
                    If Not String.IsNullOrEmpty(strDcName) Then
                        If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                            objContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName, UserName, Password)
                        Else
                            objContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName)
                        End If
                        objForest = Forest.GetForest(objContext)
                    Else
                        objForest = Forest.GetCurrentForest()
                    End If
                    colDomains = objForest.Domains
                    For Each objDomain In colDomains
                        strNetBiosName = String.Empty
                        ' Domains whose NetBIOS name cannot be resolved are skipped and written
                        ' neither to the store nor to ConnectionTable.
                        strNetBiosName = GetNetBiosDomainName(objDomain.Name.ToString(), strDcName, UserName, Password, Nothing)
                        If Not String.IsNullOrEmpty(strNetBiosName) Then
                            objRs.Addnew()
                            objRs("DomainName") = strNetBiosName
                            ' The Forest Name column receives the domain's own DNS name, not the
                            ' forest root name.
                            objRs("Forest Name") = objDomain.Name.ToString()
                            objRs.Update()
                            ' The row is added as logon context, credential saved, status "Not
                            ' Connected", not in edit mode, so an existing ConnectionTable entry
                            ' for the same name is left as it is and no password is passed on.
                            SaveInConnectionTableForEnumDomains(strNetBiosName, objDomain.Name.ToString(), 0, True, "", True, "Not Connected", "", False)
                        End If
                    Next
                End If
                If BackEndDatabase = 0 Then
                    mGlob.CloseRecordset(objRs, True)
                Else
                    mGlob.CloseRecordsetEx(objRs)
                End If
            End If
            ' The file back end returns here after its close, so CloseDBConnectionEx runs only for
            ' the other back ends.
            If BackEndDatabase = 0 Then
                mGlob.CloseConnection(objConn)
                Exit Sub
            End If
            mGlob.CloseDBConnectionEx(objConn)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListUsingContextFromForest")
            If BackEndDatabase = 0 Then
                mGlob.CloseRecordset(objRs, True)
                mGlob.CloseConnection(objConn)
            Else
                mGlob.CloseRecordsetEx(objRs)
                mGlob.CloseDBConnectionEx(objConn)
            End If
            Exit Sub
        Finally
            ' Clearing the locals drops the references to the late-bound ADODB objects once
            ' closing has been done in the Try or Catch.
            If objConn IsNot Nothing Then
                objConn = Nothing
            End If
            If objRs IsNot Nothing Then
                objRs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns a dictionary mapping each resolvable NetBIOS domain name to the forest's root name,
    ''' reaching the forest through strDcName or, when it is empty, the current forest. The first
    ''' domain with a given NetBIOS name wins and later duplicates are ignored. On any error the
    ''' message is shown, owned by ParentWindow when given, then logged, and the entries gathered so
    ''' far are still returned.
    ''' </summary>
    Public Shared Function GetADDomainListFromForest(ByVal blnIsCurrentDomain As Boolean, ByVal strDcName As String, ByVal UserName As String, ByVal Password As String, Optional ByVal ParentWindow As IWin32Window = Nothing) As Dictionary(Of String, String)
        Dim blnConnected As Boolean
        Dim colDomains As DomainCollection
        Dim objDomain As Domain
        Dim objConn As Object, objRs As Object
        Dim dicDomains As Dictionary(Of String, String)
        Dim objEntry As New DirectoryEntry()
        objConn = Nothing
        objRs = Nothing
        blnConnected = False
        Dim objForest As Forest
        Dim blnRsOpened As Boolean = False
        dicDomains = New Dictionary(Of String, String)()
        Try
            If Not String.IsNullOrEmpty(strDcName) Then
                Dim objContext As DirectoryContext
                ' Explicit credentials are used only when both user name and password are present;
                ' one alone falls back to the caller's identity.
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    objContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName, UserName, Password)
                Else
                    objContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName)
                End If
                objForest = Forest.GetForest(objContext)
            Else
                objForest = Forest.GetCurrentForest()
            End If
            colDomains = objForest.Domains
            For Each objDomain In colDomains
                Dim strNetBiosName As String = String.Empty
                ' The controller name and credentials used for the forest are passed on for the
                ' NetBIOS lookup, with no parent window for that call.
                strNetBiosName = GetNetBiosDomainName(objDomain.Name.ToString(), strDcName, UserName, Password, Nothing)
                If Not String.IsNullOrEmpty(strNetBiosName) AndAlso Not dicDomains.ContainsKey(strNetBiosName) Then
                    dicDomains.Add(strNetBiosName, objForest.Name)
                End If
            Next
        Catch ex As Exception
            If ParentWindow IsNot Nothing Then
                MessageBox.Show(ParentWindow, Err.Description, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Else
                MessageBox.Show(Err.Description, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End If
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListFromForest")
        Finally
            If objConn IsNot Nothing Then
                objConn = Nothing
            End If
            If objRs IsNot Nothing Then
                objRs = Nothing
            End If
        End Try
        Return dicDomains
    End Function

    Public Shared Function EnumerateDomainUsingForestName() As Boolean
        Dim blnResult As Boolean = False
        Try
            blnResult = True
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateDomainsUsingForestName")
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Returns the stored profile names whose part before the first backslash equals strDomainName,
    ''' ignoring case. Example: for "corp", the profiles "CORP\admin" and "Corp\svc" are returned,
    ''' and "OTHER\admin" and names with no backslash are not. Because empty entries are dropped, a
    ''' profile such as "\admin" compares "admin" with the domain. Errors are logged and the matches
    ''' found so far are returned.
    ''' </summary>
    Public Shared Function GetStoredPasswordsForDomain(ByVal strDomainName As String) As List(Of String)
        Dim lstResult As New List(Of String)()
        Dim lstProfiles As New List(Of String)()
        Try
            lstProfiles = ProfileManagment.GetProfiles()
            For Each strProfile As String In lstProfiles
                If strProfile.Contains("\") Then
                    ' A limit of 2 splits only at the first backslash, so anything after it stays
                    ' in the second part.
                    Dim arrParts() As String = strProfile.Split(CType("\", Char()), 2, StringSplitOptions.RemoveEmptyEntries)
                    If Not (arrParts Is Nothing) And arrParts.Length > 0 Then
                        Dim strProfileDomain As String = arrParts(0).ToString()
                        If String.Equals(strProfileDomain, strDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                            lstResult.Add(strProfile)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetStoredPasswordsForDomain")
        End Try
        Return lstResult
    End Function

    ''' <summary>
    ''' Works like GetADDomainListFromForest but reaches the forest by its name through a Forest
    ''' context instead of a domain controller, falling back to the current forest when
    ''' strForestName is empty. The forest name and ParentWindow are passed to GetNetBiosDomainName.
    ''' Errors here are only logged, with no message box, and the partial dictionary is returned.
    ''' </summary>
    Public Shared Function GetADDomainListUsingForestName(ByVal strDCName As String, ByVal blnIsCurrentDomain As Boolean, ByVal strForestName As String, ByVal UserName As String, ByVal Password As String, ByVal IsLogonContext As Boolean, Optional ByVal ParentWindow As IWin32Window = Nothing) As Dictionary(Of String, String)
        Dim blnConnected As Boolean
        Dim objContext As DirectoryContext
        Dim colDomains As DomainCollection
        Dim objDomain As Domain
        Dim objConn As Object, objRs As Object
        Dim dicDomains As Dictionary(Of String, String)
        Dim objEntry As New DirectoryEntry()
        objConn = Nothing
        objRs = Nothing
        blnConnected = False
        Dim objForest As Forest
        Dim blnRsOpened As Boolean = False
        dicDomains = New Dictionary(Of String, String)()
        Try
            If Not String.IsNullOrEmpty(strForestName) Then
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    objContext = New DirectoryContext(DirectoryContextType.Forest, strForestName, UserName, Password)
                Else
                    objContext = New DirectoryContext(DirectoryContextType.Forest, strForestName)
                End If
                objForest = Forest.GetForest(objContext)
            Else
                objForest = Forest.GetCurrentForest()
            End If
            colDomains = objForest.Domains
            For Each objDomain In colDomains
                Dim strNetBiosName As String = String.Empty
                strNetBiosName = GetNetBiosDomainName(objDomain.Name.ToString(), strForestName, UserName, Password, ParentWindow)
                If Not String.IsNullOrEmpty(strNetBiosName) AndAlso Not dicDomains.ContainsKey(strNetBiosName) Then
                    dicDomains.Add(strNetBiosName, objForest.Name)
                End If
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListUsingForestName")
        Finally
            If objConn IsNot Nothing Then
                objConn = Nothing
            End If
            If objRs IsNot Nothing Then
                objRs = Nothing
            End If
        End Try
        Return dicDomains
    End Function

    ''' <summary>
    ''' Checks that a domain can be reached by binding over LDAP to its PDC and, on success, returns
    ''' True and sets strCuurentForestName to the forest name. IsLocal binds and reads the forest
    ''' with the caller's own credentials instead of Username and Password. Every failure shows a
    ''' message box, owned by ParentWindow when given, and returns False.
    ''' </summary>
    Public Shared Function MakeBindingWithoutDCName(ByVal strDomainName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As IWin32Window = Nothing, Optional ByRef strCuurentForestName As String = Nothing) As Boolean
        Dim objEntry As DirectoryEntry
        Dim blnResult As Boolean = False
        objEntry = New DirectoryEntry()
        Dim strPDCName As String = String.Empty
        Dim objContext As DirectoryContext
        Dim objForest As Forest
        Dim strServer As String
        Try
            ' strPDCName starts empty, so the PDC name is always looked up through
            ' mGlob.GetPDCName.
            If String.IsNullOrEmpty(strPDCName) Then
                strPDCName = mGlob.GetPDCName(strDomainName, Nothing, Nothing, Nothing)
                If Not String.IsNullOrEmpty(strPDCName) Then
                    strPDCName = strPDCName.Replace("\\", "").Trim()
                End If
            End If
            ' No PDC means the domain is treated as non-existent; the function returns False after
            ' the message and nothing is logged.
            If String.IsNullOrEmpty(strPDCName) Then
                If ParentWindow IsNot Nothing Then
                    MessageBox.Show(ParentWindow, "The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Function
                End If
                MessageBox.Show("The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Function
            End If
            If Not IsLocal Then
                If Not String.IsNullOrEmpty(strPDCName) Then
                    objEntry = New DirectoryEntry("LDAP://" & strPDCName, Username, Password)
                End If
            ElseIf Not String.IsNullOrEmpty(strPDCName) Then
                objEntry = New DirectoryEntry("LDAP://" & strPDCName)
            End If
            If objEntry IsNot Nothing Then
                ' Reading Guid forces the DirectoryEntry to actually bind, since construction
                ' alone does not contact the server; a bad name or bad credentials surface here as
                ' an exception.
                If objEntry.Guid.ToString() IsNot Nothing Then
                    If Not String.IsNullOrEmpty(objEntry.Guid.ToString()) Then
                        If Not IsLocal Then
                            objContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strPDCName, Username, Password)
                        Else
                            objContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strPDCName)
                        End If
                        ' The forest is read from the same PDC with the same credential choice as
                        ' the bind, so both use one identity.
                        objForest = Forest.GetForest(objContext)
                        strCuurentForestName = objForest.Name
                        blnResult = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' This error number is reported with the domain-not-found message, and the next one
            ' with the logon-failure message; any other error shows the exception text.
            If Err.Number = -2147467259 Then
                If ParentWindow IsNot Nothing Then
                    MessageBox.Show(ParentWindow, "The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Else
                    MessageBox.Show("The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
            ElseIf Err.Number = -2147023677 Then
                If ParentWindow IsNot Nothing Then
                    MessageBox.Show(ParentWindow, "Logon failure : unknown username or bad password", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Else
                    MessageBox.Show("Logon failure : unknown username or bad password", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
                If Not String.IsNullOrEmpty(strPDCName) Then
                    strServer = String.Empty
                    strServer = strPDCName
                    If Not String.IsNullOrEmpty(strServer) Then
                        ' After a logon failure, any network connection to \\PDC is cancelled with
                        ' force set, so a later attempt with other credentials does not reuse it.
                        blnResult = WNetCancelConnection2("\\" & strServer, 0, True) <> 0
                    End If
                End If
            ElseIf ParentWindow IsNot Nothing Then
                MessageBox.Show(ParentWindow, ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Else
                MessageBox.Show(ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End If
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeBindingWithoutDCName for domain=" & strDomainName)
            ' Whatever the branch above set, an exception always ends with a False result.
            blnResult = False
        Finally
            If objEntry IsNot Nothing Then
                ' The entry is disposed on every path, including early exits after the missing-PDC
                ' messages.
                objEntry.Dispose()
            End If
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Looks up the saved user name for strDomainName in ConnectionTable, then asks the connection
    ''' manager credentials for the matching password. The second call runs after the first, so it
    ''' sees strUserName as the first call left it. Errors are logged, and strUserName and
    ''' strPassword keep whatever values were set before the failure.
    ''' </summary>
    Public Shared Sub GetUserNamePasswordForDomain(ByVal strDomainName As String, ByRef strUserName As String, ByRef strPassword As String)
        Dim blnFound As Boolean = False
        Try
            FindUserNameFromConnectionTable(strDomainName, strUserName, blnFound)
            FindCredentailsOfConnectionManager(strDomainName, strUserName, strPassword)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetUserNamePasswordForDomain")
        End Try
    End Sub
End Class
