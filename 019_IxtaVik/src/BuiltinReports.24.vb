' Reads the NTFS access rules of a file or folder and stores one report row per rule, or one per
' advanced permission name when a rule's rights split into several. For each rule it resolves the
' SID to an account name and type, turns the rights mask into permission text and works out the
' inheritance scope. It can also gather the groups linked to the account. Local accounts are
' looked up through the WinNT provider or NetUserGetLocalGroups, and domain accounts through LDAP
' searches against AssignedDomainController. Each loop polls
' objProcessingDlg.mblnCollectionCanceled, and errors are logged through WriteToLog rather than
' rethrown, so callers may get partial or empty results.
Imports System.DirectoryServices
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports ARKWECommon

Partial Public Class BuiltinReports

    ''' <summary>
    ''' Builds report rows for every access rule on strActualPath. Rows are written through
    ''' StoreFileSecurity or StoreBasicFileSecuirty into g_strFolderSecurityTable, depending on
    ''' IsResourceReport; nothing is returned to the caller.
    ''' </summary>
    Private Sub ProcessFileAceList(ByVal isdirectory As Boolean, ByRef LogicalPath As String, ByRef FolderName As String, ByRef strActualPath As String, ByVal strnoserver As String)


        Dim directorysecurity As DirectorySecurity = Nothing
        Dim filesecurity As FileSecurity = Nothing
        Dim authorizationrulecollection As AuthorizationRuleCollection = Nothing
        Dim strAppliesTo As String = String.Empty
        Dim strPrincipalName As String = String.Empty
        Dim strPermissionByAdvanced As String = String.Empty
        Dim strAdvancedPermName As String = String.Empty
        Dim strResourceOwner As String = String.Empty
        Dim strCollectionServerName As String = String.Empty
        Dim AllPermsFlag As Boolean = False
        Dim strAccessType As String = String.Empty
        Dim strIsInherited As String = String.Empty
        Dim strPrincipalType As String = String.Empty
        Dim lst_Users As New List(Of String)
        Dim strListofUsers As New StringBuilder
        Dim ObjType As mGlob.ObjectType
        Dim strlstUsersDCgrp As String = String.Empty

        Dim strlstUsersDCgrp1 As New StringBuilder
        Try

            ' AssignedServerName is shared state. Resource reports hold it with a leading "\\" and
            ' other reports hold the bare name. The same value goes to the membership lookups, to
            ' storage and to the comparison in IsLocalGroupForMembership.
            strCollectionServerName = GetServerNameFromUNCPath(strActualPath)
            If IsResourceReport = False Then
                AssignedServerName = strCollectionServerName
            Else
                AssignedServerName = "\\" & strCollectionServerName
            End If

            If isdirectory Then
                ' Passing True, True returns both explicit and inherited rules. Asking for
                ' SecurityIdentifier makes every IdentityReference a SID, which is why the
                ' DirectCast in the TranslateAccountSid call below holds.
                directorysecurity = Directory.GetAccessControl(strActualPath)
                authorizationrulecollection = directorysecurity.GetAccessRules _
                 (True, True, GetType(SecurityIdentifier))

            Else
                filesecurity = File.GetAccessControl(strActualPath)
                authorizationrulecollection = filesecurity.GetAccessRules _
                (True, True, GetType(SecurityIdentifier))
            End If


            ' When a cancel is seen, the loop exits, but rows already stored for earlier rules
            ' stay in the table.
            For Each AuthorizationRule As FileSystemAccessRule In authorizationrulecollection
                If objProcessingDlg.mblnCollectionCanceled Then
                    Exit For
                End If

                ' strResourceOwner and strPrincipalType are declared outside the loop and are read
                ' after this call as the account name and its type. Nothing else resets them
                ' between rules.
                Call TranslateAccountSid(DirectCast(AuthorizationRule.IdentityReference, System.Security.Principal.SecurityIdentifier), strCollectionServerName, strResourceOwner, strPrincipalType)
                ' AllPermsFlag and strAdvancedPermName are read after this call. When AllPermsFlag
                ' is True, the rule is stored once per "#"-separated name in strAdvancedPermName
                ' instead of once with strPermissionByAdvanced.
                strPermissionByAdvanced = InterpretAccessMaskBasicRights(AuthorizationRule.FileSystemRights, AllPermsFlag, strAdvancedPermName)

                strAppliesTo = GetApplyTo(AuthorizationRule.InheritanceFlags, AuthorizationRule.PropagationFlags, strActualPath)

                If AuthorizationRule.IsInherited Then
                    strIsInherited = "Yes"
                Else
                    strIsInherited = "No"
                End If

                If AuthorizationRule.AccessControlType = AccessControlType.Allow Then
                    strAccessType = "Allow"
                Else
                    strAccessType = "Deny"
                End If


                ' "Alias" and "Group" both map to ObjectType.Group. GetMemberShipInformation only
                ' has branches for User and Group, so a well-known SID principal always gets an
                ' empty membership list.
                If strPrincipalType = "Alias" Or strPrincipalType = "Group" Then
                    strPrincipalName = "Group"
                    ObjType = mGlob.ObjectType.Group
                ElseIf strPrincipalType = "User" Then
                    strPrincipalName = "User"
                    ObjType = mGlob.ObjectType.User
                ElseIf strPrincipalType = "Well Known Sid" Then
                    strPrincipalName = "Well Known Sid"
                    ObjType = mGlob.ObjectType.WellKnownSid
                Else
                    ObjType = Nothing
                End If

                ' Membership is fetched only when IncludeMembership is set and the account did not
                ' resolve to UNKNOWN_ACCOUNT.
                If IncludeMembership = True And strResourceOwner <> UNKNOWN_ACCOUNT Then

                    lst_Users.Clear()
                    strListofUsers.Length = 0
                    lst_Users = GetMemberShipInformation(ObjType, strResourceOwner, AssignedServerName)
                    For Each strUser As String In lst_Users

                        If objProcessingDlg.mblnCollectionCanceled Then
                            Exit For
                        End If
                        If Not String.IsNullOrEmpty(strListofUsers.ToString) Then
                            strListofUsers.Append(strUser).Append(vbCrLf)

                        Else
                            strListofUsers.Append(strUser).Append(vbCrLf)
                        End If
                    Next
                End If

                ' The builder is cleared for each rule so one account's groups never carry over to
                ' the next rule. Groups "Users" and "Admins" give the text "Users" & vbCrLf &
                ' "Admins" & vbCrLf, which is stored as the membership column.
                strlstUsersDCgrp1.Length = 0
                If IncludeMembership = True And strResourceOwner <> UNKNOWN_ACCOUNT Then

                    lst_Users.Clear()
                    lst_Users = GetMemberShipInformation(ObjType, strResourceOwner, AssignedServerName)
                    For Each sbgroupname As String In lst_Users

                        If objProcessingDlg.mblnCollectionCanceled Then
                            Exit For
                        End If
                        If Not String.IsNullOrEmpty(strlstUsersDCgrp1.ToString) Then
                            strlstUsersDCgrp1.Append(sbgroupname).Append(vbCrLf)

                        Else
                            strlstUsersDCgrp1.Append(sbgroupname).Append(vbCrLf)
                        End If
                    Next
                End If

                ' The SID column for the non-resource report holds the SID string only when
                ' IncludeSID is set. Resource reports always store IdentityReference.ToString,
                ' which is the SID because the rules were read as SecurityIdentifier.
                If IncludeSID = False Then
                    strlstUsersDCgrp = "Option not selected"
                Else
                    strlstUsersDCgrp = AuthorizationRule.IdentityReference.Value
                End If

                ' When AllPermsFlag is False, exactly one row is stored for the rule.
                If AllPermsFlag = False Then
                    If IsResourceReport = False Then
                        StoreFileSecurity(g_strFolderSecurityTable, AssignedServerName, LogicalPath, FolderName, strActualPath, strResourceOwner, strPermissionByAdvanced, strIsInherited, strAppliesTo, strPrincipalType, strAccessType, strlstUsersDCgrp, strlstUsersDCgrp1.ToString)
                    Else
                        StoreBasicFileSecuirty(g_strFolderSecurityTable, AssignedServerName, LogicalPath, FolderName, strActualPath, strResourceOwner, strPermissionByAdvanced, strIsInherited, strAppliesTo, strPrincipalType, strAccessType, AuthorizationRule.IdentityReference.ToString, strlstUsersDCgrp1.ToString)
                    End If
                ElseIf AllPermsFlag = True Then
                    ' Split keeps empty pieces, so "Read#Write#" yields "Read", "Write" and "".
                    ' The empty piece is skipped, giving two rows that differ only in the
                    ' permission column.
                    Dim strArrayListNames() As String = Split(strAdvancedPermName, "#")
                    For Each strListName As String In strArrayListNames
                        If Not String.IsNullOrEmpty(strListName) Then
                            If IsResourceReport = False Then
                                StoreFileSecurity(g_strFolderSecurityTable, AssignedServerName, LogicalPath, FolderName, strActualPath, strResourceOwner, strListName, strIsInherited, strAppliesTo, strPrincipalType, strAccessType, strlstUsersDCgrp, strlstUsersDCgrp1.ToString)
                            Else
                                StoreBasicFileSecuirty(g_strFolderSecurityTable, AssignedServerName, LogicalPath, FolderName, strActualPath, strResourceOwner, strListName, strIsInherited, strAppliesTo, strPrincipalType, strAccessType, AuthorizationRule.IdentityReference.ToString, strlstUsersDCgrp1.ToString)
                            End If
                        End If
                    Next
                End If

            Next

        Catch e As Exception
            ' An exception anywhere, such as GetAccessControl failing on a missing path or denied
            ' access, ends processing of this path. Any rules not yet reached produce no rows.
            Call WriteToLog(Err().Number, Err().Description, "Built-in Reports", "ProcessFileAceList")
        End Try

    End Sub

    'This function will give the members of this user from AD
    Public Function GetMemberShipInformation(ByVal objType As mGlob.ObjectType, ByVal strObjectName As String, ByVal strServerName As String) As List(Of String)
        ' Routes the lookup by account type. A user is looked up on the local machine through
        ' WinNT when no domain controller is assigned. If one is assigned, IslocalMachineuser
        ' chooses between NetUserGetLocalGroups and an LDAP search. A group always goes to the
        ' domain controller. Any other type returns an empty list.
        Dim lst_MemberShip As New List(Of String)
        Try
            If objType = mGlob.ObjectType.User Then
                If AssignedDomainController = "" Then
                    lst_MemberShip = GetLocalUserDir(strServerName, strObjectName)
                Else
                    If IslocalMachineuser(strObjectName) Then
                        lst_MemberShip = GetBultinGroupMembers(strServerName, strObjectName)
                    Else
                        'Get from DC
                        lst_MemberShip = GetMembershipForUserFromDC(strObjectName)
                    End If
                End If
            ElseIf objType = mGlob.ObjectType.Group Then
                lst_MemberShip = GetMembershipForGroupFromDC(strObjectName)
            End If

        Catch ex As Exception
            Call WriteToLog(Err().Number(), Err().Description(), "Built-in Reports", "GetMemberShipInformation")
        End Try

        Return lst_MemberShip
    End Function

    'This function will give the local user directory for local machines
    Public Function GetLocalUserDir(ByVal strServerName As String, ByVal strUserName As String) As List(Of String)
        ' Lists the local groups of a user on strServerName through the WinNT provider, without
        ' duplicates. Any failure is logged and yields whatever was collected so far, usually an
        ' empty list.
        Dim objUserGroup As Object
        Dim objLocalMachinePath As DirectoryEntry = Nothing
        Dim objChildEntries As DirectoryEntries = Nothing
        Dim objUserGrpPath = Nothing
        Dim lst_LocalDir As New List(Of String)
        Dim strSEarchfilter As String
        Dim strabc As String
        Dim objChildGroupPath As DirectoryEntry = Nothing
        Dim objUserCN As New DirectoryEntry
        Try

            strSEarchfilter = strUserName

            ' Credentials are passed only when both mstrCurrentUserName and mstrCurrentUsersPassword are non-empty; otherwise the
            ' bind uses the current process identity.
            If Not String.IsNullOrEmpty(mstrCurrentUserName) AndAlso Not String.IsNullOrEmpty(mstrCurrentUsersPassword) Then
                objLocalMachinePath = New DirectoryEntry("WinNT://" & strServerName, mstrCurrentUserName, mstrCurrentUsersPassword)
            Else
                objLocalMachinePath = New DirectoryEntry("WinNT://" & strServerName)
            End If

            objChildEntries = objLocalMachinePath.Children
            strabc = strSEarchfilter
            ' strUserName must contain a backslash, as in "HOST\account", and only the part after
            ' the first backslash is searched. A name without a backslash makes strArray(1) throw,
            ' which is logged, and an empty list is returned.
            Dim strArray() As String = strabc.Split("\")
            strabc = strArray(1).ToString
            objUserCN = objChildEntries.Find(strabc)
            ' Invoke calls the ADSI user object's Groups method. Each item it yields is wrapped in
            ' a DirectoryEntry below only to read its Name.
            objUserGrpPath = objUserCN.Invoke("Groups", Nothing)

            For Each objUserGroup In objUserGrpPath
                ' The cancel state is kept in g_blnCancel, which the domain controller lookups read on
                ' entry. Once a cancel is seen, later lookups return an empty list without
                ' searching.
                g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                If g_blnCancel Then
                    Exit For
                End If
                objChildGroupPath = New DirectoryEntry(objUserGroup)
                If Not lst_LocalDir.Contains(objChildGroupPath.Name) Then
                    lst_LocalDir.Add(objChildGroupPath.Name)
                End If
                objChildGroupPath = Nothing
            Next

        Catch ex As Exception
            Call WriteToLog(Err().Number(), ex.Message, "Built-in Reports", "Getlocaluserdir")
        End Try


        Return lst_LocalDir
    End Function

    'This function will give the builtin membership information for the given user.
    Public Function GetBultinGroupMembers(ByVal strServername As String, ByVal strUserName As String) As List(Of String)
        ' Asks NetUserGetLocalGroups for the local groups of strUserName at level 0 and returns
        ' the group names, with duplicates skipped. Any failure leaves the list empty.
        Dim enteries_read As Int32
        Dim enteries_to_read As Int32
        Dim return_value As Int32
        Dim ptrInfo As New IntPtr(0)
        Dim ptrTemp As IntPtr = Nothing
        Dim objGroups As LOCALGROUP_USERS_INFO_0 = Nothing
        Dim Byte_Increment As Integer = 0
        Dim iterator As Integer = 0
        Dim lst_Bultin_MemberShip As New List(Of String)
        Try

            ' 1024 is the preferred maximum buffer size. enteries_read can therefore be lower than
            ' enteries_to_read, and only the entries actually read are returned.
            return_value = NetUserGetLocalGroups(strServername, strUserName, 0, 1, ptrInfo, 1024, enteries_read, enteries_to_read)

            ' For this return code, the session and remote registry checks must both pass before
            ' the same call is tried once more. If either check fails, Exit Try returns an empty
            ' list.
            If return_value = 5 Then
                If CheckSessionStatus(strServername, IsInteractive) = False Then
                    Exit Try
                End If
                If IsRegistryAccessAllowed(strServername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) = False Then
                    Exit Try
                End If

                return_value = NetUserGetLocalGroups(strServername, strUserName, 0, 1, ptrInfo, 1024, enteries_read, enteries_to_read)
                If return_value = 0 Then
                    For iterator = 0 To enteries_read - 1
                        g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                        If g_blnCancel Then
                            Exit For
                        End If
                        ' The buffer is a contiguous array of LOCALGROUP_USERS_INFO_0. If SizeOf
                        ' gives s bytes, entry i is read at ptrInfo + i*s. Using ToInt64 keeps the
                        ' address arithmetic whole on 64-bit processes.
                        ptrTemp = New System.IntPtr(ptrInfo.ToInt64() + Byte_Increment)
                        objGroups = CType(Marshal.PtrToStructure(ptrTemp, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
                        Byte_Increment = Byte_Increment + Marshal.SizeOf(GetType(LOCALGROUP_USERS_INFO_0))
                        If Not lst_Bultin_MemberShip.Contains(objGroups.GroupName) = True Then
                            lst_Bultin_MemberShip.Add(objGroups.GroupName)
                        End If
                    Next
                    ' The buffer is freed after a successful call even when a cancel ended the
                    ' loop early.
                    NetApiBufferFree(ptrInfo)
                End If
            Else
                return_value = NetUserGetLocalGroups(strServername, strUserName, 0, 1, ptrInfo, 1024, enteries_read, enteries_to_read)
                If return_value = 0 Then
                    For iterator = 0 To enteries_read - 1
                        g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                        If g_blnCancel Then
                            Exit For
                        End If
                        ptrTemp = New System.IntPtr(ptrInfo.ToInt64() + Byte_Increment)
                        objGroups = CType(Marshal.PtrToStructure(ptrTemp, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
                        Byte_Increment = Byte_Increment + Marshal.SizeOf(GetType(LOCALGROUP_USERS_INFO_0))
                        If Not lst_Bultin_MemberShip.Contains(objGroups.GroupName) = True Then
                            lst_Bultin_MemberShip.Add(objGroups.GroupName)
                        End If
                    Next
                    NetApiBufferFree(ptrInfo)
                End If
            End If

        Catch ex As Exception
            Call WriteToLog(Err().Number(), Err().Description(), "Built-in Reports", "CheckBultinGroupMembership")
        End Try

        Return lst_Bultin_MemberShip

    End Function

    'This function will give membership information for the specified user from the domain controller.
    Public Function GetMembershipForUserFromDC(ByVal userpath As String) As List(Of String)
        ' Finds the user's directory path with GetUserPathInDomainController, then reads the
        ' user's memberof values. Each group DN is turned into a group name where a bind succeeds.
        Dim objSearchResult As SearchResult
        Dim objDirSearch As DirectorySearcher = Nothing
        Dim PropertyNames() As String
        Dim objParentDirEntry As DirectoryEntry = Nothing
        Dim strUserPath As String = String.Empty
        Dim isAdministratorUser As Integer = 0
        Dim objDirEntrygrp As DirectoryEntry = Nothing
        Dim strGroupDnobject As String = String.Empty
        Dim lst_Users As New List(Of String)


        Try
            ' The lookup runs only with a connection manager, an IsInteractive value other than
            ' "N", or mblnHasAccessRights set. Otherwise it is logged and an empty list is returned.
            If g_ConnectionManager IsNot Nothing OrElse IsInteractive <> "N" OrElse mblnHasAccessRights Then
                If g_blnCancel Then
                    Exit Try
                End If

                ' An empty strUserPath means the user was not found, and an empty list is
                ' returned.
                GetUserPathInDomainController(userpath, strUserPath)


                If Not String.IsNullOrEmpty(strUserPath) Then
                    GetUserTokenFormPath(strUserPath, isAdministratorUser)
                    ' When GetUserTokenFormPath sets the value to 2, the search is skipped and an
                    ' empty list is returned.
                    If isAdministratorUser = 2 Then
                        Exit Try

                    End If

                    ' With mblnHasAccessRights set, the entry binds as the current process; otherwise mstrCurrentUserName
                    ' and mstrCurrentUsersPassword are passed as credentials.
                    If mblnHasAccessRights Then
                        objParentDirEntry = New DirectoryEntry(strUserPath)
                    Else
                        objParentDirEntry = New DirectoryEntry(strUserPath, mstrCurrentUserName, mstrCurrentUsersPassword)
                    End If


                    PropertyNames = {"samaccountname", "memberof"}


                    ' The search is rooted at the user's own entry with filter "(objectclass=*)",
                    ' so the user object is among the results. Only samaccountname and memberof
                    ' are loaded.
                    objDirSearch = New DirectorySearcher(objParentDirEntry, "(objectclass=*)", PropertyNames)

                    For Each objSearchResult In objDirSearch.FindAll

                        g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                        If g_blnCancel Then
                            Exit For
                        End If
                        ' memberof holds the distinguished names of groups. Each one is bound on
                        ' AssignedDomainController with the same credential choice as the parent
                        ' entry.
                        For Each strGroupDnobject In objSearchResult.Properties("memberof")

                            g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                            If g_blnCancel Then
                                Exit For
                            End If
                            objDirEntrygrp = New DirectoryEntry
                            If mblnHasAccessRights Then
                                objDirEntrygrp = New DirectoryEntry("LDAP://" & AssignedDomainController & "/" & strGroupDnobject)
                            Else
                                objDirEntrygrp = New DirectoryEntry("LDAP://" & AssignedDomainController & "/" & strGroupDnobject, mstrCurrentUserName, mstrCurrentUsersPassword)
                            End If
                            ' If the bind works, the entry's Name is the relative name, so
                            ' "CN=Sales,OU=Groups,DC=example,DC=com" is listed as "CN=Sales". If
                            ' CheckBinding fails, the full DN is listed instead.
                            If CheckBinding(objDirEntrygrp) = True AndAlso Not lst_Users.Contains(objDirEntrygrp.Name) Then
                                lst_Users.Add(objDirEntrygrp.Name)
                            ElseIf Not lst_Users.Contains(strGroupDnobject) Then
                                lst_Users.Add(strGroupDnobject)
                            End If

                        Next
                    Next objSearchResult
                End If
            Else
                ' A lookup refused here is still logged with number 5, so it appears in the log
                ' like the other access errors.
                WriteToLog(5, "Unable to access domain controller with current credentials", "Built-in Reports", "GetUserMembershipForUserFromDC")
            End If
        Catch exp As Exception
            Call WriteToLog(Err().Number, Err().Description, "Built-in Reports", "GetMembershipForUserFromDC")
        Finally
            ' Only the references are cleared here; callers receive lst_Users either way.
            objDirSearch = Nothing
            objParentDirEntry = Nothing

        End Try
        Return lst_Users
    End Function

    ''' <summary>
    ''' DirectoryEntry binds only when a property is first read, so reading Name tests the bind. A
    ''' bind failure throws, is logged, and makes the result False. A bound entry with an empty Name
    ''' is also reported as False.
    ''' </summary>
    Public Function CheckBinding(ByRef ObjDirEntry As DirectoryEntry) As Boolean
        Dim blnBinding As Boolean = False

        Try
            If Not String.IsNullOrEmpty(ObjDirEntry.Name) Then
                blnBinding = True
            End If
        Catch ex As Exception
            Call WriteToLog(Err().Number(), Err().Description(), "Built-in Reports", "CheckBinding")
            blnBinding = False
        End Try
        Return blnBinding
    End Function

    'This function will give the membership information for the specified group from the domain controller.
    Public Function GetMembershipForGroupFromDC(ByVal strGrouppath As String) As List(Of String)
        ' Same flow as GetMembershipForUserFromDC, but it resolves a group path and reads that
        ' group's memberof values. The result is therefore the groups this group belongs to,
        ' listed by Name.
        Dim objSearchResult As SearchResult
        Dim objDirSearch As DirectorySearcher = Nothing
        Dim PropertyNames() As String
        Dim objParentDirEntry As DirectoryEntry
        Dim isAdministratorGroup As Integer = 0
        Dim grpPath As String = String.Empty
        Dim lst_Users As New List(Of String)

        Try
            Dim objDirEntrygrp As DirectoryEntry = Nothing
            Dim strGroupDnobject As String = String.Empty
            If g_ConnectionManager IsNot Nothing OrElse IsInteractive <> "N" OrElse mblnHasAccessRights Then
                If g_blnCancel Then
                    Exit Try
                End If
                ' An empty grpPath means the group was not found, and an empty list is returned.
                GetGroupPathInDomainController(strGrouppath, grpPath)


                If Not String.IsNullOrEmpty(grpPath) Then
                    GetGroupTokenFrompath(grpPath, isAdministratorGroup)
                    ' When GetGroupTokenFrompath sets the value to 2, the search is skipped and an
                    ' empty list is returned.
                    If isAdministratorGroup = 2 Then
                        Exit Try
                    End If
                    If mblnHasAccessRights Then
                        objParentDirEntry = New DirectoryEntry(grpPath)
                    Else
                        objParentDirEntry = New DirectoryEntry(grpPath, mstrCurrentUserName, mstrCurrentUsersPassword)
                    End If

                    PropertyNames = {"samaccountname", "memberof"}

                    objDirSearch = New DirectorySearcher(objParentDirEntry, "(objectclass=*)", PropertyNames)


                    For Each objSearchResult In objDirSearch.FindAll
                        g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                        If g_blnCancel Then
                            Exit For
                        End If
                        For Each strGroupDnobject In objSearchResult.Properties("memberof")
                            g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                            If g_blnCancel Then
                                Exit For
                            End If
                            objDirEntrygrp = New DirectoryEntry
                            If mblnHasAccessRights Then
                                ' Each parent group is read by Name without CheckBinding. A failed
                                ' bind throws at Name, and the outer Catch ends the whole lookup,
                                ' returning only the names gathered before that point.
                                objParentDirEntry = New DirectoryEntry("LDAP://" & AssignedDomainController & "/" & strGroupDnobject)
                            Else
                                objParentDirEntry = New DirectoryEntry("LDAP://" & AssignedDomainController & "/" & strGroupDnobject, mstrCurrentUserName, mstrCurrentUsersPassword)
                            End If
                            If Not lst_Users.Contains(objParentDirEntry.Name) Then
                                lst_Users.Add(objParentDirEntry.Name)
                            End If


                        Next
                    Next
                End If
            Else
                WriteToLog(5, "Unable to access domain controller with current credentials", "Built-in Reports", "GetUsersMemberShipFromDcgroups")
            End If
        Catch exp As Exception
            Call WriteToLog(Err().Number, Err().Description, "Built-in Reports", "GetMembershipForGroupFromDC")

        End Try
        Return lst_Users

    End Function



    ''' <summary>
    ''' Classifies a group by the holder prefix that GetGroupHolder extracts, with all values
    ''' compared in upper case. The assigned domain gives False, while "BUILTIN" or the assigned
    ''' server name gives True. Anything else also gives False.
    ''' </summary>
    Public Function IsLocalGroupForMembership(ByRef strGroupName As String) As Boolean
        Dim strGroupHolder As String
        Dim blnIsLocalGroup As Boolean = False
        Dim strDomainName As String
        Dim strGroup As String = String.Empty
        strDomainName = String.Empty
        Dim strServerName As String = String.Empty
        strGroupHolder = String.Empty
        Try
            strGroup = strGroupName
            strGroup = strGroup.ToUpper()
            strDomainName = AssignedDomainName
            strDomainName = strDomainName.ToUpper()
            strServerName = AssignedServerName
            strServerName = strServerName.ToUpper()
            GetGroupHolder(strGroup, strGroupHolder)
            ' The domain test runs first, so a holder equal to both the domain name and the server
            ' name counts as not local. For resource reports, AssignedServerName carries a leading
            ' "\\", so the server test matches only a holder written that way.
            If strGroupHolder = strDomainName Then
                blnIsLocalGroup = False
            ElseIf strGroupHolder = "BUILTIN" Then
                blnIsLocalGroup = True
            ElseIf strGroupHolder = strServerName Then
                blnIsLocalGroup = True
            End If
        Catch ex As Exception
            Call WriteToLog(Err().Number, Err().Description, "Built-in Reports", "IsLocalGroupForMembership")
        Finally
            ' These are local copies, so clearing them has no effect on strGroupName or on the
            ' shared fields.
            strGroup = Nothing
            strServerName = Nothing
            strDomainName = Nothing
        End Try
        Return blnIsLocalGroup
    End Function

End Class
