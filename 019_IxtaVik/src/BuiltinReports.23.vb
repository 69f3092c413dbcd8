#Region " Namespace Import "

Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports ARKWECommon.Utilities
Imports ARKWECommon.ADConnectionManager

Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.InteropServices


#End Region

Partial Public Class BuiltinReports

#Region " Public Constants "

    ' <summary>
    ' The membership lookup is skipped only when the resolved name equals this text exactly.
    ' </summary>


#End Region

#Region " Private Procedure "

    ''' <summary>
    ''' Processes the access rules of a processed folder collected from the ACE list.
    ''' </summary>
    ''' <param name="strHostName">Host Name.</param>
    ''' <param name="strSubFolderName">Name of the sub folder.</param>
    ''' <param name="strFolderPath">Path of the folder processed.</param>
    ''' <param name="strShareName">Name of the Share folder.</param>
    ''' <param name="strDomain">Domain of the share.</param>
    ''' <remarks>
    ''' 1. The access rules of the folder are fetched from the ACE list and the 
    ''' following processing takes place on each of the Access Rule.
    ''' 2. Gets the Account Name for which the permissions are set based on the SID for 
    ''' the Security Identifier field in the Access Rule.
    ''' 3. The original permission type representing a geenric set of rights is fetched 
    ''' based on the FileSystemRights enum.
    ''' 4. The human comprehensive dacl like access right is fetched based on the 
    ''' original permission type.
    ''' 5. Checks if the rights are inherited from the parent folder.
    ''' 6. Gets the access type of the access rule (Allow/Deny)
    ''' 7. get the type of account (Group/User/WellknownSID) and also the type class 
    ''' characteristic of principal to which the rule is applied
    ''' 8. gets the membership information for the group
    ''' </remarks>
    Private Sub ProcessUserAndGroupsFromAceList(ByRef strHostName As String, ByRef strSubFolderName As String, ByRef strFolderPath As String, ByRef strShareName As String,
                                                ByRef strDomain As String)

        ''' <summary>
        ''' Variable for DirectorySecurity object
        ''' </summary>
        Dim objDirectorySecurity As Security.AccessControl.DirectorySecurity = Nothing

        ''' <summary>
        ''' Variable for AuthorizationRuleCollection object
        ''' </summary>
        Dim objAuthorizationRule As Security.AccessControl.AuthorizationRuleCollection = Nothing

        Dim strTempArray() As String

        Dim strAccountType As String = String.Empty
        Dim strAccountName As String = String.Empty
        Dim strServerName As String = String.Empty
        Dim strAccessMask As String = String.Empty
        Dim strPermissionType As String = String.Empty
        Dim strTempName As String = String.Empty
        ' This is reset before each InterpretAccessMaskBasicRights call so that a split flag from one rule does
        ' not carry into the next.
        Dim blnIsIdentityNameExists As Boolean = False
        ' Despite its name, this holds the GetApplyTo text and is stored in the Apply To column,
        ' not the Inherited column.
        Dim strInheritedFrom As String = String.Empty
        Dim strShareFolderName As String = String.Empty
        ' Despite its name, this holds YES or NO from IsInherited and is stored in the Inherited
        ' column.
        Dim strReputationScore As String = String.Empty
        Dim strType As String = String.Empty
        Dim strSubAccountType As String = String.Empty
        ' This is replaced by the list that GetMemberShipInformation returns for each rule.
        Dim lstUsers As New List(Of String)
        Dim sbMemberName As New StringBuilder
        Dim strADMemberSID As String = String.Empty

        Dim objAuthorizationRuleCol As Security.AccessControl.FileSystemAccessRule
        Dim enmObjectType As ObjectType

        Try

            'Get the server name of the folder
            strServerName = GetServerNameFromUNCPath(strFolderPath)

            ' Resource reports prefix the host with "\\". This value is stored as Host Name and is
            ' also passed to GetMemberShipInformation, so both see the prefixed form.
            If Not IsResourceReport Then
                AssignedServerName = strServerName
            Else
                AssignedServerName = "\\" & strServerName
            End If

            'Get the security identifier
            objDirectorySecurity = Directory.GetAccessControl(strFolderPath)

            'Set all the access rules
            objAuthorizationRule = objDirectorySecurity.GetAccessRules(True, True, GetType(Security.Principal.SecurityIdentifier))

            ' The share name comes from mstrCurrentFolderPath rather than strFolderPath, so every
            ' subfolder row of one share carries the same share name.
            strShareFolderName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            ' Path.GetFileName keeps only the text after the last separator. For example,
            ' "\\srv\Data" becomes "Data".
            strShareFolderName = Path.GetFileName(strShareFolderName)

            'interate though the ace list
            For Each objAuthorizationRuleCol In objAuthorizationRule

                ' Cancellation is checked once per rule before any lookup, so a rule that has
                ' already started still writes its rows unless the split loop below sees the flag.
                g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                If g_blnCancel Then : Exit For : End If

                'Get the account name and the account type
                TranslateAccountSid(CType(objAuthorizationRuleCol.IdentityReference, Security.Principal.SecurityIdentifier), strServerName, strAccountName, strAccountType)

                'Reset the variable
                blnIsIdentityNameExists = False

                'Get the orginal permission type
                strPermissionType = InterpretAccessMaskBasicRights(objAuthorizationRuleCol.FileSystemRights, blnIsIdentityNameExists, strAccessMask)

                'Get the string representing where the permission applies to
                strInheritedFrom = GetApplyTo(objAuthorizationRuleCol.InheritanceFlags, objAuthorizationRuleCol.PropagationFlags, strFolderPath)

                'Check whether the rule is inherited
                If objAuthorizationRuleCol.IsInherited Then
                    ' This YES or NO value is written to the Inherited column.
                    strReputationScore = YES
                Else
                    strReputationScore = NO
                End If

                'Gets the access type
                If objAuthorizationRuleCol.AccessControlType = Security.AccessControl.AccessControlType.Allow Then
                    strType = ALLOW_ONLY
                Else
                    ' Any access type other than Allow is reported as Deny.
                    strType = DENY_ONLY
                End If

                'Group
                If (strAccountType = "Alias" Or strAccountType = "Group") Then
                    ' "Alias" and "Group" are both reported as "Group" and looked up with
                    ' ObjectType.Group.
                    strSubAccountType = "Group"
                    enmObjectType = ObjectType.Group

                    'User
                ElseIf strAccountType = "User" Then
                    strSubAccountType = "User"
                    enmObjectType = ObjectType.User

                    'Wellknown user
                ElseIf strAccountType = "Well Known Sid" Then
                    strSubAccountType = "Well Known Sid"
                Else
                    strSubAccountType = strAccountType
                End If

                'Reset the member text so that it is not carried over from the previous rule
                sbMemberName.Length = 0

                'if membership is checked and the account name is not unknown account and name then 
                'get the group membership iformation
                If IncludeMembership And strAccountName <> UNKNOWN_ACCOUNT And (strSubAccountType = "Group" Or strSubAccountType = "User") Then

                    'clear the list and string
                    lstUsers.Clear()
                    ' The builder is reused across rules, so it is emptied here. Without this,
                    ' member text from earlier rules would accumulate into later rows.
                    sbMemberName.Length = 0

                    lstUsers = GetMemberShipInformation(enmObjectType, strAccountName, AssignedServerName)

                    ' Every member is followed by CRLF, so members "A" and "B" give "A" CRLF "B"
                    ' CRLF with a trailing line break, and an empty list gives "".
                    For Each strGroupMember As String In lstUsers

                        If g_blnCancel Then : Exit For : End If

                        If Not String.IsNullOrEmpty(sbMemberName.ToString()) Then
                            sbMemberName.Append(strGroupMember).Append(vbCrLf)
                        Else
                            sbMemberName.Append(strGroupMember).Append(vbCrLf)
                        End If
                    Next
                End If

                'If membership is not checked then resetting the member of string
                If Not IncludeMembership Then
                    sbMemberName.Clear()
                    ' When membership is off, this text is what lands in the Member of column.
                    sbMemberName.Append("Option not selected")
                End If

                'Checking for SID
                If Not IncludeSID Then
                    strADMemberSID = "Option not selected"
                Else
                    strADMemberSID = objAuthorizationRuleCol.IdentityReference.Value
                End If

                'If the access mask is not split then the permission is written to the output as it is
                If Not blnIsIdentityNameExists Then

                    'Report Type
                    If Not IsResourceReport Then
                        'Store permissions in the existing table
                        StoreFolderSecurityProperties(g_strFolderSecurityTable, AssignedServerName, strShareFolderName,
                               strSubFolderName, strFolderPath, strAccountName, strPermissionType, strReputationScore, strInheritedFrom, strSubAccountType, strType,
                               strADMemberSID, sbMemberName.ToString())
                    Else
                        'Store permissions in the existing table
                        StoreFolderSecurityProperties(g_strFolderSecurityTable, AssignedServerName, strShareFolderName,
                               strSubFolderName, strFolderPath, strAccountName, strPermissionType, strReputationScore, strInheritedFrom, strSubAccountType, strType,
                               strADMemberSID, sbMemberName.ToString())
                    End If
                Else
                    ' InterpretAccessMaskBasicRights returned a "#"-separated list, and each non-empty piece
                    ' becomes its own row with the same account, inheritance, access type, SID and
                    ' member text. For example, "A#B#" splits into "A", "B" and "", which writes
                    ' two rows.
                    strTempArray = Split(strAccessMask, "#")

                    For Each temporaryString As String In strTempArray

                        ' Cancellation is checked for each piece, so a cancelled run can leave one
                        ' rule with only some of its pieces stored.
                        g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                        If g_blnCancel Then : Exit For : End If

                        ' Empty pieces come from leading, trailing or doubled separators and
                        ' produce no row.
                        If Not String.IsNullOrEmpty(temporaryString) Then

                            'write the output here.
                            If Not IsResourceReport Then
                                'Store permissions in the existing table
                                StoreFolderSecurityProperties(g_strFolderSecurityTable, AssignedServerName, strShareFolderName,
                        strSubFolderName, strFolderPath, strAccountName, temporaryString,
                        strReputationScore, strInheritedFrom, strSubAccountType, strType,
                               strADMemberSID, sbMemberName.ToString())
                            Else

                                'Store permissions in the existing table
                                StoreFolderSecurityProperties(g_strFolderSecurityTable, AssignedServerName, strShareFolderName,
                        strSubFolderName, strFolderPath, strAccountName, temporaryString,
                        strReputationScore, strInheritedFrom, strSubAccountType, strType,
                               strADMemberSID, sbMemberName.ToString())

                            End If
                        End If

                    Next
                End If

            Next

        Catch ex As Exception
            ' Any exception, including failure to read the folder's access control, ends the loop
            ' for this folder. Rules not yet written for it are lost, and the caller continues
            ' with the next share.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ProcessUserAndGroupsFromAceList")
        Finally
            'release the objects
            objDirectorySecurity = Nothing
            objAuthorizationRule = Nothing

            strAccountType = Nothing
            strAccountName = Nothing
            strServerName = Nothing
            strAccessMask = Nothing
            strPermissionType = Nothing
            strTempName = Nothing

        End Try
    End Sub

#End Region

#Region " Storage "

#Region " Security Storage "

#Region " DataBase Insert "

#Region " Record Set "

    ''' <summary>
    ''' Stores Basic report in the database for Folder Security option
    ''' </summary>
    ''' <param name="strTable">Table name</param>
    ''' <param name="strServerName">Host Name</param>
    ''' <param name="strShareName">Share Name</param>
    ''' <param name="strSubFolderName">Sub Folder name</param>
    ''' <param name="strFolderPath">Text Path</param>
    ''' <param name="strFolderOwner">Owner of the folder</param>
    ''' <param name="strUserName">User Name</param>
    ''' <param name="strPermission">Permission</param>
    ''' <returns>Boolean value indicating success or failure</returns>
    ''' <remarks>Value will be inserted into DB</remarks>
    Private Function StoreBasicFolderProperties(ByVal strTable As String, ByVal strServerName As String,
                                                ByVal strShareName As String, ByVal strSubFolderName As String, ByVal strFolderPath As String,
                                                ByVal strFolderOwner As String, ByVal strUserName As String, ByVal strPermission As String) As Boolean
        ''' <summary>
        ''' Connection object for database insert
        ''' </summary>
        Dim objConnection As Object = Nothing
        ''' <summary>
        ''' RecordSet object for database insert
        ''' </summary>
        Dim objRecordSet As Object = Nothing
        ''' <summary>
        ''' String to hold the SQL query string
        ''' </summary>
        Dim strSQLTemp As String = String.Empty
        Dim strTempPath As String = String.Empty

        Try

            ' The Access back end writes through a late-bound ADO recordset, while every other
            ' back end goes through the SqlClient insert.
            If ADConnectionManager.BackEndDatabase = DBType.MSACCESS Then

                ' The Folder Path column receives strTempPath, not strFolderPath, so the report
                ' shows whatever GetSharePathFromUNCPathForStoring leaves in it.
                GetSharePathFromUNCPathForStoring(strFolderPath, strTempPath)

                If Not IsValidFileSize(mstrDBServer) Then
                    DatabaseName = SwapDatabase(DatabaseName)
                End If

                'Open the connection
                If OpenConnection(objConnection, mstrDBServer) Then

                    'Intialize the database insert query 
                    strSQLTemp = "SELECT * FROM " & strTable & " Where 1=2"

                    'Open the record set
                    If OpenRecordSet(objRecordSet, strSQLTemp, objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then

                        ' The "Where 1=2" select returns an empty recordset that carries only the
                        ' table's columns, so AddNew appends a row without loading any existing
                        ' rows.
                        objRecordSet.AddNew()
                        'database properties binding
                        objRecordSet("Host Name") = strServerName
                        ' Field names must match the Access column names exactly, including the
                        ' spaces and the hyphen in "Sub-Folders".
                        objRecordSet("Share Name") = strShareName
                        objRecordSet("Sub-Folders") = strSubFolderName
                        objRecordSet("Folder Path") = strTempPath
                        objRecordSet("Owner") = strFolderOwner

                        If Err.Number Then
                            objRecordSet.CancelUpdate()
                            StoreBasicFolderProperties = False
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderProperties-RecordSetStore")
                        End If
                        objRecordSet.Update()
                        StoreBasicFolderProperties = True
                    End If

                End If
            Else
                'Call SQL server to insert all the folder level properties
                StoreBasicFolderProperties = StoreBasicFolderPropertiesInSQL(strTable, strServerName, strShareName, strSubFolderName,
                                                               strFolderPath, strFolderOwner, strUserName, strPermission)

            End If

        Catch ex As Exception
            StoreBasicFolderProperties = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderProperties")
        Finally
            ' The connection is closed even when the recordset could not be opened or the update threw.
            CloseRecordset(objRecordSet, True)
            CloseConnection(objConnection)
            objConnection = Nothing
            objRecordSet = Nothing
            strTempPath = Nothing
        End Try

    End Function

#End Region

#Region " Sql My connection "

    ''' <summary>
    ''' Stores Basic report in the SQL database for Folder Security option
    ''' </summary>
    ''' <param name="strTable">Table name</param>
    ''' <param name="strServerName">Host Name</param>
    ''' <param name="strShareName">Share Name</param>
    ''' <param name="strSubFolderName">Sub Folder name</param>
    ''' <param name="strFolderPath">Text Path</param>
    ''' <param name="strFolderOwner">Owner of the folder</param>
    ''' <param name="strUserName">User Name</param>
    ''' <param name="strPermission">Permission</param>
    ''' <returns>Boolean value indicating success or failure</returns>
    ''' <remarks>Value will be inserted into DB</remarks>
    Private Function StoreBasicFolderPropertiesInSQL(ByVal strTable As String, ByVal strServerName As String,
                                                ByVal strShareName As String, ByVal strSubFolderName As String, ByVal strFolderPath As String,
                                                ByVal strFolderOwner As String, ByVal strUserName As String, ByVal strPermission As String) As Boolean
        ''' <summary>
        ''' Connection object for database insert
        ''' </summary>
        Dim objSqlConnection As New SqlConnection
        ''' <summary>
        ''' Command object for database insert
        ''' </summary>
        Dim objSqlCommand As SqlCommand

        ''' <summary>
        ''' String to hold the SQL query string
        ''' </summary>
        Dim strSQLTemp As String = String.Empty
        Dim strTempPath As String = String.Empty

        Try
            Err.Number = 0
            GetSharePathFromUNCPathForStoring(strFolderPath, strTempPath)

            'Intialize the database insert query 
            strSQLTemp = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTable & " Where 1=2"

            If OpenSQLConnection(objSqlConnection, ADConnectionManager.GetSQLDBName()) Then

                ' This insert has no column list, so the five parameters must match the table's
                ' column count and order exactly. A table with an extra or reordered column makes
                ' this statement fail or put values in the wrong columns.
                Dim strSQLInsert As String = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTable &
                                             " values (@HostName,@ShareName,@SubFolders,@FolderPath,@Owner)"

                objSqlCommand = New SqlCommand(strSQLInsert, objSqlConnection)
                ' Nothing is replaced with an empty string because a parameter whose value is
                ' Nothing is reported as not supplied by SqlClient. As a result, missing values
                ' are stored as "" and never as NULL.
                objSqlCommand.Parameters.AddWithValue("@HostName", If(strServerName, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@ShareName", If(strShareName, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@SubFolders", If(strSubFolderName, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@FolderPath", If(strTempPath, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@Owner", If(strFolderOwner, String.Empty))
                objSqlCommand.ExecuteNonQuery()


                If Err.Number Then

                    objSqlCommand.Cancel()
                    StoreBasicFolderPropertiesInSQL = False
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InsertfailureStoreBasicFolderPropertiesInSQL")

                End If
                StoreBasicFolderPropertiesInSQL = True

            End If

        Catch ex As Exception
            ' A thrown exception, such as a failed ExecuteNonQuery, lands here and returns False.
            StoreBasicFolderPropertiesInSQL = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderPropertiesInSQL")
        Finally
            ' This runs whether or not OpenSQLConnection succeeded.
            CloseSQLConnection(objSqlConnection, True)
            objSqlConnection = Nothing
            objSqlCommand = Nothing
            strTempPath = Nothing
        End Try

    End Function

#End Region

#Region " Management Functions "

    ''' <summary>
    ''' Stores Basic report in the database for Folder Security option
    ''' </summary>
    ''' <param name="strTable">Table name</param>
    ''' <param name="strServerName">Host Name</param>
    ''' <param name="strShareName">Share Name</param>
    ''' <param name="strSubFolderName">Sub Folder name</param>
    ''' <param name="strFolderPath">Text Path</param>
    ''' <param name="strUserName">User Name</param>
    ''' <param name="strSecurity">Permission</param>
    ''' <param name="strInherited">Inherited</param>
    ''' <param name="stApplyTo">Apply To</param>
    ''' <param name="strAcctype">Account Type</param>
    ''' <param name="strType">type</param>
    ''' <param name="strSID">SID</param>
    ''' <param name="strMemberOf">Member of</param>
    ''' <returns>Boolean value indicating success or failure</returns>
    ''' <remarks>Value will be inserted into DB</remarks>
    Private Function StoreFolderSecurityProperties(ByVal strTable As String, ByVal strServerName As String,
                                       ByVal strShareName As String, ByVal strSubFolderName As String, ByVal strFolderPath As String,
                                                   ByVal strUserName As String, ByVal strSecurity As String, ByVal strInherited As String,
                                                       ByVal stApplyTo As String, ByVal strAcctype As String, ByVal strType As String,
                                       ByVal strSID As String, ByVal strMemberOf As String) As Boolean

        'Connection object for database insert
        Dim objConnection As Object = Nothing
        'RecordSet object for database insert
        Dim objRecordSet As Object = Nothing
        'String to hold the SQL query string
        Dim strSQLTemp As String = String.Empty
        Dim strTempPath As String = String.Empty

        Try

            If ADConnectionManager.BackEndDatabase = DBType.MSACCESS Then
                GetSharePathFromUNCPathForStoring(strFolderPath, strTempPath)

                'Open the connection
                If OpenConnection(objConnection, mstrDBServer) Then

                    'Intialize the database insert query 
                    strSQLTemp = "SELECT * FROM " & strTable & " Where 1=2"

                    'Open the record set
                    If OpenRecordSet(objRecordSet, strSQLTemp, objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then

                        objRecordSet.AddNew()

                        'database properties binding
                        objRecordSet("Host Name") = strServerName
                        ' The detail table uses the Sec-prefixed column names, unlike the basic
                        ' table, so these names and the SQL column list must change together.
                        objRecordSet("SecShareName") = strShareName
                        objRecordSet("SecFolderName") = strSubFolderName
                        objRecordSet("SecFolderPath") = strTempPath
                        objRecordSet("User Name") = strUserName
                        objRecordSet("Security") = strSecurity

                        objRecordSet("Inherited") = strInherited
                        objRecordSet("Apply To") = stApplyTo
                        objRecordSet("Access Type") = strType
                        objRecordSet("SID") = strSID
                        objRecordSet("Account Type") = strAcctype
                        objRecordSet("Member of") = strMemberOf

                        If Err.Number Then
                            StoreFolderSecurityProperties = False
                            objRecordSet.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecurity-Storedata")
                        End If
                        objRecordSet.Update()
                        StoreFolderSecurityProperties = True
                    End If

                End If
            Else
                'Call SQL server to insert all the folder level properties
                StoreFolderSecurityProperties = StoreFolderSecurityPropertiesInSQL(strTable, strServerName, strShareName, strSubFolderName,
                                                             strFolderPath, strUserName, strSecurity, strInherited, stApplyTo, strAcctype,
                                                    strType, strSID, strMemberOf)

            End If

        Catch ex As Exception
            ' If the exception occurs before any assignment, the function returns False, the
            ' Boolean default.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecurity")
        Finally
            If objRecordSet IsNot Nothing Then CloseRecordset(objRecordSet, True)
            If objConnection IsNot Nothing Then CloseConnection(objConnection)
            objConnection = Nothing
            objRecordSet = Nothing
            strTempPath = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores Basic report in the SQL database for Folder Security option
    ''' </summary>
    ''' <param name="strTable">Table name</param>
    ''' <param name="strServerName">Host Name</param>
    ''' <param name="strShareName">Share Name</param>
    ''' <param name="strSubFolderName">Sub Folder name</param>
    ''' <param name="strFolderPath">Text Path</param>
    ''' <param name="strUserName">User Name</param>
    ''' <param name="strSecurity">Permission</param>
    ''' <param name="strInherited">Inherited</param>
    ''' <param name="stApplyTo">Apply To</param>
    ''' <param name="strAcctype">Account Type</param>
    ''' <param name="strType">type</param>
    ''' <param name="strSID">SID</param>
    ''' <param name="strMemberOf">Member of</param>
    ''' <returns>Boolean value indicating success or failure</returns>
    ''' <remarks>Value will be inserted into DB</remarks>
    Private Function StoreFolderSecurityPropertiesInSQL(ByVal strTable As String, ByVal strServerName As String,
                                   ByVal strShareName As String, ByVal strSubFolderName As String, ByVal strFolderPath As String,
                                               ByVal strUserName As String, ByVal strSecurity As String, ByVal strInherited As String,
                                                   ByVal stApplyTo As String, ByVal strAcctype As String, ByVal strType As String,
                                  ByVal strSID As String, ByVal strMemberOf As String) As Boolean

        ''' <summary>
        ''' Connection object for database insert
        ''' </summary>
        Dim objSqlConnection As New SqlConnection
        ''' <summary>
        ''' Command object for database insert
        ''' </summary>
        Dim objSqlCommand As SqlCommand

        ''' <summary>
        ''' String to hold the SQL query string
        ''' </summary>
        Dim strSQLTemp As String = String.Empty
        Dim strTempPath As String = String.Empty
        Dim strSQLInsert As String = String.Empty

        Try
            GetSharePathFromUNCPathForStoring(strFolderPath, strTempPath)

            'Intialize the database insert query 
            strSQLTemp = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTable & " Where 1=2"

            If OpenSQLConnection(objSqlConnection, ADConnectionManager.GetSQLDBName()) Then

                ' This insert names its columns, so the column order in the table does not matter
                ' here, but each bracketed name must exist in the table.
                strSQLInsert = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & strTable & "([Host Name],[SecShareName],[SecFolderName],[SecFolderPath],[User Name],[Security] ,[Inherited],[Apply To],[Access Type],[SID],[Account Type],[Member of]) values (" &
                                            "@HostName,@SecShareName,@SecFolderName,@SecFolderPath,@UserName," &
                                            "@Security,@Inherited,@ApplyTo,@AccessType,@SID," &
                                            "@AccountType,@MemberOf )"

                objSqlCommand = New SqlCommand(strSQLInsert, objSqlConnection)
                objSqlCommand.Parameters.AddWithValue("@HostName", If(strServerName, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@SecShareName", If(strShareName, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@SecFolderName", If(strSubFolderName, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@SecFolderPath", If(strTempPath, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@UserName", If(strUserName, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@Security", If(strSecurity, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@Inherited", If(strInherited, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@ApplyTo", If(stApplyTo, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@AccessType", If(strType, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@SID", If(strSID, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@AccountType", If(strAcctype, String.Empty))
                objSqlCommand.Parameters.AddWithValue("@MemberOf", If(strMemberOf, String.Empty))
                objSqlCommand.ExecuteNonQuery()

                If Err.Number Then
                    StoreFolderSecurityPropertiesInSQL = False
                    objSqlCommand.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecuritySQL")
                End If
                StoreFolderSecurityPropertiesInSQL = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecuritySQL")
        Finally
            CloseSQLConnection(objSqlConnection, True)
            objSqlConnection = Nothing
            objSqlCommand = Nothing
            strTempPath = Nothing
        End Try


    End Function

#End Region

#End Region

#End Region

#End Region


#Region " Public Procedures "

    ''' <summary>
    ''' Gets the folder Security information for the specified share folders with or without subfolders list
    ''' </summary>
    ''' <param name="varShareFoldersList">List of share folders to be processed.</param>
    ''' <param name="varEnumShareFolderslevel">List of boolean values depicting Include subfolders.</param>
    ''' <param name="varSubFolderlevelList">List of subfolder level for which the report is to be 
    ''' generated for the corresponding share folder.</param>
    ''' <param name="strTableName1">Table where the BasicFolder permissions are to be stored.</param>
    ''' <param name="strTableName2">Table where the detailed permissions are to be stored.</param>
    ''' <param name="blnHideIdenticalPermissons">Represents whether to write all access rules or 
    ''' only non-inherited access rules.</param>
    ''' <param name="varShareDomainList">List of domains of the share folders.</param>
    ''' <remarks>
    ''' 1. Iterate thtough the list of share folders and following processing 
    ''' is done:
    '''   1.a. Get the UNC paths's server name.
    '''   1.b. Check if the server has already been processed to avoid repetition of the 
    '''        same session for different shares of a single server.
    '''   1.c. The collection if security information for the specified folders is done 
    '''        through the Private Method ProcessUserAndGroupsFromAceList.
    '''</remarks>
    Public Sub GetSharePermisisonsForFiles(ByVal varShareFoldersList As Object(),
                                                 ByVal varEnumShareFolderslevel As Object(),
                                                 ByVal varSubFolderlevelList As Object(),
                                                 strTableName1 As String,
                                                 strTableName2 As String,
                                                 ByVal blnHideIdenticalPermissons As Boolean,
                                                 ByVal varShareDomainList As Object())

        ''' <summary>
        ''' Variable for total number of items
        ''' </summary>
        Dim intTotalItems As Integer

        ''' <summary>
        ''' List to hold server names of processes servers.
        ''' </summary>
        Dim lstProcessedServers As List(Of String)

        Dim strTempServerName As String = String.Empty
        Dim strUserName As String
        Dim strPassword As String

        'Initialize list
        lstProcessedServers = Nothing

        Dim intLoopVar As Integer
        Dim intCount As Integer

        Dim lngRet As Integer



        Try

            'Reset the value of constants to the passed table names
            g_strMainTable = strTableName1
            ' The table names are kept in fields because the per-rule storage calls read them from
            ' there rather than from parameters.
            g_strFolderSecurityTable = strTableName2

            'Get the path of the report database
            mstrDBServer = CurrentPath("ARKBR.ark")
            'initialize the list object
            lstProcessedServers = New List(Of String)


            ' In schedule mode, the worker's progress and cancellation settings are left as they
            ' are.
            If Not objProcessingDlg.IsScheduleMode Then
                'Allow reporting the progress of the collection
                ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True

                'Allow cancellation of the background collection of information
                ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            End If


            ' The count of all entries is the progress denominator.
            intTotalItems = varShareFoldersList.Count

            For intLoopVar = 0 To varShareFoldersList.GetUpperBound(0) - 1

                ' Cancellation is checked before each share; a share already in progress stops at
                ' its own per-rule checks.
                g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                If g_blnCancel Then : Exit For : End If

                ' This is the one-based numerator for progress. For example, the third share
                ' reports SetProgress(3, intTotalItems).
                intCount += 1


                strTempServerName = GetServerNameFromUNCPath(CStr(varShareFoldersList(intLoopVar)))
                ' Sessions are opened only when IsInteractive is exactly "Y". In any other mode,
                ' the folders are read without EstablishSession.
                If IsInteractive = "Y" Then
                    ' One session is opened per server, and later shares on the same server reuse
                    ' it. Contains compares case-sensitively, so "SRV" and "srv" count as two
                    ' servers.
                    If Not lstProcessedServers.Contains(strTempServerName) Then
                        'Get the username and password of the current domain
                        GetUserNamePasswordForDomain(varShareDomainList(intLoopVar), strUserName, strPassword)
                        ' The server is added to the list after this call, so the Finally block
                        ' calls RemoveSession for it.
                        EstablishSession(strTempServerName, strUserName, strPassword, lngRet, 0)

                        'Add the servers to the list once they are processed
                        lstProcessedServers.Add(strTempServerName)
                    End If
                End If

                ' The four arrays are parallel and are indexed by the same position. A value that
                ' CBool, CLng or CStr cannot convert throws, and that ends the whole run.
                GetListedSubFilePermissions(strTempServerName,
                                                 CStr(varShareFoldersList(intLoopVar)),
                                                 CBool(varEnumShareFolderslevel(intLoopVar)),
                                                 CLng(varSubFolderlevelList(intLoopVar)),
                                                 blnHideIdenticalPermissons,
                                                 CStr(varShareDomainList(intLoopVar)))

                ' Progress is reported after the share has been processed, not before.
                objProcessingDlg.SetProgress(intCount, intTotalItems)

            Next

        Catch ex As Exception
            ' An exception here stops processing of all remaining shares; only the session cleanup
            ' below still runs.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSharePermissionsForFiles")
        Finally
            ' Sessions are removed in Finally so they are closed after cancellation or an
            ' exception as well. lngRet is overwritten by each call.
            If Not lstProcessedServers Is Nothing Then
                For Each strServer As String In lstProcessedServers
                    RemoveSession(strServer, lngRet)
                Next
            End If
            lstProcessedServers = Nothing
        End Try
    End Sub

#End Region

End Class
