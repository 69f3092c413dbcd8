' Caches Active Directory computer lists in a back-end table, keeps in-memory connection profiles
' and session passwords per domain, binds to a domain to read its forest name, and works out which
' credentials to use for a domain. The shared BackEndDatabase value selects the storage path: 0
' uses ADODB objects on the ARKMain.lst path, 1 uses the Ex helpers on GetSQLDBName.
' ConnectionTable and TempProfileTable are both keyed by "Domain Name" and are read back by column
' index, so their column order is part of the contract. GetBindingOptions and
' GetCredentailsForADInSchedule read those tables and fill the shared ServerEnumUserName and
' ServerEnumPassword for later enumeration calls.
Imports System.DirectoryServices
Imports System.Data
Imports AccountManagement = System.DirectoryServices.AccountManagement
Imports System.Windows.Forms
Imports ClientCommon
Imports System.DirectoryServices.ActiveDirectory
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.IO
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports System.DirectoryServices.Protocols
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports System.Deployment.Internal.CodeSigning
Imports Pelvera.Windows.Application.UI
Imports Pelvera.Common.Logging

Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Appends one tblADServers row (domain, host, server type) for each dictionary entry. With
    ''' BackEndDatabase 1 the table name gets the GetSQLTablesName prefix plus "MainDB". With any
    ''' other value than 0 or 1 nothing opens, and the Ex close helpers run on Nothing.
    ''' </summary>
    Public Shared Sub SaveADComputerListToDB(ByVal strDomainName As String, ByVal dcComputerItems As Dictionary(Of String, String))
        Dim strServerType As String
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnOpen As Boolean = False, blnOpenRecordset As Boolean = False
        Dim objStatusUpdater As ProcessStatusUpdater = Nothing
        Try
            If (BackEndDatabase = 0) Then
                objConn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                blnOpen = OpenConnection(objConn, CurrentPath("ARKMain.lst", True))
            ElseIf (BackEndDatabase = 1) Then
                blnOpen = OpenDBConnectionEx(objConn, GetSQLDBName)
            End If
            If blnOpen = True Then
                If (BackEndDatabase = 0) Then
                    ' The "where 1=2" filter matches no rows, so the recordset only carries the
                    ' table schema and is used purely as a target for AddNew.
                    blnOpenRecordset = OpenRecordSet(objRs, "Select * from [tblADServers] where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                ElseIf (BackEndDatabase = 1) Then
                    blnOpenRecordset = OpenRecordsetEx(objConn, objRs, "Select * from [" & GetSQLTablesName() & "MainDBtblADServers] where 1=2")
                End If
                If (blnOpenRecordset = True) Then
                    For Each strComputerName As String In dcComputerItems.Keys

                        ' The status text is posted once per computer. When called from a worker
                        ' thread it is marshalled to the UI control with Invoke, and the lambda
                        ' calls through objStatusUpdater, which refers to processupdater.
                        If (processupdater.UpdaterUI.InvokeRequired) Then
                            objStatusUpdater = New ProcessStatusUpdater(False)
                            objStatusUpdater = processupdater
                            processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub()
                                                                                  objStatusUpdater.OnProcessStatusUpdate("Loading computers...")
                                                                              End Sub))
                        Else
                            processupdater.OnProcessStatusUpdate("Loading computers...")
                        End If

                        strServerType = String.Empty
                        dcComputerItems.TryGetValue(strComputerName, strServerType)
                        ' Dictionary keys cannot be Nothing but can be empty strings; such entries
                        ' are skipped and no row is written for them.
                        If Not String.IsNullOrEmpty(strComputerName) Then
                            objRs.Addnew()
                            objRs("DomainName") = strDomainName
                            objRs("Host Name") = strComputerName
                            objRs("Server Type") = strServerType
                            ' Each row is committed by its own Update. A failure partway through
                            ' leaves the earlier rows stored and jumps to the Catch block, which
                            ' closes both objects.
                            objRs.Update()
                        End If

                    Next
                End If
                If (BackEndDatabase = 0) Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If

            End If
            ' The connection is closed even when the recordset failed to open.
            If (BackEndDatabase = 0) Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        Catch ex As Exception
            ' Err.Number and Err.Description are filled from the caught exception by the VB
            ' runtime, so the log shows the ADO or other error that stopped the loop.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveADComputerListToDB")
            If (BackEndDatabase = 0) Then
                CloseRecordset(objRs, True)
                CloseConnection(objConn)
            Else
                CloseRecordsetEx(objRs)
                CloseDBConnectionEx(objConn)
            End If
        Finally
            If Not objConn Is Nothing Then objConn = Nothing
            If Not objRs Is Nothing Then objRs = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills the tblADServers cache for one domain when it has no rows yet. The domain comes from
    ''' the node's text when ABWithRoot is True and a node is given, otherwise from AStr_DomainName.
    ''' The blnServer output is set True when nothing is enumerated but the name answers a ping.
    ''' </summary>
    Public Shared Function GetADComputersInDomainsEx( _
        ByVal UserName As String, _
        ByVal Password As String, _
        ByVal LocalBinding As Boolean, _
        ByRef ATree As TreeView, _
        ByRef ANodeDomain As TreeNode, _
        ByRef ABWithSelectedPicture As Boolean, _
        ByRef AStr_SelPict As String, _
        Optional ByRef AStr_DomainName As String = "", _
        Optional ByRef ABWithRoot As Boolean = True, _
        Optional ByRef blnServer As Boolean = False _
        ) _
    As Boolean

        Try
            Dim strDomainName As String
            If (ABWithRoot = True And Not ANodeDomain Is Nothing) Then
                strDomainName = ANodeDomain.Text
            Else
                strDomainName = AStr_DomainName
            End If
            ' The result is set True here and not changed later, so a failure in enumeration or
            ' saving is only logged and the caller still receives True.
            GetADComputersInDomainsEx = True
            ' Progress text is posted only when an updater control exists, and through Invoke when
            ' the caller is not on that control's thread.
            If processupdater.UpdaterUI IsNot Nothing Then

                If processupdater.UpdaterUI.InvokeRequired Then
                    processupdater.UpdaterUI.Invoke(Sub()
                                                        processupdater.OnProcessStatusUpdate("Enumerating servers....")
                                                        processupdater.OnProcessStatusUpdate(("Enumerating servers in" + Space(1) + strDomainName))
                                                    End Sub)
                Else
                    processupdater.OnProcessStatusUpdate("Enumerating servers....")
                    processupdater.OnProcessStatusUpdate(("Enumerating servers in" + Space(1) + strDomainName))
                End If

            End If
            Dim Backend As String = String.Empty
            ' For back end 1 the query name becomes prefix + "MainDB" + "tblADServers", the same
            ' table that SaveADComputerListToDB writes to. Single quotes are doubled so the name
            ' stays inside the SQL literal, for example O'Hara becomes O''Hara.
            If BackEndDatabase = 1 Then Backend = "MainDB"
            ' IIf evaluates both branches, so CurrentPath and GetSQLDBName are both called
            ' whichever back end is active. Enumeration runs only when the domain has no cached
            ' rows, so a saved list is reused on later calls.
            If Not HasData("Select * from [" & GetSQLTablesName() & Backend & "tblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'", _
            CType(IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst", True), GetSQLDBName), String)) Then

                Dim dcComputerItems As Dictionary(Of String, String) = EnumerateComputersTreeNode(strDomainName, UserName, Password, LocalBinding)
                ' An empty result whose name still answers a ping is treated as a single host:
                ' blnServer is set and the function returns before saving. This path also skips
                ' the closing log call.
                If (dcComputerItems.Count = 0) Then
                    Dim objPC As Object = Nothing
                    Dim lngIPAddress As Long
                    If IsHostPinging(strDomainName, lngIPAddress) = True Then
                        blnServer = True
                        Exit Function
                    End If
                End If
                ' When the shared isCancelled flag is set, nothing is written, so a cancelled run
                ' does not leave a partial list that would block the next enumeration through the
                ' HasData check.
                If (isCancelled = False) Then SaveADComputerListToDB(strDomainName, dcComputerItems)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "mGlob", "GetADComputersInDomainEx")
        End Try
        ' This runs after normal completion and after a caught exception, so a log line is written
        ' even when Err.Number is 0.
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetADComputersInDomainEx")
    End Function

    ''' <summary>
    ''' Keeps at most one TempProfileTable row per domain, holding user name, password and IsLocal.
    ''' Columns 0 to 3 are Domain Name, User Name, Password and IsLocal.
    ''' FindCredentailsOfConnectionManager reads the password by index 2.
    ''' </summary>
    Public Shared Sub SaveInTempTable(ByVal DomainName As String, ByVal Username As String, ByVal strpassword As String, ByVal IsLocal As Boolean)
        Try
            Dim objNewTempRow As DataRow = Nothing
            ' Columns and the primary key are created only once, when the table is still empty and
            ' has no columns.
            If TempProfileTable.Rows.Count <= 0 Then
                If TempProfileTable.Columns.Count <= 0 Then
                    TempProfileTable.Columns.Add("Domain Name", Type.GetType("System.String"))
                    TempProfileTable.PrimaryKey = New DataColumn() {TempProfileTable.Columns("Domain Name")}
                    TempProfileTable.Columns.Add("User Name", Type.GetType("System.String"))
                    TempProfileTable.Columns.Add("Password", Type.GetType("System.String"))
                    TempProfileTable.Columns.Add("IsLocal", Type.GetType("System.String"))
                End If

                objNewTempRow = TempProfileTable.NewRow()
                objNewTempRow("Domain Name") = DomainName
                objNewTempRow("User Name") = Username
                objNewTempRow("Password") = strpassword
                ' IsLocal is stored in a String column, so the Boolean becomes "True" or "False".
                objNewTempRow("IsLocal") = IsLocal
                TempProfileTable.Rows.Add(objNewTempRow)
                objNewTempRow = Nothing
            Else
                Dim blnAdd As Boolean = True
                ' The primary key is reassigned on every call because Rows.Contains and Rows.Find
                ' need one, and the lookups elsewhere depend on it.
                TempProfileTable.PrimaryKey = New DataColumn() {TempProfileTable.Columns("Domain Name")}
                ' An existing row for the same domain is removed before the new one is added.
                ' Otherwise Rows.Add would throw a ConstraintException on the duplicate key.
                If (TempProfileTable.Rows.Contains(DomainName)) Then
                    Dim SelectedRow As DataRow()
                    SelectedRow = Nothing
                    SelectedRow = TempProfileTable.Select("[Domain Name]=" & Quotes(DomainName))
                    Dim Row As DataRow
                    For Each Row In SelectedRow
                        TempProfileTable.Rows.Remove(Row)
                    Next
                End If

                If (blnAdd = True) Then
                    objNewTempRow = TempProfileTable.NewRow
                    objNewTempRow("Domain Name") = DomainName
                    objNewTempRow("User Name") = Username
                    objNewTempRow("Password") = strpassword
                    objNewTempRow("IsLocal") = IsLocal
                    TempProfileTable.Rows.Add(objNewTempRow)
                    objNewTempRow = Nothing
                End If
            End If
            ' Commits the added rows so the table holds them in Unchanged state.
            TempProfileTable.AcceptChanges()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInTempTable")
        End Try
    End Sub

    ''' <summary>
    ''' Adds or replaces the ConnectionTable profile for a domain. It returns False only when the
    ''' user declines to overwrite an existing profile, or when an exception occurs before the
    ''' result is assigned. The password is not stored here; it goes to TempProfileTable only when
    ''' IsSaveAplet is False.
    ''' </summary>
    Public Shared Function SaveInConnectionTable(ByVal parent As IWin32Window, ByVal DomainName As String, ByVal ForestName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean, _
                                                 ByVal Username As String, ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, Optional IsEditMode As Boolean = False) As Boolean
        Dim bln As Boolean = True
        Try
            Dim objNewRowForConnection As DataRow = Nothing
            ' When the table is empty, the row is added without a duplicate check. Column order
            ' fixes the indexes read elsewhere: 2 Is LogonContext, 3 User Name, 5 Connection
            ' Status, 6 Forest Name.
            If ConnectionTable.Rows.Count <= 0 Then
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


                objNewRowForConnection = ConnectionTable.NewRow()
                objNewRowForConnection("Domain Name") = DomainName
                objNewRowForConnection("Option Selected") = OptionSelected
                objNewRowForConnection("Is LogonContext") = IsLogonContext
                objNewRowForConnection("User Name") = Username
                objNewRowForConnection("Is Credential Saved") = IsSaveAplet
                objNewRowForConnection("Connection Status") = Status
                objNewRowForConnection("Forest Name") = ForestName
                ConnectionTable.Rows.Add(objNewRowForConnection)
                objNewRowForConnection = Nothing
                If (IsSaveAplet = False) Then
                    SaveInTempTable(DomainName, Username, password, IsLogonContext)
                End If

            Else


                ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                If (ConnectionTable.Rows.Contains(DomainName)) Then
                    ' In edit mode the old row is replaced silently; otherwise the user is asked
                    ' first. Answering No leaves both tables untouched.
                    If (IsEditMode = True) Then
                        Dim SelectedRow As DataRow()
                        SelectedRow = Nothing
                        SelectedRow = ConnectionTable.Select("[Domain Name]=" & Quotes(DomainName))
                        Dim Row As DataRow
                        For Each Row In SelectedRow
                            ConnectionTable.Rows.Remove(Row)
                        Next
                    Else
                        Dim intmsg As Integer = MessageBox.Show(parent, "The profile already exist. Do you want to update it?", "ARKWE", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                        If (intmsg = DialogResult.No) Then
                            bln = False
                        Else
                            Dim SelectedRow As DataRow()
                            SelectedRow = Nothing
                            SelectedRow = ConnectionTable.Select("[Domain Name]=" & Quotes(DomainName))
                            Dim Row As DataRow
                            For Each Row In SelectedRow
                                ConnectionTable.Rows.Remove(Row)
                            Next
                        End If
                    End If
                End If

                If (bln = True) Then
                    objNewRowForConnection = ConnectionTable.NewRow()
                    objNewRowForConnection("Domain Name") = DomainName
                    objNewRowForConnection("Option Selected") = OptionSelected
                    objNewRowForConnection("Is LogonContext") = IsLogonContext
                    objNewRowForConnection("User Name") = Username
                    objNewRowForConnection("Is Credential Saved") = IsSaveAplet
                    objNewRowForConnection("Connection Status") = Status
                    objNewRowForConnection("Forest Name") = ForestName
                    ConnectionTable.Rows.Add(objNewRowForConnection)
                    objNewRowForConnection = Nothing
                    If (IsSaveAplet = False) Then
                        SaveInTempTable(DomainName, Username, password, IsLogonContext)
                    End If
                End If
            End If
            ' Commits the table edits and returns bln, which is False only after a No answer.
            ConnectionTable.AcceptChanges()
            SaveInConnectionTable = bln
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInConnectionTable")
        End Try
    End Function

    ''' <summary>
    ''' Binds to a domain through its PDC and returns the forest name through strCuurentForestName.
    ''' It returns True only after the forest lookup succeeds, or when the name is detected as a
    ''' workgroup. Every failure is reported to the user in a message box.
    ''' </summary>
    Public Shared Function MakeBinding(ByRef strDomainName As String, _
        ByVal Username As String, _
        ByVal Password As String, _
        Optional ByVal IsLocal As Boolean = False, _
        Optional ByVal ParentWindow As IWin32Window = Nothing, _
        Optional ByRef strCuurentForestName As String = Nothing, _
        Optional ByRef IsWorkGroup As Boolean = False _
        ) _
    As Boolean
        Dim directoryConnection As DirectoryEntry
        Dim strPDC As String = String.Empty
        Dim blnIsConnected As Boolean
        directoryConnection = New DirectoryEntry()
        strPDC = String.Empty
        blnIsConnected = False
        Dim objPC As Object = Nothing
        Dim lngIPAddress As Long
        'Get PDC Name
        Try
            If String.IsNullOrEmpty(strPDC) Then
                strPDC = GetPDCName(strDomainName, Username, Password, Nothing)
                ' Strips the backslashes from the returned name, for example "\\DC01" becomes
                ' "DC01". Replace removes every "\\" pair, not only the leading one.
                If Not String.IsNullOrEmpty(strPDC) Then strPDC = strPDC.Replace("\\", "").Trim
            End If
            ' The workgroup check runs only when GetPDCName returned Nothing, not an empty string.
            ' AndAlso stops at the first False, so GetWorkGroupInfo, which also fills the forest
            ' name, is called only for a host that answers a ping.
            If IsNothing(strPDC) AndAlso IsHostPinging(strDomainName, lngIPAddress) AndAlso Utilities.GetWorkGroupInfo(strDomainName, Username, Password, strCuurentForestName) Then
                IsWorkGroup = True
                Return True
            End If

            ' Exit Function here returns the default False, and the Finally block still disposes
            ' directoryConnection.
            If String.IsNullOrEmpty(strPDC) Then
                If (ParentWindow IsNot Nothing) Then
                    MessageBox.Show(ParentWindow, _
                    "The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Function
                Else
                    MessageBox.Show( _
                    "The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Function
                End If
            End If

            If IsLocal = False Then
                If Not String.IsNullOrEmpty(strPDC) Then
                    ' With IsLocal True, the entry is created without credentials, so the bind
                    ' uses the current process's security context.
                    directoryConnection = New DirectoryEntry("LDAP://" + strPDC, Username, Password)
                End If
            Else
                If Not String.IsNullOrEmpty(strPDC) Then
                    directoryConnection = New DirectoryEntry("LDAP://" + strPDC)
                End If
            End If


            If Not directoryConnection Is Nothing Then
                ' DirectoryEntry binds lazily; reading Guid forces the bind, so bad credentials or
                ' an unreachable server raise here and reach the Catch block.
                If Not directoryConnection.Guid.ToString Is Nothing Then
                    If Not String.IsNullOrEmpty(directoryConnection.Guid.ToString) Then
                        Dim context As DirectoryContext
                        If IsLocal = False Then
                            context = New DirectoryContext(DirectoryContextType.DirectoryServer, strPDC, Username, Password)
                        Else
                            context = New DirectoryContext(DirectoryContextType.DirectoryServer, strPDC)
                        End If
                        ' The DirectoryServer context points at the PDC itself, and GetForest
                        ' resolves the forest that server belongs to. The Forest object is
                        ' disposed right after its name is read.
                        Dim currentForest As Forest = Forest.GetForest(context)

                        Dim strTempDomainName As String = String.Empty
                        strCuurentForestName = currentForest.Name()
                        currentForest.Dispose()
                        MakeBinding = True
                    End If
                End If
            End If

        Catch COMExp As Exception
            ' The error number picks the message: this one gives the domain-not-found text, the
            ' next gives the logon-failure text, and any other shows the exception's own message.
            If Err.Number = -2147467259 Then
                If (ParentWindow IsNot Nothing) Then
                    MessageBox.Show(ParentWindow, _
                    "The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show( _
               "The specified domain does not exist. Specify a valid domain name.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            ElseIf Err.Number = -2147023677 Then
                If (ParentWindow IsNot Nothing) Then
                    MessageBox.Show(ParentWindow, _
                    "Logon failure : unknown username or bad password", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show( _
               "Logon failure : unknown username or bad password", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If (String.IsNullOrEmpty(strPDC)) Then
                    Dim strDomain As String = String.Empty
                    strDomain = strPDC
                    If (Not String.IsNullOrEmpty(strDomain)) Then
                        Dim strpath As String = "\\" + strDomain
                        MakeBinding = (WNetCancelConnection2(strpath, 0, True) <> 0)
                    End If
                End If
            Else
                If (ParentWindow IsNot Nothing) Then
                    MessageBox.Show(ParentWindow, _
               COMExp.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show( _
              COMExp.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeBinding for domain=" & strDomainName)
            ' The result is forced to False after any caught exception, which overrides the value
            ' assigned in the logon-failure branch.
            MakeBinding = False
        Finally
            ' Runs on every exit, including the early Exit Function calls, so the entry created at
            ' the top is always disposed.
            If directoryConnection IsNot Nothing Then directoryConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Gets the domain's root DirectoryEntry through Domain.GetDomain. The shared IsLocalBinding
    ''' flag, not a parameter, decides whether the credentials are used. objEntry is set only on
    ''' success and is not disposed here, so ownership passes to the caller; on failure it keeps its
    ''' prior value.
    ''' </summary>
    Public Shared Function OpenLDAPBinding(ByVal DomainName As String, _
        ByVal UserName As String, _
        ByVal Password As String, _
        ByRef objEntry As DirectoryEntry _
    ) _
        As Boolean
        Dim objDmnContext As DirectoryContext
        Dim objDmn As Domain
        Dim objDomainEntry As DirectoryEntry

        OpenLDAPBinding = False

        Try
            If Not IsLocalBinding Then
                objDmnContext = New DirectoryContext(DirectoryContextType.Domain, _
                        DomainName, UserName, Password)
            Else
                objDmnContext = New DirectoryContext(DirectoryContextType.Domain, DomainName)
            End If

            objDmn = Domain.GetDomain(objDmnContext)
            objDomainEntry = objDmn.GetDirectoryEntry()

            If Not objDomainEntry Is Nothing Then
                If Not String.IsNullOrEmpty(objDomainEntry.Path) Then
                    OpenLDAPBinding = True
                    objEntry = objDomainEntry
                End If
            End If

        Catch Ex As Exception
            OpenLDAPBinding = False
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenLDAPBinding")
        Finally
            objDmnContext = Nothing
            objDmn = Nothing
            objDomainEntry = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves credentials for a domain into ServerEnumUserName and ServerEnumPassword, with three
    ''' stages. First, a "Connected" ConnectionTable row found by domain key or by Forest Name. Then
    ''' a silent bind with the logon context or a stored profile password. Finally the
    ''' frmConnectionManager dialog. blnIsLocal returns the logon-context flag, and the result
    ''' follows the shared blnDomainAddedInCmgr.
    ''' </summary>
    Public Shared Function GetBindingOptions(ByVal strDomainName As String, Optional ByRef blnIsLocal As Boolean = False, Optional parent As IWin32Window = Nothing) As Boolean
        Dim blnFlagOnPassword As Boolean = True
        Dim blnAddCurrentDomain As Boolean = False

        Dim strStatusForDomains As String = String.Empty
        Dim sampRow As DataRow
        Dim blnLogonContext As Boolean = False
        Dim objForm As New frmConnectionManager
        Try

            ServerEnumUserName = String.Empty
            If ConnectionTable.Rows.Count > 0 Then
                If (ConnectionTable.Rows.Contains(strDomainName)) Then
                    sampRow = ConnectionTable.Rows.Find(strDomainName)
                    If (Not sampRow Is Nothing) Then
                        ' The index reads rely on the column order set in SaveInConnectionTable: 3
                        ' is User Name, 5 is Connection Status, 2 is Is LogonContext. The stored
                        ' "True" or "False" text converts back to Boolean.
                        ServerEnumUserName = sampRow(3).ToString
                        strStatusForDomains = sampRow(5).ToString
                        blnLogonContext = CType(sampRow(2).ToString, Boolean)
                        ServerEnumPassword = String.Empty
                        If (String.Equals(strStatusForDomains, "Connected") = True) Then
                            If (blnLogonContext = False) Then
                                ' The user name is passed ByVal, so only ServerEnumPassword can
                                ' change. A prompt is skipped only when both values end up
                                ' non-empty.
                                FindCredentailsOfConnectionManager(strDomainName, ServerEnumUserName, ServerEnumPassword)
                                If (Not String.IsNullOrEmpty(ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ServerEnumPassword)) Then

                                    blnFlagOnPassword = False
                                End If
                            Else
                                blnFlagOnPassword = False
                            End If
                        Else
                            blnFlagOnPassword = True
                        End If
                    End If
                Else
                    ' Fallback when the name is not a domain key: the first row whose Forest Name
                    ' equals the name is used, and Exit For stops the scan. The name is then
                    ' passed to the password lookup as a domain, which typically falls through to
                    ' its user-name scan.
                    If ConnectionTable.Rows.Count > 0 Then
                        For Each sampRow In ConnectionTable.Rows
                            If sampRow("Forest Name").ToString = strDomainName Then
                                Dim i As Integer = ConnectionTable.Rows.IndexOf(sampRow)
                                ServerEnumPassword = String.Empty
                                ServerEnumUserName = sampRow(3).ToString
                                strStatusForDomains = sampRow(5).ToString
                                blnLogonContext = CType(sampRow(2).ToString, Boolean)
                                If (String.Equals(strStatusForDomains, "Connected") = True) Then
                                    blnAddCurrentDomain = True
                                    If (blnLogonContext = False) Then
                                        FindCredentailsOfConnectionManager(strDomainName, ServerEnumUserName, ServerEnumPassword)

                                        If (String.IsNullOrEmpty(ServerEnumUserName) OrElse String.IsNullOrEmpty(ServerEnumPassword)) Then
                                        Else
                                            blnFlagOnPassword = False
                                        End If
                                    Else
                                        blnFlagOnPassword = False
                                    End If
                                Else

                                    blnFlagOnPassword = True
                                End If
                                Exit For
                            End If
                        Next
                    Else
                        blnFlagOnPassword = True
                    End If
                End If
            Else
                blnFlagOnPassword = True
            End If
            If blnFlagOnPassword = True Then
                ' Only when no usable connected row was found does it try a silent bind, so an
                ' already connected profile never triggers a new network bind here.
                FindLogonContextFromConnectionTable(strDomainName, blnLogonContext)

                If (blnLogonContext = True) Then ' pass ::Currently using context
                    ' The logon-context attempt passes IsLocal True, so the stored user name and
                    ' password are not used for the bind.
                    If (MakeBindingInvisibleMode(strDomainName, ServerEnumUserName, ServerEnumPassword, True, processupdater.UpdaterUI)) Then
                        blnFlagOnPassword = False
                    End If
                    ' 1st try with last got user credential ( only for profile )
                Else
                    Dim strProfilePassword As String = String.Empty
                    ' A saved profile for the last user name supplies the password. A successful
                    ' silent bind marks the domain "Connected", so later calls take the fast path
                    ' above.
                    If (ProfileManagment.IsProfileExists(ServerEnumUserName)) Then
                        ServerEnumPassword = ProfileManagment.GetPasswordForProfile(ServerEnumUserName)
                        If (MakeBindingInvisibleMode(strDomainName, ServerEnumUserName, ServerEnumPassword, False, processupdater.UpdaterUI)) Then 'pass
                            UpdateConnectionTable(strDomainName, "Connected")
                            blnFlagOnPassword = False
                        End If
                    End If
                End If
            End If

            ' The cursor is reset so a wait cursor does not stay over the modal dialog. If the
            ' dialog sets blnEmptyClose, the method returns False at once.
            If (blnFlagOnPassword = True) Then
                objForm.DomainToProcess = strDomainName
                If (parent IsNot Nothing) Then
                    Cursor.Current = System.Windows.Forms.Cursors.Default
                    Dim dlgResult As DialogResult = objForm.ShowDialog(parent)
                    If (blnEmptyClose = True) Then
                        GetBindingOptions = False
                        Exit Function
                    End If
                Else
                    Cursor.Current = System.Windows.Forms.Cursors.Default
                    Dim dlgResult As DialogResult = objForm.ShowDialog(parent)
                    If (blnEmptyClose = True) Then
                        GetBindingOptions = False
                        Exit Function
                    End If
                End If
                FindLogonContextFromConnectionTable(strDomainName, blnLogonContext)
            Else
                ' On the no-prompt path the shared flag is set True, so the check below always
                ' returns True here.
                blnDomainAddedInCmgr = True
                If (blnLogonContext = False) Then
                    If (Not String.IsNullOrEmpty(ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ServerEnumPassword)) Then

                        GetBindingOptions = True
                    End If
                Else
                    GetBindingOptions = True
                End If

            End If
            blnIsLocal = blnLogonContext
            ' After the dialog, the result is whatever blnDomainAddedInCmgr then holds. A False
            ' result is logged with the domain name.
            If (blnDomainAddedInCmgr = True) Then

                GetBindingOptions = True
            Else
                GetBindingOptions = False
                WriteToLog(Err.Number, "Selected domain '" & strDomainName & "' not in Connection table", MODULE_NAME, "GetBindingOptions")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, "Domain=" & strDomainName & Space(1) & Err.Description, MODULE_NAME, "GetBindingOptions")
        Finally
            ' The form is created on entry and disposed on every exit, including the Exit Function
            ' after an empty close.
            objForm.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Non-interactive lookup: it uses only the exact domain key in ConnectionTable, with no Forest
    ''' Name fallback, no silent bind and no dialog. It returns True for a logon-context row, or
    ''' when both user name and password are found. It returns False when the table is empty, the
    ''' domain is missing, or an exception occurs, and exceptions are not logged.
    ''' </summary>
    Public Shared Function GetCredentailsForADInSchedule(ByVal strDomainName As String, Optional ByRef blnIsLocal As Boolean = False, Optional parent As IWin32Window = Nothing) As Boolean
        Dim blnFlagOnPassword As Boolean = True
        Dim blnAddCurrentDomain As Boolean = False
        Dim strStatusForDomains As String = String.Empty
        Dim sampRow As DataRow
        Dim blnLogonContext As Boolean = False
        Try
            ServerEnumUserName = String.Empty
            If ConnectionTable.Rows.Count > 0 Then
                If (ConnectionTable.Rows.Contains(strDomainName)) Then
                    sampRow = ConnectionTable.Rows.Find(strDomainName)
                    If (Not sampRow Is Nothing) Then

                        ServerEnumUserName = sampRow(3).ToString
                        blnLogonContext = CType(sampRow(2).ToString, Boolean)
                        ServerEnumPassword = String.Empty
                        If (blnLogonContext = False) Then
                            FindCredentailsOfConnectionManager(strDomainName, ServerEnumUserName, ServerEnumPassword)
                        End If
                        ' blnIsLocal is written only when a row is found; otherwise the caller's
                        ' value stays as it was.
                        blnIsLocal = blnLogonContext
                        GetCredentailsForADInSchedule = blnLogonContext OrElse (Not String.IsNullOrEmpty(ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ServerEnumPassword))
                    End If
                End If
            End If

        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Looks up a password in order: a saved profile for the user name, then the TempProfileTable
    ''' row keyed by domain, then any TempProfileTable row with the same user name. strPassword is
    ''' left unchanged when nothing matches, so callers clear it first.
    ''' </summary>
    Public Shared Sub FindCredentailsOfConnectionManager(ByVal strDomainName As String, ByVal strUserName As String, ByRef strPassword As String)
        Try
            If (ProfileManagment.IsProfileExists(strUserName)) Then
                strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
                Exit Sub
            End If
            If (TempProfileTable.Rows.Count > 0) Then
                ' Rows.Contains needs the primary key that SaveInTempTable assigns. Without it the
                ' call throws, and the error is only logged.
                If (TempProfileTable.Rows.Contains(strDomainName)) Then
                    Dim sampRow As DataRow = TempProfileTable.Rows.Find(strDomainName)
                    If (Not sampRow Is Nothing) Then
                        strPassword = sampRow(2).ToString
                    End If
                Else
                    ' The loop does not exit on a match, so when several domains share the user
                    ' name, the password of the last matching row wins.
                    For Each sampRow As DataRow In TempProfileTable.Rows
                        If (sampRow("User Name").ToString = strUserName) Then
                            strPassword = sampRow(2).ToString
                        End If
                    Next
                End If
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindCredentailsOfConnectionManager")
        End Try
    End Sub
End Class
