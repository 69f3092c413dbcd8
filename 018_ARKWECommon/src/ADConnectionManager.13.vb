' Shared helpers of ADConnectionManager that fill a WinForms tree with cached Active Directory
' domains, choose SQL database and table names, ping hosts through WMI, and search a directory
' over LDAP. The tree builder reads tblADDomains either from ARKMain.lst through ADODB or from SQL
' Server, depending on the shared BackEndDatabase flag. For SQL Server it builds names with
' GetSQLDBName and GetSQLTablesName. Host checks run from IsComputerAvailable to IsHostAvailable
' to WMIOpenObjectEx. Directory searches run from FindObjectsFromAD through
' GetDefaultNamingContext, GetNamingContextDistinguishedName and ADsOpenObjectEx to find the
' search root, then use OpenDirectoryEntryObject and OpenDirectorySearcher to run the query; most
' methods log failures and report them by return value instead of throwing.
Option Strict Off
Option Explicit On

Imports System.DirectoryServices
Imports ARKWECommon.mGlob

Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Adds one node per row of tblADDomains under a bold "Slash" group node labelled "Domains".
    ''' The group sits under the first root node when ABWithRoot is set, or at the top level
    ''' otherwise. When ABOnlyDomains is False, each domain also gets a "Searching computers..."
    ''' placeholder child. The result is always True, because it is set once and never changed, even
    ''' when the error handler runs.
    ''' </summary>
    Public Shared Function GetADDomainsEXWithSeperator(ByRef ATree As TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1
        Dim IsConnectionOpen As Boolean
        Dim objConnection As Object, objRecordset As Object
        Dim DomainNode As New TreeNode
        Dim DomainsGroupNode As New TreeNode
        Dim FilePath As String
        IsConnectionOpen = False
        Dim LoadInfo As Boolean = False
        GetADDomainsEXWithSeperator = True
        ' A forced refresh empties both cached tables before LoadADDomainList runs and the domain
        ' table is read back.
        If (ABForced) Then
            If (BackEndDatabase = 0) Then
                FilePath = "ARKMain.lst"
                Zap("tblADDomains", CurrentPath(FilePath, True), "")
                FilePath = "ARKMain.lst"
                Zap("tblADServers", CurrentPath(FilePath, True), "")
            ElseIf (BackEndDatabase = 1) Then
                ZapSQLTable("[" + GetSQLTablesName + "MainDBtblADDomains]", GetSQLDBName, "")
                ZapSQLTable("[" + GetSQLTablesName + "MainDBtblADServers]", GetSQLDBName, "")
            End If
        End If
        Dim tableName As String = String.Empty
        ' Holds the table prefix plus "MainDB". For example, on a single-database install on
        ' computer PC1 the query targets [PC1MainDBtblADDomains].
        If (BackEndDatabase = 1) Then
            tableName = GetSQLTablesName() + "MainDB"
        End If
        LoadADDomainList()
        If (BackEndDatabase = 0) Then
            objConnection = CreateObject("ADODB.Connection")
            objRecordset = CreateObject("ADODB.Recordset")
            FilePath = "ARKMain.lst"
            IsConnectionOpen = OpenConnection(objConnection, CurrentPath(FilePath, True))
        ElseIf (BackEndDatabase = 1) Then
            IsConnectionOpen = OpenDBConnectionEx(objConnection, GetSQLDBName)
        End If
        If (IsConnectionOpen) Then
            If (BackEndDatabase = 0) Then
                LoadInfo = OpenRecordSet(objRecordset, "Select distinct * from tblADDomains", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf (BackEndDatabase = 1) Then
                LoadInfo = OpenRecordsetEx(objConnection, objRecordset, "Select distinct * from [" + tableName + "tblADDomains]")
            End If
            If (LoadInfo) Then
                ' Each row's node is looked up by key before it is added, so calling this again on
                ' a tree that already holds the nodes reuses them instead of duplicating them.
                Do While Not objRecordset.EOF
                    Dim strKey As String = CStr(objRecordset("DomainName").Value)
                    ' On frmChooseComputers, domain nodes that can hold computers are keyed with a
                    ' "D" prefix, so lookups must use the prefixed key.
                    If (Not ABOnlyDomains) AndAlso (ATree.FindForm.Name = "frmChooseComputers") Then strKey = "D" & strKey
                    If (ABWithRoot) Then
                        ' This branch needs ATree.Nodes(0) to exist. The group node is created
                        ' once, on the first row, and reused for every later row.
                        If (Not ATree.Nodes(0).Nodes.ContainsKey("Slash")) Then
                            DomainsGroupNode = ATree.Nodes(0).Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                            DomainsGroupNode.ImageKey = "dots"
                            DomainsGroupNode.SelectedImageKey = "dots"
                            DomainsGroupNode.NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                            With DomainsGroupNode: .Text = .Text + "": End With
                        End If
                        ' Domain names are node keys (with the "D" prefix on the chooser form), so a
                        ' repeated name adds no second node and its node is reused.
                        If (Not ATree.Nodes(0).Nodes("Slash").Nodes.ContainsKey(strKey)) Then
                            DomainNode = ATree.Nodes(0).Nodes("Slash").Nodes.Add(objRecordset("DomainName").Value, objRecordset("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            DomainNode = ATree.Nodes(0).Nodes("Slash").Nodes(strKey)
                        End If
                    Else
                        If (Not ATree.Nodes.ContainsKey("Slash")) Then
                            DomainsGroupNode = ATree.Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                            DomainsGroupNode.ImageKey = "dots"
                            DomainsGroupNode.SelectedImageKey = "dots"
                            DomainsGroupNode.NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                            With DomainsGroupNode: .Text = .Text + "": End With
                        End If
                        If (Not ATree.Nodes("Slash").Nodes.ContainsKey(strKey)) Then
                            DomainNode = ATree.Nodes("Slash").Nodes.Add(objRecordset("DomainName").Value, objRecordset("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            DomainNode = ATree.Nodes("Slash").Nodes(strKey)
                        End If
                    End If
                    ' The placeholder is added only once per domain, so a repeated domain row
                    ' keeps a single child.
                    If (Not ABOnlyDomains) Then
                        If (Not DomainNode.Nodes.ContainsKey("Searching computers...")) Then
                            DomainNode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If
                        ' The node is added under the bare domain name and renamed here. For
                        ' example, for domain CORP on the chooser form the node is added as "CORP"
                        ' and renamed to "DCORP", so a later CORP row finds it through the
                        ' prefixed strKey.
                        If (ATree.FindForm.Name = "frmChooseComputers") Then
                            DomainNode.Name = "D" & DomainNode.Text
                        End If
                    Else
                        DomainNode.Name = DomainNode.Text
                    End If
                    objRecordset.MoveNext()
                Loop
            End If
        End If


' Both the normal path and the error handler pass through here, so the recordset and connection
' are closed whether or not the loop finished.
L0:

        If (BackEndDatabase = 0) Then
            CloseRecordset(objRecordset, True)
        Else
            CloseRecordsetEx(objRecordset)
        End If

        If (BackEndDatabase = 0) Then
            CloseConnection(objConnection)
        Else
            CloseDBConnectionEx(objConnection)
        End If

        Exit Function

L1:
        ' Logs the failure and then resumes at L0 so cleanup still runs; nodes added before the
        ' error stay in the tree.
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainex")
        Resume L0

    End Function

    ''' <summary>
    ''' Returns the computer name as a table prefix only for SQL Server in single-database mode, and
    ''' an empty string otherwise. This lets several computers share one database without table name
    ''' collisions.
    ''' </summary>
    Public Shared Function GetSQLTablesName() As String

        Dim result As String = String.Empty

        Try
            If (BackEndDatabase = 1) Then
                If (SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB) Then
                    result = My.Computer.Name
                End If
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSQLTablesName")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Pairs with GetSQLTablesName. For example, on computer PC1 single-database mode gives "ARKWE"
    ''' with "PC1" table prefixes, while per-computer mode gives "ARKWE-PC1" with no prefix. When
    ''' the backend is not SQL Server, the result is empty.
    ''' </summary>
    Public Shared Function GetSQLDBName() As String
        Dim result As String = String.Empty
        Try
            If (BackEndDatabase = 1) Then
                If (SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB) Then
                    result = "ARKWE"
                Else
                    result = "ARKWE-" + My.Computer.Name
                End If
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSQLDBName")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Pings the host through the local Win32_PingStatus WMI class. It returns True once a ping
    ''' result was read, whatever its status, and leaves the raw status in lngStatusCode. When WMI
    ''' cannot be opened or no result row comes back, the status stays -1 and the result is False.
    ''' On an error, varErrorInfo receives a two-element array of number and description.
    ''' </summary>
    Public Shared Function IsHostAvailable(ByVal strTargetHostName As String, ByRef lngStatusCode As Integer, ByRef varErrorInfo As Object) As Boolean
        On Error GoTo L1
        Dim objWMIService As Object
        Dim colItems As Object
        Dim objItem As Object
        Dim blnRetVar As Boolean
        objWMIService = Nothing
        colItems = Nothing
        objItem = Nothing
        lngStatusCode = -1
        If (WMIOpenObjectEx(Nothing, "root\cimv2", Nothing, Nothing, objWMIService, varErrorInfo) = True) Then
            colItems = objWMIService.ExecQuery("SELECT * FROM Win32_PingStatus WHERE Address = " & Quotes(strTargetHostName))
            For Each objItem In colItems
                ' A null StatusCode is mapped to 11003, so it counts as a positive, nonzero status
                ' for callers.
                If (Not IsDBNull(objItem.StatusCode)) Then
                    lngStatusCode = objItem.StatusCode
                Else
                    lngStatusCode = 11003
                End If
            Next
            If (lngStatusCode >= 0) Then
                blnRetVar = True
            End If
        End If
L0:
        IsHostAvailable = blnRetVar
        objWMIService = Nothing
        colItems = Nothing
        Exit Function
L1:
        Dim theErrNumber As Integer
        Dim theErrDescription As String
        theErrNumber = Err.Number
        theErrDescription = Err.Description
        WriteToLog(theErrNumber, theErrDescription, MODULE_NAME, "IsHostAvailable")
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = theErrNumber
        varErrorInfo(1) = theErrDescription

        blnRetVar = False
        Resume L0
    End Function

    ''' <summary>
    ''' Binds a WMI namespace on a host, where Nothing means the local machine, and hands the
    ''' service object back through objBindedObjectReference. The result starts as True and turns
    ''' False only when connecting raises an error. In that case varErrorInfo gets the error number
    ''' and description.
    ''' </summary>
    Public Shared Function WMIOpenObjectEx(ByVal strHostName As String, ByVal strWMINameSpace As String, ByVal strUserName As String,
                                           ByVal strPassword As String, ByRef objBindedObjectReference As Object, ByRef varErrorInfo As Object) As Boolean
        ' Resume Next lets each COM call fail silently so Err.Number can be checked right after
        ' ConnectServer.
        On Error Resume Next
        Dim theErrNumber As Integer
        Dim theErrDescription As String
        Dim blnRetVar As Boolean = False
        WMIOpenObjectEx = True
        Dim objWMILocator As Object

        blnRetVar = True 'to avoid to return empty means fault to the client

        objWMILocator = CreateObject("WbemScripting.SWbemLocator")

        If Not (objWMILocator Is Nothing) Then

            ' Clearing Err here makes sure the check below sees only errors raised by
            ' ConnectServer.
            Err.Clear()
            objBindedObjectReference = objWMILocator.ConnectServer(strHostName, strWMINameSpace, strUserName, strPassword)
            If (Err.Number = -2147217308) Then 'ex "Generic Failure" - disconnect from machines that currently are connected in explorer (tested with win2000 and win2003)
                Err.Clear()
                objBindedObjectReference = objWMILocator.ConnectServer(, strWMINameSpace, Nothing, Nothing)
            End If
            If (Err.Number) Then
                theErrNumber = Err.Number
                theErrDescription = Err.Description

                varErrorInfo = New Object(1) {}
                varErrorInfo(0) = theErrNumber
                varErrorInfo(1) = theErrDescription

                blnRetVar = False
            End If

            ' The impersonation level is set only on a bound object, even when an error was
            ' recorded above.
            If (Not objBindedObjectReference Is Nothing) Then
                objBindedObjectReference.Security_.ImpersonationLevel = 3
            End If

        End If

        WMIOpenObjectEx = blnRetVar
    End Function

    ''' <summary>
    ''' Returns False only when the ping query succeeded and reported a positive status code. A
    ''' status of 0, a failed WMI query or an exception all give True. For example, status 0 gives
    ''' True, while any status above 0 from a completed query gives False.
    ''' </summary>
    Public Shared Function IsComputerAvailable(ByVal strHostName As String) As Boolean
        Dim lngStatusCode As Integer
        Dim blnSuccess As Boolean
        Dim varErrorInfo As Object = Nothing
        Try
            blnSuccess = IsHostAvailable(strHostName, lngStatusCode, varErrorInfo)

            If (blnSuccess = True And lngStatusCode > 0) Then
                IsComputerAvailable = False
            Else
                IsComputerAvailable = True
            End If
        Catch ex As Exception
        Finally
            lngStatusCode = 0
            varErrorInfo = Nothing
            blnSuccess = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the domain's default naming context through strHostName, searches the whole subtree
    ''' with strLDAPFilter, and returns each match's name, falling back to cn. If no naming context
    ''' is found, it returns an empty array. On an exception, it returns Nothing.
    ''' </summary>
    Public Shared Function FindObjectsFromAD(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassowrd As String, ByVal strLDAPFilter As String) As String()

        Dim objNamingContextDE As DirectoryEntry = Nothing
        Dim objSearcher As DirectorySearcher = Nothing
        Dim objSearchResultCollection As SearchResultCollection = Nothing
        Try


            Dim arrADsPath As String
            Dim arrDomainControllers(-1) As String
            Dim objSearchResult As SearchResult
            Dim lngCount As Integer

            arrADsPath = ""
            GetDefaultNamingContext(strHostName, strUserName, strPassowrd, arrADsPath)

            If (Not String.IsNullOrEmpty(arrADsPath)) Then

                If (OpenDirectoryEntryObject(arrADsPath, strUserName, strPassowrd, AuthenticationTypes.Secure, objNamingContextDE) = True) Then

                    If (OpenDirectorySearcher(objNamingContextDE, System.DirectoryServices.SearchScope.Subtree, New String() {"name", "cn"}, strLDAPFilter, objSearcher)) Then

                        objSearchResultCollection = objSearcher.FindAll()

                        If (Not objSearchResultCollection Is Nothing) Then
                            ' The array is sized to the result count, so each slot is filled in
                            ' order by lngCount. Reading Count enumerates the full result set once
                            ' before the loop.
                            Array.Resize(arrDomainControllers, objSearchResultCollection.Count)
                            lngCount = 0

                            For Each objSearchResult In objSearchResultCollection
                                arrDomainControllers(lngCount) = objSearchResult.Properties("name")(0)
                                ' Objects with an empty "name" take their "cn" value instead. If
                                ' both are empty, the slot stays empty.
                                If (String.IsNullOrEmpty(arrDomainControllers(lngCount))) Then
                                    arrDomainControllers(lngCount) = objSearchResult.Properties("cn")(0)
                                End If
                                lngCount += 1
                            Next

                            objSearchResultCollection.Dispose()
                        End If
                    End If

                    objNamingContextDE.Close()
                    objNamingContextDE.Dispose()
                End If
            End If

            Return arrDomainControllers

        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindAllDomainControllers")
            Return Nothing
        Finally
            ' Disposing again in Finally releases the searcher, the results and the entry on the
            ' exception path as well.
            If (Not objSearchResultCollection Is Nothing) Then objSearchResultCollection.Dispose()
            If (Not objSearcher Is Nothing) Then objSearcher.Dispose()
            If (Not objNamingContextDE Is Nothing) Then objNamingContextDE.Dispose()
        End Try
    End Function


    Public Shared Function GetDefaultNamingContext(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strDefaultNamingContext As String) As Boolean
        Try
            Dim strNamingContextDN As String

            strNamingContextDN = ""
            strDefaultNamingContext = System.String.Empty

            If (GetNamingContextDistinguishedName(strServerName, strUserName, strPassword, "defaultNamingContext", strNamingContextDN) = True) Then
                strDefaultNamingContext = "LDAP://" + strServerName + "/" + strNamingContextDN
                GetDefaultNamingContext = True
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDefaultNamingContext")
            GetDefaultNamingContext = False
            strDefaultNamingContext = System.String.Empty
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Binds the server's RootDSE and reads the named attribute, for example defaultNamingContext,
    ''' into the out parameter. If the bind fails or an exception occurs, the result is False and
    ''' the out value is Nothing.
    ''' </summary>
    Public Shared Function GetNamingContextDistinguishedName(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strNamingContextName As String, ByRef strNamingContextDistinguishedName As Object) As Boolean
        Dim strADsPath As String
        Dim rootDseObject As Object = Nothing
        Try
            GetNamingContextDistinguishedName = False
            strNamingContextDistinguishedName = Nothing


            strADsPath = "LDAP://" + strServerName + "/RootDSE"

            If (ADsOpenObjectEx(strADsPath, strUserName, strPassword, rootDseObject) = True) Then
                strNamingContextDistinguishedName = rootDseObject.Get(strNamingContextName)
                GetNamingContextDistinguishedName = True
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetNamingContextDistinguishedName")
            GetNamingContextDistinguishedName = False
            strNamingContextDistinguishedName = Nothing
        Finally
        End Try

    End Function

    ''' <summary>
    ''' With no user name, binds with the caller's own credentials through GetObject. Otherwise it
    ''' uses the LDAP provider's OpenDSObject with the given credentials and flag 1. The result is
    ''' True unless a call throws.
    ''' </summary>
    Public Shared Function ADsOpenObjectEx(ByVal strAdsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByRef objBindedObjectReference As Object) As Boolean
        Dim objADsOpenObject As Object
        Try
            ADsOpenObjectEx = True
            If (String.IsNullOrWhiteSpace(strUserName)) Then
                objBindedObjectReference = GetObject(strAdsPath, Nothing)
                Exit Function
            End If
            objADsOpenObject = GetObject("LDAP:", Nothing)
            objBindedObjectReference = objADsOpenObject.OpenDSObject(strAdsPath, strUserName, strPassword, 1)
        Catch ex As Exception
            ADsOpenObjectEx = False
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ADsOpenObjectEx")
        Finally
            objADsOpenObject = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only constructs the DirectoryEntry, which binds lazily, so a bad path or bad credentials
    ''' usually surface on first use, such as FindAll. An empty path returns False without creating
    ''' an entry. AuthenticationMode is applied only when a user name is given.
    ''' </summary>
    Public Shared Function OpenDirectoryEntryObject(ByVal ADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByVal AuthenticationMode As AuthenticationTypes, ByRef objDirectoryEntry As DirectoryEntry) As Boolean

        Try
            If (String.IsNullOrEmpty(ADsPath) = False) Then
                If (strUserName = "") Then
                    objDirectoryEntry = New DirectoryEntry(ADsPath)
                Else
                    objDirectoryEntry = New DirectoryEntry(ADsPath, strUserName, strPassword, AuthenticationMode)
                End If
                OpenDirectoryEntryObject = True
                Exit Function
            End If
        Catch ex As Exception
            Dim strBuildErrDescription As String
            strBuildErrDescription = String.Format("OpenDirectoryEntryObject " & _
                            " Binding to the object path '" & ADsPath & "' using credential '" & strUserName & "'")
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, strBuildErrDescription)

            OpenDirectoryEntryObject = False
            Exit Function
        Finally
        End Try

    End Function


    ''' <summary>
    ''' Sets PageSize to 1000 so the search is paged and can return more results than a single
    ''' server reply allows. Each page has a 10 second server time limit. PropertiesToLoad is
    ''' optional, and Nothing loads the default attributes.
    ''' </summary>
    Public Shared Function OpenDirectorySearcher(ByVal objDirectoryEntry As DirectoryEntry, ByVal SearchScopeMode As SearchScope, ByVal PropertiesToLoad() As String, ByVal FilterString As String, ByRef objDirectorySearcher As DirectorySearcher) As Boolean

        Try
            objDirectorySearcher = New DirectorySearcher(objDirectoryEntry)
            With objDirectorySearcher
                .SearchScope = SearchScopeMode
                If (PropertiesToLoad Is Nothing = False) Then
                    .PropertiesToLoad.AddRange(PropertiesToLoad)
                End If
                .PageSize = 1000
                .Filter = FilterString
                .ServerPageTimeLimit = TimeSpan.FromSeconds(10)
            End With
            OpenDirectorySearcher = True
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenDirectorySearcher")
            OpenDirectorySearcher = False
        Finally
        End Try
    End Function

End Class
