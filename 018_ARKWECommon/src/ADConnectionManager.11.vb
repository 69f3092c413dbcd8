' Keeps a back-end table of Active Directory domains and forests, fills lists and combo boxes from
' it, and binds to domain controllers to test connections. Each list reader follows the same
' steps: an optional forced pass over the domain and server tables, a HasData check, a call to
' LoadADDomainList when the table is empty, and then a read through late-bound ADODB objects
' against the file database (BackEndDatabase 0) or SQL Server (BackEndDatabase 1). The binding
' methods build a DirectoryEntry and read its Guid so the bind really happens, then return a
' Boolean and log failures instead of throwing. The shared ForestConnectionTable is looked up by
' DC name through Rows.Find and holds each forest connection's logon-context flag,
' credential-saved flag, user name and connection status.
Imports System.DirectoryServices
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Windows.Forms
Imports Pelvera.Windows.Application.UI
Imports System.DirectoryServices.ActiveDirectory


Partial Public Class ADConnectionManager
    Private Shared be As Boolean

#Region "Saved and Action process"
    ''' <summary>
    ''' Copies the "Is LogonContext" and "Is Credential Saved" cells of the row keyed by strDCName
    ''' into the ByRef flags. If the name is empty, the table is empty or no row matches, the flags
    ''' keep the caller's values: Rows.Find returns Nothing for no match, and IndexOf(Nothing) gives
    ''' -1. Rows.Find needs a primary key on the table. Any exception is logged and swallowed.
    ''' </summary>
    Public Shared Sub FindLogonContextAndAppletStatusForForest(ByVal strDCName As String, ByRef blnIsLocal As Boolean, _
                                                          ByRef blnIsSavedApplet As Boolean)
        Try
            If Not String.IsNullOrEmpty(strDCName) Then
                If ADConnectionManager.ForestConnectionTable.Rows.Count > 0 Then
                    Dim intRowIndex As Integer = ADConnectionManager.ForestConnectionTable.Rows.IndexOf(ADConnectionManager.ForestConnectionTable.Rows.Find(strDCName))
                    If intRowIndex > -1 Then
                        blnIsLocal = ADConnectionManager.ForestConnectionTable.Rows(intRowIndex)("Is LogonContext")
                        blnIsSavedApplet = CBool(ADConnectionManager.ForestConnectionTable.Rows(intRowIndex)("Is Credential Saved"))
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "FindLogonContextAndAppletStatusForForest")
        End Try
    End Sub
    ''' <summary>
    ''' Writes ConnectionState into the "Connection Status" cell of the row keyed by strDCName, then
    ''' calls AcceptChanges so the table holds no pending row states. Any exception is logged and
    ''' not rethrown.
    ''' </summary>
    Public Shared Sub UpdateForestConnectionTable(ByVal strDCName As String, ByVal ConnectionState As String)
        Try
            If Not String.IsNullOrEmpty(strDCName) Then
                If ADConnectionManager.ForestConnectionTable.Rows.Count > 0 Then
                    Dim intRowIndex As Integer = ADConnectionManager.ForestConnectionTable.Rows.IndexOf(ADConnectionManager.ForestConnectionTable.Rows.Find(strDCName))
                    ADConnectionManager.ForestConnectionTable.Rows(intRowIndex)("Connection Status") = ConnectionState
                    ADConnectionManager.ForestConnectionTable.AcceptChanges()
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "UpdateForestConnectionTable")
        End Try
    End Sub
#End Region
#Region "Enumerate Domains"
    ''' <summary>
    ''' Appends every distinct DomainName in the cached domain table to DomainList. Names the list
    ''' already holds are skipped, so the caller's existing entries stay and none are repeated.
    ''' Returns True only when the recordset opened. On any runtime error, control jumps to L1,
    ''' logs, and resumes at L0, so the recordset and connection are closed on every path.
    ''' </summary>
    Public Shared Function GetDomainsADForScanProfile(ByRef DomainList As List(Of String), ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1
        Dim retval As Boolean
        Dim GetDomainsAD As Boolean = False
        Dim oDomainsAD As Object = Nothing
        Dim rsDomainsAD As Object = Nothing
        GetDomainsADForScanProfile = False
        Dim rtn As Boolean
        Dim alreadyhasdata As Boolean = False
        Dim strdatabase As String = String.Empty
        retval = True
        Dim lngrowcount As Long

        ' With ABForced set, the domain and server tables go to Zap for the file back end or to
        ' ZapSQLTable for SQL. This happens before the HasData check below.
        If ABForced Then
            If BackEndDatabase = 0 Then
                Zap("tblADDomains", CurrentPath("ARKMain.lst", True), "")
                Zap("tblADServers", CurrentPath("ARKMain.lst", True), "")
            ElseIf BackEndDatabase = 1 Then
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "")
            End If
        End If
        ' SQL table names carry a prefix. If GetSQLTablesName() returned "T", the query reads
        ' [TMainDBtblADDomains]. For the file back end strdatabase stays empty and the name is
        ' [tblADDomains].
        If BackEndDatabase = 1 Then
            strdatabase = GetSQLTablesName() & "MainDB"
        End If
        alreadyhasdata = HasData("Select * from [" & strdatabase & "tblADDomains]", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName()))
        ' LoadADDomainList runs only when the domain table has no rows, so a populated cache is
        ' read as it stands.
        If (alreadyhasdata = False) Then
            LoadADDomainList()
        End If

        ' The file back end creates its ADODB connection and recordset here. On the SQL path both
        ' start as Nothing and are handed to OpenDBConnectionEx and OpenRecordsetEx.
        If BackEndDatabase = 0 Then
            oDomainsAD = CreateObject("ADODB.Connection")
            rsDomainsAD = CreateObject("ADODB.Recordset")
            GetDomainsAD = OpenConnection(oDomainsAD, CurrentPath("ARKMain.lst", True))
        ElseIf BackEndDatabase = 1 Then

            GetDomainsAD = OpenDBConnectionEx(oDomainsAD, GetSQLDBName())
        End If
        If GetDomainsAD Then
            If BackEndDatabase = 0 Then
                ' A forward-only, read-only, client-side cursor is enough because the loop walks
                ' the rows once and never edits them.
                rtn = OpenRecordSet(rsDomainsAD, "Select distinct * from tblADDomains", oDomainsAD, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = 1 Then
                rtn = OpenRecordsetEx(oDomainsAD, rsDomainsAD, "Select distinct * from [" & strdatabase & "tblADDomains]")
            End If
            If rtn Then
                lngrowcount = 0
                Do While Not rsDomainsAD.EOF
                    ' The Contains check means a domain name that appears in more than one row is
                    ' added once.
                    If Not DomainList.Contains(rsDomainsAD("DomainName").Value) Then
                        DomainList.Add(rsDomainsAD("DomainName").Value)
                    End If
                    rsDomainsAD.MoveNext()
                Loop
                GetDomainsADForScanProfile = True
            End If
        End If
' L0 is the shared exit for both the normal and the error path, so the cleanup below runs exactly
' once either way.
L0:
        If BackEndDatabase = 0 Then
            CloseRecordset(rsDomainsAD, True)
        Else
            CloseRecordsetEx(rsDomainsAD)
        End If
        If BackEndDatabase = 0 Then
            CloseConnection(oDomainsAD)
        Else
            CloseDBConnectionEx(oDomainsAD)
        End If
        Exit Function
L1:
        WriteToLog(Err().Number, Err().Description, "ARKWE-mGlob", "GetDomainsADForScanProfile")
        ' Resume L0 clears the error and continues at cleanup. The result stays False unless it
        ' was set before the failure.
        Resume L0
    End Function

#End Region
#Region "Making Bindings to the Servers"
    ''' <summary>
    ''' Finds the PDC of strDomainName with the given credentials and binds to it over LDAP. With
    ''' IsLocal, the bind uses the process identity; otherwise it uses Username and Password. If no
    ''' PDC name comes back, the failure is logged and False is returned. True means the bound entry
    ''' returned a Guid.
    ''' </summary>
    Public Shared Function MakeBindingInvisibleMode(ByVal strDomainName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As System.Windows.Forms.IWin32Window = Nothing) As Boolean
        MakeBindingInvisibleMode = False
        ' The variable starts as an unbound DirectoryEntry, so the Finally block always has an
        ' object to dispose.
        Dim objrootdse As New System.DirectoryServices.DirectoryEntry
        Dim strPDC As String = String.Empty
        Try
            Dim DName As String = strDomainName
            Dim Uname As String = Username
            Dim Upass As String = Password
            strPDC = GetPDCName(DName, Uname, Upass, Nothing)
            If Not String.IsNullOrEmpty(strPDC) Then
                strPDC = strPDC.Replace("\\", "").Trim
            End If
            If String.IsNullOrEmpty(strPDC) Then
                WriteToLog(0, "The specified domain does not exist or cannot be contacted.", MODULE_NAME, "MakeBindingInVisibleMode for domain=" & strDomainName)
                ' Exit Function inside Try still runs the Finally block, so the entry is disposed
                ' here too.
                Exit Function
            End If
            If Not IsLocal Then
                If Not String.IsNullOrEmpty(strPDC) Then
                    objrootdse = New DirectoryEntry("LDAP://" & strPDC, Username, Password)
                End If
            Else
                If Not String.IsNullOrEmpty(strPDC) Then
                    objrootdse = New DirectoryEntry("LDAP://" & strPDC)
                End If

            End If
            ' DirectoryEntry binds lazily. Reading Guid forces the bind, so bad credentials or an
            ' unreachable server throw here and land in the Catch.
            If objrootdse IsNot Nothing Then
                If objrootdse.Guid.ToString IsNot Nothing Then
                    If Not String.IsNullOrEmpty(objrootdse.Guid.ToString) Then
                        MakeBindingInvisibleMode = True
                    End If
                End If
            End If
        Catch ex As Exception
            If Err.Number = -2147467259 Then

            ElseIf Err.Number = -2147023677 Then
                Dim strservername As String = String.Empty
                If String.IsNullOrEmpty(strPDC) Then
                    strservername = String.Empty
                    strservername = strPDC
                    If Not String.IsNullOrEmpty(strservername) Then
                        Dim server As String = "\\" & strservername
                        Dim intret As Boolean
                        intret = WNetCancelConnection2(server, 0, True)

                        If intret <> 0 Then
                            MakeBindingInvisibleMode = True
                        Else
                            MakeBindingInvisibleMode = False
                        End If
                    End If
                End If

            End If
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "MakeBindingInvisibleMode for domain=" & strDomainName)
            MakeBindingInvisibleMode = False
        Finally
            If objrootdse IsNot Nothing Then
                objrootdse.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Binds to RootDSE and returns True when the bind yields a Guid. When not local with a DC name
    ''' and both credentials, it binds with those credentials. When not local with a DC name but a
    ''' credential missing, it binds under the process identity. When not local with no DC name, it
    ''' uses serverless RootDSE. When local, it uses the DC's RootDSE with no credentials. Failures
    ''' are logged and return False.
    ''' </summary>
    Public Shared Function MakeForestBindingInvisibleMode(ByVal strDCName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As System.Windows.Forms.IWin32Window = Nothing) As Boolean
        MakeForestBindingInvisibleMode = False
        Dim objrootdse As DirectoryEntry = Nothing
        Try
            If Not IsLocal Then
                If Not String.IsNullOrEmpty(strDCName) Then
                    If Not String.IsNullOrEmpty(Username) AndAlso Not String.IsNullOrEmpty(Password) Then
                        ' Secure asks for negotiated authentication. ServerBind tells ADSI that
                        ' the path names a specific server rather than a domain to be located.
                        objrootdse = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE", Username, Password, AuthenticationTypes.Secure Or AuthenticationTypes.ServerBind)
                    Else
                        objrootdse = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE")
                    End If
                Else
                    ' A serverless path lets ADSI choose a domain controller for the current
                    ' security context's domain.
                    objrootdse = New DirectoryEntry("LDAP://RootDSE")
                End If
            Else
                objrootdse = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE")
            End If
            If objrootdse IsNot Nothing Then
                ' Reading Guid forces the lazy bind. Any failure throws into the Catch rather than
                ' leaving a False check here.
                If objrootdse.Guid.ToString IsNot Nothing Then
                    If Not String.IsNullOrEmpty(objrootdse.Guid.ToString) Then
                        MakeForestBindingInvisibleMode = True
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "MakeForestBindingInvisibleMode for DC=" & strDCName)
            MakeForestBindingInvisibleMode = False
        Finally
            If objrootdse IsNot Nothing Then
                objrootdse.Dispose()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Passes the mode string "IVMODE" to processupdater.StartProcess. Domain enumeration below
    ''' uses "DOMENUM" the same way, and the mode string is the only argument that differs.
    ''' </summary>
    Public Shared Sub ShowStatusForExistingBindings()
        Try
            processupdater.StartProcess(Nothing, "IVMODE", Nothing)
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "ShowStatusForExistingBindings")
        End Try
    End Sub
#End Region

    Public Shared Sub ShowStatusForDomainEnumeration()
        Try
            processupdater.StartProcess(Nothing, "DOMENUM", Nothing)
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "ShowStatusForDomainEnumeration")
        End Try
    End Sub
    ''' <summary>
    ''' Brackets LoadADDomainList with two processupdater status messages, so progress text appears
    ''' before and after the enumeration. Errors are logged and swallowed.
    ''' </summary>
    Public Shared Sub MakeDomainEnumeration()
        Try
            processupdater.OnProcessStatusUpdate("Initializing domain enumeration....")
            ADConnectionManager.LoadADDomainList()
            processupdater.OnProcessStatusUpdate("Finishing domain enumeration....")
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "MakeDomainEnumeration")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row per domain of the current forest to the domain table, skipping names already
    ''' stored, and then calls GetConnectedForestEntries. The file or SQL connection is opened
    ''' first, and the recordset is opened empty so that it serves only for inserts. Each domain's
    ''' name is converted by GetNetBiosDomainName before the duplicate check and the insert.
    ''' </summary>
    Public Shared Sub LoadADDomainListWithUpdater()
        Dim objADInf As New DirectoryEntry
        Dim oConnect As Object = Nothing
        Dim oRec As Object = Nothing
        Dim bln_ConnectionStatus As Boolean = False
        Dim bln_DomainStatus As Boolean = False
        Dim sqlstatement As String = String.Empty
        Try
            'Get Domain within the Forest Using .NET
            If BackEndDatabase = 0 Then
                oConnect = CreateObject("ADODB.Connection")
                oRec = CreateObject("ADODB.Recordset")
                bln_ConnectionStatus = OpenConnection(oConnect, CurrentPath("ARKMain.lst", True))
            ElseIf BackEndDatabase = 1 Then
                bln_ConnectionStatus = OpenDBConnectionEx(oConnect, GetSQLDBName())
            End If
            If bln_ConnectionStatus Then
                If BackEndDatabase = 0 Then
                    ' "where 1=2" returns no rows but still carries the table's columns. That
                    ' gives an empty, updatable recordset used only for AddNew.
                    bln_DomainStatus = OpenRecordSet(oRec, "select * from [tblADDomains] where 1=2", oConnect, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    bln_DomainStatus = OpenRecordsetEx(oConnect, oRec, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If bln_DomainStatus Then
                    ' Forest.GetCurrentForest uses the process's security context, so only domains
                    ' of that forest are enumerated here.
                    Dim CurrentForest As Forest = Forest.GetCurrentForest()
                    Dim DomainCollection As System.DirectoryServices.ActiveDirectory.DomainCollection = CurrentForest.Domains
                    Dim CurrentDomain As Domain
                    For Each CurrentDomain In DomainCollection

                        Dim strDomainName As String = String.Empty
                        strDomainName = GetNetBiosDomainName(CurrentDomain.Name.ToString, String.Empty, String.Empty, String.Empty, Nothing)

                        If BackEndDatabase = 0 Then
                            ' The duplicate check is keyed on the converted name, the same value
                            ' that is written to DomainName below.
                            sqlstatement = "Select * from [tblADDomains] where DomainName=" & Quotes(strDomainName)
                        Else
                            sqlstatement = "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where DomainName=" & Quotes(strDomainName)
                        End If
                        Dim alreadyhasdata As Boolean
                        alreadyhasdata = HasData(sqlstatement, IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName()))
                        ' Stored names and empty conversion results are skipped. For example, a
                        ' second run over an unchanged forest finds every name present and inserts
                        ' nothing.
                        If Not alreadyhasdata Then
                            If Not String.IsNullOrEmpty(strDomainName) Then
                                oRec.Addnew()
                                oRec("DomainName") = strDomainName
                                ' The "Forest Name" column receives CurrentDomain.Name, the
                                ' domain's DNS name as the forest enumeration reports it.
                                oRec("Forest Name") = CurrentDomain.Name.ToString
                                oRec.Update()
                            End If
                        End If
                    Next
                    ' Runs only after the local forest's rows are written and only when the
                    ' recordset opened.
                    Call GetConnectedForestEntries()
                End If
                ' The recordset and connection are closed here or, after an error, in the Catch.
                ' The Finally block below only drops the references.
                If BackEndDatabase = 0 Then
                    CloseRecordset(oRec, True)
                Else
                    CloseRecordsetEx(oRec)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(oConnect)
            Else
                CloseDBConnectionEx(oConnect)
            End If
        Catch oErr As Exception
            ' After an error, both ADODB objects are closed here, because the normal close calls
            ' inside the Try were skipped.
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "LoadADDomainListWithUpdater")
            If BackEndDatabase = 0 Then
                CloseRecordset(oRec, True)
                CloseConnection(oConnect)
            Else
                CloseRecordsetEx(oRec)
                CloseDBConnectionEx(oConnect)
            End If
        Finally
            If oConnect IsNot Nothing Then
                oConnect = Nothing
            End If
            If oRec IsNot Nothing Then
                oRec = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Walks ForestConnectionTable and, for each row whose status is "Connected", fetches the
    ''' stored credentials and calls GetADDomainListForConnectedEntries with them. The user name and
    ''' password travel through the shared ForestEnumUserName and ForestEnumPassword fields, which
    ''' hold the last row's values afterwards. Errors stop the loop and are logged.
    ''' </summary>
    Public Shared Sub GetConnectedForestEntriesWithUpdater()
        Dim strConnStatus As String = String.Empty
        Dim blnIsLocal As Boolean = False
        Dim strDCName As String = String.Empty
        Try
            If ADConnectionManager.ForestConnectionTable.Rows.Count > 0 Then
                For Each row As System.Data.DataRow In ADConnectionManager.ForestConnectionTable.Rows
                    If row IsNot Nothing Then
                        ' Columns are read by position: 0 is the DC name, 2 the logon-context
                        ' flag, 3 the user name and 5 the connection status.
                        ADConnectionManager.ForestEnumUserName = row(3).ToString
                        strConnStatus = row(5).ToString
                        blnIsLocal = CBool(row(2).ToString)
                        strDCName = row(0).ToString
                        ' Clearing the password for each row stops one row's password from
                        ' reaching the next row's credential check.
                        ADConnectionManager.ForestEnumPassword = String.Empty
                        ' String.Equals compares ordinally and with case, so only the exact text
                        ' "Connected" qualifies.
                        If String.Equals(strConnStatus, "Connected") Then
                            FindCredentialsofForestConnectionManager(strDCName, ADConnectionManager.ForestEnumUserName, ADConnectionManager.ForestEnumPassword)
                            ' Rows without both a user name and a password after the lookup are
                            ' skipped rather than enumerated with blank credentials.
                            If Not String.IsNullOrEmpty(ADConnectionManager.ForestEnumUserName) AndAlso Not String.IsNullOrEmpty(ADConnectionManager.ForestEnumPassword) Then
                                GetADDomainListForConnectedEntries(False, blnIsLocal, strDCName, ADConnectionManager.ForestEnumUserName, ADConnectionManager.ForestEnumPassword)
                            End If
                        End If
                    End If
                Next
            End If
        Catch oErr As Exception
            WriteToLog(Err().Number, Err().Description, MODULE_NAME, "GetConnectedForestEntriesWithUpdater")
        End Try
    End Sub
    ''' <summary>
    ''' Fills cboForest with each distinct "Forest Name" in the domain table, skipping items the
    ''' combo already holds. It uses the same forced pass, HasData check, LoadADDomainList call and
    ''' back-end switch as the scan-profile reader. Returns True when the recordset opened, and L0
    ''' closes everything on both the normal and the error path.
    ''' </summary>
    Public Shared Function GetDomainsandForestComboAD(ByRef cboForest As ComboBox, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1
        Dim retval As Boolean
        Dim GetDomainsAD As Boolean = False
        Dim oDomainsAD As Object = Nothing
        Dim rsDomainsAD As Object = Nothing
        GetDomainsandForestComboAD = False
        Dim rtn As Boolean
        Dim alreadyhasdata As Boolean = False
        Dim strdatabase As String = String.Empty
        retval = True
        If ABForced Then
            If BackEndDatabase = 0 Then
                Zap("tblADDomains", CurrentPath("ARKMain.lst", True), "")
                Zap("tblADServers", CurrentPath("ARKMain.lst", True), "")
            ElseIf BackEndDatabase = 1 Then
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "")
            End If
        End If

        ' As above, strdatabase supplies the SQL table prefix and stays empty for the file back
        ' end.
        If BackEndDatabase = 1 Then
            strdatabase = GetSQLTablesName() & "MainDB"
        End If
        alreadyhasdata = HasData("Select * from [" & strdatabase & "tblADDomains]", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName()))

        If (alreadyhasdata = False) Then
            LoadADDomainList()
        End If

        If BackEndDatabase = 0 Then
            oDomainsAD = CreateObject("ADODB.Connection")
            rsDomainsAD = CreateObject("ADODB.Recordset")
            GetDomainsAD = OpenConnection(oDomainsAD, CurrentPath("ARKMain.lst", True))
        ElseIf BackEndDatabase = 1 Then

            GetDomainsAD = OpenDBConnectionEx(oDomainsAD, GetSQLDBName())
        End If
        If GetDomainsAD Then
            If BackEndDatabase = 0 Then
                rtn = OpenRecordSet(rsDomainsAD, "Select distinct * from tblADDomains", oDomainsAD, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = 1 Then
                rtn = OpenRecordsetEx(oDomainsAD, rsDomainsAD, "Select distinct * from [" & strdatabase & "tblADDomains]")
            End If
            If rtn Then
                Do While Not rsDomainsAD.EOF
                    ' Items.Contains keeps a forest listed once even when several domain rows
                    ' share it.
                    If Not cboForest.Items.Contains(rsDomainsAD("Forest Name").Value) Then
                        cboForest.Items.Add(rsDomainsAD("Forest Name").Value)
                    End If
                    rsDomainsAD.MoveNext()
                Loop
                GetDomainsandForestComboAD = True
            End If
        End If
L0:
        If BackEndDatabase = 0 Then
            CloseRecordset(rsDomainsAD, True)
        Else
            CloseRecordsetEx(rsDomainsAD)
        End If
        If BackEndDatabase = 0 Then
            CloseConnection(oDomainsAD)
        Else
            CloseDBConnectionEx(oDomainsAD)
        End If
        Exit Function
L1:
        WriteToLog(Err().Number, Err().Description, "ARKWE-mGlob", "GetDomainsandForestComboAD")
        Resume L0
    End Function
    ''' <summary>
    ''' Fills cbodomain with the DomainName values whose "Forest Name" equals strForestName. A value
    ''' chosen from the forest combo filled above selects its own domains. Cache handling, the
    ''' return value and cleanup match the other readers.
    ''' </summary>
    Public Shared Function GetDomainsForSelectedForestComboAD(ByVal strForestName As String, ByRef cbodomain As ComboBox, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, _
                                                       ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1
        Dim retval As Boolean
        Dim GetDomainsAD As Boolean = False
        Dim oDomainsAD As Object = Nothing
        Dim rsDomainsAD As Object = Nothing
        GetDomainsForSelectedForestComboAD = False
        Dim rtn As Boolean
        Dim alreadyhasdata As Boolean = False
        Dim strdatabase As String = String.Empty
        retval = True
        If ABForced Then
            If BackEndDatabase = 0 Then
                Zap("tblADDomains", CurrentPath("ARKMain.lst", True), "")
                Zap("tblADServers", CurrentPath("ARKMain.lst", True), "")
            ElseIf BackEndDatabase = 1 Then
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "")
            End If
        End If
        If BackEndDatabase = 1 Then
            strdatabase = GetSQLTablesName() & "MainDB"
        End If
        alreadyhasdata = HasData("Select * from [" & strdatabase & "tblADDomains]", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName()))
        If (alreadyhasdata = False) Then
            LoadADDomainList()
        End If

        If BackEndDatabase = 0 Then
            oDomainsAD = CreateObject("ADODB.Connection")
            rsDomainsAD = CreateObject("ADODB.Recordset")
            GetDomainsAD = OpenConnection(oDomainsAD, CurrentPath("ARKMain.lst", True))
        ElseIf BackEndDatabase = 1 Then

            GetDomainsAD = OpenDBConnectionEx(oDomainsAD, GetSQLDBName())
        End If
        If GetDomainsAD Then
            If BackEndDatabase = 0 Then
                ' The forest name is concatenated into the WHERE clause through Quotes, and the
                ' same filter is built for the SQL back end.
                rtn = OpenRecordSet(rsDomainsAD, "Select distinct * from tblADDomains" & " where [Forest Name]=" & Quotes(strForestName), oDomainsAD, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = 1 Then
                rtn = OpenRecordsetEx(oDomainsAD, rsDomainsAD, "Select distinct * from [" & strdatabase & "tblADDomains]" & " where [Forest Name]=" & Quotes(strForestName))
            End If
            If rtn Then
                Do While Not rsDomainsAD.EOF
                    ' Items already in the combo are not added again, so repeated calls with the
                    ' same forest do not grow the list.
                    If Not cbodomain.Items.Contains(rsDomainsAD("DomainName").Value) Then
                        cbodomain.Items.Add(rsDomainsAD("DomainName").Value)
                    End If
                    rsDomainsAD.MoveNext()
                Loop
                GetDomainsForSelectedForestComboAD = True
            End If
        End If
L0:
        If BackEndDatabase = 0 Then
            CloseRecordset(rsDomainsAD, True)
        Else
            CloseRecordsetEx(rsDomainsAD)
        End If
        If BackEndDatabase = 0 Then
            CloseConnection(oDomainsAD)
        Else
            CloseDBConnectionEx(oDomainsAD)
        End If
        Exit Function
L1:
        ' The error is logged under the method's own name, then Resume L0 closes the recordset and
        ' connection.
        WriteToLog(Err().Number, Err().Description, "ARKWE-mGlob", "GetDomainsForSelectedForestComboAD")
        Resume L0
    End Function

End Class
