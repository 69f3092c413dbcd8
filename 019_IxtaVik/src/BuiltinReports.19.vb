Imports System.Text
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports ARKWECommon
Imports System.Data.OleDb
Imports System.IO

Partial Public Class BuiltinReports

#Region "Offline UI Variables"

#End Region

#Region "Constants"

    ' <summary>
    ' Variable for Applied Status for Same as Parent
    ' </summary>
    ' <remarks></remarks>

    ' <summary>
    ' Value for Inherited status
    ' </summary>
    ' <remarks></remarks>

#End Region


#Region "Search-FolderStructure Permissions"

    ''' <summary>
    ''' Method to get user searched account names List
    ''' </summary>
    ''' <param name="reportName"></param>
    ''' <returns>List of user searched accounts</returns>
    ''' <remarks></remarks>
    Private Function GetAccountsToSearch(ByVal reportName As String) As Dictionary(Of String, List(Of String))
        Dim cn As Object = Nothing
        Dim rsUsers As Object = Nothing
        Dim accountList As New Dictionary(Of String, List(Of String))
        Dim failurepath As String = String.Empty
        Try

            If ADConnectionManager.BackEndDatabase = BackEnddatabaseType.MSAccess Then
                failurepath = CurrentPath("PowerSearch.dat")

                If OpenConnection(cn, failurepath) Then

                    Dim selectPowerSearchSql As String = "SELECT * FROM  [tblAccountsList] Where [TaskName]=" & Quotes(reportName)

                    If OpenRecordSet(rsUsers, selectPowerSearchSql, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then

                        While Not rsUsers.Eof


                            If Not accountList.ContainsKey(rsUsers("Account Name").value) Then

                                Dim serverList As New List(Of String)

                                serverList.Add(rsUsers("Server Name").value)

                                accountList.Add(rsUsers("Account Name").value, serverList)

                                serverList = Nothing

                            End If
                            rsUsers.movenext()
                        End While

                    End If
                End If

            ElseIf ADConnectionManager.BackEndDatabase = BackEnddatabaseType.SQLServerDatabase Then
                failurepath = ADConnectionManager.GetSQLDBName()
                If OpenDBConnectionEx(cn, failurepath) Then
                    Dim selectPowerSearchSql As String = "SELECT * FROM  [" & ADConnectionManager.GetSQLTablesName() & TimeStampName & "tblAccountsList] Where [TaskName]=" & Quotes(reportName)
                    If OpenRecordsetEx(cn, rsUsers, selectPowerSearchSql) Then
                        While Not rsUsers.Eof

                            If Not accountList.ContainsKey(rsUsers("Account Name").value) Then

                                Dim serverList As New List(Of String)

                                serverList.Add(rsUsers("Server Name").value)

                                accountList.Add(rsUsers("Account Name").value, serverList)

                                serverList = Nothing

                            End If

                            rsUsers.movenext()
                        End While

                    End If
                End If

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetAccountsToSearch")
        Finally
            If ADConnectionManager.BackEndDatabase = BackEnddatabaseType.MSAccess Then
                'Close record Set
                CloseRecordset(rsUsers, True)
                'Close Connection
                CloseConnection(cn)
            ElseIf ADConnectionManager.BackEndDatabase = BackEnddatabaseType.SQLServerDatabase Then
                'Close record Set
                CloseRecordsetEx(rsUsers)
                'Close Connection
                CloseDBConnectionEx(cn)
            End If
        End Try
        Return accountList
    End Function


    ''' <summary>
    ''' Store Advance Permissions for Print Reports
    ''' </summary>
    ''' <param name="strUser">User Name</param>
    ''' <param name="strSharePath">Share Name</param>
    ''' <param name="strFileName">File Name</param>
    ''' <param name="strFilePath">File Path</param>
    ''' <param name="strHostName">Server Name</param>
    ''' <param name="strPermissionslist">List of special permissions for Objects</param>
    ''' <param name="strExtraPermissionsList">List of extra permissions for Objects</param>
    ''' <param name="strSid">Sid</param>
    ''' <param name="strAccessControlType">Access Control Type</param>
    ''' <param name="strInherited">Inherited</param>
    ''' <param name="strObjectType">Object Type</param>
    ''' <remarks></remarks>
    Private Sub StoreSearchAdvancedPermissions(ByVal strUser As String, ByRef strSharePath As String, ByRef strFileName As String, ByRef strFilePath As String, ByVal strHostName As String, ByVal strPermissionslist As List(Of String), ByVal strExtraPermissionsList As List(Of String), ByVal strSid As String, ByVal strAccessControlType As String, ByVal strInherited As String, ByVal strObjectType As String)
        Dim blnResultFlag As Boolean = False
        'Create Object for get record set
        Dim cn As Object = Nothing
        Dim rsAdvancedModule As Object = Nothing
        Dim strSQLQuery As String = String.Empty
        Dim StrSecFolderPath As String = String.Empty
        Dim blnRecordSetOpenSecurity As Boolean = False
        Dim blnRecordSetStoreSecurity As Boolean = False
        Dim strPermissionsBuilder As New StringBuilder
        Dim strExtraPermissionsBuilder As New StringBuilder
        Dim lstUserGroupList As List(Of String)
        Dim strUserGroupList As String
        Try

            If Not ExactPermissions Then
                For Each strPermission As String In strExtraPermissionsList
                    If strExtraPermissionsBuilder.ToString <> "" Then
                        strExtraPermissionsBuilder.Append(strPermission).Append(vbCrLf)
                    Else
                        strExtraPermissionsBuilder.Append(strPermission).Append(vbCrLf)
                    End If
                Next
            End If

            For Each strSplPermission As String In strPermissionslist
                If strPermissionsBuilder.ToString <> "" Then
                    strPermissionsBuilder.Append(strSplPermission).Append(vbCrLf)
                Else
                    strPermissionsBuilder.Append(strSplPermission).Append(vbCrLf)
                End If
            Next

            If strPermissionslist.Count > 0 Or strExtraPermissionsList.Count > 0 Then

                If ADConnectionManager.BackEndDatabase = BackEnddatabaseType.MSAccess Then

                    'If access connection available, proceed to store the data in access db
                    blnRecordSetOpenSecurity = OpenConnection(cn, CurrentPath("PowerSearch.dat"))

                    Call GetSharePathFromUNCPathForStoring(strFilePath, StrSecFolderPath)


                    If blnRecordSetOpenSecurity Then

                        strSQLQuery = "SELECT * FROM  [tblFolders-PowerSearch-Security] Where 1=2"

                        'Status to update either new Share/Folder/File Security info in table [tblFolders-PowerSearch-Security]
                        blnRecordSetStoreSecurity = OpenRecordSet(rsAdvancedModule, strSQLQuery, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                        If blnRecordSetStoreSecurity Then

                            Err.Clear()
                            rsAdvancedModule.AddNew()
                            rsAdvancedModule("TaskName") = ReportName
                            rsAdvancedModule("Host Name") = strHostName
                            rsAdvancedModule("SecShareName") = strSharePath
                            rsAdvancedModule("SecFolder/FileName") = strFileName

                            rsAdvancedModule("SecFolder/FilePath") = StrSecFolderPath

                            rsAdvancedModule("User/Group Name") = strUser
                            rsAdvancedModule("Special Permissions") = strPermissionsBuilder.ToString
                            rsAdvancedModule("Extra Permissions") = strExtraPermissionsBuilder.ToString
                            rsAdvancedModule("SID") = strSid
                            rsAdvancedModule("Access Control Type") = strAccessControlType
                            rsAdvancedModule("Inherited") = strInherited
                            rsAdvancedModule("Object Type") = strObjectType
                            'Check Does record has been added successfully.

                            If Err.Number <> 0 Then

                                blnResultFlag = False
                                rsAdvancedModule.CancelUpdate()
                                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchAdvancedPermissions-Storedata")
                            Else
                                rsAdvancedModule.Update()
                                blnResultFlag = True
                            End If
                        End If

                        CloseRecordset(rsAdvancedModule, True)
                    End If
                    CloseConnection(cn)

                ElseIf ADConnectionManager.BackEndDatabase = BackEnddatabaseType.SQLServerDatabase Then
                    lstUserGroupList = New List(Of String)
                    strUserGroupList = String.Empty
                    If lstUserGroupList.Count > 0 Then

                        strUserGroupList = String.Join(";", lstUserGroupList.ToArray())
                        InsertSearchBulkFolderSecuritySQL(g_strFolderSecurityTable, strUserGroupList)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchAdvancedPermissions")
            If ADConnectionManager.BackEndDatabase = BackEnddatabaseType.MSAccess Then
                CloseRecordset(rsAdvancedModule, True)
                CloseConnection(cn)
            End If
        End Try
    End Sub

    Private Function CreateFolderSearchBulkInsertQuery(ByVal strTableName As String, ByVal strHostName As String, ByVal strShareName As String, ByVal strFilePath As String, ByVal strSecurityPath As String, ByVal strUserName As String, ByVal strSpecialPermission As String, ByVal strSpecialExtraPermission As String, ByVal strSid As String, ByVal strAccessControlType As String, ByVal strInherited As String, ByVal strObjectType As String, ByRef lstFolderSearchBulkInsertSql As List(Of String), ByVal strPermissionList As String, ByVal strAdditionalPermission As String, ByVal strExtraPermissionsList As String, ByVal blnHideIdenticalPermissons As Boolean) As Boolean
        CreateFolderSearchBulkInsertQuery = False
        Dim strFolderSearchInsertQuery As String
        Dim strSelectQuery As String = String.Empty
        Dim StrSecFolderPath As String = String.Empty
        strFolderSearchInsertQuery = String.Empty

        Try

            Call GetSharePathFromUNCPathForStoring(strSecurityPath, StrSecFolderPath)

            strSelectQuery = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & " Where 1=2"


            If Not blnHideIdenticalPermissons Then
                strFolderSearchInsertQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([TaskName],[Host Name],[SecShareName],[SecFolder/FileName],[SecFolder/FilePath],[User/Group Name],[Permissions],[Extra Permissions],[Special Permissions],[Special Extra Permissions],[SID],[Access Control Type],[Inherited],[Object Type]) values (" & Quotes(ReportName) & "," & Quotes(strHostName) & "," & Quotes(strShareName) & "," & Quotes(strFilePath) & "," & Quotes(StrSecFolderPath) & "," & Quotes(strUserName) & "," & Quotes(strPermissionList) & "," & Quotes(strExtraPermissionsList) & "," & Quotes(strSpecialPermission) & "," & Quotes(strSpecialExtraPermission) & "," & Quotes(strSid) & "," & Quotes(strAccessControlType) & "," & Quotes(strInherited) & "," & Quotes(strObjectType) & " )"
            Else
                strFolderSearchInsertQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & "([TaskName],[Host Name],[SecShareName],[SecFolder/FileName],[SecFolder/FilePath],[User/Group Name],[Permissions],[Additional Permissions],[SID],[Access Control Type],[Inherited],[Object Type]) values (" & Quotes(ReportName) & "," & Quotes(strHostName) & "," & Quotes(strShareName) & "," & Quotes(strFilePath) & "," & Quotes(StrSecFolderPath) & "," & Quotes(strUserName) & "," & Quotes(strSpecialPermission) & "," & Quotes(strSpecialExtraPermission) & "," & Quotes(strSid) & "," & Quotes(strAccessControlType) & "," & Quotes(strInherited) & "," & Quotes(strObjectType) & " )"
            End If

            lstFolderSearchBulkInsertSql.Add(strFolderSearchInsertQuery)

            CreateFolderSearchBulkInsertQuery = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CreateFolderSearchBulkInsertQuery")
        End Try

    End Function

    ''' <summary>
    ''' Bulk inserting Search Advanced permissions query into sql server table
    ''' </summary>
    ''' <param name="strTableName">Sql Table Name</param>
    ''' <param name="strSearchInsertSql">Sql Query to insert the Share/Folder/File Security Info report</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InsertSearchBulkFolderSecuritySQL(ByVal strTableName As String, ByVal strSearchInsertSql As String) As Boolean

        'Boolean variable for the status of the SecurityInsert SQL execute successfully
        Dim blnResultFlag As Boolean = False

        'Create Object for get record set
        Dim sqlCon As New SqlConnection()
        Dim sqlCom As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter
        Dim strSelectQuery As String = String.Empty
        Dim strDatabase = String.Empty
        Dim strEncryptString As String = String.Empty

        Try
            'Select Query for the sqlDataAdapter in sql server db for Count Operation. sqlDataAdapter help in Performing Bulk Insert SQL operation
            strSelectQuery = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTableName & " Where 1=2"

            If OpenSQLConnection(sqlCon, ADConnectionManager.GetSQLDBName()) Then
                sqlCom = New SqlCommand(strSearchInsertSql, sqlCon)

                Err.Clear()
                sqlCom.ExecuteNonQuery()

                'Check Does record has been added successfully.
                If Err.Number <> 0 Then
                    blnResultFlag = False
                    sqlCom.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InsertSearchBulkFolderSecuritySQL")
                Else
                    blnResultFlag = True
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InsertSearchBulkFolderSecuritySQL")

        Finally

            CloseSQLConnection(sqlCon, True)
            'dispose all ado objects after using it.
            sqlCon = Nothing
            sqlCom = Nothing
            strEncryptString = Nothing
        End Try

        Return blnResultFlag

    End Function

    ''' <summary>
    ''' Method to search Share File Permissions
    ''' </summary>
    ''' <param name="varShareFoldersList">Share Name List</param>
    ''' <param name="varEnumShareFolderslevel">Folder List</param>
    ''' <param name="varSubFolderlevelList">Sub Folder List</param>
    ''' <param name="strTableName1">Parent Table</param>
    ''' <param name="strTableName2">Child Table</param>
    ''' <remarks></remarks>
    Public Sub SearchShareFilePermissions(ByVal varShareFoldersList() As Object, ByVal varEnumShareFolderslevel() As Object, ByVal varSubFolderlevelList() As Object, ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList() As Object)
        Dim strPreviousShareServer As String = String.Empty
        Try
            'Get Parent table name
            g_strMainTable = strTableName1
            'Get child table name
            g_strFolderSecurityTable = strTableName2
            Dim i As Integer = 0
            For i = 0 To varShareFoldersList.GetUpperBound(0) - 1
                'Server Name from share path
                strPreviousShareServer = GetServerNameFromUNCPath(CStr(varShareFoldersList(i)))
                If String.Compare(strPreviousShareServer, AssignedServerName) <> 0 Then
                    'Intialize assigned domainController and server name for each share server
                    AssignedDomainController = String.Empty
                    AssignedServerName = String.Empty
                    AssignedDomainName = String.Empty
                    'Intialize previous selected server details
                    mstrCurrentUserName = String.Empty
                    mstrCurrentUsersPassword = String.Empty
                End If
                'Set User searched account list
                mSearchAccounts = GetAccountsToSearch(ReportName)

                'Search Advanced Permissions for each share with sub folders
                SearchAdvancedPermissions(strPreviousShareServer, CStr(varShareFoldersList(i)), CBool(varEnumShareFolderslevel(i)), CLng(varSubFolderlevelList(i)), blnHideIdenticalPermissons, CStr(varShareDomainList(i)))
            Next i
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchShareFilePermissions")
        End Try
    End Sub

    Private Sub SearchAdvancedPermissions(ByVal strSearchServer As String, ByVal strFolderPath As String, ByVal bolEnumSubFoldersPer As Boolean, ByVal lngSubFolderLevel As Long, ByVal blnHideIdenticalPermissons As Boolean, ByVal strObjectType As String)
        Dim bolRecurseSubFolders As Boolean = False
        Dim strSubFolderPath As String
        Dim rsFileNameList As New List(Of String)
        Dim cn As Object = Nothing '' Connection Object
        Dim rsAdvancedModule As Object = Nothing '' Recordset Object
        Dim rsReadTable As Object = Nothing '' Recordset Object
        Dim strAdvancedModule As String = String.Empty
        Try

            'Get Parent folder path
            mstrCurrentFolderPath = strFolderPath
            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)
            'Search permissions of the parent folder
            SearchSubFilePermissions(strSearchServer, mstrCurrentFolderPath, blnHideIdenticalPermissons)

            If lngSubFolderLevel = 0 Then
                'Get file list with permission
                ProcessDirectoryWithFile(mstrCurrentFolderPath, strSearchServer, blnHideIdenticalPermissons, bolEnumSubFoldersPer)
            Else
                'Get sub folder list
                FindSubFileLevelsPermissions(strFolderPath, lngSubFolderLevel, rsFileNameList)
                For Each strSubFolderName As String In rsFileNameList
                    ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(strSubFolderName), "", False)
                    If Not String.Equals(mstrCurrentFolderPath, strSubFolderName) Then
                        SearchSubFilePermissions(strSearchServer, strSubFolderName, blnHideIdenticalPermissons)
                    End If
                Next
            End If
        Catch ex As Exception
            'Handling if file access denied.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "SearchSubFilePermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchSubFilePermissions")
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Method to store listed folder permissions in search share file permission table
    ''' </summary>
    ''' <param name="strSearchServer">Server Name</param>
    ''' <param name="strFilePath">Folder Path</param>
    ''' <param name="bolHideIdenticalPermission">Boolean Value to check hide identical permission option is checked by user</param>
    ''' <remarks></remarks>
    Private Sub SearchSubFilePermissions(ByVal strSearchServer As String, ByVal strFilePath As String, ByVal bolHideIdenticalPermission As Boolean)
        Dim CurrentRule As System.Security.AccessControl.AuthorizationRule = Nothing
        Dim AccessRules As System.Security.AccessControl.AuthorizationRuleCollection = Nothing
        Dim FileSecurity As System.Security.AccessControl.FileSecurity = Nothing
        Dim strName As String = String.Empty
        Dim binarySr As Object = Nothing
        Dim strUserName As String = String.Empty
        Dim OwnerSid As String = String.Empty
        Dim strFileName As String = String.Empty
        Dim strShareName As String = String.Empty
        Dim strType As String = String.Empty
        Dim strPermissions As String = String.Empty
        Dim strAppliedStatus As String = strPermissions
        Dim strACEType As String = String.Empty
        Dim strInherited As String = String.Empty
        Dim strObjectType As String = String.Empty
        Dim strOldServerName As String = String.Empty
        Try
            'Get system.security.accesscontrol.filesecurity seach filepath
            FileSecurity = IO.File.GetAccessControl(strFilePath)
            'Get list of accessrules
            AccessRules = FileSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
            'Get Special Permissions for each account
            GetFileOwnerName(FileSecurity, strSearchServer, strPermissions)
            'Get file type
            CheckResourceType(strFilePath, strType)
            'To get shareName from parent folder path
            strShareName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            'store last part of the share path as share name
            strShareName = Path.GetFileName(strShareName)

            If strType = TYPE_FILE Then ' File type
                GetShareFolderNameFromUNCPathForFile(strFilePath, strName)
                'Get Shared file name
                strFileName = Path.GetFileName(strName)
            ElseIf strType = TYPE_FOLDER Then ' Folder Type
                'Same folder string name for parent and child
                If String.Equals(mstrCurrentFolderPath, strFilePath) Then
                    'Get parent folder
                    strName = mstrCurrentFolderPath
                    'Get shared folder name
                    strFileName = GetShareFolderNameFromUNCPath(strFilePath)
                    strFileName = Path.GetFileName(strFileName)
                Else
                    'Get parent folder for its child folder
                    strName = GetShareFolderNameFromUNCPath(strFilePath)
                    strName = Path.GetDirectoryName(strName)
                    strName = "\\" & strName
                    'Get shared file name
                    strFileName = GetShareFolderNameFromUNCPath(strFilePath)
                    strFileName = Path.GetFileName(strFileName)
                End If
            End If

            If IsInteractive = "N" Then
                'Print Objects file path on statusvalidator file
                ValidatorInfo.OpenStream.WriteLine(strFilePath)
                WriteToStatusFile(ValidatorInfo, strFilePath)
            End If

            If Not IsEqualACE_File(strFilePath) Then
                'Store Advance File Permission to table
                If StoreSearchProperties(MainTable, strSearchServer, strShareName, strFileName, strFilePath, strPermissions, strType, "") Then
                    'Find each account permissions to store permission in report result table
                    If strType = TYPE_FILE Then
                        'Get account list for objects [folder/file]
                        SeperatePrincipalsFromAceListUsingDictionary_FILE(strShareName, strFileName, strFilePath, strSearchServer, strPermissions)
                    Else
                        'Get account list for objects [folder/file]
                        SeperatePrincipalsFromAceListUsingDictionaryForShare(strShareName, strFileName, strFilePath, strSearchServer, strPermissions)
                    End If
                End If
            Else
                'Check Hide Identical Permissions Selected
                If bolHideIdenticalPermission = False Then
                    'Assign same as parent value
                    strACEType = SAME_AS_PARENT
                    strAppliedStatus = SAME_AS_PARENT
                    strInherited = YES
                    'Insert Advanced NTFS permission same as parent values for each object [Parent/Child] 
                    StoreSearchProperties(MainTable, strSearchServer, strShareName, strFileName, strFilePath, strPermissions, strType, "")

                    ' Store special permission for each user account in result table
                    StoreSearchBasicPermission(strAppliedStatus, strShareName, strFileName, strFilePath, strSearchServer, strACEType, "", "", strInherited, strType)
                End If
            End If
        Catch ex As Exception
            'Handling if file access denied.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "GetFileListedPermission")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", " GetFileListedPermission")
            End If
        Finally
            FileSecurity = Nothing
            AccessRules = Nothing
            strName = Nothing
            strFileName = Nothing
            strACEType = Nothing
            strObjectType = Nothing
            strInherited = Nothing
            strAppliedStatus = Nothing
        End Try
    End Sub

#End Region

End Class
