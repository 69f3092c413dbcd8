' Collects file and folder permissions for the built-in reports and writes them as rows to an
' Access database or a SQL Server database. GetListedSubFilePermissions is the entry point: it
' resolves domain credentials and a domain controller, may connect, stores a row for the target
' itself, and then either walks the whole tree through TraverseDirectoryWithFile or stores only
' the entries FindSubFileLevelsPermissions lists. StoreFileobjectPermission handles one path: it
' reads its ACL, works out share, name and path, and writes a basic row and, where needed, a
' security row. Each Store function picks the Access or SQL route from the configured back-end
' database. The shared field mstrCurrentFolderPath must hold the walk root before any object is
' stored, because share names and root detection are computed from it.
Option Strict Off
Option Explicit On
Imports ARKWECommon.mGlob
Imports ARKWECommon.Utilities
Imports System.Data.SqlClient


Partial Public Class BuiltinReports


    ''' <summary>
    ''' Runs one report target. bytquerytype selects the mode: 6 also runs the connection step
    ''' before listing, 0 walks the full tree, and any other non-zero value stores only what
    ''' FindSubFileLevelsPermissions returns. Every error is caught and logged here, so callers
    ''' never see an exception, and rows stored before a failure stay in the tables.
    ''' </summary>
    Private Sub GetListedSubFilePermissions(ByVal strComputerName As String, ByVal Targetdirectory As String, ByVal chkboxBuiltinreports As Boolean, ByVal bytquerytype As Int64, ByVal lbhidesamperm As Boolean, ByVal strDomainName As String)
        Dim Ccounts As SELLETOCommon.ConnectAsInfo
        Dim mSubfoldeNames As New List(Of String)
        Dim cdisconnected As Boolean
        Dim cconnectedToCOM As Object = Nothing
        Dim strPDCname As String = String.Empty
        Dim Cconnect As Object = Nothing
        Dim Ccounts1 As Object = Nothing
        Dim am As mDeclarations.ConMGRConnectionStatus
        Dim SubFilePath As String
        Dim lret As Object
        Dim bytdomaincon As Object
        Dim mBlnSameDomain As Boolean
        Try
            ' This is set first because every later step, including the share-name extraction and
            ' root check in StoreFileobjectPermission, reads mstrCurrentFolderPath as the root of
            ' this walk.
            mstrCurrentFolderPath = Targetdirectory

            ' mBlnSameDomain is True only when a domain is already assigned and equals
            ' strDomainName ignoring case. An empty AssignedDomainName always leaves it False, so
            ' the first call for a domain resolves it afresh.
            If Not String.IsNullOrEmpty(AssignedDomainName) Then
                If String.Equals(strDomainName, AssignedDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                    mBlnSameDomain = True
                End If
            End If

            If chkboxBuiltinreports = True And Not String.IsNullOrEmpty(strDomainName) And Not mBlnSameDomain Then

                ' On a domain switch, the stored credentials for the new domain are fetched only
                ' to look up its primary domain controller. They are then cleared, so the
                ' connection step below starts without them unless query type 6 reloads them.
                AssignedDomainName = strDomainName
                mstrCurrentUserName = String.Empty
                mstrCurrentUsersPassword = String.Empty
                SELLETOCommon.ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, mstrCurrentUserName, mstrCurrentUsersPassword)

                AssignedDomainController = SELLETOCommon.Utilities.GetPDCName(strDomainName, mstrCurrentUserName, mstrCurrentUsersPassword, Nothing)

                mstrCurrentUserName = String.Empty
                mstrCurrentUsersPassword = String.Empty

                ' A missing controller does not stop the run; the report goes on and only this
                ' warning is logged.
                If AssignedDomainController = "" Then
                    SELLETOCommon.mGlob.WriteToLog(0, "Unable to find domain controller.The reported information may be incorrect", "Built-in Reports", "FindSubFolderPermissions")
                End If

            End If
            ' Query type 6 reloads the stored credentials for the assigned domain before deciding
            ' whether to connect. With no assigned domain, the credential fields keep whatever
            ' they already hold.
            If bytquerytype = 6 Then

                If Not String.IsNullOrEmpty(AssignedDomainName) Then
                    SELLETOCommon.ADConnectionManager.GetUserNamePasswordForDomain(AssignedDomainName, mstrCurrentUserName, mstrCurrentUsersPassword)
                End If
                ' am starts as not connected and cconnectedToCOM as True. Both are passed by
                ' reference to ConnectToComputer, which can change them.
                am = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
                cconnectedToCOM = True

                If IsInteractive = "Y" Then
                    ' Prompting and connecting happen only when the current user lacks rights and
                    ' no user name or password is stored for the domain. Otherwise mblnIsConnected is set
                    ' True without connecting.
                    If HasRights() = False And String.IsNullOrEmpty(mstrCurrentUserName) And String.IsNullOrEmpty(mstrCurrentUsersPassword) Then
                        ' The status is read before connecting. When it equals
                        ' ConMGRPropertyLoginCanceled, no connection is attempted and
                        ' mblnIsConnected keeps its previous value.
                        lret = g_ConnectionManager.GetConnectionStatus(AssignedDomainName)
                        Cconnect = Nothing

                        ' A connection object already held for the domain supplies the user name
                        ' and password that are then passed to ConnectToComputer.
                        If g_ConnectionManager.GetConnectionObject(AssignedDomainName, Ccounts1) Then
                            mstrCurrentUserName = Ccounts1.GetInfo(SELLETOCommon.ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyUserName)
                            mstrCurrentUsersPassword = Ccounts1.GetInfo(SELLETOCommon.ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyPassword)
                            Ccounts1 = Nothing
                        End If

                        If Not lret = SELLETOCommon.ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyLoginCanceled Then
                            mblnIsConnected = ConniQMGR.ConnectToComputer(g_ConnectionManager, AssignedDomainName, AssignedDomainController, "root\cimv2", mstrCurrentUserName, mstrCurrentUsersPassword, cconnectedToCOM, cdisconnected, MainWindowHandle, am, bytdomaincon, Cconnect)
                            ' When bytdomaincon comes back truthy, the credentials are read again
                            ' from the connection manager, so later calls use the account the
                            ' connection was made with.
                            If bytdomaincon Then
                                If g_ConnectionManager.GetConnectionObject(AssignedDomainName, Ccounts) Then
                                    mstrCurrentUserName = Ccounts.GetInfo(SELLETOCommon.ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyUserName)
                                    mstrCurrentUsersPassword = Ccounts.GetInfo(SELLETOCommon.ConnectionManager.ConMGRPropertyEnum.ConMGRPropertyPassword)
                                    Ccounts = Nothing
                                End If
                            End If
                        End If
                    Else
                        mblnIsConnected = True
                    End If
                Else
                    ' Non-interactive runs never prompt; they only record the result of HasRights
                    ' in mblnHasAccessRights.
                    mblnHasAccessRights = HasRights()
                End If
            End If

            ' The walk starts at the passed directory when same-permission rows are kept, and at
            ' mstrCurrentFolderPath when they are hidden.
            If lbhidesamperm = False Then
                ' Both branches assign mstrCurrentFolderPath, so Targetdirectory becomes the root
                ' as it stands at this point.
                Targetdirectory = mstrCurrentFolderPath
            Else
                Targetdirectory = mstrCurrentFolderPath
            End If

            ' SubFilePath receives what GetShareFolderNameFromUNCPathForFile derives from the
            ' root, and UpdateLabels shows it as the current item.
            GetShareFolderNameFromUNCPathForFile(Targetdirectory, SubFilePath)
            UpdateLabels(mstrCurrentFolderPath, SubFilePath)

            ' The root object gets its own row before any child, so it comes first in the tables
            ' in every mode.
            StoreFileobjectPermission(strComputerName, Targetdirectory, lbhidesamperm)


            ' Query type 0 walks every file and folder recursively. Any other type stores only the
            ' entries FindSubFileLevelsPermissions returns for that type.
            If bytquerytype = 0 Then
                TraverseDirectoryWithFile(Targetdirectory, strComputerName, lbhidesamperm)
            Else
                ' FindSubFileLevelsPermissions fills mSubfoldeNames. When the list is empty, only
                ' the root row is stored.
                FindSubFileLevelsPermissions(Targetdirectory, bytquerytype, mSubfoldeNames)
                For Each subfolder As String In mSubfoldeNames
                    UpdateLabels(mstrCurrentFolderPath, System.IO.Path.GetFileName(subfolder))
                    ' The comparison is case-sensitive against mstrCurrentFolderPath as it stands after
                    ' UpdateLabels; an entry equal to mstrCurrentFolderPath gets no row here.
                    If Not String.Equals(mstrCurrentFolderPath, subfolder) Then
                        StoreFileobjectPermission(strComputerName, subfolder, lbhidesamperm)
                    End If
                Next
            End If

        Catch ex As Exception
            ' Error number 5 is logged with a fixed access-denied text, and any other error with
            ' its own description. Nothing is rethrown.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "GetListedSubFilePermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetListedSubFilePermissions")
            End If

        Finally

        End Try
    End Sub

    '---------------------------------------------------------------------------
    ' StoreFileobjectPermission
    '---------------------------------------------------------------------------
    Private Sub StoreFileobjectPermission(ByVal StrServerName As String, ByVal Targetdirectory As String, ByVal lbhidesamperm As Boolean)

        ' Writes the report rows for one file or folder path and never throws, because failures
        ' are only logged. Reading the ACL, working out the share name, object name and type, and
        ' choosing between a full row set and a same-as-parent placeholder all happen here, in
        ' that order.
        Dim objFiledacl As System.Security.AccessControl.FileSecurity = Nothing
        Dim objOdacl As System.Security.AccessControl.AuthorizationRuleCollection = Nothing
        Dim objFileObject As Object = Nothing
        Dim objfileobjekte As Object = Nothing

        Dim StrfileGroup As String
        Dim StrshareGroup As String
        Dim StrObjectName As String
        Dim objectType As String

        Dim StrPath As String
        Dim StrSource As String

        Dim strAccType As String
        Dim strmemberName As String
        Dim strInherited As String
        Dim sitefile As String
        Dim lbIsFolder As Boolean
        StrPath = String.Empty
        StrshareGroup = String.Empty
        StrObjectName = String.Empty
        StrSource = String.Empty
        strmemberName = String.Empty
        strInherited = String.Empty
        sitefile = String.Empty
        strAccType = String.Empty
        objectType = String.Empty
        StrfileGroup = String.Empty
        lbIsFolder = False
        Try

            ' Any exception here, such as denied access to the ACL, skips the object entirely: no
            ' rows are written and only a log entry remains. GetAccessRules is asked for both
            ' explicit and inherited rules, with identities as SecurityIdentifier values.
            objFiledacl = IO.File.GetAccessControl(Targetdirectory)
            objOdacl = objFiledacl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            ' GetFileOwnerName fills StrfileGroup, and that value is later written to the Owner
            ' column.
            GetFileOwnerName(objFiledacl, StrServerName, StrfileGroup)
            ' CheckResourceType sets objectType. For any value other than TYPE_FILE or
            ' TYPE_FOLDER, neither branch below runs, so StrObjectName stays empty and the rows
            ' carry an empty name.
            CheckResourceType(Targetdirectory, objectType)


            ' The share name comes from mstrCurrentFolderPath, not from the object path, so every row in one walk
            ' carries the same share.
            StrshareGroup = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            ' GetFileName keeps only the last path segment. For example, a root of "\\srv\share\a"
            ' gives "a" as the Share Name of every row.
            StrshareGroup = System.IO.Path.GetFileName(StrshareGroup)

            '' Are we listing the folder itself?
            If objectType = TYPE_FILE Then

                'gets the folder paths without files
                lbIsFolder = False
                ' For files, the object name is the last segment of the path that
                ' GetShareFolderNameFromUNCPathForFile derives from the file's own path.
                GetShareFolderNameFromUNCPathForFile(Targetdirectory, StrPath)
                StrObjectName = System.IO.Path.GetFileName(StrPath)
            ElseIf objectType = TYPE_FOLDER Then

                ' lbIsFolder is passed to ProcessFileAceList, which therefore knows whether the
                ' ACEs belong to a folder.
                lbIsFolder = True
                ' The share root keeps mstrCurrentFolderPath as its path. Any other folder uses its parent instead:
                ' for example, "srv\share\a\b" becomes "\\srv\share\a" once the leading
                ' backslashes are added back.
                If String.Equals(mstrCurrentFolderPath, Targetdirectory) Then
                    StrPath = mstrCurrentFolderPath
                    ' For the root, the object name is its last segment, so the root row's name
                    ' equals the share name set above.
                    StrObjectName = GetShareFolderNameFromUNCPath(Targetdirectory)
                    'gets the folder paths without files
                    StrObjectName = System.IO.Path.GetFileName(StrObjectName)
                Else
                    StrPath = GetShareFolderNameFromUNCPath(Targetdirectory)
                    StrPath = System.IO.Path.GetDirectoryName(StrPath)
                    StrPath = "\\" & StrPath
                    StrObjectName = GetShareFolderNameFromUNCPath(Targetdirectory)
                    'gets the file paths without files
                    StrObjectName = System.IO.Path.GetFileName(StrObjectName)
                End If
                'get folder only
            End If

            ' Non-interactive runs record each visited path in the validator stream and the status
            ' file before its rows are stored, so the path is logged even if storing it then
            ' fails.
            If IsInteractive = "N" Then
                ValidatorInfo.OpenStream.WriteLine(Targetdirectory)
                WriteToStatusFile(ValidatorInfo, Targetdirectory)
            End If

            ' Ordinary objects get a basic row, and ProcessFileAceList runs only when that row was
            ' saved. Special folders get a fixed "Same as parent" row when lbhidesamperm is False,
            ' and no row at all when it is True.
            If Not IsEqualACE_File(Targetdirectory) Then
                ' ProcessFileAceList runs only when the basic row was saved, so security rows for
                ' an ordinary object never exist without their basic row.
                If StoreBasicFileProperties(MainTable, StrServerName, StrshareGroup, StrObjectName, objectType, Targetdirectory, StrfileGroup) Then
                    ProcessFileAceList(lbIsFolder, StrshareGroup, StrObjectName, Targetdirectory, StrServerName)
                End If
            ElseIf lbhidesamperm = False Then
                ' The placeholder uses SAME_AS_PARENT for both member and access type and YES for
                ' Inherited. Apply-to is the empty sitefile, the Account Type argument receives
                ' objectType, and access type, SID and member-of are empty strings. The result of
                ' StoreBasicFileProperties is ignored here, so this security row is written even
                ' if the basic row failed.
                strAccType = SAME_AS_PARENT
                strmemberName = SAME_AS_PARENT
                strInherited = YES

                StoreBasicFileProperties(MainTable, StrServerName, StrshareGroup, StrObjectName, objectType, Targetdirectory, StrfileGroup)
                ' IsResourceReport chooses StoreBasicFileSecuirty instead of StoreFileSecurity,
                ' with the same arguments.
                If Not IsResourceReport Then
                    StoreFileSecurity(g_strFolderSecurityTable, StrServerName, StrshareGroup, StrObjectName, Targetdirectory, strmemberName, strAccType, strInherited, sitefile, objectType, "", "", "")
                Else
                    StoreBasicFileSecuirty(g_strFolderSecurityTable, StrServerName, StrshareGroup, StrObjectName, Targetdirectory, strmemberName, strAccType, strInherited, sitefile, objectType, "", "", "")
                End If

            End If


        Catch ex As Exception
            ' The access-denied entry includes the path, so unreadable objects can be found in the
            ' log.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Path: " & Targetdirectory & "    Access is denied", "Built-in Reports", " GetFileobjectPermission")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", " GetFileObjectPermission")
            End If
        Finally
            objFiledacl = Nothing
            objOdacl = Nothing
            StrPath = Nothing
            StrObjectName = Nothing
            strAccType = Nothing
            sitefile = Nothing
            strInherited = Nothing
            strmemberName = Nothing
        End Try

    End Sub

    '================================
    ' Sub TraverseDirectoryWithFile
    '================================

    Public Sub TraverseDirectoryWithFile(ByVal targetDirectory As String, ByVal StrServerName As String, ByVal lbhidesamperm As Boolean)
        ' On Error Resume Next makes any failure continue with the next statement. If GetFiles or
        ' GetDirectories throws, for example on a folder without list rights, the array stays
        ' Nothing and that part is skipped, so one unreadable folder does not stop the walk.
        On Error Resume Next
        ' When g_blnCancel is set, the walk is not entered at all.
        If g_blnCancel Then
            Exit Sub
        End If

        Dim subdir As String = Nothing

        ' Process the list of files found in the directory.
        Dim mArrfilePaths As String() = System.IO.Directory.GetFiles(targetDirectory)
        Dim mFilePath As String = String.Empty


        If Not mArrfilePaths Is Nothing Then

            ' Files are stored before subfolders, and each subfolder's row before its contents,
            ' which gives a depth-first, parent-first order in the tables.
            For Each mFilePath In mArrfilePaths

                If Not String.IsNullOrEmpty(mFilePath) Then

                    If Not objProcessingDlg.mblnCollectionCanceled Then

                        ' UpdateLabels receives the walk root and only the item's last name
                        ' segment, not its full path.
                        UpdateLabels(mstrCurrentFolderPath, System.IO.Path.GetFileName(mFilePath))
                        StoreFileobjectPermission(StrServerName, mFilePath, lbhidesamperm)

                    Else
                        Exit For
                    End If
                End If
            Next

        End If

        ' Recurse into subdirectories of this directory.
        Dim subdirectoryEntries As String() = System.IO.Directory.GetDirectories(targetDirectory)

        If Not subdirectoryEntries Is Nothing Then

            For Each subdir In subdirectoryEntries


                If Not String.IsNullOrEmpty(subdir) Then

                    ' Cancellation is checked before every entry. Exit For leaves only this level,
                    ' but each calling level checks the same flag on its next entry, so the whole
                    ' recursion unwinds without storing more rows.
                    If Not objProcessingDlg.mblnCollectionCanceled Then
                        UpdateLabels(mstrCurrentFolderPath, System.IO.Path.GetFileName(subdir))
                        ' The folder's row is stored before recursing, so it precedes the rows of
                        ' its children.
                        StoreFileobjectPermission(StrServerName, subdir, lbhidesamperm)
                        'Recurse
                        TraverseDirectoryWithFile(subdir, StrServerName, lbhidesamperm)
                        '- if user cancels we can return immediatly
                    Else
                        Exit For
                    End If

                End If
            Next

        End If

    End Sub

    '--------------------------
    ' function  StoreBasicFileProperties
    '--------------------------------
    Private Function StoreBasicFileProperties(ByVal strTablename As String, ByVal strServer As String, ByVal strfileGroup As String, ByVal strObjectName As String, ByVal strObjectType As String, ByVal strPath As String, ByVal strOwner As String) As Boolean
        ' Saves one row into strTablename with host, share, name, type, stored path and owner. It
        ' returns True only when the row was written, and StoreFileobjectPermission uses that
        ' result to decide whether to store the ACEs.
        Dim gConadoDB As Object = Nothing
        Dim gRec As Object = Nothing
        Dim gSQL As String
        Dim bCheck As Boolean
        Dim strFilePath As String = String.Empty
        Try
            gSQL = String.Empty
            bCheck = False

            ' The back end is chosen on every call: Access is written through an ADO recordset
            ' here, and anything else goes to StoreBasicFilePropertiesSQL with the same arguments.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
                ' The stored path is what GetSharePathFromUNCPathForStoring derives from strPath,
                ' not the UNC path itself.
                GetSharePathFromUNCPathForStoring(strPath, strFilePath)
                ' The Access file size is checked before each open. When IsValidFileSize fails,
                ' SwapDatabase supplies a new DatabaseName, and because that name is shared, later
                ' rows from every Store function go to the new file.
                If Not IsValidFileSize(DatabaseName) Then
                    DatabaseName = SwapDatabase(DatabaseName)
                End If

                If OpenConnection(gConadoDB, DatabaseName) Then
                    ' Where 1=2 matches no rows, so the recordset carries only the column layout
                    ' that AddNew needs, without reading existing data.
                    gSQL = "SELECT * FROM " & strTablename & " Where 1=2"
                    If OpenRecordSet(gRec, gSQL, gConadoDB, SELLETOCommon.mGlob.CursorTypeEnum.adOpenKeyset, SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient) Then

                        ' Err is cleared so the check after the field assignments reflects only
                        ' those assignments. On an error, the pending row is cancelled instead of
                        ' saved.
                        Err.Clear()
                        gRec.AddNew()
                        gRec("Host Name") = strServer
                        gRec("Share Name") = strfileGroup
                        gRec("Folder or File Name") = strObjectName
                        gRec("Folder or File Type") = strObjectType
                        gRec("Folder or File Path") = strFilePath
                        gRec("Owner") = strOwner
                        If Err.Number <> 0 Then
                            gRec.CancelUpdate()
                            bCheck = False
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFileProperties-recorsetstore")
                        Else
                            gRec.Update()
                            bCheck = True
                        End If

                    End If

                    ' The recordset and connection are opened and closed for each row, so no
                    ' connection is held between objects during the walk.
                    CloseRecordset(gRec, True)

                End If

                CloseConnection(gConadoDB)
            Else
                bCheck = StoreBasicFilePropertiesSQL(strTablename, strServer, strfileGroup, strObjectName, strObjectType, strPath, strOwner)
            End If

        Catch ex As Exception
            ' An exception returns False, which stops StoreFileobjectPermission from calling
            ' ProcessFileAceList for this object.
            bCheck = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFileProperties")
            If Not gRec Is Nothing Then CloseRecordset(gRec, True)
            If Not gConadoDB Is Nothing Then CloseConnection(gConadoDB)

        Finally
            gConadoDB = Nothing
            gRec = Nothing
            strFilePath = Nothing

        End Try
        Return bCheck

    End Function

    '--------------------------
    ' function  StoreBasicFilePropertiesSQL
    '--------------------------------
    Private Function StoreBasicFilePropertiesSQL(ByVal strTablename As String, ByVal strServer As String, ByVal strfileGroup As String, ByVal strObjectName As String, ByVal strObjectType As String, ByVal strPath As String, ByVal strOwner As String) As Boolean
        ' Builds one INSERT into [database].dbo.strTablename with each value passed through
        ' ConniQMGR.Quotes, runs it on a fresh connection, and returns True only when
        ' ExecuteNonQuery raised no error.
        Dim bCheck As Boolean
        Dim a_SQLDBConnObj As New SqlClient.SqlConnection
        Dim prmSQLCommand As SqlClient.SqlCommand
        Dim prmSQLQuery As String
        Dim strSQLDBaseQuery = String.Empty
        Dim strFilePath As String = String.Empty

        prmSQLQuery = String.Empty
        Try
            ' The path is converted the same way as on the Access route, so both back ends store
            ' the same path form.
            GetSharePathFromUNCPathForStoring(strPath, strFilePath)

            strSQLDBaseQuery = "SELECT * FROM [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "]." & "dbo." & strTablename & " Where 1=2"

            ' If the connection cannot be opened, nothing is inserted and False is returned, since
            ' bCheck keeps its default.
            If ConniQMGR.OpenSQLConnection(a_SQLDBConnObj, SELLETOCommon.ADConnectionManager.GetSQLDBName()) Then

                ' The values follow the column list in order: host, share, name, type, stored
                ' path, owner.
                prmSQLQuery = "Insert into [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "]." + "dbo." + strTablename & "([Host Name],[Share Name],[Folder or File Name],[Folder or File Type],[Folder or File Path],[Owner] ) values (" & ConniQMGR.Quotes(strServer) & "," & ConniQMGR.Quotes(strfileGroup) & "," & ConniQMGR.Quotes(strObjectName) & "," & ConniQMGR.Quotes(strObjectType) & "," & ConniQMGR.Quotes(strFilePath) & "," & ConniQMGR.Quotes(strOwner) & " )"

                prmSQLCommand = New SqlClient.SqlCommand(prmSQLQuery, a_SQLDBConnObj)
                Err.Clear()
                prmSQLCommand.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    prmSQLCommand.Cancel()
                    bCheck = False
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFilePropertiesSQL-recorsetstore")
                Else
                    bCheck = True
                End If

            End If
            ' The connection is closed after success or failure inside the Try, and again in the
            ' Catch when an exception escapes.
            ConniQMGR.CloseSQLConnection(a_SQLDBConnObj, True)
        Catch ex As Exception
            bCheck = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFilePropertiesSQL")
            ConniQMGR.CloseSQLConnection(a_SQLDBConnObj, True)
        Finally
            a_SQLDBConnObj = Nothing
            prmSQLCommand = Nothing
            strFilePath = Nothing
        End Try
        Return bCheck
    End Function

    '--------------------------
    ' Function   StoreFileSecurity
    '--------------------------------
    Private Function StoreFileSecurity(ByVal strTablename As String, ByVal strServer As String, ByVal strfileGroup As String, ByVal strObjectName As String, ByVal strObjectPath As String, ByVal strUser As String, ByVal strSecurity As String, ByVal strInherited As String, ByVal strApplyTo As String, ByVal strAccountType As String, ByVal strAccessType As String, ByVal strSID As String, ByVal strMemberOf As String) As Boolean
        ' Saves one security row with twelve columns into strTablename, by the same Access-or-SQL
        ' choice, size check and empty-recordset pattern as StoreBasicFileProperties. bCheck
        ' becomes True only after Update, and the Catch does not reset it.
        Dim bCheck As Boolean

        Dim gADOConnectionString As Object = Nothing
        Dim gADOCurHyperlink As Object = Nothing
        Dim gSQL As String
        Dim strFilePath As String = String.Empty
        Try
            bCheck = False
            gSQL = String.Empty

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MSAccess Then
                GetSharePathFromUNCPathForStoring(strObjectPath, strFilePath)
                If Not IsValidFileSize(DatabaseName) Then
                    DatabaseName = SwapDatabase(DatabaseName)
                End If

                If OpenConnection(gADOConnectionString, DatabaseName) Then

                    gSQL = "SELECT * FROM " & strTablename & " Where 1=2"

                    If OpenRecordSet(gADOCurHyperlink, gSQL, gADOConnectionString, SELLETOCommon.mGlob.CursorTypeEnum.adOpenKeyset, SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient) Then

                        Err.Clear()
                        gADOCurHyperlink.AddNew()
                        gADOCurHyperlink("Host Name") = strServer
                        ' The column names differ from the basic table: share, name and path go
                        ' into SecShareName, SecFolder/FileName and SecFolder/FilePath.
                        gADOCurHyperlink("SecShareName") = strfileGroup
                        gADOCurHyperlink("SecFolder/FileName") = strObjectName
                        gADOCurHyperlink("SecFolder/FilePath") = strFilePath
                        gADOCurHyperlink("User Name") = strUser
                        gADOCurHyperlink("Security") = strSecurity
                        gADOCurHyperlink("Inherited") = strInherited
                        gADOCurHyperlink("Apply To") = strApplyTo
                        gADOCurHyperlink("Access Type") = strAccessType
                        gADOCurHyperlink("SID") = strSID
                        ' Account Type takes strAccountType, which the same-as-parent caller fills
                        ' with the object type.
                        gADOCurHyperlink("Account Type") = strAccountType
                        gADOCurHyperlink("Member of") = strMemberOf
                        If Err.Number <> 0 Then
                            bCheck = False
                            gADOCurHyperlink.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileSecurity(Storedata)")
                        Else
                            gADOCurHyperlink.Update()
                            bCheck = True
                        End If


                    End If

                    CloseRecordset(gADOCurHyperlink, True)
                End If
                CloseConnection(gADOConnectionString)
            Else
                ' SQL Server back ends are handled by StoreFileSecuritySQL with every argument
                ' passed through unchanged.
                bCheck = StoreFileSecuritySQL(strTablename, strServer, strfileGroup, strObjectName, strObjectPath, strUser, strSecurity, strInherited, strApplyTo, strAccountType, strAccessType, strSID, strMemberOf)
            End If

        Catch ex As Exception

            ' Only logging happens here. bCheck keeps the value it had when the exception
            ' occurred.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileSecurity")
            If Not gADOCurHyperlink Is Nothing Then CloseRecordset(gADOCurHyperlink, True)
            If Not gADOConnectionString Is Nothing Then CloseConnection(gADOConnectionString)

        Finally
            gADOConnectionString = Nothing
            gADOCurHyperlink = Nothing
            gSQL = Nothing
            strFilePath = Nothing
        End Try
        Return bCheck

    End Function

    '--------------------------
    ' Function   StoreBasicFileSecuirtySQL
    '--------------------------------
    Private Function StoreFileSecuritySQL(ByVal strTablename As String, ByVal strServer As String, ByVal strfileGroup As String, ByVal strObjectName As String, ByVal strObjectPath As String, ByVal strUser As String, ByVal strSecurity As String, ByVal strInherited As String, ByVal strApplyTo As String, ByVal strAccountType As String, ByVal strAccessType As String, ByVal strSID As String, ByVal strMemberOf As String) As Boolean
        ' Writes the same twelve security columns as StoreFileSecurity through one INSERT on a
        ' fresh connection. It returns True only when ExecuteNonQuery raised no error, and False
        ' when the connection could not be opened.
        Dim bCheck As Boolean

        Dim a_SQLDBConnObj As New SqlClient.SqlConnection
        Dim prmSQLCommand As SqlClient.SqlCommand
        Dim prmSQLQuery As String
        Dim strSQLDBaseQuery = String.Empty

        Dim strFilePath As String = String.Empty

        prmSQLQuery = String.Empty
        Try
            GetSharePathFromUNCPathForStoring(strObjectPath, strFilePath)

            strSQLDBaseQuery = "SELECT * FROM [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "]." & "dbo." & strTablename & " Where 1=2"


            If ConniQMGR.OpenSQLConnection(a_SQLDBConnObj, SELLETOCommon.ADConnectionManager.GetSQLDBName()) Then

                ' The value order follows the column list, not the parameter order: access type
                ' and SID come before account type. For example, the placeholder row puts
                ' objectType under Account Type and empty strings under Access Type and SID.
                prmSQLQuery = "Insert into [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "]." + "dbo." + strTablename & "([Host Name],[SecShareName],[SecFolder/FileName],[SecFolder/FilePath],[User Name],[Security] ,[Inherited],[Apply To],[Access Type],[SID],[Account Type],[Member of]) values (" & ConniQMGR.Quotes(strServer) & "," & ConniQMGR.Quotes(strfileGroup) & "," & ConniQMGR.Quotes(strObjectName) & "," & ConniQMGR.Quotes(strFilePath) & "," & ConniQMGR.Quotes(strUser) & "," & ConniQMGR.Quotes(strSecurity) & "," & ConniQMGR.Quotes(strInherited) & "," & ConniQMGR.Quotes(strApplyTo) & "," & ConniQMGR.Quotes(strAccessType) & "," & ConniQMGR.Quotes(strSID) & "," & ConniQMGR.Quotes(strAccountType) & "," & ConniQMGR.Quotes(strMemberOf) & " )"

                prmSQLCommand = New SqlClient.SqlCommand(prmSQLQuery, a_SQLDBConnObj)
                Err.Clear()
                prmSQLCommand.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    bCheck = False
                    prmSQLCommand.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFileSecuirtySQL(Storedata)")
                Else
                    bCheck = True
                End If


            End If
            ' The connection is closed on both outcomes, and again in the Catch if an exception
            ' escapes before this point.
            ConniQMGR.CloseSQLConnection(a_SQLDBConnObj, True)

        Catch ex As Exception

            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFileSecuirtySQL")
            ConniQMGR.CloseSQLConnection(a_SQLDBConnObj, True)

        Finally
            a_SQLDBConnObj = Nothing
            prmSQLCommand = Nothing
            strSQLDBaseQuery = Nothing
            strFilePath = Nothing
        End Try
        Return bCheck

    End Function

End Class
