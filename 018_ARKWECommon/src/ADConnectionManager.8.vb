' Keeps the shared ConnectionTable and TempProfileTable in step with the connection-manager grid
' and with the tblADDomains and tblADServers tables. A file database is used when BackEndDatabase
' is 0, and a SQL Server table with a GetSQLTablesName prefix when it is 1. Editing opens a
' frmEnumeration dialog seeded from the matching ConnectionTable row and then reloads the grid.
' Connecting binds through MakeBinding and, on success, stores the credentials in the temp table
' and updates the connection status. GetDomainsComboAD fills a combo from tblADDomains and first
' calls LoadADDomainList when that table is empty; LoadADDomainList adds each domain of the
' current forest and of ConnectionTable.
Imports System.DirectoryServices
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Xml

Partial Public Class ADConnectionManager

    ''' <summary>
    ''' To Edit existing connection
    ''' </summary>
    ''' <param name="strDomainName"></param>
    ''' <param name="dgConnectEntries">connectmanager datagrid</param>
    ''' <remarks></remarks>
    Public Shared Sub EditExistingConnection(ByVal strDomainName As String, ByVal dgConnectEntries As DataGridView)
        Const METHOD_NAME As String = "EditExistingConnection"
        Dim drCollection As DataRow()
        Dim objConnInfo As New ConnectionSelInfo()
        Dim connectf As New frmEnumeration
        Dim gridIndex As Integer

        Try

            ' An empty ConnectionTable returns at once, so the grid reload at the end is skipped
            ' too.
            If ConnectionTable.Rows.Count <= 0 Then Exit Sub

            processupdater.OnProcessStatusUpdate("Collecting existing connection information...")

            ' Rows are found by a DataTable filter on [Domain Name], with the name passed through
            ' Quotes before it is placed in the expression.
            drCollection = ConnectionTable.Select("[Domain Name] =" & Quotes(strDomainName))
            For Each objDr As DataRow In drCollection
                processupdater.OnProcessStatusUpdate("Loading connection information...")
                ' OperationMode 1 is set on the entry before the dialog opens.
                objConnInfo.OperationMode = 1
                ''Find Selected Domain is added from Dropdown or domain name entered.
                If String.Equals(objDr(2).ToString, "1", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Column 2 equal to "1", compared without regard to case, takes this branch;
                    ' any other value sets EnterDomainName instead. Both branches copy the domain
                    ' name from column 0.
                    objConnInfo.SelectDomain = True
                    gridIndex = -1
                    objConnInfo.DomainName = objDr(0).ToString
                Else
                    objConnInfo.EnterDomainName = True
                    objConnInfo.DomainName = objDr(0).ToString
                End If

                ' Column 2 is read again here, so Connect is True only when it holds "True". A
                ' value of "1" sets SelectDomain above but leaves Connect False.
                If String.Equals(objDr(2).ToString, "True", StringComparison.InvariantCultureIgnoreCase) Then
                    objConnInfo.Connect = True
                Else
                    objConnInfo.Connect = False
                End If
                ' Column 4 decides StoreApplet and column 3 supplies the user name shown in the
                ' dialog.
                If String.Equals(objDr(4), "True", StringComparison.InvariantCultureIgnoreCase) Then
                    objConnInfo.StoreApplet = True
                Else
                    objConnInfo.StoreApplet = False
                End If
                objConnInfo.UserName = objDr(3).ToString
                connectf.ConnectInfo = objConnInfo
                connectf.Text = "Edit domain"
                ' ShowDialog blocks until the user closes the dialog; only then does the loop end
                ' and the grid get reloaded.
                connectf.ShowDialog()
                connectf = Nothing
                ' Only the first matching row is edited, even if several rows share the domain
                ' name.
                Exit For
            Next

            ' The grid is rebuilt from ConnectionTable even when no row matched the domain name.
            Call LoadExistingConnection(dgConnectEntries)
        Catch ex As Exception
            ' Errors are logged with Err.Number and Err.Description and not rethrown, so the
            ' caller gets no failure signal.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, METHOD_NAME)
        Finally
            connectf = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' To select the domain in grid
    ''' </summary>
    ''' <param name="dgConnectEntries"></param>
    ''' <param name="DomainToProcess"></param>
    ''' <remarks></remarks>
    Public Shared Sub SelectDomainInGrid(ByVal dgConnectEntries As DataGridView, ByVal DomainToProcess As String)
        Dim I As Integer
        Dim cell As DataGridViewCell
        ' Stays 0 when nothing matches, so the first row is selected in that case.
        Dim MatchRowIndex As Long = 0
        Dim IsFound As Boolean = False
        Try
            If dgConnectEntries.Rows.Count > 0 Then
                If Not String.IsNullOrEmpty(DomainToProcess) Then
                    ' Scans rows in order and every cell of each row; the first cell equal to
                    ' DomainToProcess fixes the row and ends both loops.
                    For I = 0 To dgConnectEntries.Rows.Count - 1
                        For Each cell In dgConnectEntries.Rows(I).Cells
                            ' The cell Value is an Object, so this comparison follows Visual Basic
                            ' late-bound rules for comparing with a string.
                            If cell.Value = DomainToProcess Then
                                MatchRowIndex = I
                                IsFound = True
                                Exit For
                            End If
                            If IsFound Then
                                Exit For
                            End If
                        Next
                        If IsFound Then
                            Exit For
                        End If
                    Next
                    ' Fallback when no cell holds the domain: the first row that has a cell
                    ' comparing equal to the empty string is chosen instead.
                    If Not IsFound Then
                        For I = 0 To dgConnectEntries.Rows.Count - 1
                            For Each cell In dgConnectEntries.Rows(I).Cells
                                If cell.Value = "" Then
                                    MatchRowIndex = I
                                    IsFound = True
                                    Exit For
                                End If
                                If IsFound Then
                                    Exit For
                                End If
                            Next
                            If IsFound Then
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' Runs whenever the grid has rows, so an empty DomainToProcess or a failed search
                ' selects row 0.
                dgConnectEntries.Rows(MatchRowIndex).Selected = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SelectDomainInGrid")
        End Try
    End Sub

    ''' <summary>
    ''' To prepare for password char
    ''' </summary>
    ''' <param name="strProfileName">profile name to be considered</param>
    ''' <param name="Password">Password( * char)</param>
    ''' <param name="StrDomainName">domainname</param>
    ''' <remarks></remarks>
    Public Shared Sub SetPassWordChar(strProfileName As String, ByRef Password As String, StrDomainName As String)
        ' The result holds one asterisk per character of the stored password, so the caller
        ' receives only the length, never the text.
        Dim strMaskedPassword As String = String.Empty
        Dim strpwd As String = String.Empty
        Dim strProfile As String = String.Empty
        Dim objdrProfile As DataRow
        Dim chEach As Char

        Try
            strProfile = strProfileName
            If Not String.IsNullOrEmpty(strProfile) Then
                ' A saved profile takes precedence, and its password comes from ProfileManagment.
                If ProfileManagment.IsProfileExists(strProfile) Then
                    strpwd = ProfileManagment.GetPasswordForProfile(strProfile)
                    For Each ch As Char In strpwd
                        strMaskedPassword = strMaskedPassword & "*"
                    Next
                Else
                    ' Otherwise the TempProfileTable row keyed by domain name supplies the
                    ' password from column 2. Rows.Contains and Rows.Find need the table to have a
                    ' primary key, which RemoveEntryFromTempTable sets.
                    If TempProfileTable.Rows.Count > 0 Then
                        If TempProfileTable.Rows.Contains(StrDomainName) Then
                            objdrProfile = TempProfileTable.Rows.Find(StrDomainName)
                            If objdrProfile IsNot Nothing Then
                                strpwd = objdrProfile(2).ToString
                                For Each chEach In strpwd
                                    strMaskedPassword = strMaskedPassword & "*"
                                Next
                            End If
                        End If
                    End If
                End If
            End If
            ' For example, a stored password of 6 characters gives "******". An empty profile name
            ' or no match gives an empty string, and an exception thrown before this assignment
            ' leaves Password unchanged.
            Password = strMaskedPassword

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SetPassWordChar")
        End Try
    End Sub

    ''' <summary>
    ''' To check weather domain is connected or not
    ''' </summary>
    ''' <param name="strDomainName">Domain to be checked</param>
    ''' <param name="strUserName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsDomainConnected(ByVal strDomainName As String, ByRef strUserName As String) As Boolean
        Dim blnResult As Boolean
        Dim rowDomainIndex As Integer
        Try

            blnResult = False
            If Not String.IsNullOrEmpty(strDomainName) Then
                If ConnectionTable.Rows.Count > 0 Then
                    ' Rows.Find uses ConnectionTable's primary key, which LoadADDomainList sets to
                    ' Domain Name. A miss returns Nothing, and IndexOf then gives -1.
                    rowDomainIndex = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
                    If rowDomainIndex > -1 Then
                        ' Connection Status must equal "Connected", compared without regard to
                        ' case. Only then is the ByRef user name overwritten; otherwise it keeps
                        ' the caller's value.
                        If String.Equals(ConnectionTable.Rows(rowDomainIndex).Item("Connection Status"), "Connected", StringComparison.InvariantCultureIgnoreCase) Then
                            blnResult = True
                            strUserName = ConnectionTable.Rows(rowDomainIndex).Item("User Name")
                        End If
                    Else
                        WriteToLog(Err.Number, "Selected domain '" & strDomainName & "' not in Connection manager. Row index: " & rowDomainIndex, MODULE_NAME, "IsDomainConnected")
                    End If
                End If
            End If
            Return blnResult
        Catch ex As Exception
            ' After a logged exception the function falls through and returns the default False.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsDomainConnected")
        End Try
    End Function

    ''' <summary>
    ''' To connect to server
    ''' </summary>
    ''' <param name="strDomainName">domain to connect</param>
    ''' <param name="IsLocal">Wheather this machine or remote</param>
    ''' <param name="parent">parent window</param>
    ''' <param name="dgConnectEntries">connect manager grid</param>
    ''' <remarks></remarks>
    Public Shared Sub ConnectToServer(ByVal strDomainName As String, ByVal IsLocal As Boolean, ByVal parent As IWin32Window, ByVal dgConnectEntries As DataGridView)
        Dim connectserver As Boolean

        Try
            ' MakeBinding receives the shared ServerEnumUserName and ServerEnumPassword, not
            ' credentials passed into this method.
            connectserver = MakeBinding(strDomainName, ServerEnumUserName, ServerEnumPassword, IsLocal, parent, Nothing, False)
            If connectserver Then
                ' Updates the first selected grid row, so the caller must already have selected
                ' the row for strDomainName. With no selection, SelectedRows(0) throws and the
                ' error is only logged.
                dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = Color.Green
                ' Credentials are saved and the status is recorded only after a successful bind. A
                ' failed bind changes the grid alone and leaves ConnectionTable as it was.
                Call SaveInTempTable(strDomainName, ServerEnumUserName, ServerEnumPassword, IsLocal)
                UpdateConnectionTable(strDomainName, "Connected")
            Else
                dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = Color.Red
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServer")
        End Try

    End Sub

    ''' <summary>
    ''' Remove domain entry from temp table
    ''' </summary>
    ''' <param name="DomainName"></param>
    ''' <remarks></remarks>
    Public Shared Sub RemoveEntryFromTempTable(ByVal DomainName As String)
        Dim deletefromtemptable As Boolean
        Dim objdr As DataRow()
        Dim Isthere As Boolean

        Try
            deletefromtemptable = True

            If TempProfileTable IsNot Nothing Then

                If TempProfileTable.Rows.Count > 0 Then
                    ' Making Domain Name the primary key lets Rows.Contains look up by it, and the
                    ' same key serves Rows.Find in SetPassWordChar.
                    TempProfileTable.PrimaryKey = New DataColumn(0) {TempProfileTable.Columns("Domain Name")}
                    Isthere = TempProfileTable.Rows.Contains(DomainName)
                    If Isthere Then
                        objdr = Nothing
                        ' Every row matching the filter is removed. Because the key is in place,
                        ' there is at most one such row.
                        objdr = TempProfileTable.Select("[Domain Name]=" & Quotes(DomainName))
                        For Each row As DataRow In objdr
                            TempProfileTable.Rows.Remove(row)
                        Next

                    End If

                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RemoveEntryFromTempTable")
        End Try
    End Sub

    ''' <summary>
    ''' To check DomainName exists or not
    ''' </summary>
    ''' <param name="DomainName">domain name to check</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidDomainName(ByVal DomainName As String) As Boolean
        Dim BlnResult As Boolean
        Dim strSql As String
        Dim ESDB As String

        ESDB = String.Empty
        ' With BackEndDatabase 1 the table name gets the GetSQLTablesName prefix plus MainDB.
        ' Otherwise the bare tblADDomains is queried in the file given by CurrentPath for
        ' ARKMain.lst.
        If BackEndDatabase = 1 Then
            ESDB = GetSQLTablesName() & "MainDB"
        End If
        Try
            BlnResult = False
            strSql = "Select DomainName from [" & ESDB & "tblADDomains] where DomainName=" & Quotes(DomainName)

            ' HasData is pointed at the ARKMain.lst path for backend 0 and at GetSQLDBName for any
            ' other value.
            BlnResult = HasData(strSql, IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName))

            ' The result stays False unless a row matches, and an exception also yields False.
            If BlnResult Then IsValidDomainName = True

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidDomainName")
        End Try
    End Function

    ''' <summary>
    ''' to check domain validation
    ''' </summary>
    ''' <param name="DomainName">Domainname</param>
    ''' <param name="strHostName">remote computer</param>
    ''' <param name="UserName">username</param>
    ''' <param name="strPassword">password</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckIsValidDomainName(ByVal DomainName As String, ByVal strHostName As String, ByVal UserName As String, ByVal strPassword As String) As Boolean
        Dim BlnResult As Boolean
        Dim strSql As String
        Dim ESDB As String

        ESDB = String.Empty
        If BackEndDatabase = 1 Then
            ' Here the SQL Server table name is "MainDBtblADDomains" with the GetSQLTablesName()
            ' prefix. The host, user and password parameters are not used in the query.
            ESDB = GetSQLTablesName() & "MainDB"
        End If
        Try
            BlnResult = False
            ' Uses the same query and backend choice as IsValidDomainName, so both return the same
            ' answer for a given domain name.
            strSql = "Select DomainName from [" & ESDB & "tblADDomains] where DomainName=" & Quotes(DomainName)

            BlnResult = HasData(strSql, IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName))

            If BlnResult Then CheckIsValidDomainName = True

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckIsValidDomainName")
        End Try
    End Function

    ''' <summary>
    ''' to check domain combo
    ''' </summary>
    ''' <param name="cboReference">domain combo</param>
    ''' <param name="ABOnlyDomains">To show only domain or domain with ou</param>
    ''' <param name="ABWithRoot">With root object</param>
    ''' <param name="AStr_SelPict">selected ou</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDomainsComboAD(ByRef cboReference As ComboBox, ByRef ABOnlyDomains As Boolean, _
                            ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        ' Errors jump to L1, which logs, sets the result to False and resumes at L0, so the
        ' recordset and connection are still closed.
        On Error GoTo L1
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim lresult As Boolean = False
        Dim blnstatus As Boolean = False
        Dim esdb As String = String.Empty

        ' Set to True up front and changed to False when the database could not be opened or
        ' an error was logged.
        GetDomainsComboAD = True

        ' When ABForced is set, Zap or ZapSQLTable is called on both tblADDomains and tblADServers
        ' before the list is read.
        If ABForced Then
            If BackEndDatabase = 0 Then
                'If its forced reload zap the domain table 
                Zap("tblADDomains", CurrentPath("ARKMain.lst", True), "")
                Zap("tblADServers", CurrentPath("ARKMain.lst", True), "")

            ElseIf BackEndDatabase = 1 Then
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName, "")
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName, "")
            End If
        End If

        If BackEndDatabase = 1 Then
            esdb = GetSQLTablesName() & "MainDB"
        End If
        ' LoadADDomainList runs only when tblADDomains has no rows, so the forest is not queried
        ' again while the table holds data.
        If Not HasData("Select * from [" & esdb & "tblADDomains]", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName)) Then LoadADDomainList()
        If BackEndDatabase = 0 Then
            ' Backend 0 creates late-bound ADODB objects here. Backend 1 leaves cn and rs as
            ' Nothing when they are handed to OpenDBConnectionEx and OpenRecordsetEx.
            cn = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
            blnstatus = OpenConnection(cn, CurrentPath("ARKMain.lst", True))
        ElseIf BackEndDatabase = 1 Then
            blnstatus = OpenDBConnectionEx(cn, GetSQLDBName)
        End If
        GetDomainsComboAD = blnstatus

        If blnstatus Then
            If BackEndDatabase = 0 Then
                lresult = OpenRecordSet(rs, "Select distinct * from tblADDomains", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = 1 Then
                lresult = OpenRecordsetEx(cn, rs, "Select distinct * from [" & esdb & "tblADDomains]")
            End If
            ' Names already in the combo are skipped, so repeated calls add no duplicates and
            ' existing items stay in place.
            If lresult Then
                While Not rs.EOF
                    If Not cboReference.Items.Contains(rs("DomainName").Value) Then
                        cboReference.Items.Add(rs("DomainName").Value)
                    End If
                    rs.MoveNext()
                End While
            End If
        End If
L0:
        ' Reached both after normal completion and through Resume L0. Any BackEndDatabase other
        ' than 0 closes through the Ex helpers.
        If BackEndDatabase = 0 Then
            CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)
        End If
        If BackEndDatabase = 0 Then
            CloseConnection(cn)
        Else
            CloseDBConnectionEx(cn)
        End If
        ' Exit Function keeps normal flow from falling into the error handler.
        Exit Function

L1:
        WriteToLog(Err.Number, Err.Description, "ARKWE-mGlob", "GetDomainsComboAD")
        GetDomainsComboAD = False
        Resume L0
    End Function

    ''' <summary>
    ''' Method to enumerate AD Computers in given DC /Domain/RootDSE OU and 
    ''' save to backend database.
    ''' </summary>
    ''' <param name="strDCName">AD Domain controller name</param>
    ''' <param name="UserName">Logged on LDAP user name to DC</param>
    ''' <param name="Password">Password for LDAP user name</param>
    ''' <param name="LocalBinding">
    ''' Local Binding : True/with out selecting Selective User/Computer/Group
    ''' Remote Binding : False/with selecting Selective User/Computer/Group
    ''' </param>
    ''' <param name="ANodeDomain">Sub OU from the Domain name</param>
    ''' <param name="ABWithSelectedPicture">Whether Returned with Selected Picture</param>
    ''' <param name="AStr_SelPict">Selected Picture</param>
    ''' <param name="AStr_DomainName">Domain Name</param>
    ''' <param name="ABWithRoot">Root NameSpace</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetADComputersInDomainForCombo(ByVal strDCName As String, ByVal UserName As String, ByVal Password As String, ByVal LocalBinding As Boolean, _
                            ByRef ANodeDomain As String, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, _
                            Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean

        Dim objComputersNodes As Dictionary(Of String, String)
        Dim strRootOrDomainName As String
        Dim blnStatus As Boolean
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim objAdRoot As New TreeNode
        Dim dr As Object = Nothing
        Dim esdb As String

        Try
            ' ANodeDomain is used only when ABWithRoot is True and ANodeDomain is not Nothing;
            ' otherwise AStr_DomainName, which defaults to an empty string, names the domain.
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                strRootOrDomainName = ANodeDomain
            Else
                strRootOrDomainName = AStr_DomainName
            End If

            blnStatus = True
            processupdater.OnProcessStatusUpdate("Enumerating servers....")
            processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strRootOrDomainName)
            esdb = String.Empty
            If BackEndDatabase = 1 Then
                esdb = GetSQLTablesName() & "MainDB"
            End If
            ' Enumeration runs only when tblADServers has no rows for this domain. Single quotes
            ' in the name are doubled for the SQL literal.
            If Not HasData("Select * from [" & esdb & "tblADServers] where DomainName='" & Replace(strRootOrDomainName, "'", "''") & "'", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName)) Then
                objComputersNodes = EnumerateComputersTreeNode(strRootOrDomainName, UserName, Password, LocalBinding)
                ' A cancelled enumeration is not saved, so the next call finds no rows and
                ' enumerates again.
                If Not isCancelled Then
                    SaveADComputerListToDB(strRootOrDomainName, objComputersNodes)
                End If
            End If
            processupdater.OnProcessStatusUpdate("Loading computers...")

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "GetADComputersInDomainForCombo")
        End Try

        ' blnStatus is set to True before any work and never cleared, so the function returns True
        ' even after a logged error.
        GetADComputersInDomainForCombo = blnStatus

    End Function

    ''' <summary>
    ''' To load the domain list
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub LoadADDomainList()
        Const METHOD_NAME As String = "LoadADDomainList"
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Try
            Dim blnStatus As Boolean
            Dim objFileDomain As New DirectoryEntry
            Dim strCurhost As String
            Dim forest As System.DirectoryServices.ActiveDirectory.Forest
            Dim domainCollection As System.DirectoryServices.ActiveDirectory.DomainCollection
            Dim domain As System.DirectoryServices.ActiveDirectory.Domain
            Dim strNetBiosDomain As String = String.Empty
            Dim blnResult As Boolean
            Dim strPath1 As String
            Dim strSql As String = String.Empty

            strCurhost = String.Empty
            strPath1 = CurrentPath("Settings", True)
            strCurhost = Path.Combine(strPath1, "ConnectionDetails.xml")

            If BackEndDatabase = 0 Then
                cn = CreateObject("ADODB.Connection")
                rs = CreateObject("ADODB.Recordset")
                blnStatus = OpenConnection(cn, CurrentPath("ARKMain.lst", True))
            ElseIf BackEndDatabase = 1 Then
                blnStatus = OpenDBConnectionEx(cn, GetSQLDBName)
            End If

            If blnStatus Then
                If BackEndDatabase = 0 Then
                    ' The where 1=2 filter returns no rows; the recordset is opened only as a
                    ' target for AddNew.
                    blnResult = OpenRecordSet(rs, "select * from [tblADDomains] where 1=2", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    blnResult = OpenRecordsetEx(cn, rs, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnResult Then

                    ' Domains come from the forest of the current context. Forest.GetCurrentForest
                    ' throws when there is no forest to reach, which lands in the Catch.
                    forest = System.DirectoryServices.ActiveDirectory.Forest.GetCurrentForest()

                    domainCollection = forest.Domains()
                    For Each domain In domainCollection
                        strNetBiosDomain = String.Empty

                        ' The NetBIOS name, not the DNS name, is what goes into tblADDomains.
                        strNetBiosDomain = GetNetBiosDomainName(domain.Name.ToString, String.Empty, String.Empty, String.Empty, Nothing)

                        If BackEndDatabase = 0 Then
                            ' The lookup uses the upper-cased name, but the row is added with the
                            ' name as returned. For example, a returned "Sales" is looked up as
                            ' "SALES" and stored as "Sales".
                            strSql = "Select * from [tblADDomains] where DomainName=" & Quotes(strNetBiosDomain.ToUpper)
                        Else
                            strSql = "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where DomainName=" & Quotes(strNetBiosDomain.ToUpper)
                        End If
                        If Not HasData(strSql, IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName)) Then
                            If Not String.IsNullOrEmpty(strNetBiosDomain) Then
                                rs.Addnew()
                                rs("DomainName") = strNetBiosDomain
                                rs.Update()
                            End If
                        End If

                        ' Every forest domain is recorded in ConnectionTable as Not Connected,
                        ' even when its NetBIOS name came back empty and no table row was added.
                        SaveInConnectionTableForEnumDomains(strNetBiosDomain, domain.Name.ToString, 0, True, "", True, "Not Connected", "", False)
                    Next

                    If ConnectionTable.Rows.Count > 0 Then
                        If ConnectionTable.Columns.Contains("Domain Name") Then
                            ' Keying ConnectionTable by Domain Name is what lets IsDomainConnected
                            ' use Rows.Find.
                            ConnectionTable.PrimaryKey = New DataColumn(0) {ConnectionTable.Columns("Domain Name")}
                        End If
                        Dim drtable As DataRow()
                        ' This second pass adds names that exist only in ConnectionTable,
                        ' upper-cased, and skips rows whose Domain Name is empty.
                        drtable = ConnectionTable.Select("[Domain Name]<>''")
                        For Each drDomain As DataRow In drtable
                            Dim strADDomain As String = drDomain("Domain Name")
                            If BackEndDatabase = 0 Then
                                strSql = "Select * from [tblADDomains] where DomainName=" & Quotes(strADDomain.ToUpper)
                            Else
                                strSql = "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where DomainName=" & Quotes(strADDomain.ToUpper)
                            End If

                            If Not HasData(strSql, IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName)) Then
                                If Not String.IsNullOrEmpty(strADDomain) Then
                                    rs.Addnew()

                                    rs("DomainName") = strADDomain.ToUpper
                                    rs.Update()
                                End If
                            End If
                        Next
                    End If
                End If
                If BackEndDatabase = 0 Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If BackEndDatabase = 0 Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If

        Catch ex As Exception
            ' On error both objects are closed here, because the close on the success path was
            ' skipped.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, METHOD_NAME)
            If BackEndDatabase = 0 Then
                CloseRecordset(rs, True)
                CloseConnection(cn)
            Else
                CloseRecordsetEx(rs)
                CloseDBConnectionEx(cn)
            End If
        Finally
            ' Only the references are released here; closing happens on the success path above and
            ' in the Catch.
            If cn IsNot Nothing Then cn = Nothing
            If rs IsNot Nothing Then rs = Nothing
        End Try

    End Sub

End Class
