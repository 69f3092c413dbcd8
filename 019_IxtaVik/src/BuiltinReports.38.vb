Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports ARKWECommon
Imports ARKWECommon.Utilities
Imports System.DirectoryServices
Imports System.Management
Imports System.IO

Partial Public Class BuiltinReports

#Region "Privates"
#End Region

#Region "Get Membership Of GroupUsers For Nested Groups"
    'This function retrieves the groups that a domain user is a member of
    Public Function GetMembershipForUserFromDCForNestedGroups(ByVal userpath As String) As List(Of String)

        Dim ObjectType As Integer
        Dim objdirectorysearch As DirectorySearcher
        Dim lstMemberOf As List(Of String)
        Dim objUserEntry As DirectoryEntry
        Dim intUserToken As Integer = 0
        Dim strPath As String = String.Empty
        Dim strProperties As String()
        Dim objResult As SearchResult
        Dim objDirectoryEntry As DirectoryEntry
        Dim strObjectEntries As Object
        Dim strObject As String

        ' The list is created before the Try, so every exit, including the early returns and the
        ' Catch path, hands back a non-null list; an empty list can mean no access, cancellation,
        ' an unresolved path or no memberof values.
        lstMemberOf = New List(Of String)
        Try
            ' With no connection manager in a non-interactive run, the method goes on only when
            ' mblnHasAccessRights says the process's own credentials can reach the domain
            ' controller; otherwise it logs and returns the empty list.
            If g_ConnectionManager Is Nothing AndAlso Me.IsInteractive = "N" Then
                If mblnHasAccessRights = False Then
                    mGlob.WriteToLog(5, "Unable to access domain controller with current credentials", "Built-in Reports", "GetUserMembershipForUserFromDC")
                    Return lstMemberOf
                End If
            End If
            If g_blnCancel Then
                Return lstMemberOf
            End If

            ' GetUserPathInDomainController fills strPath by reference; an empty result skips all
            ' directory work and the empty list is returned.
            GetUserPathInDomainController(userpath, strPath)
            If Not String.IsNullOrEmpty(strPath) Then
                GetUserTokenFormPath(strPath, intUserToken)
                If ObjectType <> 2 Then
                    ' mblnHasAccessRights picks the binding: True binds with the running process's
                    ' identity, False with the stored mstrCurrentUserName and
                    ' mstrCurrentUsersPassword. The same choice is made for every DirectoryEntry
                    ' given a path in this file.
                    If mblnHasAccessRights Then
                        objUserEntry = New DirectoryEntry(strPath)
                    Else
                        objUserEntry = New DirectoryEntry(strPath, mstrCurrentUserName, mstrCurrentUsersPassword)
                    End If

                    ' Only samaccountname and memberof are loaded. With the filter (objectclass=*)
                    ' and the searcher's default scope, the results cover the bound entry itself
                    ' and any objects beneath it.
                    strProperties = New String(1) {"samaccountname", "memberof"}
                    objdirectorysearch = New DirectorySearcher(objUserEntry, "(objectclass=*)", strProperties)

                    For Each objResult In objdirectorysearch.FindAll()
                        For Each strObjectEntries In objResult.Properties("memberof")
                            strObject = CStr(strObjectEntries)
                            objDirectoryEntry = New DirectoryEntry
                            If mblnHasAccessRights Then
                                objDirectoryEntry = New DirectoryEntry("LDAP://" & AssignedDomainController & "/" & strObject)
                            Else
                                objDirectoryEntry = New DirectoryEntry("LDAP://" & AssignedDomainController & "/" & strObject, mstrCurrentUserName, mstrCurrentUsersPassword)
                            End If
                            ' If the bind works, the entry's Name (its relative name, such as
                            ' CN=Sales) is listed; otherwise the raw DN is listed. The ElseIf also
                            ' runs when the bind works but Name is already present, adding the DN
                            ' if that string is absent.
                            If CheckBinding(objDirectoryEntry) AndAlso Not lstMemberOf.Contains(objDirectoryEntry.Name) Then
                                lstMemberOf.Add(objDirectoryEntry.Name)
                            ElseIf Not lstMemberOf.Contains(strObject) Then
                                lstMemberOf.Add(strObject)
                            End If
                        Next
                    Next
                End If
            End If
        Catch objExp As Exception
            ' Any exception ends the scan and is only logged; groups gathered before it are still
            ' returned.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetMembershipForUserFromDCForNestedGroups")
        Finally
            objdirectorysearch = Nothing
            objUserEntry = Nothing
        End Try
        Return lstMemberOf

    End Function

    'This function retrives all the user and group members of a local machine or 
    'domain group and insert the report records into the respective table
    Public Sub GetMembershipForGroupFromDCForNestedGroups(ByVal strGrouppath As String, ByVal strServerName As String, ByVal ShareName As String, ByVal ShareFolderName As String, ByVal ShareFolderPath As String, ByVal Permissions As String, ByVal Inherited As String, ByVal ApplyTo As String, ByVal TraversalOrder As String, ByVal TraversedGroupList As List(Of String))

        Dim Grouppath As DirectoryEntry = New DirectoryEntry
        Dim strPath As String = String.Empty
        Dim objdirectorysearch As DirectorySearcher
        Dim strProperties As String()
        Dim objListOfEntries As SearchResultCollection
        Dim objDirectoryEntry As DirectoryEntry
        Dim objResult As SearchResult
        Dim strObjectEntries As Object
        Dim strObject As String
        Dim blnIsLocalGroup As Boolean = False
        Dim ObjectType As Integer


        Dim strGroups As String = String.Empty
        Try
            ' The cancel text box is checked before anything else, so cancellation takes effect
            ' ahead of the credential and path checks.
            If Not g_txtCancel Is Nothing AndAlso Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                ' Once the text box holds non-blank text, g_blnCancel stays True and every traversal
                ' method here returns at entry for the rest of the run.
                g_blnCancel = True
                Exit Sub
            End If
            ' Same credential guard as in GetMembershipForUserFromDCForNestedGroups: a
            ' non-interactive run with no connection manager and no access rights logs and writes
            ' no rows.
            If g_ConnectionManager Is Nothing AndAlso Me.IsInteractive = "N" Then
                If mblnHasAccessRights = False Then
                    mGlob.WriteToLog(5, "Unable to access domain controller with current credentials", "Built-in Reports", "GetUsersMemberShipFromDcgroups")
                    Exit Sub
                End If
            End If
            If g_blnCancel Then
                Exit Sub
            End If

            ' strPath is the group's resolved directory path and serves as the key for loop
            ' detection; if it cannot be resolved, the method writes nothing.
            GetGroupPathInDomainController(strGrouppath, strPath)
            If Not String.IsNullOrEmpty(strPath) Then
                ' TraversedGroupList is one list shared by reference through the whole recursion,
                ' across sibling branches as well as down each chain. A group met a second time,
                ' whether through a cycle or through a second parent, is logged as looping and not
                ' expanded again, so its members get rows only under the first chain that reached
                ' it.
                If Not TraversedGroupList.Contains(strPath) Then
                    TraversedGroupList.Add(strPath)
                Else
                    mGlob.WriteToLog(0, "Looping detected from path:" & TraversalOrder, "Built-in Reports", "GetMembershipsForGroupsFromDC")
                    Exit Sub
                End If
                ' GetGroupTokenFrompath fills ObjectType. Value 2 skips both branches below; the
                ' six values &H201 through &H206 skip the member search and go to
                ' EnumerateEntireDirectory instead; any other value reads the group's member
                ' attribute.
                GetGroupTokenFrompath(strPath, ObjectType)
                If ObjectType <> 2 And Not (ObjectType = &H205 Or ObjectType = &H203 Or ObjectType = &H204 Or ObjectType = &H202 Or ObjectType = &H201 Or ObjectType = &H206) Then
                    ' ShowStatus reports the group path under the current folder as progress
                    ' before the search starts.
                    ShowStatus(mstrCurrentFolderPath, strPath, String.Empty, True)
                    If mblnHasAccessRights Then
                        Grouppath = New DirectoryEntry(strPath)
                    Else
                        Grouppath = New DirectoryEntry(strPath, mstrCurrentUserName, mstrCurrentUsersPassword)
                    End If

                    ' member values are distinguished names of direct members only; deeper nesting
                    ' is followed by the recursive call below, not by the search.
                    strProperties = New String(1) {"samaccountname", "member"}
                    objdirectorysearch = New DirectorySearcher(Grouppath, "(objectclass=*)", strProperties)
                    objListOfEntries = objdirectorysearch.FindAll()

                    For Each objResult In objListOfEntries
                        For Each strObjectEntries In objResult.Properties("member")
                            strObject = CStr(strObjectEntries)
                            objDirectoryEntry = New DirectoryEntry
                            If mblnHasAccessRights Then
                                ' Each member DN is bound on AssignedDomainController with the
                                ' same credential choice as the group, reusing the Grouppath
                                ' variable, so after the loops it refers to the last member bound.
                                Grouppath = New DirectoryEntry("LDAP://" & AssignedDomainController & "/" & strObject)
                            Else
                                Grouppath = New DirectoryEntry("LDAP://" & AssignedDomainController & "/" & strObject, mstrCurrentUserName, mstrCurrentUsersPassword)
                            End If
                            ' Anything whose schema class is not group, such as a user or computer
                            ' account, becomes one report row carrying the member's Name and the
                            ' TraversalOrder in force at that point. Reading SchemaClassName needs
                            ' a successful bind; a failure throws to the Catch and stops this
                            ' group's remaining members.
                            If Grouppath.SchemaClassName <> "group" Then

                                StoreBasicFolderSecurityForNestedGroups(g_strFolderSecurityTable, strServerName, ShareName, ShareFolderName, ShareFolderPath, Grouppath.Name, Permissions, Inherited, ApplyTo, "", "", "", TraversalOrder)

                            ElseIf Grouppath.SchemaClassName = "group" Then
                                ' TraversalOrder is ByVal, so the appended name reaches the
                                ' recursive call and every later sibling in this loop, but not the
                                ' caller. Example: starting empty, nested group CN=A gives "CN=A";
                                ' a second nested group CN=B in the same loop then gives "CN=A
                                ' |CN=B", so rows under B carry both names.
                                If Not String.IsNullOrEmpty(TraversalOrder) Then
                                    TraversalOrder &= " |" & Grouppath.Name
                                Else
                                    TraversalOrder = TraversalOrder & Grouppath.Name
                                End If

                                ' The recursion passes the member's Name, not its DN, along with
                                ' the same TraversedGroupList; the callee resolves that name again
                                ' through GetGroupPathInDomainController.
                                GetMembershipForGroupFromDCForNestedGroups(Grouppath.Name, strServerName, ShareName, ShareFolderName, ShareFolderPath, Permissions, Inherited, ApplyTo, TraversalOrder, TraversedGroupList)
                            End If
                        Next
                    Next
                End If

                ' For the six listed ObjectType values, the resolved path and the unchanged
                ' traversal order are handed to EnumerateEntireDirectory.
                If (ObjectType = &H201 Or ObjectType = &H205 Or ObjectType = &H202 Or ObjectType = &H204 Or ObjectType = &H203 Or ObjectType = &H206) AndAlso Not Grouppath Is Nothing Then
                    EnumerateEntireDirectory(ObjectType, strPath, strServerName, ShareName, ShareFolderName, ShareFolderPath, Permissions, Inherited, ApplyTo, TraversalOrder)
                End If
            End If
        Catch objExp As Exception
            ' Errors are logged through the Err object, and rows already stored for this group's
            ' members remain in the table.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetMembershipForGroupFromDCForNestedGroups")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Searches the groups named in strGroup's member attribute, depth first, for one that
    ''' UserIsMemberOfGroup accepts for strOldGroupName, returning True at the first hit.
    ''' CurrentTraversalOrder and TraversedGroupList are ByRef and shared with the caller: the chain
    ''' gains "-&gt;name" for each step and loses it again when that branch fails, so on True it
    ''' holds the path that succeeded.
    ''' </summary>
    Private Function GetMemberofGroupsForNestedGroups(ByVal strGroup As String, ByVal strOldGroupName As String, ByRef CurrentTraversalOrder As String, ByRef TraversedGroupList As List(Of String)) As Boolean

        Dim blnstatus As Boolean = False
        Dim objGroupdir As DirectoryEntry
        Dim objGrouplist As DirectorySearcher
        Dim objGroupresults As SearchResultCollection
        Dim objGroup As DirectoryEntry
        Dim objGroupresult As SearchResult
        Dim objGroupresultentries As Object
        Dim strGroupMemberOf As String
        Dim strMember As String = String.Empty
        Dim intGroupType As Integer = Nothing
        Dim strpath As String = String.Empty

        Try
            ' The visited check is keyed by the raw strGroup path string; a repeat logs the
            ' current chain and returns False, so the caller treats the branch as a miss and moves
            ' on.
            If TraversedGroupList.Contains(strGroup) = False Then
                TraversedGroupList.Add(strGroup)
            Else
                mGlob.WriteToLog(0, "Looping detected in path:" & Space(1) & CurrentTraversalOrder & Space(1) & "while traversing group membership for" & Space(1) & strOldGroupName, "Built-in Reports", "FilterOnlyGroupsFromGivenGroup")
                Return blnstatus
            End If

            ' With cancellation set, the method returns False without searching, after strGroup
            ' has already been marked visited.
            If g_blnCancel = False Then
                If mblnHasAccessRights Then
                    objGroupdir = New DirectoryEntry(strGroup)
                Else
                    objGroupdir = New DirectoryEntry(strGroup, mstrCurrentUserName, mstrCurrentUsersPassword)
                End If

                ' AttributeScopeQuery runs the search over the objects named in strGroup's member
                ' attribute, and the filter keeps only groups. PageSize 999 turns on paged
                ' retrieval so results past a server's result limit still come back, and SizeLimit
                ' 0 sets no client-side cap.
                objGrouplist = New DirectorySearcher(objGroupdir, "(&(objectClass=group))")
                objGrouplist.CacheResults = False
                objGrouplist.PageSize = 999
                objGrouplist.SizeLimit = 0
                objGrouplist.AttributeScopeQuery = "member"
                objGroupresults = objGrouplist.FindAll

                For Each objGroupresult In objGroupresults
                    strGroupMemberOf = String.Empty
                    ' intGroupType starts at 0 and is refreshed for each result by
                    ' GetGroupTypeFromPath; results of type 2 are skipped entirely.
                    GetGroupTypeFromPath(objGroupresult.Path, intGroupType)
                    If intGroupType <> 2 Then

                        ' UserIsMemberOfGroup fills strGroupMemberOf, and a non-empty value is
                        ' appended to the chain before the outcome is known, so it can be undone
                        ' if this branch fails.
                        blnstatus = UserIsMemberOfGroup(objGroupresult.Path, strOldGroupName, strGroupMemberOf)
                        If strGroupMemberOf <> "" Then
                            ' Example: chain "G1->G2" with strGroupMemberOf "G3" becomes
                            ' "G1->G2->G3"; if the recursion fails, LastIndexOf finds "->G3" at
                            ' index 6 and Remove(6) restores "G1->G2", also dropping anything
                            ' appended after it.
                            CurrentTraversalOrder = CurrentTraversalOrder & "->" & strGroupMemberOf
                        End If
                        If blnstatus = True Then

                            ' The search stops at the first member group for which UserIsMemberOfGroup or GetMemberofGroupsForNestedGroups
                            ' reports True.
                            Exit For

                        Else

                            ' Recursion goes one group deeper with the same ByRef chain and
                            ' visited list.
                            blnstatus = GetMemberofGroupsForNestedGroups(objGroupresult.Path, strOldGroupName, CurrentTraversalOrder, TraversedGroupList)

                            If blnstatus = True Then
                                Exit For
                            ElseIf strGroupMemberOf <> "" Then
                                ' Only the "->name" just added is taken back.
                                CurrentTraversalOrder = CurrentTraversalOrder.Remove(CurrentTraversalOrder.LastIndexOf("->" & strGroupMemberOf, StringComparison.Ordinal))
                            End If

                        End If
                    End If
                Next
            End If
        Catch objExp As Exception
            ' An exception is logged and the method returns whatever blnstatus held at that point.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetMemberofGroupsForNestedGroups")
        Finally
            objGroupdir = Nothing
            objGrouplist = Nothing
        End Try
        Return blnstatus

    End Function

    ''' <summary>
    ''' Classifies a group by the holder part that GetGroupHolder extracts from the upper-cased
    ''' name: the assigned domain name gives False, while BUILTIN or the assigned server name gives
    ''' True. Any other holder, or an exception before the comparisons, leaves the default False.
    ''' strGroupName is ByRef but only read.
    ''' </summary>
    Public Function IsLocalGroupForMembershipForNestedGroups(ByRef strGroupName As String) As Boolean

        Dim ReturnValue As Boolean = False
        Dim strGroupName_loc As String = String.Empty
        Dim strDomain As String = String.Empty
        Dim strLocalStr_loc As String = String.Empty
        Dim strGroupHolder As String = String.Empty

        Try
            strGroupName_loc = strGroupName
            ' The name, domain and server are all upper-cased before comparison, so the match
            ' ignores case; the BUILTIN literal is already upper case.
            strGroupName_loc = strGroupName_loc.ToUpper()
            strDomain = AssignedDomainName
            strDomain = strDomain.ToUpper()
            strLocalStr_loc = AssignedServerName
            strLocalStr_loc = strLocalStr_loc.ToUpper()

            GetGroupHolder(strGroupName_loc, strGroupHolder)

            ' The domain test comes first, so a holder equal to the domain gives False even when
            ' the server name is the same string.
            If strGroupHolder = strDomain Then
                ReturnValue = False
            ElseIf strGroupHolder = "BUILTIN" Then
                ReturnValue = True
            ElseIf strGroupHolder = strLocalStr_loc Then
                ReturnValue = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsLocalGroupForMembershipForNestedGroups")
        Finally
            strGroupName_loc = Nothing
            strLocalStr_loc = Nothing
            strDomain = Nothing
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Lists the members of a local group on ServerName and handles each as a leaf row or a nested
    ''' group, recursing into the domain or local walk as IsLocalGroupForMembership decides. The
    ''' shared list and ByVal TraversalOrder are passed through as in the domain walk, but this
    ''' method adds nothing to the list itself.
    ''' </summary>
    Public Sub GetLocalCustomGroupMemberhipForNestedGroups(ByVal ServerName As String, ByVal GroupName As String, ByVal ShareName As String, ByVal ShareFolderName As String, ByVal ShareFolderPath As String, ByVal Permissions As String, ByVal Inherited As String, ByVal ApplyTo As String, ByVal TraversalOrder As String, ByVal TraversalGroups As List(Of String))

        Dim Status, iPtr, entriesread, totalentries As Integer
        Dim GroupPtr As IntPtr = Nothing
        Dim struct As New LOCALGROUP_MEMBERS_INFO_2
        Dim ptr As IntPtr
        Dim offset As Integer = Nothing
        Dim LocalGroupName As String = String.Empty
        Dim i As Integer
        Dim GroupHolder As String
        Dim mgroupName As String()
        Try
            ' Same cancel check as the domain walk, so either method stops the whole traversal
            ' once the cancel box holds text.
            If Not g_txtCancel Is Nothing AndAlso Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                g_blnCancel = True
                Exit Sub
            End If
            ' Slashes become backslashes and the second part after splitting is used for the API
            ' call. Example: "SRV01/Backup Ops" becomes "SRV01\Backup Ops", splits into two parts,
            ' and the call uses "Backup Ops". A name with no separator is used as is.
            LocalGroupName = GroupName
            LocalGroupName = LocalGroupName.Replace("/", "\")
            mgroupName = LocalGroupName.Split(New Char() {"\"})

            If LocalGroupName.Contains("\") Then
                If mgroupName.Length = 1 Then
                    LocalGroupName = mgroupName(0)
                ElseIf (mgroupName.Length > 0) Then
                    LocalGroupName = mgroupName(1)
                End If
            End If

            ShowStatus(mstrCurrentFolderPath, LocalGroupName, String.Empty, True)
            ' Level 2 returns LOCALGROUP_MEMBERS_INFO_2 entries with SID usage and
            ' domain-qualified names; the preferred length -1 asks for all entries in one buffer
            ' and the resume handle 0 starts at the first entry.
            Status = Utilities.NetLocalGroupGetMembers(ServerName, LocalGroupName, 2, GroupPtr, -1, entriesread, totalentries, 0)

            ' Status 5 takes the retry branch below; any other status falls here, where only 0
            ' reads entries, and the buffer is freed in every case of this branch.
            If Status <> 5 Then
                iPtr = 0
                If (Status = 0) Then
                    For j As Integer = 0 To entriesread - 1
                        ' Entries lie back to back in the returned buffer, so entry j is read at
                        ' GroupPtr plus j times the structure size, which iPtr accumulates;
                        ' ToInt64 keeps the arithmetic correct for 64-bit pointers.
                        ptr = New IntPtr((GroupPtr.ToInt64 + iPtr))
                        struct = CType(Marshal.PtrToStructure(ptr, GetType(LOCALGROUP_MEMBERS_INFO_2)), LOCALGROUP_MEMBERS_INFO_2)
                        iPtr += Marshal.SizeOf(GetType(LOCALGROUP_MEMBERS_INFO_2))
                        ' DomainAndName points into the same buffer, so the name is copied into a
                        ' managed string here, before the buffer is freed.
                        GroupHolder = Marshal.PtrToStringUni(struct.DomainAndName)

                        'Here we check if a member is user or group.
                        'If the member is group then we need to get the members of that group.
                        If struct.SidUsage <> SID_NAME_USE.SidTypeGroup And struct.SidUsage <> SID_NAME_USE.SidTypeWellKnownGroup Then
                            ' Members that are neither groups nor well-known groups become rows
                            ' under their domain-qualified name. Well-known groups match neither
                            ' branch and are neither stored nor expanded.
                            StoreBasicFolderSecurityForNestedGroups(g_strFolderSecurityTable, ServerName, ShareName, ShareFolderName, ShareFolderPath, GroupHolder, Permissions, Inherited, ApplyTo, "", "", "", TraversalOrder)

                        ElseIf struct.SidUsage = SID_NAME_USE.SidTypeGroup And struct.SidUsage <> SID_NAME_USE.SidTypeWellKnownGroup Then
                            ' TraversalOrder grows with " |" separators exactly as in the domain
                            ' walk and, being ByVal, carries the appended name into later siblings
                            ' of this loop.
                            If Not String.IsNullOrEmpty(TraversalOrder) Then
                                TraversalOrder &= " |" & GroupHolder
                            Else
                                TraversalOrder = TraversalOrder & GroupHolder
                            End If

                            ' The member's domain-qualified name goes to
                            ' IsLocalGroupForMembership; a domain group continues through the LDAP
                            ' walk with the shared list, a local one recurses here against the
                            ' same server.
                            If Not IsLocalGroupForMembership(GroupHolder) Then
                                GetMembershipForGroupFromDCForNestedGroups(GroupHolder, ServerName, ShareName, ShareFolderName, ShareFolderPath, Permissions, Inherited, ApplyTo, TraversalOrder, TraversalGroups)
                            Else
                                GetLocalCustomGroupMemberhipForNestedGroups(ServerName, GroupHolder, ShareName, ShareFolderName, ShareFolderPath, Permissions, Inherited, ApplyTo, TraversalOrder, TraversalGroups)
                            End If
                        End If
                    Next
                End If
                ' The buffer has to stay allocated until the loop has copied every name and SID
                ' usage out of it.
                NetApiBufferFree(GroupPtr)
            Else
                ' On status 5 the call is retried only when CheckSessionStatus and
                ' IsRegistryAccessAllowed both succeed for the server; otherwise this method
                ' writes no row and no log entry for the group.
                If mFunctions.CheckSessionStatus(ServerName, Me.IsInteractive) = True Then
                    If mFunctions.IsRegistryAccessAllowed(ServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                        Dim iPtr_loc As Integer = 0
                        ' The retry passes the original GroupName, not the shortened
                        ' LocalGroupName, and keeps its own offset counter starting at 0; the
                        ' entry handling below mirrors the first branch.
                        Status = Utilities.NetLocalGroupGetMembers(ServerName, GroupName, 2, GroupPtr, -1, entriesread, totalentries, 0)
                        If Status = 0 Then
                            For x As Integer = 0 To entriesread - 1

                                ptr = New IntPtr(GroupPtr.ToInt64 + iPtr_loc)
                                struct = CType(Marshal.PtrToStructure(ptr, GetType(LOCALGROUP_MEMBERS_INFO_2)), LOCALGROUP_MEMBERS_INFO_2)
                                iPtr_loc += Marshal.SizeOf(GetType(LOCALGROUP_MEMBERS_INFO_2))
                                GroupHolder = Marshal.PtrToStringUni(struct.DomainAndName)

                                'Here we check if a member is user or group.
                                'If the member is group then we need to get the members of that group.
                                If struct.SidUsage <> SID_NAME_USE.SidTypeGroup And struct.SidUsage <> SID_NAME_USE.SidTypeWellKnownGroup Then
                                    StoreBasicFolderSecurityForNestedGroups(g_strFolderSecurityTable, ServerName, ShareName, ShareFolderName, ShareFolderPath, GroupHolder, Permissions, Inherited, ApplyTo, "", "", "", TraversalOrder)

                                ElseIf struct.SidUsage = SID_NAME_USE.SidTypeGroup And struct.SidUsage <> SID_NAME_USE.SidTypeWellKnownGroup Then
                                    If Not String.IsNullOrEmpty(TraversalOrder) Then
                                        TraversalOrder &= " |" & GroupHolder
                                    Else
                                        TraversalOrder = TraversalOrder & GroupHolder
                                    End If

                                    If Not IsLocalGroupForMembership(GroupHolder) Then
                                        GetMembershipForGroupFromDCForNestedGroups(GroupHolder, ServerName, ShareName, ShareFolderName, ShareFolderPath, Permissions, Inherited, ApplyTo, TraversalOrder, TraversalGroups)
                                    Else
                                        GetLocalCustomGroupMemberhipForNestedGroups(ServerName, GroupHolder, ShareName, ShareFolderName, ShareFolderPath, Permissions, Inherited, ApplyTo, TraversalOrder, TraversalGroups)
                                    End If
                                End If
                            Next
                        End If

                        '' Added this line of code to release the buffer. If it is not release its buffer then it throw memory leak error.
                        NetApiBufferFree(GroupPtr)


                    End If
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetLocalCustomGroupMemberhipForNestedGroups")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one report row to tableName and returns True only when the row was saved.
    ''' BackEndDatabase 0 selects the local ARKBR.ark file opened through mGlob; any other value
    ''' hands off to the SQL Server version. Callers in this file pass the traversal chain as Type,
    ''' so it ends up in the [Type(Inherited &amp; Explicit)] column.
    ''' </summary>
    Private Function StoreBasicFolderSecurityForNestedGroups(ByVal tableName As String, ByVal ServerName As String, ByVal ShareName As String, ByVal ShareFolderName As String, ByVal ShareFolderPath As String, ByVal UserName As String, ByVal Permissions As String, ByVal Inherited As String, ByVal ApplyTo As String, ByVal CollectionType As String, ByVal FTAdvancedType As String, ByVal FTAuditAccount As String, ByVal Type As String) As Boolean

        Dim Cn As Object
        Dim Rs As Object
        Dim Rv As Boolean = False
        Cn = Nothing
        Rs = Nothing
        Dim Sql As String = String.Empty
        Dim FolderName As String = String.Empty

        Try
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                ' SecFolderPath stores the value derived by GetSharePathFromUNCPathForStoring, not ShareFolderPath itself.
                GetSharePathFromUNCPathForStoring(ShareFolderPath, FolderName)
                Dim DBPath As String = String.Empty
                DBPath = CurrentPath("ARKBR.ark")
                If mGlob.OpenConnection(Cn, DBPath) Then
                    ' The 1=2 condition returns no rows; the empty recordset only supplies the
                    ' table's columns so AddNew can build a new row.
                    Sql = "SELECT * FROM " & tableName & " Where 1=2"
                    If mGlob.OpenRecordSet(Rs, Sql, Cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        ' Err is cleared so that only a failure during the field assignments below
                        ' leads to CancelUpdate instead of Update.
                        Err.Clear()
                        Rs.AddNew()
                        Rs("Host Name") = ServerName
                        Rs("SecShareName") = ShareName
                        Rs("SecFolderName") = ShareFolderName
                        Rs("SecFolderPath") = FolderName
                        Rs("User Name") = UserName
                        Rs("Security") = Permissions
                        Rs("Inherited") = Inherited
                        Rs("Apply To") = ApplyTo
                        Rs("Type(Inherited & Explicit)") = Type
                        If Err.Number <> 0 Then
                            Rv = False
                            Rs.CancelUpdate()
                            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecurity-Storedata")
                        Else
                            Rs.Update()
                            Rv = True
                        End If
                    End If
                End If
            Else
                ' Arguments shift position here: Type goes into the FTAdvancedType slot, which the
                ' SQL method binds to @Type, and the SQL method's own Type parameter gets an empty
                ' string. Example: a TraversalOrder of "CN=A |CN=B" reaches the column through
                ' FTAdvancedType.
                Rv = StoreBasicFolderSecuritySQLForNestedGroups(tableName, ServerName, ShareName, ShareFolderName, ShareFolderPath, UserName, Permissions, Inherited, ApplyTo, CollectionType, Type, FTAuditAccount, "")
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecurity")
        Finally
            ' Recordset and connection are closed in Finally, so with the local-file backend each
            ' row opens and closes its own connection.
            mGlob.CloseRecordset(Rs, True)
            mGlob.CloseConnection(Cn)
            Cn = Nothing
            Rs = Nothing
            FolderName = Nothing
        End Try
        Return Rv

    End Function

    Private Function StoreBasicFolderSecuritySQLForNestedGroups(ByVal tableName As String, ByVal ServerName As String, ByVal ShareName As String, ByVal ShareFolderName As String, ByVal ShareFolderPath As String, ByVal UserName As String, ByVal Permissions As String, ByVal Inherited As String, ByVal ApplyTo As String, ByVal CollectionType As String, ByVal FTAdvancedType As String, ByVal FTAuditAccount As String, ByVal Type As String) As Boolean

        Dim Cn As SqlConnection = New SqlConnection
        Dim Rs As SqlCommand
        Dim Rv As Boolean = False
        Dim Sql As String = String.Empty
        Dim Readsql As String = String.Empty
        Dim FolderTable As String = String.Empty
        Dim FolderName As String = String.Empty
        Dim Path As String = String.Empty

        Try
            ' The stored folder path comes from GetSharePathFromUNCPathForStoring, as in the
            ' local-file backend, so both backends hold the same form.
            GetSharePathFromUNCPathForStoring(ShareFolderPath, FolderName)
            FolderTable = "SELECT * FROM [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "].dbo." & tableName & " Where 1=2"

            If mFunctions.OpenSQLConnection(Cn, SELLETOCommon.ADConnectionManager.GetSQLDBName()) Then

                ' The database and table names are joined into the command text while every value
                ' goes through a parameter; column names containing spaces and symbols are
                ' bracketed.
                Sql = "Insert into [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "].dbo." & tableName & "([Host Name],[SecShareName],[SecFolderName],[SecFolderPath],[User Name],[Security] ,[Inherited],[Apply To],[Type(Inherited & Explicit)]) values (@HostName,@ShareName,@ShareFolderName,@FolderPath,@UserName,@Security,@Inherited,@ApplyTo,@Type )"

                Rs = New SqlCommand(Sql, Cn)
                ' If(x, String.Empty) turns Nothing into an empty string, because a parameter
                ' whose value is Nothing is sent without a value and SqlClient rejects the
                ' command.
                Rs.Parameters.AddWithValue("@HostName", If(ServerName, String.Empty))
                Rs.Parameters.AddWithValue("@ShareName", If(ShareName, String.Empty))
                Rs.Parameters.AddWithValue("@ShareFolderName", If(ShareFolderName, String.Empty))
                Rs.Parameters.AddWithValue("@FolderPath", If(FolderName, String.Empty))
                Rs.Parameters.AddWithValue("@UserName", If(UserName, String.Empty))
                Rs.Parameters.AddWithValue("@Security", If(Permissions, String.Empty))
                Rs.Parameters.AddWithValue("@Inherited", If(Inherited, String.Empty))
                Rs.Parameters.AddWithValue("@ApplyTo", If(ApplyTo, String.Empty))
                ' @Type is taken from FTAdvancedType, which carries the traversal chain passed by
                ' StoreBasicFolderSecurityForNestedGroups.
                Rs.Parameters.AddWithValue("@Type", If(FTAdvancedType, String.Empty))
                Err.Clear()
                Rs.ExecuteNonQuery()

                ' Rv becomes True only after the insert ran with Err clear; a failed open leaves
                ' it False with no log entry from this method.
                If Err.Number Then
                    Rv = False
                    Rs.Cancel()
                    mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecuritySQLForNestedGroups")
                Else
                    Rv = True
                End If

            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecuritySQLForNestedGroups")
        Finally
            ' The connection is closed in Finally on every path, including when opening it failed.
            mFunctions.CloseSQLConnection(Cn, True)
            Cn = Nothing
            Rs = Nothing
            FolderName = Nothing
        End Try
        Return Rv

    End Function


#End Region
End Class
