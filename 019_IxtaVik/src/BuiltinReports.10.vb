' Works out which accounts belong to which Windows and Active Directory groups, and merges group
' rights strings into per-account effective permissions for the built-in reports.
' FilterOnlyGroupsFromGivenGroup walks a directory group's nested groups over LDAP. For each
' nested group it calls UserIsMemberOfGroup, which checks WinNT group members and either recurses
' into local groups or hands off to GetUserMembershipFromDCgroups.
' GetSpecificUsersEffectivePermissionFromDictionary uses membership results to call
' AddPermissionTolist, which concatenates rights strings keyed by account or SID plus a suffix.
' The name helpers and the local-or-domain tests compare upper-cased text with the assigned server
' and domain names, and GetSelectedAccounts loads a report's accounts from its backing database.
' The credential and cancel fields are class state read at every level of the LDAP walk, and most
' methods log and swallow errors rather than throw.
Imports System.DirectoryServices
Imports System.Text
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports DataExtensions

Partial Public Class BuiltinReports

    ''' <summary>
    ''' Login and password used to bind directory entries in FilterOnlyGroupsFromGivenGroup whenever
    ''' mblnUseCurrentCredentials is False; they are read again on every recursive call.
    ''' </summary>
    Private mstrAuthenticateLogin As String
    Private mstrAuthenticatePassword As String
    ''' <summary>
    ''' When True, FilterOnlyGroupsFromGivenGroup skips its search and returns False, so setting it
    ''' during a walk stops recursion at the next level.
    ''' </summary>
    Private mblnCancelScan As Boolean
    ''' <summary>
    ''' When True, directory entries are opened with the process's own identity and the two
    ''' credential fields are ignored.
    ''' </summary>
    Private mblnUseCurrentCredentials As Boolean


    ''' <summary>
    ''' Merges the rights strings of one source key into one target key for each of the four
    ''' suffixes (ALLOW, "$AllowNI", DENY, "$DenyNI"); the new target value is the source value
    ''' followed by the old target value. Despite the parameter names, callers pass the group or SID
    ''' key first with its source dictionary, then the account key with the effective-rights
    ''' dictionary that gets updated. A missing key leaves the TryGetValue output as Nothing, which
    ''' appends nothing, so the target entry is always written, possibly as an empty string.
    ''' </summary>
    Private Sub AddPermissionTolist(ByRef strAllowAclRights As String, ByRef strDenyAclRights As String, ByRef d_lstAllowAclRights As Dictionary(Of String, String), ByRef d_lstDenyAclRights As Dictionary(Of String, String))
        Dim AllowACLs As New StringBuilder(String.Empty)
        Dim strtempAllowProperty As String = String.Empty
        Dim DenyACLs As New StringBuilder(String.Empty)
        Dim strtempDenyProperty As String = String.Empty
        Dim strGetAllowAclRights As String = String.Empty
        Dim strGetDenyAclRights As String = String.Empty
        Try
            ' Example: if the source holds key&ALLOW = "R" and the target holds account&ALLOW =
            ' "W", the target becomes "RW".
            d_lstAllowAclRights.TryGetValue(strAllowAclRights & ALLOW, strtempAllowProperty)
            AllowACLs.Append(strtempAllowProperty)
            d_lstDenyAclRights.TryGetValue(strDenyAclRights & ALLOW, strGetAllowAclRights)
            AllowACLs.Append(strGetAllowAclRights)
            d_lstDenyAclRights(strDenyAclRights & ALLOW) = AllowACLs.ToString
            ' The builder must be emptied before the next suffix; otherwise the ALLOW text would
            ' be prefixed to the "$AllowNI" result.
            AllowACLs.Length = 0
            'clear
            strGetAllowAclRights = ""
            strtempAllowProperty = ""

            d_lstAllowAclRights.TryGetValue(strAllowAclRights & "$AllowNI", strtempAllowProperty)
            AllowACLs.Append(strtempAllowProperty)
            d_lstDenyAclRights.TryGetValue(strDenyAclRights & "$AllowNI", strGetAllowAclRights)
            AllowACLs.Append(strGetAllowAclRights)
            d_lstDenyAclRights(strDenyAclRights & "$AllowNI") = AllowACLs.ToString
            AllowACLs.Length = 0
            'clear
            strGetAllowAclRights = ""
            strtempAllowProperty = ""

            ' The deny suffixes use their own builder and temporaries but the same order: source
            ' first, then the existing target text.
            d_lstAllowAclRights.TryGetValue(strAllowAclRights & DENY, strtempDenyProperty)
            DenyACLs.Append(strtempDenyProperty)
            d_lstDenyAclRights.TryGetValue(strDenyAclRights & DENY, strGetDenyAclRights)
            DenyACLs.Append(strGetDenyAclRights)
            d_lstDenyAclRights(strDenyAclRights & DENY) = DenyACLs.ToString
            DenyACLs.Length = 0
            'clear
            strtempDenyProperty = ""
            strGetDenyAclRights = ""

            d_lstAllowAclRights.TryGetValue(strAllowAclRights & "$DenyNI", strtempDenyProperty)
            DenyACLs.Append(strtempDenyProperty)
            d_lstDenyAclRights.TryGetValue(strDenyAclRights & "$DenyNI", strGetDenyAclRights)
            DenyACLs.Append(strGetDenyAclRights)
            d_lstDenyAclRights(strDenyAclRights & "$DenyNI") = DenyACLs.ToString


        Catch ex As Exception
            ' A failure is only logged, and any suffixes merged before it keep their new values.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "AddPermissionTolist")
        Finally
            AllowACLs = Nothing
            strtempAllowProperty = Nothing
            DenyACLs = Nothing
            strtempDenyProperty = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Uses the WinNT ADSI provider to check whether strMember belongs to any group nested inside
    ''' strMemberOf. Only members whose schema class is Group are examined; users listed directly in
    ''' strMemberOf are not. On a direct match, the nested group's name is appended to
    ''' strMemberOfPath after "-&gt;". Misses are followed by recursion for local groups and by
    ''' GetUserMembershipFromDCgroups for the rest. The function returns False when the member list
    ''' cannot be read.
    ''' </summary>
    Private Function UserIsMemberOfGroup(ByVal strMemberOf As String, ByVal strMember As String, ByRef strMemberOfPath As String) As Boolean
        Dim blnIsMember As Boolean = False
        Dim MemberObj As DirectoryEntry
        Dim ourGroup As DirectoryEntry
        Dim ourGroupMembers As Object
        Dim member As Object
        Dim result As Object
        Dim ourGroupMemberOf As String
        Dim ourFormattedGroupName As String
        Dim IsLocal As Boolean
        Const IADS_PROVIDER As String = "WinNT://"

        ' Any failing ADSI call is skipped and execution carries on with the next statement, so
        ' callers never get an error, only the membership value reached so far.
        On Error Resume Next

        If Not FormatGroupHolder(strMemberOf, AssignedServerName) Then
            ourGroup = New DirectoryEntry(IADS_PROVIDER & AssignedServerName & "/" & strMemberOf)
        Else
            ourGroup = New DirectoryEntry(IADS_PROVIDER & strMemberOf)
        End If

        ' The ADSI "members" method returns a collection that is enumerated below; each item is
        ' wrapped in a DirectoryEntry.
        ourGroupMembers = ourGroup.Invoke("members", Nothing)
        If ourGroupMembers Is Nothing Then ourGroup.Dispose() : Exit Function
        For Each member In ourGroupMembers
            MemberObj = New DirectoryEntry(member)
            If MemberObj.SchemaClassName = "Group" Then
                strMember = Trim(strMember.Replace(IADS_PROVIDER, ""))
                ourFormattedGroupName = IADS_PROVIDER & strMember
                ourFormattedGroupName = ourFormattedGroupName.Replace("\", "/")

                ' The nested group's ADSI IsMember method is asked about the account's WinNT path.
                result = MemberObj.Invoke("ismember", ourFormattedGroupName)
                If result = True Then 'not adding to class
                    blnIsMember = True
                    strMemberOfPath = strMemberOfPath & "->" & MemberObj.Name
                    Exit For
                ElseIf result = False Then
                    'check whether we have the group in lcoal Computer

                    ourGroupMemberOf = String.Empty
                    ' On a miss, the nested group's own path without the provider prefix decides
                    ' the next step: local groups are searched by recursion, and all others by the
                    ' domain lookup below.
                    ourGroupMemberOf = MemberObj.Path
                    ourGroupMemberOf = Trim(ourGroupMemberOf.Replace(IADS_PROVIDER, ""))


                    IsLocal = IsLocalGroup(ourGroupMemberOf)
                    If IsLocal Then
                        If UserIsMemberOfGroup(ourGroupMemberOf, strMember, strMemberOfPath) = True Then
                            blnIsMember = True
                            Exit For
                        Else
                            ' When a local nested group has no match, the jump skips the domain
                            ' lookup and moves on to the next member after this one is disposed.
                            GoTo outsideLoop
                        End If

                    End If

                    ' The domain lookup gets backslash-separated names, so "CORP/Admins" becomes
                    ' "CORP\Admins".
                    ourGroupMemberOf = ourGroupMemberOf.Replace("/", "\")
                    strMember = strMember.Replace("/", "\")
                    ' As in the branches above, a match ends the search over member groups.
                    If GetUserMembershipFromDCgroups(ourGroupMemberOf, strMember, strMemberOfPath) Then
                        blnIsMember = True
                        Exit For
                    End If

                End If
            End If
outsideLoop:
            MemberObj.Dispose()
        Next

        ' After an Exit For, the matching member skipped the disposal at outsideLoop, so it is
        ' released here.
        If MemberObj IsNot Nothing Then MemberObj.Dispose()
        ourGroup.Dispose()
        Return blnIsMember
        ourGroup = Nothing
        ourFormattedGroupName = Nothing
        result = Nothing
    End Function


    ''' <summary>
    ''' Returns in onlyname the part of groupname after its first "/". If there is no "/", it uses
    ''' the part after the first "\", and if neither separator is present, the whole name. For
    ''' example, "SERVER/Admins" gives "Admins", "CORP\Users" gives "Users" and "Users" gives
    ''' "Users". A blank groupname leaves onlyname empty.
    ''' </summary>
    Public Sub GetGroupName(ByRef groupname As String, ByRef onlyname As String)
        Dim iFileName As Integer
        Dim iLineCharacter As Integer
        Dim replacerForsearch As String
        Dim replacerForReplace As String
        Dim strpath As String = String.Empty
        Dim strResult As String = String.Empty
        replacerForsearch = "/"
        replacerForReplace = "\"
        iFileName = 0
        iLineCharacter = 0

        Try
            onlyname = String.Empty
            strpath = groupname
            strResult = onlyname
            'check with blank value

            If Not strpath = "" Then

                iFileName = InStr(1, strpath, replacerForsearch, CompareMethod.Text)
                ' With no "/", InStr returns 0 and Mid from position 1 returns the whole string,
                ' which the comparison below detects. Because "/" is tried first, "A\B/C" yields
                ' "C".
                strResult = Mid(strpath, iFileName + 1) 'extracting group name 

                If String.Compare(strResult, groupname) = 0 Then
                    'again check with different separator (for veritas group
                    strResult = String.Empty
                    iLineCharacter = InStr(1, strpath, replacerForReplace, CompareMethod.Text)
                    strResult = Mid(strpath, iLineCharacter + 1) 'extracting group name 
                    onlyname = strResult
                Else
                    onlyname = strResult
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetGroupName")
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of GetGroupName: returns in onlyname the part before the first "/", else the
    ''' part before the first "\", else the whole name; for example, "CORP\Users" gives "CORP".
    ''' </summary>
    Public Sub GetGroupHolder(ByRef groupname As String, ByRef onlyname As String)
        Dim iFileName As Integer
        Dim iLineCharacter As Integer
        Dim replacerForsearch As String
        Dim replacerForReplace As String
        Dim strPath As String = String.Empty
        Dim strResult As String = String.Empty

        replacerForsearch = "/"
        replacerForReplace = "\"
        iFileName = 0
        iLineCharacter = 0
        Try
            onlyname = String.Empty
            strPath = groupname
            strResult = onlyname
            'check with blank value
            If Not strPath = "" Then

                If (strPath.Contains("/") Or strPath.Contains("\")) Then
                    iFileName = InStr(1, strPath, replacerForsearch, CompareMethod.Text)
                    If iFileName <> 0 Then
                        ' A leading separator, as in "/Admins", gives an empty holder, which the
                        ' final check replaces with the full groupname.
                        strResult = Mid(strPath, 1, iFileName - 1)
                        onlyname = strResult
                        Exit Sub

                    End If
                    ' This is reached only when the name contains "\" but no "/", so
                    ' iLineCharacter is at least 1 and the Mid length is never negative.
                    If iFileName = 0 Then
                        'again check with different separator (for veritas group 
                        strResult = String.Empty
                        iLineCharacter = InStr(1, strPath, replacerForReplace, CompareMethod.Text)
                        strResult = Mid(strPath, 1, iLineCharacter - 1)
                        onlyname = strResult
                    End If
                Else
                    onlyname = groupname
                End If
            End If
            ' This also covers a blank groupname, which is returned unchanged.
            If onlyname = "" Then
                onlyname = groupname
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetGroupHolder")
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive substring test: returns True when strSearch occurs anywhere in strPath
    ''' after both are upper-cased. The ForLDAP and ForDC variants have the same body and differ
    ''' only in the name written to the log. A Nothing argument throws inside the Try, is logged,
    ''' and gives False.
    ''' </summary>
    Private Function IsFormattedPath(ByRef strPath As String, ByRef strSearch As String) As Boolean
        Dim IsFormattedPathRet As Boolean = False
        Dim strStoredPath As String
        Dim strSearchpath As String
        strStoredPath = String.Empty
        strSearchpath = String.Empty

        Try
            strStoredPath = strPath
            strSearchpath = strSearch
            strStoredPath = strStoredPath.ToUpper
            strSearchpath = strSearchpath.ToUpper
            If strStoredPath.Contains(strSearchpath) = True Then
                IsFormattedPathRet = True
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsFormattedPath")
        Finally
            strSearchpath = Nothing
            strStoredPath = Nothing
        End Try

        Return IsFormattedPathRet

    End Function

    ''' <summary>
    ''' Classifies a group name by substring tests on upper-cased text, in this order: a name
    ''' containing the assigned domain name is not local; otherwise one containing "BUILTIN" or the
    ''' assigned server name is local; anything else is not local. The domain test wins, so with
    ''' domain "CORP" and server "CORPFS", the name "CORPFS\Admins" is reported as not local. If the
    ''' assigned names are Nothing, ToUpper throws, the error is logged, and the result is False.
    ''' </summary>
    Public Function IsLocalGroupWithoutChange(ByRef strGroupName As String) As Boolean
        Dim IsLocalGroupRet As Boolean = False
        Dim strtemp As String = String.Empty
        Dim strtempDomain As String = String.Empty
        Dim strtempServer As String = String.Empty
        Dim strtempGpName As String = String.Empty

        Try

            strtemp = strGroupName
            strtemp = strtemp.ToUpper()
            strtempDomain = AssignedDomainName
            strtempDomain = strtempDomain.ToUpper()
            strtempServer = AssignedServerName
            strtempServer = strtempServer.ToUpper()

            ' Exit Try jumps straight to Finally, so the first rule that matches decides the
            ' result.
            If strtemp.Contains(strtempDomain) Then
                IsLocalGroupRet = False
                Exit Try
            End If
            If strtemp.Contains("BUILTIN") Then
                IsLocalGroupRet = True
                Exit Try
            End If
            If strtemp.Contains(strtempServer) Then
                IsLocalGroupRet = True
                Exit Try
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsLocalGroupWithOutChange")
        Finally
            strtemp = Nothing
            strtempServer = Nothing
            strtempDomain = Nothing
        End Try

        Return IsLocalGroupRet

    End Function

    ''' <summary>
    ''' Same rules as IsLocalGroupWithoutChange but without the BUILTIN case. With server "FS01" and
    ''' a domain name not found in the text, "FS01\admin" gives True and "admin" gives False.
    ''' </summary>
    Public Function IsLocalMachineUserWithoutChange(ByRef strUserName As String) As Boolean
        Dim IsLocalMachineUserRet As Boolean = False
        Dim strtemp As String = String.Empty
        Dim strtempDomain As String = String.Empty
        Dim strtempServer As String = String.Empty
        Dim strtempUsername As String = String.Empty

        Try

            strtemp = strUserName
            strtemp = strtemp.ToUpper()
            strtempDomain = AssignedDomainName
            strtempDomain = strtempDomain.ToUpper()
            strtempServer = AssignedServerName
            strtempServer = strtempServer.ToUpper()

            If strtemp.Contains(strtempDomain) Then
                IsLocalMachineUserRet = False
                Exit Try
            End If
            If strtemp.Contains(strtempServer) Then
                IsLocalMachineUserRet = True
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsLocalMachineUserWithoutChange")
        Finally
            strtemp = Nothing
            strtempServer = Nothing
            strtempDomain = Nothing
        End Try

        Return IsLocalMachineUserRet

    End Function

    ''' <summary>
    ''' Same upper-cased containment test as IsFormattedPath; only the log label differs.
    ''' </summary>
    Private Function IsFormattedPathForLDAP(ByRef strPath As String, ByRef strSearch As String) As Boolean
        Dim IsFormattedPathRet As Boolean = False
        Dim strStoredPath As String
        Dim strSearchpath As String
        strStoredPath = String.Empty
        strSearchpath = String.Empty

        Try
            strStoredPath = strPath
            strSearchpath = strSearch
            strStoredPath = strStoredPath.ToUpper
            strSearchpath = strSearchpath.ToUpper
            If strStoredPath.Contains(strSearchpath) = True Then
                IsFormattedPathRet = True
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsFormattedPathForLDAP")
        Finally
            strSearchpath = Nothing
            strStoredPath = Nothing
        End Try

        Return IsFormattedPathRet

    End Function

    ''' <summary>
    ''' Same upper-cased containment test as IsFormattedPath; only the log label differs.
    ''' </summary>
    Private Function IsFormattedPathForDC(ByRef strPath As String, ByRef strSearch As String) As Boolean
        Dim IsFormattedPathRet As Boolean = False
        Dim strStoredPath As String
        Dim strSearchpath As String
        strStoredPath = String.Empty
        strSearchpath = String.Empty

        Try
            strStoredPath = strPath
            strSearchpath = strSearch
            strStoredPath = strStoredPath.ToUpper
            strSearchpath = strSearchpath.ToUpper
            If strStoredPath.Contains(strSearchpath) = True Then
                IsFormattedPathRet = True
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsFormattedPathForDC")
        Finally
            strSearchpath = Nothing
            strStoredPath = Nothing
        End Try

        Return IsFormattedPathRet

    End Function

    ''' <summary>
    ''' Depth-first walk of the directory groups nested in strADsPath; it returns True once
    ''' UserIsMemberOfGroup finds ourMainGrouptobeSearched through one of them. Whatever that call
    ''' records in strADsPathGroupname is appended to strMemberOfPath and cut off again if neither
    ''' the check nor the deeper recursion matches. As a result, strMemberOfPath keeps only the
    ''' segments on the route to a match. arrGroupCheckVisited is shared by every level of the
    ''' recursion.
    ''' </summary>
    Private Function FilterOnlyGroupsFromGivenGroup(ByVal strADsPath As String, ByVal ourMainGrouptobeSearched As String, ByRef strMemberOfPath As String, ByRef arrGroupCheckVisited As List(Of String)) As Boolean
        Dim GroupType As Integer
        Dim Recstatus As Boolean
        Dim ourEntry As DirectoryEntry
        Dim EntryCol As DirectorySearcher
        Dim results As SearchResultCollection = Nothing
        Dim strADsPathGroupname As String = String.Empty
        Dim ourFormattedGroupName As String = String.Empty

        Try
            ' The visited list is shared across siblings as well as across depth, so a group
            ' reached a second time by any route is logged as looping and contributes False.
            If Not arrGroupCheckVisited.Contains(strADsPath) Then
                arrGroupCheckVisited.Add(strADsPath) 'checking child group has already traversed to avoid looping
            Else
                mGlob.WriteToLog(0, "Looping detected in path:" & Space(1) & strMemberOfPath & Space(1) & "while traversing group membership for" & Space(1) & ourMainGrouptobeSearched, "Built-in Reports", "FilterOnlyGroupsFromGivenGroup")
                Return Recstatus
            End If

            ' A cancelled scan returns False without binding or searching.
            If Not mblnCancelScan Then
                If mblnUseCurrentCredentials Then
                    ourEntry = New DirectoryEntry(strADsPath)
                Else
                    ourEntry = New DirectoryEntry(strADsPath, mstrAuthenticateLogin, mstrAuthenticatePassword)
                End If

                ' With AttributeScopeQuery set to "member", the search runs over the objects
                ' listed in the base group's member attribute. The filter keeps only groups, so
                ' the results are the group's direct child groups.
                EntryCol = New DirectorySearcher(ourEntry, "(&(objectClass=group))")
                EntryCol.CacheResults = False
                ' A nonzero PageSize makes the search paged, so child groups beyond one server
                ' page are still returned; SizeLimit 0 sets no client-side cap.
                EntryCol.PageSize = 999
                EntryCol.SizeLimit = 0
                EntryCol.AttributeScopeQuery = "member"

                results = EntryCol.FindAll
                For Each r As SearchResult In results


                    strADsPathGroupname = ""
                    'getting group type
                    Call GetGroupTypeFromPath(r.Path, GroupType)
                    'checking with user type only  
                    If GroupType <> 2 Then
                        ' Only groups for which GetGroupTypeFromPath does not report 2 reach this
                        ' check or the recursion below.
                        Recstatus = Me.UserIsMemberOfGroup(r.Path, ourMainGrouptobeSearched, strADsPathGroupname)
                        If strADsPathGroupname <> "" Then
                            strMemberOfPath = strMemberOfPath & "->" & strADsPathGroupname
                        End If


                        ' A match here ends the scan without descending further, leaving the found
                        ' segment in strMemberOfPath.
                        If Recstatus = True Then Exit For

                        Recstatus = FilterOnlyGroupsFromGivenGroup(r.Path, ourMainGrouptobeSearched, strMemberOfPath, arrGroupCheckVisited)
                        If Recstatus = True Then Exit For 'exiting if found

                        If strADsPathGroupname <> "" Then
                            ' Remove truncates from the last occurrence of the segment to the end,
                            ' so anything appended after it is dropped too.
                            strMemberOfPath = strMemberOfPath.Remove(strMemberOfPath.LastIndexOf("->" & strADsPathGroupname, StringComparison.Ordinal))
                        End If
                    End If
                Next
            End If


        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "FilterOnlyGroupsFromGivenGroup")
        Finally
            ' Disposal runs on every exit, including the early return for a revisited group, where
            ' all three objects are still Nothing.
            If results IsNot Nothing Then results.Dispose()
            If EntryCol IsNot Nothing Then EntryCol.Dispose()
            If ourEntry IsNot Nothing Then ourEntry.Dispose()
        End Try

        Return Recstatus

    End Function

    ''' <summary>
    ''' For each account key in Strings, builds the account's effective rights in
    ''' d_lstUserEffectiveAclrights. It merges the rights of the allow groups the account belongs to
    ''' and of the Authenticated Users and Everyone deny entries. It also builds a text saying where
    ''' the rights come from and stores both through StoreSpecificEffectivePermissionForUser.
    ''' Afterwards, the full allow and deny group dictionaries go to
    ''' StoreSpecificEffectivePermission. Any Strings value other than "NEXP" adds "Explicitly
    ''' assigned" to the source text.
    ''' </summary>
    Private Sub GetSpecificUsersEffectivePermissionFromDictionary(ByRef Strings As Dictionary(Of String, String), ByRef d_lstUserEffectiveAclrights As Dictionary(Of String, String), ByRef d_lstNewAllowAclrights As Dictionary(Of String, String), ByRef d_lstUserAllowAclrights As Dictionary(Of String, String),
                                                                         ByRef d_lstNewDenyAclrights As Dictionary(Of String, String), ByRef d_lstUserDenyAclrights As Dictionary(Of String, String), ByRef strAllowRights As String,
                                                                         ByRef strDenyRights As String, ByVal strGetGroupname As String, ByVal strAllowInheritance As String,
                                                                          ByVal strDenyInheritance As String, ByRef d_Inheritance As Dictionary(Of String, String))
        Dim strGpType As String = String.Empty
        Dim strGpPermission As String = String.Empty
        Dim strSecuritySid As String = String.Empty
        Dim strResults As String = String.Empty
        Dim Eachusergroups As New List(Of String)
        Dim strFinalInheritanceString As New StringBuilder
        Dim strTempUsergp As String = String.Empty

        Try
            ' An empty Strings skips the per-account loop, but the two group-level stores after it
            ' still run.
            If Strings.Count > 0 Then
                For Each str As String In Strings.Keys
                    'Checking whether user is a member of group
                    'front end same as show effective permissions

                    If d_lstNewAllowAclrights.Count > 0 Then
                        ' Group allow rights are merged only for accounts present in
                        ' d_Inheritance, and only when at least one allow entry exists. Membership
                        ' is decided by IsUserBelongsToGroupUsingDictionary, which also supplies
                        ' the group label kept for the source text.
                        If d_Inheritance.ContainsKey(str) Then
                            For Each srt2 As String In d_lstNewAllowAclrights.Keys
                                strTempUsergp = String.Empty
                                If IsUserBelongsToGroupUsingDictionary(str, srt2, strTempUsergp) Then
                                    Eachusergroups.Add(strTempUsergp)
                                    ' Merges the group's rights from d_lstUserAllowAclrights into
                                    ' the account's entry; for example, group G1 with allow "R"
                                    ' and an account with allow "W" give "RW".
                                    AddPermissionTolist(srt2, str, d_lstUserAllowAclrights, d_lstUserEffectiveAclrights)
                                End If
                            Next
                        End If
                        For Each strt2 As String In d_lstNewDenyAclrights.Keys
                            ' Authenticated Users (S-1-5-11) is not applied to guest accounts, but
                            ' Everyone (S-1-1-0) applies to every account. Only these two
                            ' deny-side SIDs are merged per account. All other entries are handled
                            ' by StoreSpecificEffectivePermission after the loop.
                            If Not (IsGuestAccount(str)) Then
                                If (strt2 = "S-1-5-11") Then 'add authenticated users group
                                    Eachusergroups.Add("Authenticated Users")
                                    AddPermissionTolist(strt2, str, d_lstUserDenyAclrights, d_lstUserEffectiveAclrights)
                                End If
                            End If

                            ' Everyone is merged for every account, guest or not, but unlike
                            ' Authenticated Users it adds no "Inherited from" line.
                            If (strt2 = "S-1-1-0") Then 'add everyone users group
                                AddPermissionTolist(strt2, str, d_lstUserDenyAclrights, d_lstUserEffectiveAclrights)
                            End If

                        Next
                    Else
                        ' Same deny handling as above, used when there are no allow entries, so
                        ' the group-membership step is skipped.
                        For Each strt2 As String In d_lstNewDenyAclrights.Keys
                            If Not (IsGuestAccount(str)) Then
                                If (strt2 = "S-1-5-11") Then 'add authenticated users group
                                    Eachusergroups.Add("Authenticated Users")
                                    AddPermissionTolist(strt2, str, d_lstUserDenyAclrights, d_lstUserEffectiveAclrights)
                                End If
                            End If
                            If (strt2 = "S-1-1-0") Then 'add everyone users group
                                AddPermissionTolist(strt2, str, d_lstUserDenyAclrights, d_lstUserEffectiveAclrights)
                            End If
                        Next

                    End If
                    ' Each collected group label becomes one "Inherited from: label" line; both
                    ' branches append the same text.
                    For Each strInheritance As String In Eachusergroups
                        If strFinalInheritanceString.ToString <> "" Then
                            strFinalInheritanceString.Append("Inherited from:").Append(Space(1)).Append(strInheritance).Append(vbNewLine)
                        Else
                            strFinalInheritanceString.Append("Inherited from:").Append(Space(1)).Append(strInheritance).Append(vbNewLine)
                        End If
                    Next

                    'getting first member description from dictionary added in order to maitian the inheritance order.
                    Dim strAccountType As String = String.Empty
                    Strings.TryGetValue(str, strAccountType)
                    ' For example, two group labels plus a value other than "NEXP" give two
                    ' "Inherited from" lines followed by "Explicitly assigned".
                    If strAccountType <> "NEXP" Then
                        strFinalInheritanceString.Append("Explicitly assigned")
                    End If
                    StoreSpecificEffectivePermissionForUser(d_lstUserEffectiveAclrights, str, strAllowRights, strDenyRights, strGetGroupname, strFinalInheritanceString.ToString, d_Inheritance)


                    ' The label list and the builder are reused for every account, so clearing
                    ' them here keeps one account's sources out of the next account's text.
                    Eachusergroups.Clear()
                    strFinalInheritanceString.Length = 0
                    'clearing values.
                Next
            End If
            'Getting Permissions for inherited groups
            StoreSpecificEffectivePermission(d_lstUserAllowAclrights, d_lstNewAllowAclrights, strAllowRights, strDenyRights, strGetGroupname, d_Inheritance)
            ' The deny dictionaries are stored the same way as the allow ones, with the same
            ' rights strings and inheritance map.
            StoreSpecificEffectivePermission(d_lstUserDenyAclrights, d_lstNewDenyAclrights, strAllowRights, strDenyRights, strGetGroupname, d_Inheritance)

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSpecificUsersEffectivePermissionFromDictionary")
        Finally
            strGpType = Nothing
            strGpPermission = Nothing
            strSecuritySid = Nothing
            strResults = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Loads the accounts selected for the current ReportId from tblAccountsList and returns them
    ''' keyed by account name. Each key holds a one-element list with the server name from the first
    ''' row seen for that account; later rows with the same name are ignored. Backend 0 reads a
    ''' local data file, and backend 1 reads a SQL table whose name is prefixed with
    ''' GetSQLTablesName and TimeStampName. Any other backend value returns an empty dictionary.
    ''' </summary>
    Private Function GetSelectedAccounts() As Dictionary(Of String, List(Of String))


        Dim rsAccountList As Object = Nothing
        Dim rsList As Object = Nothing
        Dim dc_getSelectedAccounts As New Dictionary(Of String, List(Of String))
        Dim t_UserList As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then

                ' Report255 reads from PowerSearch.dat and every other report from ARKBR.ark, both
                ' resolved through CurrentPath.
                If ReportId = "Report255" Then
                    t_UserList = CurrentPath("PowerSearch.dat")
                Else
                    t_UserList = CurrentPath("ARKBR.ark")
                End If

                If OpenConnection(rsAccountList, t_UserList) Then
                    Dim sql_AempList As String = "SELECT * FROM  [tblAccountsList] Where [ReportID]=" & Quotes(ReportId)
                    ' A forward-only, read-only, client-side cursor is enough because each row is
                    ' read once, in order.
                    If OpenRecordSet(rsList, sql_AempList, rsAccountList, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then

                        Do While Not rsList.Eof
                            ' The dictionary uses the default case-sensitive string comparer, so
                            ' names that differ only in case become separate entries.
                            If Not dc_getSelectedAccounts.ContainsKey(rsList("Account Name").value) Then
                                Dim lst_serverName As New List(Of String)
                                lst_serverName.Add(rsList("Server Name").value)
                                dc_getSelectedAccounts.Add(rsList("Account Name").value, lst_serverName)
                                lst_serverName = Nothing
                            End If
                            rsList.movenext
                        Loop
                    End If
                End If
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                ' Both branches select the same SQL database name.
                If ReportId = "Report255" Then
                    t_UserList = ADConnectionManager.GetSQLDBName
                Else
                    t_UserList = ADConnectionManager.GetSQLDBName
                End If
                If OpenDBConnectionEx(rsAccountList, t_UserList) Then

                    Dim sql_AempList As String = "SELECT * FROM  [" & ADConnectionManager.GetSQLTablesName & TimeStampName & "tblAccountsList] Where [ReportID]=" & Quotes(ReportId)
                    If OpenRecordsetEx(rsAccountList, rsList, sql_AempList) Then

                        Do While Not rsList.Eof
                            If Not dc_getSelectedAccounts.ContainsKey(rsList("Account Name").value) Then
                                Dim lst_serverName As New List(Of String)
                                lst_serverName.Add(rsList("Server Name").value)
                                dc_getSelectedAccounts.Add(rsList("Account Name").value, lst_serverName)
                                lst_serverName = Nothing
                            End If
                            rsList.movenext
                        Loop
                    End If
                End If
            End If
        Catch ex As Exception
            ' On failure, the accounts read so far are still returned.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSelectedAccounts")
        Finally
            ' The same backend test picks the close helpers that match the open helpers used
            ' above.
            If ADConnectionManager.BackEndDatabase = 0 Then
                'close rs
                CloseRecordset(rsList, True)
                CloseConnection(rsAccountList)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                'close rs
                CloseRecordsetEx(rsList)
                CloseDBConnectionEx(rsAccountList)
            End If
        End Try

        Return dc_getSelectedAccounts

    End Function
End Class
