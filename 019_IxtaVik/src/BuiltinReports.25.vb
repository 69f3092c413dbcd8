' Collects report data about local group membership and folder audit settings on servers.
' GetLocalCustomGroupMemberhip calls NetLocalGroupGetMembers and walks the returned native buffer
' into a list of distinct member names. The permission search reads one principal's basic allow
' and deny rights from a dictionary keyed by SID plus suffix, sorts them into lists, and passes
' those lists to the advanced-permission and full-control searches. The audit path nests three
' calls: SearchSharedFolderAuditPermissions loops over shares, SearchSubFolderAuditPermissions
' walks one share's folders, and GetAccesscontrol writes the owner and audit rows for each folder.
' These methods share module state (g_strMainTable, g_strFolderSecurityTable, IsAuditReport,
' mSearchAccounts, mstrCurrentFolderPath and the Assigned* fields), so the share loop must set it
' before any folder is read.
Option Strict Off
Imports Microsoft.Win32
Imports ARKWECommon.mGlob
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security.Principal
Imports System.ServiceProcess.ServiceController
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.AccessControl
Imports System.Management
Imports System.Security.Claims
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms

Partial Public Class BuiltinReports

    ''' <summary>
    ''' Returns the distinct member names of a local group on ServerName, in first-seen order.
    ''' Errors are logged, not thrown, so the caller gets whatever was collected before the failure,
    ''' which may be an empty list.
    ''' </summary>
    Public Function GetLocalCustomGroupMemberhip(ByVal ServerName As String, ByVal GroupName As String) As List(Of String)
        ' er receives the number of entries read and tr the total count. Only er is used, as the
        ' bound of the read loops.
        Dim er As Integer = 0
        Dim tr As Integer = 0
        Dim pmem As IntPtr
        pmem = Nothing
        Dim resumeHandle As IntPtr
        Dim localgroup_members As New List(Of String)
        Dim RetVal As Integer
        Dim LocalGroupName As String = String.Empty
        Dim sp() As String
        Try
            LocalGroupName = GroupName
            ' Both "/" and "\" are accepted as separators. "SRV/Admins" becomes "SRV\Admins", and
            ' only the part after the first separator, "Admins", is passed to NetLocalGroupGetMembers. For "a\b\c",
            ' only "b" is kept.
            LocalGroupName = LocalGroupName.Replace("/", "\")
            ' A name with no separator splits into a single element, but the Contains test below
            ' fails for it, so the name is used unchanged.
            sp = LocalGroupName.Split("\")
            If LocalGroupName.Contains("\") Then
                If sp IsNot Nothing Then
                    If sp.Length = 1 Then
                        LocalGroupName = sp(0)
                    ElseIf sp.Length > 0 Then
                        LocalGroupName = sp(1)
                    End If
                End If
            End If

            ' With a preferred length of -1 the API may allocate one buffer large enough for every
            ' entry, so one call returns the whole membership without a resume loop. This first
            ' result only chooses which branch runs, because both branches call the API again.
            RetVal = UserInfo.NetLocalGroupGetMembers(ServerName, LocalGroupName, 0, pmem, -1, er, tr, resumeHandle)
            ' A return of 5 takes a second path: the session check and the registry check below
            ' must both pass before UserInfo.NetLocalGroupGetMembers is called again.
            If RetVal = 5 Then
                ' If the session check fails, the empty list is returned at once and neither the
                ' registry check nor the retry runs.
                If mFunctions.CheckSessionStatus(ServerName, IsInteractive) = False Then
                    Return localgroup_members
                End If
                ' If the registry check on ServerName returns False, no retry happens and the
                ' method returns the still-empty list.
                If mFunctions.IsRegistryAccessAllowed(ServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) = True Then
                    Dim PmemSzOffset As Integer = 0

                    ' This retry passes GroupName exactly as the caller gave it, including any
                    ' server prefix, not the stripped LocalGroupName.
                    RetVal = UserInfo.NetLocalGroupGetMembers(ServerName, GroupName, 0, pmem, -1, er, tr, resumeHandle)
                    If RetVal = 0 Then ' Success 
                        ' Entries sit back to back in the buffer, and PmemSzOffset advances by one
                        ' structure size per entry. With size S and er = 3, the reads land at
                        ' pmem, pmem+S and pmem+2S.
                        For i As Integer = 0 To er - 1
                            ' The address is computed through ToInt64, so adding the offset is not
                            ' cut to 32 bits on a 64-bit process.
                            Dim member_ptr As IntPtr = New IntPtr(pmem.ToInt64 + PmemSzOffset)
                            Dim lgi1 As IxtaVik.BuiltinReports.LOCALGROUP_MEMBERS_INFO_3 = CType(Marshal.PtrToStructure(member_ptr, GetType(IxtaVik.BuiltinReports.LOCALGROUP_MEMBERS_INFO_3)), IxtaVik.BuiltinReports.LOCALGROUP_MEMBERS_INFO_3)
                            PmemSzOffset = PmemSzOffset + Marshal.SizeOf(GetType(IxtaVik.BuiltinReports.LOCALGROUP_MEMBERS_INFO_3))
                            ' A name seen earlier is skipped, so a repeated name appears once in
                            ' the result.
                            If localgroup_members.Contains(lgi1.strname) Then
                            Else
                                localgroup_members.Add(lgi1.strname)
                            End If
                        Next
                    End If
                    ' The buffer from UserInfo.NetLocalGroupGetMembers is released after every entry has been read, whether
                    ' or not the retry returned 0.
                    NetApiBufferFree(pmem)
                End If
            Else
                Dim fqp_Ptr As IntPtr
                Dim fqp As Localgroup_Members_Info_3
                Dim ncopies_measure As Integer = 0

                ' This branch calls the API a second time with the stripped name and reads only
                ' the buffer from this call.
                RetVal = UserInfo.NetLocalGroupGetMembers(ServerName, LocalGroupName, 0, pmem, -1, er, tr, resumeHandle)
                If RetVal = 0 Then

                    For i As Integer = 0 To er - 1
                        fqp_Ptr = New IntPtr(pmem.ToInt64 + ncopies_measure)
                        ' The structure type is named in full, but the value is read into the fqp
                        ' variable declared above.
                        fqp = CType(Marshal.PtrToStructure(fqp_Ptr, GetType(IxtaVik.BuiltinReports.LOCALGROUP_MEMBERS_INFO_3)), IxtaVik.BuiltinReports.LOCALGROUP_MEMBERS_INFO_3)
                        ncopies_measure = ncopies_measure + Marshal.SizeOf(GetType(IxtaVik.BuiltinReports.LOCALGROUP_MEMBERS_INFO_3))
                        If localgroup_members.Contains(fqp.strname) Then
                        Else
                            localgroup_members.Add(fqp.strname)
                        End If
                    Next
                End If

                ' Freed after the loop, whatever RetVal was, so this branch releases the buffer on
                ' both success and failure.
                NetApiBufferFree(pmem)
            End If

        Catch ex As Exception
            ' The exception itself is not used. The Err object, which VB fills from the caught
            ' exception, supplies the number and text for the log.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetLocalCustomGroupMemberhip")
        End Try
        Return localgroup_members
    End Function

    ''' <summary>
    ''' For each ACE type in Acetypes, looks up the principal's basic rights under SearchObjectSID
    ''' plus a suffix (ALLOW, "$AllowNI", DENY, "$DenyNI"). It fills the inherit and no-inherit
    ''' lists, then calls SearchAllItemsForAdvancedPermissions and
    ''' SearchAllItemsForFullControlPermissions. Both dictionaries are passed ByRef and handed on to
    ''' those calls.
    ''' </summary>
    Public Function SearchAllItemsForPrincipalPermissions_backupon20_6_2010(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), ByVal Acetypes As List(Of String), ByVal SearchObjectSID As String, ByVal strUserName As String, ByVal strFolderpath As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal objectType As String) As Boolean
        Dim strReportName As String = String.Empty
        Dim ListOfAce_FSAllow As New List(Of String)
        ' ListOfHaveInherits_FSAllow is filled from the ALLOW entry and
        ' ListOfHaveNoInherits_FSAllow from the "$AllowNI" entry. The Deny and NotDeny lists get
        ' the half of a READ_AND_WRITE pair that BasicPermissions lacks, from the same two entries
        ' in that order.
        Dim ListOfHaveInherits_FSAllow As New List(Of String)
        Dim ListOfHaveNoInherits_FSAllow As New List(Of String)
        Dim ListOfDeny_FSAllow As New List(Of String)
        Dim ListOfNotDeny_FSAllow As New List(Of String)

        ' These lists mirror the allow lists for the deny side: ListOfDeny_FSDeny is filled from
        ' DENY and the _NI lists from "$DenyNI". The NotDeny lists take the half of a
        ' READ_AND_WRITE pair that BasicPermissions lacks.
        Dim ListOfDeny_FSDeny As New List(Of String)
        Dim ListOfDeny_FSDeny_NI As New List(Of String)
        Dim ListOfNotDeny_FSDeny As New List(Of String)
        Dim ListOfNotDeny_FSDeny_NI As New List(Of String)
        ' AclRights is the output target of TryGetValue and is cleared before each lookup, so a
        ' value from an earlier key cannot be tested as if it came from the next one.
        Dim AclRights As String

        SearchAllItemsForPrincipalPermissions_backupon20_6_2010 = False
        Try
            ' The lists are created once, outside this loop. If Acetypes names the same type
            ' twice, the second pass adds nothing new because every add is guarded by Contains,
            ' but the two search calls run again.
            For Each Ace In Acetypes
                AclRights = String.Empty

                ' An empty or null SID skips every ACE type, so no list is filled and neither
                ' search call is made.
                If (String.IsNullOrEmpty(SearchObjectSID)) = False Then
                    Select Case Ace
                        Case ALLOW_ONLY
                            ' ContainsKey is checked before TryGetValue, so a missing key leaves
                            ' AclRights empty and the split is skipped.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW) = True Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALLOW, AclRights)

                                If (String.IsNullOrEmpty(AclRights)) = False Then
                                    'code to seperate principal allow basic permission starts
                                    Dim PrincipalBasicPermsList As New List(Of String)
                                    PrincipalBasicPermsList = GetSeperatedBasicPermissions(AclRights)
                                    ' Only a split list that IsBasicPermission accepts is sorted.
                                    ' Otherwise this entry adds nothing, but the search calls
                                    ' below still run with whatever the lists hold.
                                    If IsBasicPermission(PrincipalBasicPermsList) Then
                                        For Each BasicPrincPerms In PrincipalBasicPermsList
                                            ' The test compares the whole AclRights string, not
                                            ' the current item. For a combined READ_AND_WRITE
                                            ' value, every split item takes the Else branch and
                                            ' repeats the same adds, which the Contains guards
                                            ' keep single.
                                            If (AclRights <> READ_AND_WRITE) Then
                                                ' A single right is kept only if BasicPermissions
                                                ' also contains it, so rights outside that
                                                ' collection are dropped silently.
                                                If BasicPermissions.Contains(BasicPrincPerms) Then
                                                    If ListOfHaveInherits_FSAllow.Contains(BasicPrincPerms) Then
                                                    Else
                                                        ListOfHaveInherits_FSAllow.Add(BasicPrincPerms)
                                                    End If
                                                End If
                                            Else
                                                ' Example: AclRights equals READ_AND_WRITE and
                                                ' BasicPermissions holds READ but not WRITE. READ is
                                                ' then added to ListOfHaveInherits_FSAllow and WRITE
                                                ' to ListOfDeny_FSAllow. If BasicPermissions holds
                                                ' neither, nothing is added.
                                                If BasicPermissions.Contains(READ) And BasicPermissions.Contains(WRITE) Then
                                                    If ListOfHaveInherits_FSAllow.Contains(READ) Then
                                                    Else
                                                        ListOfHaveInherits_FSAllow.Add(READ)
                                                    End If
                                                    If ListOfHaveInherits_FSAllow.Contains(WRITE) Then
                                                    Else
                                                        ListOfHaveInherits_FSAllow.Add(WRITE)
                                                    End If
                                                Else
                                                    If BasicPermissions.Contains(READ) Then
                                                        If ListOfDeny_FSAllow.Contains(WRITE) Then
                                                        Else
                                                            ListOfDeny_FSAllow.Add(WRITE)
                                                        End If
                                                        If ListOfHaveInherits_FSAllow.Contains(READ) Then
                                                        Else
                                                            ListOfHaveInherits_FSAllow.Add(READ)
                                                        End If
                                                    Else
                                                        If BasicPermissions.Contains(WRITE) Then
                                                            If ListOfDeny_FSAllow.Contains(READ) Then
                                                            Else
                                                                ListOfDeny_FSAllow.Add(READ)
                                                            End If
                                                            If ListOfHaveInherits_FSAllow.Contains(WRITE) Then
                                                            Else
                                                                ListOfHaveInherits_FSAllow.Add(WRITE)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            AclRights = String.Empty
                            ' The "$AllowNI" entry is sorted by the same rules as ALLOW, but its
                            ' results go to ListOfHaveNoInherits_FSAllow and
                            ' ListOfNotDeny_FSAllow.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$AllowNI") = True Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$AllowNI", AclRights)

                                If (String.IsNullOrEmpty(AclRights)) = False Then
                                    'code to seperate principal allow basic permission starts
                                    Dim PrincipalBasicPermsList As New List(Of String)
                                    PrincipalBasicPermsList = GetSeperatedBasicPermissions(AclRights)
                                    If IsBasicPermission(PrincipalBasicPermsList) Then
                                        For Each BasicPrincPerms In PrincipalBasicPermsList
                                            ' As in the ALLOW block, the READ_AND_WRITE test looks
                                            ' at the whole string, so each item of a combined
                                            ' value takes the Else path.
                                            If (AclRights <> READ_AND_WRITE) Then
                                                If BasicPermissions.Contains(BasicPrincPerms) Then
                                                    If ListOfHaveNoInherits_FSAllow.Contains(BasicPrincPerms) Then
                                                    Else
                                                        ListOfHaveNoInherits_FSAllow.Add(BasicPrincPerms)
                                                    End If
                                                End If
                                            Else
                                                If BasicPermissions.Contains(READ) And BasicPermissions.Contains(WRITE) Then
                                                    If ListOfHaveNoInherits_FSAllow.Contains(READ) Then
                                                    Else
                                                        ListOfHaveNoInherits_FSAllow.Add(READ)
                                                    End If
                                                    If ListOfHaveNoInherits_FSAllow.Contains(WRITE) Then
                                                    Else
                                                        ListOfHaveNoInherits_FSAllow.Add(WRITE)
                                                    End If
                                                Else
                                                    ' When BasicPermissions holds READ only, the missing
                                                    ' WRITE goes to ListOfNotDeny_FSAllow and READ to
                                                    ' the no-inherit list.
                                                    If BasicPermissions.Contains(READ) Then
                                                        If ListOfNotDeny_FSAllow.Contains(WRITE) Then
                                                        Else
                                                            ListOfNotDeny_FSAllow.Add(WRITE)
                                                        End If
                                                        If ListOfHaveNoInherits_FSAllow.Contains(READ) Then
                                                        Else
                                                            ListOfHaveNoInherits_FSAllow.Add(READ)
                                                        End If
                                                    Else
                                                        If BasicPermissions.Contains(WRITE) Then
                                                            If ListOfNotDeny_FSAllow.Contains(READ) Then
                                                            Else
                                                                ListOfNotDeny_FSAllow.Add(READ)
                                                            End If
                                                            If ListOfHaveNoInherits_FSAllow.Contains(WRITE) Then
                                                            Else
                                                                ListOfHaveNoInherits_FSAllow.Add(WRITE)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            'code to get the advanced permission component of the allow ace for a given principal
                            SearchAllItemsForAdvancedPermissions(ListOfHaveInherits_FSAllow, ListOfHaveNoInherits_FSAllow, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strShareName, strShareFolderName, strServerName, objectType, ListOfDeny_FSAllow, ListOfNotDeny_FSAllow)
                            'code to get the full control at both folder and share permission component of the allow ace for a given principal
                            SearchAllItemsForFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strShareName, strShareFolderName, strServerName, objectType)

                        Case DENY_ONLY
                            ' Unlike the allow lookups, the DENY value is split without an empty
                            ' check, so whatever TryGetValue returned goes straight to
                            ' GetSeperatedBasicPermissions.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY) = True Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & DENY, AclRights)
                                'code to seperate principal deny basic permission starts
                                Dim PrincipalBasicPermsList As New List(Of String)
                                PrincipalBasicPermsList = GetSeperatedBasicPermissions(AclRights)
                                If IsBasicPermission(PrincipalBasicPermsList) Then
                                    For Each BasicPrincPerms In PrincipalBasicPermsList
                                        If (AclRights <> READ_AND_WRITE) Then
                                            If BasicPermissions.Contains(BasicPrincPerms) Then
                                                If ListOfDeny_FSDeny.Contains(BasicPrincPerms) Then
                                                Else
                                                    ListOfDeny_FSDeny.Add(BasicPrincPerms)
                                                End If
                                            End If
                                        Else
                                            ' Here a right present in BasicPermissions is recorded
                                            ' as denied, and the half missing from
                                            ' BasicPermissions goes to ListOfNotDeny_FSDeny.
                                            If BasicPermissions.Contains(READ) And BasicPermissions.Contains(WRITE) Then
                                                If ListOfDeny_FSDeny.Contains(READ) Then
                                                Else
                                                    ListOfDeny_FSDeny.Add(READ)
                                                End If
                                                If ListOfDeny_FSDeny.Contains(WRITE) Then
                                                Else
                                                    ListOfDeny_FSDeny.Add(WRITE)
                                                End If
                                            Else
                                                If BasicPermissions.Contains(READ) Then
                                                    If ListOfNotDeny_FSDeny.Contains(WRITE) Then
                                                    Else
                                                        ListOfNotDeny_FSDeny.Add(WRITE)
                                                    End If
                                                    If ListOfDeny_FSDeny.Contains(READ) Then
                                                    Else
                                                        ListOfDeny_FSDeny.Add(READ)
                                                    End If
                                                Else
                                                    If BasicPermissions.Contains(WRITE) Then
                                                        If ListOfNotDeny_FSDeny.Contains(READ) Then
                                                        Else
                                                            ListOfNotDeny_FSDeny.Add(READ)
                                                        End If
                                                        If ListOfDeny_FSDeny.Contains(WRITE) Then
                                                        Else
                                                            ListOfDeny_FSDeny.Add(WRITE)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            AclRights = String.Empty
                            ' The "$DenyNI" entry fills the _NI deny lists by the same rules as
                            ' DENY, and has the empty check that the DENY lookup lacks.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$DenyNI") = True Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$DenyNI", AclRights)
                                If (String.IsNullOrEmpty(AclRights)) = False Then
                                    'code to seperate principal deny basic permission starts
                                    Dim PrincipalBasicPermsList As New List(Of String)
                                    PrincipalBasicPermsList = GetSeperatedBasicPermissions(AclRights)
                                    If IsBasicPermission(PrincipalBasicPermsList) Then
                                        For Each BasicPrincPerms In PrincipalBasicPermsList
                                            If (AclRights <> READ_AND_WRITE) Then
                                                If BasicPermissions.Contains(BasicPrincPerms) Then
                                                    If ListOfDeny_FSDeny_NI.Contains(BasicPrincPerms) Then
                                                    Else
                                                        ListOfDeny_FSDeny_NI.Add(BasicPrincPerms)
                                                    End If
                                                End If
                                            Else
                                                If BasicPermissions.Contains(READ) And BasicPermissions.Contains(WRITE) Then
                                                    If ListOfDeny_FSDeny_NI.Contains(READ) Then
                                                    Else
                                                        ListOfDeny_FSDeny_NI.Add(READ)
                                                    End If
                                                    If ListOfDeny_FSDeny_NI.Contains(WRITE) Then
                                                    Else
                                                        ListOfDeny_FSDeny_NI.Add(WRITE)
                                                    End If
                                                Else
                                                    ' With only READ in BasicPermissions, WRITE goes to
                                                    ' ListOfNotDeny_FSDeny_NI and READ to
                                                    ' ListOfDeny_FSDeny_NI.
                                                    If BasicPermissions.Contains(READ) Then
                                                        If ListOfNotDeny_FSDeny_NI.Contains(WRITE) Then
                                                        Else
                                                            ListOfNotDeny_FSDeny_NI.Add(WRITE)
                                                        End If
                                                        If ListOfDeny_FSDeny_NI.Contains(READ) Then
                                                        Else
                                                            ListOfDeny_FSDeny_NI.Add(READ)
                                                        End If
                                                    Else
                                                        If BasicPermissions.Contains(WRITE) Then
                                                            If ListOfNotDeny_FSDeny_NI.Contains(READ) Then
                                                            Else
                                                                ListOfNotDeny_FSDeny_NI.Add(READ)
                                                            End If
                                                            If ListOfDeny_FSDeny_NI.Contains(WRITE) Then
                                                            Else
                                                                ListOfDeny_FSDeny_NI.Add(WRITE)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            'code to get the advanced permission component of the deny ace for a given principal
                            SearchAllItemsForAdvancedPermissions(ListOfDeny_FSDeny, ListOfDeny_FSDeny_NI, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strShareName, strShareFolderName, strServerName, objectType, ListOfNotDeny_FSDeny, ListOfNotDeny_FSDeny_NI)
                            'code to get the full control at both folder and share permission component of the deny ace for a given principal
                            SearchAllItemsForFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strShareName, strShareFolderName, strServerName, objectType)
                    End Select
                End If
            Next

        Catch ex As Exception
            ' Logged under the name without its suffix, so log entries from this method and from
            ' SearchAllItemsForPrincipalPermissions share one label.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForPrincipalPermissions")
        End Try
    End Function


    ''' <summary>
    ''' The share, enumerate-flag, level and domain arrays are parallel: index i of each describes
    ''' one share. The loop runs to GetUpperBound(0) - 1, so for arrays with upper bound 3 it
    ''' handles indices 0, 1 and 2.
    ''' </summary>
    Public Sub SearchSharedFolderAuditPermissions(ByVal varShareFoldersList() As Object, ByVal varEnumShareFolderslevel() As Object, ByVal varSubFolderlevelList() As Object, ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList() As Object)

        Dim strServerName As String = String.Empty
        Dim i As Integer
        Try

            'Get the sharefolders and their names from the main table
            Cursor.Current = Cursors.Arrow
            ' These globals are set before any folder is read, because the Store methods that
            ' GetAccesscontrol calls downstream work from module state set here rather than from
            ' parameters.
            g_strMainTable = strTableName1
            g_strFolderSecurityTable = strTableName2
            IsAuditReport = True
            For i = CInt(0) To varShareFoldersList.GetUpperBound(0) - 1
                ' A set g_blnCancel stops the loop before the next share is started.
                If g_blnCancel = True Then
                    Exit For
                End If
                ' The server name is taken from the share's UNC path and compared with
                ' AssignedServerName to find out whether this share is on a new server.
                strServerName = GetServerNameFromUNCPath(CStr(varShareFoldersList(i)))
                ' When the server changes, the cached controller, domain and credential fields are
                ' emptied so values set for the previous server do not carry over. For shares
                ' \\A\x, \\A\y and \\B\z, they are emptied before \\B\z, and before \\A\x if
                ' AssignedServerName did not already equal A.
                If String.Compare(strServerName, AssignedServerName) <> 0 Then

                    AssignedDomainController = String.Empty
                    AssignedServerName = String.Empty
                    AssignedDomainName = String.Empty
                    mstrCurrentUserName = String.Empty
                    mstrCurrentUsersPassword = String.Empty

                End If
                ' mSearchAccounts is rebuilt from ReportName for every share before its folders are read.
                mSearchAccounts = GetAccountsToSearch(ReportName)
                ' The Object elements are converted with CBool, CLng and CStr. A value that cannot
                ' convert throws into the Catch below, which ends the whole share loop, not just
                ' this share.
                SearchSubFolderAuditPermissions(strServerName, CStr(varShareFoldersList(i)), CBool(varEnumShareFolderslevel(i)), CLng(varSubFolderlevelList(i)), blnHideIdenticalPermissons, CStr(varShareDomainList(i)))

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchShareFoldersAuditPermissions")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the audit settings of the starting folder first. At level 0 it then hands the folder
    ''' to ProcessDirectoryForAudit; otherwise it walks the subfolders that FindSubFolderPermissions returns
    ''' for lSubFolderLevel.
    ''' </summary>
    Public Sub SearchSubFolderAuditPermissions(ByVal strServerName As String, ByVal strFolderPath As String, ByVal bEnumSubFolder As Boolean, ByVal lSubFolderLevel As Long, ByVal bhidesameperm As Boolean, ByVal DomainName As String)

        Dim BlnUNCOK As Boolean = False
        Dim ListOfSubFolders As New List(Of String)

        Dim FolderObject As Object
        Dim FolderObject2 As Object = Nothing

        Dim IteratorObject As Object = Nothing
        Dim Folder As String = String.Empty

        BlnUNCOK = False
        FolderObject = Nothing
        FolderObject2 = Nothing
        IteratorObject = Nothing

        Try
            ' mstrCurrentFolderPath is set to the share root before any call, because
            ' GetAccesscontrol compares each path against it to decide how the share name is
            ' built.
            mstrCurrentFolderPath = strFolderPath
            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)
            ' The starting folder's rows are written first, whatever lSubFolderLevel is, so it is
            ' reported once before any subfolder.
            GetAccesscontrol(strServerName, mstrCurrentFolderPath, bhidesameperm)
            If lSubFolderLevel = 0 Then
                ProcessDirectoryForAudit(bEnumSubFolder, mstrCurrentFolderPath, strServerName, bhidesameperm)
            Else
                ' FindSubFolderPermissions fills ListOfSubFolders for the given depth, and each
                ' entry then gets its own GetAccesscontrol call.
                FindSubFolderPermissions(strFolderPath, lSubFolderLevel, ListOfSubFolders)
                For Each SubFolder As String In ListOfSubFolders
                    ' The status line shows the share root together with only the last part of the
                    ' subfolder path.
                    ShowStatus(mstrCurrentFolderPath, IO.Path.GetFileName(SubFolder), "", False)
                    ' The entry equal to mstrCurrentFolderPath, ignoring case, is skipped because GetAccesscontrol
                    ' already ran for mstrCurrentFolderPath before the loop.
                    If String.Equals(SubFolder, mstrCurrentFolderPath, StringComparison.InvariantCultureIgnoreCase) Then

                    Else
                        GetAccesscontrol(strServerName, SubFolder, bhidesameperm)
                    End If
                Next
            End If

        Catch ex As Exception
            ' Error number 5 is logged with fixed text, and any other error with Err.Description.
            ' Either way the walk of this share stops at the failing folder.
            If (Err.Number = 5) Then
                WriteToLog(Err.Number, "Acess is denied", "Built-in Reports", "SearchSubFolderAuditPermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchSubFolderAuditPermissions")
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Writes one folder's owner and audit rows. A path that fails IsEqualACEForAudit gets a row only
    ''' when StoreSearchProperties returns True. A shared path gets a "Same as
    ''' parent" row unless bhidesameperm is set.
    ''' </summary>
    Private Sub GetAccesscontrol(ByVal strServerName As String, ByVal strFolderpath As String, ByVal bhidesameperm As Boolean)
        Dim FolderDirectorySecurityObject As DirectorySecurity = Nothing
        Dim AceCollection As AuthorizationRuleCollection = Nothing
        Dim FolderName As String = String.Empty
        Dim ShareName As String = String.Empty
        Dim strObjectName As String = String.Empty
        Dim ShareFolderName As String = String.Empty
        Dim objectOwner As String = String.Empty
        Dim ShareObject As FileSecurity = Nothing

        Dim AclRights_Deny As String = String.Empty
        Dim strDefaultADObjectType As String = String.Empty
        Dim strADObjectDomain As String = String.Empty


        Try
            ' Only the Audit and Owner sections are requested, so the returned DirectorySecurity
            ' carries the audit rules and the owner but not the access rules.
            FolderDirectorySecurityObject = System.IO.Directory.GetAccessControl(strFolderpath, AccessControlSections.Audit Or AccessControlSections.Owner)
            ' Passing True, True includes both explicit and inherited audit rules, and each
            ' identity is returned as a SecurityIdentifier.
            AceCollection = FolderDirectorySecurityObject.GetAuditRules(True, True, GetType(SecurityIdentifier))
            ' objectOwner is filled here and then passed to every StoreSearchProperties call
            ' below.
            GetOwnerName(FolderDirectorySecurityObject, strServerName, objectOwner)

            'Object name and Object type
            ShareFolderName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            ShareFolderName = IO.Path.GetFileName(ShareFolderName)

            ' When strFolderpath is mstrCurrentFolderPath itself, the share name is mstrCurrentFolderPath; otherwise it is rebuilt from
            ' the path. If GetShareFolderNameFromUNCPath returns "srv\share\sub", GetDirectoryName
            ' gives "srv\share" and the prefix makes "\\srv\share".
            If String.Equals(mstrCurrentFolderPath, strFolderpath) Then
                ' For the root itself, ShareName is the full root path and FolderName is its last
                ' part, the same value as ShareFolderName.
                ShareName = mstrCurrentFolderPath
                FolderName = GetShareFolderNameFromUNCPath(strFolderpath)
                FolderName = IO.Path.GetFileName(FolderName)
            Else
                ShareName = GetShareFolderNameFromUNCPath(strFolderpath)
                ShareName = IO.Path.GetDirectoryName(ShareName)
                ShareName = "\\" & ShareName
                FolderName = GetShareFolderNameFromUNCPath(strFolderpath)
                FolderName = IO.Path.GetFileName(FolderName)
            End If
            ' Both branches leave the method here, so a path that fails IsEqualACEForAudit never
            ' reaches the "Same as parent" row below.
            If IsEqualACEForAudit(strFolderpath) = False Then
                ' SeperateAuditEntriesFromAceListForFolder runs only when StoreSearchProperties
                ' returns True, so a rejected folder gets no audit-entry rows.
                If StoreSearchProperties(MainTable, strServerName, ShareFolderName, FolderName, strFolderpath, objectOwner, "", "") = True Then
                    SeperateAuditEntriesFromAceListForFolder(ShareFolderName, FolderName, strFolderpath, strServerName, objectOwner)
                    Exit Sub
                Else
                    Exit Sub
                End If
            Else


                ' The "Same as parent" row stores SAME_AS_PARENT as both domain and object type,
                ' with the deny flag set to YES and the type TYPE_FOLDER. When bhidesameperm is
                ' True, the folder gets no row at all.
                If bhidesameperm = False Then
                    strADObjectDomain = SAME_AS_PARENT
                    strDefaultADObjectType = SAME_AS_PARENT
                    AclRights_Deny = YES
                    StoreSearchProperties(MainTable, strServerName, ShareFolderName, FolderName, strFolderpath, objectOwner, "", strDefaultADObjectType)

                    StoreSearchBasicPermission(strDefaultADObjectType, ShareFolderName, FolderName, strFolderpath, strServerName, strADObjectDomain, "", "", AclRights_Deny, TYPE_FOLDER)
                End If
            End If

        Catch ex As Exception
            ' As in SearchSubFolderAuditPermissions, error 5 is logged with fixed text, but under
            ' the label "GetFolderListedAuditPermissions".
            If (Err.Number = 5) Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "GetFolderListedAuditPermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetFolderListedAuditPermissions")
            End If
        Finally

            ' The Finally block runs on every exit, including both Exit Sub paths above, so these
            ' locals are cleared whichever path returns.
            FolderDirectorySecurityObject = Nothing
            AceCollection = Nothing
            ShareName = Nothing
            FolderName = Nothing
            strADObjectDomain = Nothing
            strObjectName = Nothing
            AclRights_Deny = Nothing
            strDefaultADObjectType = Nothing

        End Try
    End Sub


End Class
