#Region "Imports"
Imports Microsoft.VisualBasic
Imports System
Imports System.Management
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices 'Terminal Service
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.String
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports IxtaVik.ProcessingDlg
Imports ARKWECommon
#End Region

Partial Public Class BuiltinReports

    Dim DomainUserName, DomainUserPassword As String
    Dim bReportCollectionCanceled As Boolean
    Dim bOnlyLocalAccInNetwork As Boolean

#Region "Checks the whether the custom user is member of local custom group"
    ''' <summary>
    ''' Checks the whether the custom user is member of local custom group
    ''' </summary>
    ''' <param name="ServerName"></param>
    ''' <param name="GroupName"></param>
    ''' <param name="UserName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckLocalCustomGroupMemberhip(ByVal ServerName As String, ByVal GroupName As String, ByVal UserName As String) As Boolean
        Dim entriesread As Integer
        Dim hresult As Boolean = False
        Dim totalentries As Integer
        Dim resumehandle As IntPtr = Nothing
        Dim bufPtr As IntPtr = Nothing
        Dim pReturn As IntPtr
        Dim lmStruct As LOCALGROUP_MEMBERS_INFO_3
        Dim receivebuf As Integer
        Try
            receivebuf = NetGroupGetUsers(ServerName, GroupName, 0, bufPtr, -1, entriesread, totalentries, resumehandle)
            If receivebuf = 5 Then
                If (CheckSessionStatus(ServerName, IsInteractive) = False) Then
                    Exit Function
                End If
                If IsRegistryAccessAllowed(ServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                    'checks for local groups in local server
                    Dim StructSize1 As Integer = 0
                    Dim iter2 As Integer
                    receivebuf = NetGroupGetUsers(ServerName, GroupName, 0, bufPtr, -1, entriesread, totalentries, resumehandle)
                    If receivebuf = 0 Then
                        For iter2 = 0 To entriesread - 1
                            pReturn = New System.IntPtr(bufPtr.ToInt64() + StructSize1)
                            lmStruct = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(pReturn, GetType(LOCALGROUP_MEMBERS_INFO_3)), LOCALGROUP_MEMBERS_INFO_3)
                            StructSize1 += Marshal.SizeOf(GetType(LOCALGROUP_MEMBERS_INFO_3))
                            If String.Equals(lmStruct.strname, UserName) Then
                                hresult = True
                                Exit For
                            End If
                        Next
                    End If
                    NetApiBufferFree(bufPtr)
                End If
            Else
                Dim StructSize As Integer = 0
                Dim iter1 As Integer
                NetApiBufferFree(bufPtr)
                bufPtr = IntPtr.Zero
                receivebuf = NetGroupGetUsers(ServerName, GroupName, 0, bufPtr, -1, entriesread, totalentries, resumehandle)
                If receivebuf = 0 Then
                    For iter1 = 0 To entriesread - 1
                        pReturn = New System.IntPtr(bufPtr.ToInt64() + StructSize)
                        lmStruct = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(pReturn, GetType(LOCALGROUP_MEMBERS_INFO_3)), LOCALGROUP_MEMBERS_INFO_3)
                        StructSize += Marshal.SizeOf(GetType(LOCALGROUP_MEMBERS_INFO_3))
                        If String.Equals(lmStruct.strname, UserName) Then
                            hresult = True
                            Exit For
                        End If
                    Next
                End If
                NetApiBufferFree(bufPtr)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CheckLocalCustomGroupMemberhip")
        End Try
        Return hresult
    End Function
#End Region


#Region "Checks whether the users is member of the builtin groups"
    ''' <summary>
    ''' Checks whether the users is member of the builtin groups
    ''' </summary>
    ''' <param name="Servername"></param>
    ''' <param name="username"></param>
    ''' <param name="ReferenceGroupName"></param>
    ''' <param name="tempgroupname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckBultinGroupMembership(ByVal Servername As String, ByVal username As String, ByVal ReferenceGroupName As String, ByVal tempgroupname As String) As Boolean
        Dim nEntries As Integer
        Dim bufptr As New IntPtr()
        Dim total As Integer
        Dim retval As Integer
        Dim iter As Integer
        Dim StructSize As Integer = 0
        Dim groupInfo As LOCALGROUP_USERS_INFO_0
        Dim found As Boolean = False
        Try
            retval = NetUserGetLocalGroups(Servername, username, 0, 1, bufptr, 1024, nEntries, total)
            'Retry checks for local groups in remote server
            If retval = 5 Then
                If (CheckSessionStatus(Servername, IsInteractive) = False) Then
                    Exit Function
                End If
                If IsRegistryAccessAllowed(Servername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                    'checks for local groups in local server
                    retval = NetUserGetLocalGroups(Servername, username, 0, 1, bufptr, 1024, nEntries, total)
                    If retval = 0 Then
                        If tempgroupname = "Users" Then
                            found = True
                            NetApiBufferFree(bufptr)
                            Return found
                        End If
                        For iter = 0 To nEntries - 1
                            Dim someptr As New IntPtr(bufptr.ToInt64() + StructSize)
                            groupInfo = CType(Marshal.PtrToStructure(someptr, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
                            StructSize += Marshal.SizeOf(GetType(LOCALGROUP_USERS_INFO_0))
                            If tempgroupname = "Users" Then
                                found = True
                                Exit For
                            End If
                            If String.Equals(groupInfo.GroupName, tempgroupname) Then
                                found = True
                                Exit For
                            End If
                        Next
                        NetApiBufferFree(bufptr)
                    End If
                Else
                    Exit Function
                End If
            Else
                NetApiBufferFree(bufptr)
                bufptr = IntPtr.Zero
                retval = NetUserGetLocalGroups(Servername, username, 0, 1, bufptr, 1024, nEntries, total)
                If retval = 0 Then
                    If tempgroupname = "Users" Then
                        found = True
                        NetApiBufferFree(bufptr)
                        Return found
                    End If
                    For iter = 0 To nEntries - 1
                        Dim someptr As New IntPtr(bufptr.ToInt64() + StructSize)
                        groupInfo = CType(Marshal.PtrToStructure(someptr, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
                        StructSize += Marshal.SizeOf(GetType(LOCALGROUP_USERS_INFO_0))

                        If tempgroupname = "Users" Then
                            found = True
                            Exit For
                        End If
                        If String.Equals(groupInfo.GroupName, tempgroupname) Then
                            found = True
                            Exit For
                        End If
                    Next
                    NetApiBufferFree(bufptr)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CheckBultinGroupMembership")
        End Try
        Return found
    End Function
#End Region

    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        bReportCollectionCanceled = True
    End Sub

#Region "Checks the builtin group is an member of builtin admins"
    ''' <summary>
    ''' Checks the builtin group is an member of builtin admins
    ''' </summary>
    ''' <param name="CurrentGroupSID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsGroupMemberOfAdminstrator(ByVal CurrentGroupSID As String) As Boolean
        Dim grouptymm As Integer
        Dim BistrAdminGroupSID As String = String.Empty
        Dim BistrAdminSID As String = String.Empty
        Dim temgroupto As String = String.Empty
        Dim result As Object
        Dim groupent As System.DirectoryServices.DirectoryEntry
        Dim igtfd As Integer = 0
        Dim admintoken As Integer = 0
        Dim BistrAdminSIDLocalizedgroup As String = String.Empty
        Try
            If AssignedServerName = AssignedDomainController Then
                ''Get the group information for the current group SID.
                TranslateAccountSidWithoutType(CurrentGroupSID, AssignedServerName, BistrAdminSIDLocalizedgroup)
                ''Get the builtin Administrators information from path.
                BistrAdminGroupSID = GetAccountSid("BUILTIN/ADMINISTRATORS", AssignedServerName)

                ''If the SID information for the builtin admin path is available.
                If Not BistrAdminGroupSID = "" Then
                    temgroupto = GetAccountSid(BistrAdminSIDLocalizedgroup, AssignedServerName)
                    If Not temgroupto = "" Then
                        ''Get GroupToken value for the admin group SID.
                        GetGroupTokenFrompath(BistrAdminGroupSID, admintoken)
                        ''Get GroupToken value for the admin team
                        GetGroupTokenFrompath(temgroupto, igtfd)
                        ''Checks admin group value and admin token value cannot be empty.
                        If Not (admintoken = 0 And igtfd = 0) Then
                            ''Checks the admin groupSID c and builtin user SID token values are same.
                            If admintoken = igtfd Then
                                IsGroupMemberOfAdminstrator = True
                                Exit Function
                            End If
                        End If
                        ''Get builtin admin group type from path.
                        GetGroupTypeFromPath(BistrAdminGroupSID, grouptymm)

                        If (grouptymm <> 2) Then
                            ''Checks the alternate credentials
                            If (bOnlyLocalAccInNetwork) Then
                                groupent = New System.DirectoryServices.DirectoryEntry(BistrAdminGroupSID)
                            Else
                                groupent = New System.DirectoryServices.DirectoryEntry(BistrAdminGroupSID, DomainUserName, DomainUserPassword)
                            End If
                            result = groupent.Invoke("ismember", New Object() {temgroupto})

                            ''If the group is a member of admin then it returns true.
                            If result = True Then
                                IsGroupMemberOfAdminstrator = True
                                Exit Function
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsGroupMemberOfAdminstrator")
        Finally
            result = Nothing
            temgroupto = Nothing
            BistrAdminGroupSID = Nothing
            BistrAdminSID = Nothing
            If groupent IsNot Nothing Then groupent.Dispose()
            groupent = Nothing
        End Try

    End Function
#End Region

#Region "Modify the input string using the source and destinaiton string"
    ''' <summary>
    ''' This function modifies the input string using the given source and destinaiton string.
    ''' </summary>
    ''' <param name="inputstring"></param>
    ''' <param name="sourcestring"></param>
    ''' <param name="DestinationString"></param>
    ''' <returns>It returns the modified string as output.</returns>
    ''' <remarks></remarks>
    Public Function RemoveFirstOccurence(ByVal inputstring As String, ByVal sourcestring As String, ByVal DestinationString As String) As String
        'This function is used to replace the file path.
        Dim fullfilepath As String = String.Empty
        Dim splittext As String = String.Empty
        Dim filepth() As String
        Dim filenamepath As String
        Dim fleng As Integer
        Try
            splittext = inputstring
            ''If input string contains "\" or "/" and does not start with it, split it at the first occurance of the source string
            ''and join the parts again.
            If splittext.Contains("\") Or splittext.Contains("/") Then
                If Not splittext.StartsWith("\") And Not splittext.StartsWith("/") Then
                    filepth = Microsoft.VisualBasic.Strings.Split(splittext, sourcestring, 2, CompareMethod.Text)
                    If Not filepth Is Nothing Then
                        If filepth.Length = 0 Then

                            fullfilepath = filepth(0)
                        Else
                            filenamepath = String.Empty
                            For fleng = 0 To filepth.Length - 1
                                ''Checks if the array value is not empty
                                If Not String.IsNullOrEmpty(filepth(fleng)) Then
                                    '' create new full file path
                                    filenamepath = filenamepath + filepth(fleng)
                                End If
                            Next
                            fullfilepath = filenamepath
                        End If
                    End If
                End If
            End If

            ''if the fullpath file value is empty, return the input string.
            If String.IsNullOrEmpty(fullfilepath) Then
                fullfilepath = inputstring
            End If
        Catch ex As Exception
            ''Write the log history
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "RemoveFirstOccurence")
        End Try
        Return fullfilepath
    End Function
#End Region

#Region "Stores the folder permissons in sql"
    Private Function StoreFolderPropertiesInSQL(ByVal tablename As String, ByVal hostname As String, _
                                                ByVal Sharegroupname As String, ByVal Folderpath As String, _
                                                ByVal Path As String, ByVal owner As String, _
                                                ByVal ModifyTime As String, ByVal Foldersize As String) As Boolean
        'function to insert the folder permission report
        Dim sSQLQuery As String = String.Empty
        Dim sQuery As String = String.Empty
        Dim connectionstring As New SqlConnection
        Dim SqlComref As SqlCommand
        Dim ReceivedOwner As String = String.Empty
        Try
            GetSharePathFromUNCPathForStoring(Path, ReceivedOwner)
            sSQLQuery = "SELECT * FROM [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + " Where 1=2"
            If OpenSQLConnection(connectionstring, "Master") Then
                sQuery = "Insert into [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + " values (" + Quotes(hostname) + "," + _
                                             Quotes(Sharegroupname) + "," + _
                                             Quotes(Folderpath) + "," + _
                                             Quotes(ReceivedOwner) + "," + _
                                             Quotes(owner) + ")"

                SqlComref = New SqlCommand(sQuery, connectionstring)
                Err.Clear()
                SqlComref.ExecuteNonQuery()

                If Err.Number <> 0 Then
                    ''if error, then cancel the sql command and log the error.
                    SqlComref.Cancel()
                    StoreFolderPropertiesInSQL = False
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderPropertiesInSQL")
                Else
                    StoreFolderPropertiesInSQL = True
                End If
            End If
            CloseSQLConnection(connectionstring, True)
            Exit Function
        Catch ex As Exception
            StoreFolderPropertiesInSQL = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderPropertiesInSQL")
            CloseSQLConnection(connectionstring, True)
        Finally
            connectionstring = Nothing
            SqlComref = Nothing
            ReceivedOwner = Nothing
        End Try
    End Function
#End Region

#Region "Function will Store the folder security details"
    ''' <summary>
    ''' Store the folder security details
    ''' </summary>
    ''' <param name="tablename"></param>
    ''' <param name="hostname"></param>
    ''' <param name="Sharegroupname"></param>
    ''' <param name="Foldernmae"></param>
    ''' <param name="Folderpath"></param>
    ''' <param name="usergrouppname"></param>
    ''' <param name="fileperm"></param>
    ''' <param name="permitance"></param>
    ''' <param name="assignedusergroup"></param>
    ''' <param name="PermissionSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StoreFolderSecuritySQL(ByVal tablename As String, ByVal hostname As String, ByVal Sharegroupname As String, ByVal Foldernmae As String, ByVal Folderpath As String, ByVal usergrouppname As String, ByVal fileperm As String, ByVal permitance As String, ByVal assignedusergroup As String, ByVal PermissionSource As String) As Boolean
        Dim Bstorefs As Boolean = False
        'function to insert the folder permission report
        Dim SqlComref As SqlCommand
        Dim connectionstring As New SqlConnection
        Dim sSQLQuery As String = String.Empty
        Dim sQuery As String = String.Empty
        Dim ReceivedOwner As String = String.Empty
        Try
            'Get the owner name of the given server path
            Call GetSharePathFromUNCPathForStoring(Folderpath, ReceivedOwner)
            sSQLQuery = "SELECT * FROM [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + " Where 1=2"
            'check sql connection is open or not , if open return true else false 
            If OpenSQLConnection(connectionstring, SELLETOCommon.ADConnectionManager.GetSQLDBName()) Then
                sQuery = "Insert into [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + "([Host Name],[SecShareName],[SecFolderName],[SecFolderPath],[User/Group Name],[Effective Permissions] ,[Type (Inherited & Explicit)]) values (" + _
                                            Quotes(hostname) + "," + _
                                            Quotes(Sharegroupname) + "," + _
                                            Quotes(Foldernmae) + "," + _
                                            Quotes(ReceivedOwner) + "," + _
                                            Quotes(usergrouppname) + "," + _
                                            Quotes(fileperm) + "," + _
                                            Quotes(PermissionSource) + " )"
                SqlComref = New SqlCommand(sQuery, connectionstring)
                Err.Clear()
                SqlComref.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    Bstorefs = False
                    SqlComref.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderSecuritySQL")
                Else
                    Bstorefs = True
                End If
            End If
            'close the sql connection
            CloseSQLConnection(connectionstring, True)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderSecuritySQL")
            CloseSQLConnection(connectionstring, True)
        Finally
            connectionstring = Nothing
            SqlComref = Nothing
            ReceivedOwner = Nothing
        End Try
        Return Bstorefs
    End Function
#End Region

#Region "Function will Store the folder security details"
    ''' <summary>
    ''' This function will Store the folder security details and reurns false if the operation if failure and true on success.
    ''' </summary>
    ''' <param name="tablename">Get the required information from "tablename"</param>
    ''' <param name="hostname">Input server name</param>
    ''' <param name="Sharegroupname">SharegroupName.</param>
    ''' <param name="Foldername">Folder or file name.</param>
    ''' <param name="Folderpath">Folderpath value is available on the Folder path.</param>
    ''' <param name="Path">Path used to get the owner name.</param>
    ''' <param name="owner">Folder owner name.</param>
    ''' <returns>returns false if the operation if failure and true on success</returns>
    ''' <remarks>This function will Store the folder security details</remarks>
    Private Function StoreFilePropertiesSQL(ByVal tablename As String, ByVal hostname As String, _
                                              ByVal Sharegroupname As String, ByVal Foldername As String, ByVal Folderpath As String, _
                                              ByVal Path As String, ByVal owner As String) As Boolean
        'function to insert the file level permission report

        Dim SqlComref As SqlCommand
        Dim connectionstring As New SqlConnection
        Dim sSQLQuery As String = String.Empty
        Dim sQuery As String = String.Empty
        Dim ReceivedOwner As String = String.Empty
        Try
            ''Getting Folder/File owner name from the given path.
            Call GetSharePathFromUNCPathForStoring(Path, ReceivedOwner)
            sSQLQuery = "SELECT * FROM [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + " Where 1=2"
            ''If sql connection is open, insert data into relavent sql table.
            If OpenSQLConnection(connectionstring, SELLETOCommon.ADConnectionManager.GetSQLDBName()) = True Then
                sQuery = "Insert into [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + "([Host Name],[Share Name],[Folder or File Name],[Folder or File Type],[Folder or File Path],[Owner] ) values (" + _
                                                          Quotes(hostname) & "," & _
                                                          Quotes(Sharegroupname) & "," & _
                                                          Quotes(Foldername) & "," & _
                                                          Quotes(Folderpath) & "," & _
                                                          Quotes(ReceivedOwner) & "," & _
                                                          Quotes(owner) & " )"

                SqlComref = New SqlCommand(sQuery, connectionstring)
                Err.Clear()
                SqlComref.ExecuteNonQuery()
                ''if error, then cancel the sql command and log the error.
                If Err.Number <> 0 Then
                    SqlComref.Cancel()
                    StoreFilePropertiesSQL = False
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFilePropertiesSQL-recorsetstore")
                Else
                    StoreFilePropertiesSQL = True
                End If

            End If
            ''Close the sql connection.
            CloseSQLConnection(connectionstring, True)
        Catch ex As Exception
            StoreFilePropertiesSQL = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFilePropertiesSQL")
            CloseSQLConnection(connectionstring, True)
        Finally
            ''Reset connection and command values tested from SAST.
            connectionstring = Nothing
            SqlComref = Nothing
            ReceivedOwner = Nothing
        End Try
    End Function
#End Region

#Region "Function will Store the folder security details"
    ''' <summary>
    '''  This function will Store the folder security details
    ''' </summary>
    ''' <param name="tablename"> tablename contains the table name information.</param>
    ''' <param name="hostname">Get the servername from "hostname"</param>
    ''' <param name="Sharegroupname">This contains the folder and file level Sharegroupname.</param>
    ''' <param name="Foldername">Foldername contains the folder name value</param>
    ''' <param name="Folderpath">Foldernmae contains the folder path.</param>
    ''' <param name="usergrouppname">Usergroupname contains the username and the group name information.</param>
    ''' <param name="fileperm">Fileperm value contains the folder or file permission information such as Read, Write, Execute, Delte, All, and Synchronize.</param>
    ''' <param name="permitance">Permitance reults contains the information index key, Such as allow or Deny</param>
    ''' <param name="assignedusergroup"></param>
    ''' <param name="PermissionSource"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StoreFileSecuirtySQl(ByVal tablename As String, ByVal hostname As String, ByVal Sharegroupname As String, ByVal Foldername As String, ByVal Folderpath As String, ByVal usergrouppname As String, ByVal fileperm As String, ByVal permitance As String, ByVal assignedusergroup As String, ByVal PermissionSource As String) As Boolean
        'function to insert the file permission report
        Dim StoreReportData As Boolean = False
        Dim SqlComref As SqlCommand
        Dim connectionstring As New SqlConnection
        Dim sSQLQuery As String = String.Empty
        Dim sQuery As String = String.Empty
        Dim receivedowner As String = String.Empty
        Try
            'Get the owner name of the given server path
            Call GetSharePathFromUNCPathForStoring(Folderpath, receivedowner)
            sSQLQuery = "SELECT * FROM [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + " Where 1=2"

            'check sql connection is open or not , if open return true else false
            If OpenSQLConnection(connectionstring, SELLETOCommon.ADConnectionManager.GetSQLDBName()) = True Then
                sQuery = "Insert into [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + "([Host Name],[SecShareName],[SecFolder/FileName],[SecFolder/FilePath],[User/Group Name],[Effective Permissions] ,[Type (Inherited & Explicit)]) values (" + _
                                            Quotes(hostname) + "," + _
                                            Quotes(Sharegroupname) + "," + _
                                            Quotes(Foldername) + "," + _
                                            Quotes(receivedowner) + "," + _
                                            Quotes(usergrouppname) + "," + _
                                            Quotes(fileperm) + "," + _
                                            Quotes(PermissionSource) + " )"

                SqlComref = New SqlCommand(sQuery, connectionstring)
                Err.Clear()
                SqlComref.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    StoreReportData = False
                    SqlComref.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileSecuirtySQl(Storedata)")
                Else
                    StoreReportData = True
                End If

            End If
            'close the sql connection
            CloseSQLConnection(connectionstring, True)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileSecuirtySQl")
            CloseSQLConnection(connectionstring, True)
        Finally
            'Reset connection and command values tested from SAST.
            connectionstring = Nothing
            SqlComref = Nothing
            sSQLQuery = Nothing
            receivedowner = Nothing
        End Try
        Return StoreReportData
    End Function
#End Region

#Region "Function will Store the folder security details"
    ''' <summary>
    ''' Store the folder security details
    ''' </summary>
    ''' <param name="tablename"></param>
    ''' <param name="hostname"></param>
    ''' <param name="Sharegroupname"></param>
    ''' <param name="Foldername"></param>
    ''' <param name="Folderpath"></param>
    ''' <param name="usergrouppname"></param>
    ''' <param name="fileperm"></param>
    ''' <param name="permitance"></param>
    ''' <param name="assignedusergroup"></param>
    ''' <param name="PermissionSource"></param>
    ''' <param name="filesecuritycollection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateFolderBulkInsertQuery(ByVal tablename As String, ByVal hostname As String, ByVal Sharegroupname As String, ByVal Foldername As String, ByVal Folderpath As String, ByVal usergrouppname As String, ByVal fileperm As String, ByVal permitance As String, ByVal assignedusergroup As String, ByVal PermissionSource As String, ByRef filesecuritycollection As List(Of String)) As Boolean
        'function to insert the file permission report
        Dim StoreReportData As Boolean = False
        Dim sQuery As String = String.Empty
        Dim sSQLQuery As String = String.Empty
        Dim receivedowner As String = String.Empty
        Try
            'Get the owner name of the given server path
            Call GetSharePathFromUNCPathForStoring(Folderpath, receivedowner)
            sSQLQuery = "SELECT * FROM [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + " Where 1=2"
            sQuery = "Insert into [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + "([Host Name],[SecShareName],[SecFolderName],[SecFolderPath],[User/Group Name],[Effective Permissions] ,[Type (Inherited & Explicit)]) values (" + _
                                        Quotes(hostname) + "," + _
                                        Quotes(Sharegroupname) + "," + _
                                        Quotes(Foldername) + "," + _
                                        Quotes(receivedowner) + "," + _
                                        Quotes(usergrouppname) + "," + _
                                        Quotes(fileperm) + "," + _
                                        Quotes(PermissionSource) + " )"

            filesecuritycollection.Add(sQuery)
            StoreReportData = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CreateFolderBulkInsertQuery")
        End Try
        Return StoreReportData
    End Function
#End Region

#Region "Function will Store the folder security details"
    ''' <summary>
    ''' Store the folder security details
    ''' </summary>
    ''' <param name="tablename"></param>
    ''' <param name="InsertStatements"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InsertBulkFolderSecuritySQL(ByVal tablename As String, ByVal InsertStatements As String) As Boolean
        'function to insert the folder permission report
        Dim SqlComref As SqlCommand
        Dim connectionstring As New SqlConnection
        Dim StoreReportData As Boolean = False
        Dim sSQLQuery As String = String.Empty
        Dim sQuery As String = String.Empty
        Try
            sSQLQuery = "SELECT * FROM [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + " Where 1=2"
            'check sql connection is open or not , if open return true else false 
            If OpenSQLConnection(connectionstring, SELLETOCommon.ADConnectionManager.GetSQLDBName()) = True Then
                SqlComref = New SqlCommand(InsertStatements, connectionstring)
                Err.Clear()
                SqlComref.ExecuteNonQuery()

                If Err.Number <> 0 Then
                    ''if error, then cancel the sql command and log the error.
                    StoreReportData = False
                    SqlComref.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InsertBulkFolderSecuritySQL")
                Else
                    StoreReportData = True
                End If

            End If
            'close the sql connection
            CloseSQLConnection(connectionstring, True)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InsertBulkFolderSecuritySQL")
            CloseSQLConnection(connectionstring, True)
        Finally
            'Reset connection and command values tested from SAST.
            connectionstring = Nothing
            SqlComref = Nothing
            sQuery = Nothing
        End Try
        Return StoreReportData
    End Function
#End Region

#Region "Function will Store the folder security details"
    ''' <summary>
    ''' Store the folder security details
    ''' </summary>
    ''' <param name="tablename"></param>
    ''' <param name="hostname"></param>
    ''' <param name="Sharegroupname"></param>
    ''' <param name="Foldername"></param>
    ''' <param name="Folderpath"></param>
    ''' <param name="usergrouppname"></param>
    ''' <param name="fileperm"></param>
    ''' <param name="permitance"></param>
    ''' <param name="assignedusergroup"></param>
    ''' <param name="PermissionSource"></param>
    ''' <param name="filesecuritycollection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateFileSecBulkInsertQuery(ByVal tablename As String, ByVal hostname As String, ByVal Sharegroupname As String, ByVal Foldername As String, ByVal Folderpath As String, ByVal usergrouppname As String, ByVal fileperm As String, ByVal permitance As String, ByVal assignedusergroup As String, ByVal PermissionSource As String, ByRef filesecuritycollection As List(Of String)) As Boolean
        'function to insert the file permission report
        Dim StoreReportData As Boolean = False
        Dim sQuery As String = String.Empty
        Dim sSQLQuery As String = String.Empty
        Dim receivedowner As String = String.Empty
        Try
            'Get the owner name of the given server path
            Call GetSharePathFromUNCPathForStoring(Folderpath, receivedowner)
            sSQLQuery = "SELECT * FROM [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + " Where 1=2"
            sQuery = "Insert into [" + SELLETOCommon.ADConnectionManager.GetSQLDBName() + "].dbo." + tablename + "([Host Name],[SecShareName],[SecFolder/FileName],[SecFolder/FilePath],[User/Group Name],[Effective Permissions] ,[Type (Inherited & Explicit)]) values (" + _
                                        Quotes(hostname) + "," + _
                                        Quotes(Sharegroupname) + "," + _
                                        Quotes(Foldername) + "," + _
                                        Quotes(receivedowner) + "," + _
                                        Quotes(usergrouppname) + "," + _
                                        Quotes(fileperm) + "," + _
                                        Quotes(PermissionSource) + " )"

            filesecuritycollection.Add(sQuery)
            StoreReportData = True


        Catch ex As Exception

            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CreateFileSecBulkInsertQuery")
        Finally
            'Reset the query values tested from SAST.

            sSQLQuery = Nothing
            receivedowner = Nothing
        End Try
        Return StoreReportData
    End Function
#End Region

End Class
