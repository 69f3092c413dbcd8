Imports System.IO
Imports System.Security.AccessControl

Imports ARKWECommon.mGlob
Imports ARKWECommon.mDbOperation
Imports ARKWECommon.mCollection

Partial Public Class BuiltinReports

#Region "Class level variables"

    'Holds the owner of the last processed file
    Private strLastFileOwner As String
    'Holds the last processed permission
    Private strLastPermission As String
    'Holds the path of the share folder currently processed
    'Holds the name of the main table in which the data is to be written
    Private strMainTableName As String
    'Holds the name of the file access table
    Private strFileAccessTableName As String

    'Values written for the permission columns
    ' <summary>
    ' YES is written as the action for the same-as-parent rows.
    ' </summary>


    'Dictionary variable to store the essentialpermissions of the folder
    Private m_allAccountsDictionary As Dictionary(Of String, List(Of String))
#End Region

#Region "Search Share Permissions"

#Region "Search File and Folder permissions "

    'SearchShareFileAuditPermissions()
    ''' <summary>
    ''' Purpose     :   Finds the permission of the files and folders in the share 
    ''' Parameters  :   varShareFoldersList - one-dimensional array holding the paths of the shares 
    '''                 varEnumShareFolderslevel - variant array holding the boolean to define whether share folder level values are to be extracted
    '''                 varSubFolderlevelList - variant array holding the sublevels of the subfolders to be extracted should vary for each share
    '''                 strTableName - String which holds the name of the table in which the data is to be written
    '''                 blnHideIdenticalPermissons - boolean variable to know whether to hide the identical permissions
    ''' </summary>
    Public Sub SearchShareFileAuditPermissions(ByVal varShareFoldersList() As Object, ByVal varEnumShareFolderslevel() As Object, _
                                               ByVal varSubFolderlevelList() As Object, ByVal strTableName1 As String, ByVal strTableName2 As String, _
                                               ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList() As Object)
        Dim strCurrentServerName As String
        Dim intCounter As Integer

        strCurrentServerName = String.Empty

        Try
            strMainTableName = strTableName1
            strFileAccessTableName = strTableName2

            'Set the variable to check the type of Report
            IsAuditReport = True

            For intCounter = 0 To varShareFoldersList.GetUpperBound(0) - 1 Step 1
                'Set the module level variable to the server to which the share belongs
                strCurrentServerName = GetServerNameFromUNCPath(varShareFoldersList(intCounter))

                ' The cached domain values and the last owner and permission are cleared only when
                ' this share is on a different server than the assigned one. Shares on the same
                ' server reuse them.
                If String.Compare(strCurrentServerName, AssignedServerName) <> 0 Then
                    'Reset some Values in the module level variable
                    AssignedDomainController = String.Empty
                    AssignedServerName = String.Empty
                    AssignedDomainName = String.Empty

                    strLastFileOwner = String.Empty
                    strLastPermission = String.Empty
                End If

                'Get the dictionary object of all the permission for the folder
                mSearchAccounts = GetAccountsToSearch(ReportName)

                ' The level, sublevel and domain arrays are read at the same index as the share
                ' list, so all four must stay in the same order. A value that CBool or CLng cannot
                ' convert throws.
                ProcessDirectoryPathForFileAudit(strCurrentServerName, varShareFoldersList(intCounter), CBool(varEnumShareFolderslevel(intCounter)), CLng(varSubFolderlevelList(intCounter)), blnHideIdenticalPermissons, varShareDomainList(intCounter))
            Next
        Catch ex As Exception
            ' Any failure ends the loop, so the shares after the failing one are not processed.
            ' The error is only logged, not rethrown.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchShareFilePermissions")
        End Try
    End Sub

    'ProcessDirectoryPathForFileAudit()
    ''' <summary>
    ''' purpose     :   Function to find the file and folder permissions
    ''' parameters  :   strCurrentServer - string variable which holds the name of the server 
    '''                 strFolderName - string variable which holds the names of the share
    '''                 isEnumShareFolderLevel(boolean) - true if the user wants to extract the permissions of the share directory
    '''                 lngSublevels(long) - contains the sub level which is to be extracted by the user
    '''                 blnHideIdenticalPermissions(boolean) - elimates the parent if tno identical permissions found
    '''                 strShareDomain(string) - contains the domains to which the server or domain name is in
    ''' </summary>
    Private Sub ProcessDirectoryPathForFileAudit(ByVal strCurrentServer As String, ByVal strFolderName As String, _
                                            ByVal isEnumShareFolderLevel As Boolean, ByVal lngSublevels As Long, _
                                            ByVal blnHideIdenticalPermissions As Boolean, ByVal strShareDomain As String)
        Dim blnIsPresent As Boolean
        Dim aclFullACL As Object
        Dim aclCurrentMainDirectoryACLs As Object
        Dim varReturnObject As Object
        Dim arlPathsList As New List(Of String)

        Dim strCurrentFileDirectoryName As String


        'Initialise the state variables with the default values
        blnIsPresent = False
        aclFullACL = Nothing 'Marked Nothing as it complains about value not being initialised each time
        aclCurrentMainDirectoryACLs = Nothing
        varReturnObject = Nothing

        'code added to rule out the difference between server and domian permision while creating share 
        'from domian computers
        strCurrentFileDirectoryName = String.Empty

        Try
            'Insert the folder entry
            mstrCurrentFolderPath = strFolderName

            ' The share's own entry is written before any of its permissions are read. If reading
            ' fails, the entry is still present.
            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)

            'Identify the audit permissions of the share folder
            CurrentPermission(strCurrentServer, mstrCurrentFolderPath, blnHideIdenticalPermissions)

            'If no sublevels are requested then process the directory with its files
            If lngSublevels = 0 Then

                ' With no sublevels, the share is handled together with its files. With one or
                ' more sublevels, only the folders found down to that depth are handled.
                ProcessDirectoryWithFileForAudit(mstrCurrentFolderPath, strCurrentServer, blnHideIdenticalPermissions, isEnumShareFolderLevel)
            Else
                ' Fills arlPathsList with the folders under the share, down to lngSublevels
                ' levels.
                FindSubFileLevelsPermissions(strFolderName, lngSublevels, arlPathsList)

                For Each strCurrentFileDirectoryName In arlPathsList
                    ' Only the last segment of each subfolder path is passed. For example,
                    ' "\\srv\share\a\b" gives "b".
                    ShowStatus(mstrCurrentFolderPath, Path.GetFileName(strCurrentFileDirectoryName), "", False)

                    ' The share root was already processed before the loop. If the list holds it,
                    ' it is skipped so it does not get a second set of rows.
                    If Not String.Equals(mstrCurrentFolderPath, strCurrentFileDirectoryName) Then
                        CurrentPermission(strCurrentServer, strCurrentFileDirectoryName, blnHideIdenticalPermissions)
                    End If
                Next

            End If
        Catch ex As Exception
            ' A failure here stops the rest of this share's subfolders, but not the other shares,
            ' because the error is caught and not rethrown. Error number 5 is logged with a fixed
            ' message.
            If (Err.Number = 5) Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "SearchSubFilePermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchSubFilePermissions")
            End If
        Finally
        End Try
    End Sub

    'CurrentPermission()
    ''' <summary>
    ''' purpose     :   Function to find the file or folder permission for every directory under the srelevent share 
    ''' parameters  :   strCurrentServer (string) - Holds the name of the server which has to be extracted
    '''                 strFileAuditDirectoryParentName (string) - Holds the name of the parent directory which is extracted
    '''                 isEnumShareFolderLevel (boolean) - true if the user wants to extract the permissions for the share directory
    ''' </summary>
    Private Sub CurrentPermission(ByVal strCurrentServer As String, ByVal strFileAuditDirectoryParentName As String, ByVal isEnumShareFolderLevel As Boolean)
        Dim aclFullACL As FileSecurity
        Dim aclCurrentMainDirectoryACLs As Object
        Dim varReturnObject As Object
        Dim arlACLList As AuthorizationRuleCollection

        Dim strParentDirectoryName As String
        Dim strAuditDirectoryName As String
        Dim strAuditType As String

        Dim strVariableFromACL As String

        Dim strShareFolderName As String
        Dim strShareServerName As String

        Dim strIsExplicit As String
        Dim strAccessMask As String
        Dim strAction As String
        Dim strPermissionOwner As String = String.Empty


        'Initialise the variables
        aclFullACL = Nothing
        aclCurrentMainDirectoryACLs = Nothing
        varReturnObject = Nothing
        arlACLList = Nothing

        strParentDirectoryName = String.Empty
        strAuditDirectoryName = String.Empty
        strAuditType = String.Empty
        strVariableFromACL = String.Empty
        strShareFolderName = String.Empty
        strShareServerName = String.Empty
        strIsExplicit = String.Empty
        strAccessMask = String.Empty
        strAction = String.Empty

        Try
            ' Reading the audit section needs the security privilege; without it this call throws,
            ' and the item is only logged and written nowhere.
            aclFullACL = File.GetAccessControl(strFileAuditDirectoryParentName, AccessControlSections.Audit Or AccessControlSections.Owner)

            ' Explicit and inherited rules are both included, and identities come back as SIDs, so
            ' no account name lookup is done here.
            arlACLList = aclFullACL.GetAuditRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            GetFileOwnerName(aclFullACL, strCurrentServer, strPermissionOwner)

            'Added code to get if its a folder or a file
            CheckResourceType(strFileAuditDirectoryParentName, strAuditType)

            ' Shifted here shareFolder name extraction
            strShareFolderName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            ' Only the last segment of the share path is kept as the share name.
            strShareFolderName = Path.GetFileName(strShareFolderName)

            ' If CheckResourceType sets neither type, both names stay empty but the row is still
            ' written with them.
            If strAuditType = TYPE_FILE Then
                GetShareFolderNameFromUNCPathForFile(strFileAuditDirectoryParentName, strParentDirectoryName)
                strAuditDirectoryName = Path.GetFileName(strParentDirectoryName)
            ElseIf strAuditType = TYPE_FOLDER Then

                ' Added the code to deal with user properties of folder not having parents
                If String.Equals(mstrCurrentFolderPath, strFileAuditDirectoryParentName) Then
                    ' The share root has no parent inside the share, so it is recorded as its own
                    ' parent.
                    strParentDirectoryName = mstrCurrentFolderPath
                    strAuditDirectoryName = GetShareFolderNameFromUNCPath(strFileAuditDirectoryParentName)
                    strAuditDirectoryName = Path.GetFileName(strAuditDirectoryName)
                Else
                    strParentDirectoryName = GetShareFolderNameFromUNCPath(strFileAuditDirectoryParentName)
                    ' GetDirectoryName drops the last segment and "\\" is then put in front, so
                    ' the parent is stored in UNC form. For example, a result of "srv\share\a\b"
                    ' gives the parent "\\srv\share\a".
                    strParentDirectoryName = Path.GetDirectoryName(strParentDirectoryName)
                    strParentDirectoryName = "\\" & strParentDirectoryName
                    strAuditDirectoryName = GetShareFolderNameFromUNCPath(strFileAuditDirectoryParentName)
                    strAuditDirectoryName = Path.GetFileName(strAuditDirectoryName)
                End If
            End If
            'now Insert On the basis of filder Type

            'If a folder or file does not exist under it then perform the entries
            If Not IsEqualACEForFileAudit(strFileAuditDirectoryParentName) Then
                ' Audit properties are written only when the main row insert reports success, so a
                ' failed insert leaves no orphan property rows.
                If StoreSearchProperties(MainTable, strCurrentServer, strShareFolderName, strAuditDirectoryName, _
                                           strFileAuditDirectoryParentName, strPermissionOwner, strAuditType, String.Empty) Then

                    If strAuditType = TYPE_FILE Then
                        SeperateBasicandSpecialPermFromAceFileListForConfiguration(strShareFolderName, strAuditDirectoryName, strFileAuditDirectoryParentName, _
                                            strCurrentServer, strPermissionOwner)
                    Else
                        SeperateAuditEntriesFromAceListForFolder(strShareFolderName, strAuditDirectoryName, strFileAuditDirectoryParentName, _
                                          strCurrentServer, strPermissionOwner)
                    End If
                End If
            ElseIf (Not isEnumShareFolderLevel) Then
                ' The item is already recorded under a parent and share-level values are not
                ' requested. Placeholder values are written instead of its own audit rules.
                strAccessMask = SAME_AS_PARENT
                strIsExplicit = SAME_AS_PARENT

                ' Same-as-parent rows carry the placeholder in both the mask and the explicit
                ' column, with empty account fields.
                strAction = YES
                'Insert the folder details 
                StoreSearchProperties(MainTable, strCurrentServer, strShareFolderName, strAuditDirectoryName, _
                                          strFileAuditDirectoryParentName, strPermissionOwner, strAuditType, String.Empty)

                'Insert the Permission of the folder when the user checks out the permission checkbox
                StoreSearchBasicPermission(strIsExplicit, strShareFolderName, strAuditDirectoryName, _
                                                strFileAuditDirectoryParentName, strCurrentServer, strAccessMask, _
                                                String.Empty, String.Empty, strAction, strAuditType)
            End If
        Catch ex As Exception
            If (Err.Number = 5) Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "GetFileListedPermission")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", " GetFileListedPermission")
            End If
        Finally
            'Release all the objects
            aclFullACL = Nothing
            arlACLList = Nothing
            strParentDirectoryName = Nothing
            strAuditDirectoryName = Nothing
            strAccessMask = Nothing
            strVariableFromACL = Nothing
            strAction = Nothing
            strIsExplicit = Nothing
        End Try
    End Sub

#End Region

#End Region

End Class
