' Reads the access rules of one folder and regroups them, per account, into text that is then
' handed to a report handler together with the caller's UserTable and GroupTable strings. Each
' rule is identified by its SID, classified by the account type that TranslateAccountSid yields,
' and its rights mask is rendered twice: a basic-rights text and an effective-rights text. Both
' texts are filed under the SID plus a suffix that marks Allow or Deny and inherited or explicit.
' Users, groups or aliases, and well-known SIDs each get a set of distinct SIDs and two text
' dictionaries, nine in all. After every rule is filed, the nine dictionaries go to one of two
' handlers, chosen by whether mSearchAccounts holds any entries. As a side effect the class-level
' AssignedServerName is set from the folder path.
Imports System.Text
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Management
Imports System.DirectoryServices
Imports System.IO
Imports ARKWECommon.mGlob
Imports ARKWECommon.BuiltinReportHelperFunctions
Imports System.DirectoryServices.AccountManagement

Partial Public Class BuiltinReports
    ' <summary>
    ' Key suffix for inherited Allow entries. The permission dictionaries below are keyed by the
    ' account's SID string followed by a suffix; explicit (not inherited) Allow entries use
    ' "$AllowNI".
    ' </summary>
    ' <summary>
    ' Key suffix for inherited Deny entries; explicit Deny entries use "$DenyNI". A SID string
    ' never contains "$", so the SID and the suffix can always be told apart again.
    ' </summary>

    Private Sub SeperateBasicandSpecialPermFromAceListForFolder(ByRef UserTable As String, ByRef GroupTable As String, _
                                                                ByRef vFolderPath As String, ByRef vReportType As String, _
                                                                ByRef vReportTitle As String)
        ' Declared before the Try so that the Finally block can clear them whatever point a
        ' failure is reached.
        Dim oDirectorySecurity As DirectorySecurity = Nothing
        Dim FileSystemAccessRuleCol As AuthorizationRuleCollection = Nothing

        ' A single strAccountType serves the whole loop, and its value alone picks the branch for
        ' each rule. It is compared with the exact strings "Alias", "Group", "User" and "Well
        ' Known Sid", so any other value files nothing for that rule.
        Dim strAccountType As String = String.Empty
        Dim strDomainName As String = String.Empty
        Dim strServerName As String = String.Empty
        Dim strPermission As String = String.Empty
        ' LongFSPerm holds the effective-rights text of the current rule. That text is what ends
        ' up in the three _SplPerm dictionaries.
        Dim LongFSPerm As String = String.Empty
        Dim StrFSperm As String = String.Empty
        Dim strMembers As String = String.Empty

        ' Nine dictionaries, three per account kind: an All* set of distinct SIDs, a _LongDate map
        ' of basic-rights text and a _SplPerm map of effective-rights text. The two text maps of a
        ' kind are always written in pairs with the same key. So for users and groups, a key
        ' present in one is present in the other.
        Dim DominUsers_LongDate As New Dictionary(Of String, String)
        Dim DominGroups_LongDate As New Dictionary(Of String, String)
        Dim DominWellKnown_LongDate As New Dictionary(Of String, String)
        ' The All* dictionaries use the SID string as both key and value, so they work as sets.
        ' Their Count is the number of distinct accounts of that kind seen on the folder, whether
        ' the rules were Allow or Deny, inherited or explicit.
        Dim AllUsers As New Dictionary(Of String, String)
        Dim AllGroups As New Dictionary(Of String, String)
        Dim AllWellKnown As New Dictionary(Of String, String)
        ' Keys here mirror the _LongDate keys, for example SID plus ALLOW for an inherited Allow
        ' rule. The value is effective-rights text instead of basic-rights text.
        Dim DominUsers_SplPerm As New Dictionary(Of String, String)
        Dim DominGroupsOrAlias_SplPerm As New Dictionary(Of String, String)
        Dim DominWellKnown_SplPerm As New Dictionary(Of String, String)

        Dim CurrentAccessControlEntry As FileSystemAccessRule
        ' Reset to False before every rule so that a value left by the previous rule is not passed
        ' into InterpretAccessMaskBasicRights.
        Dim WellKnownOrRemoteMachine As Boolean
        Dim FSAceToCommaSeperated As String

        ' Any exception inside this block, from reading the ACL through running a handler, ends
        ' the method at the Catch. If it happens before the handler call, neither handler runs and
        ' the dictionaries built so far are discarded.
        Try
            ' The server name is taken from the folder path, not from the security descriptor. It
            ' is also passed to TranslateAccountSid for every rule below.
            strServerName = GetServerNameFromUNCPath(vFolderPath)
            ' Set before the ACL is read, so AssignedServerName holds this folder's server even
            ' when Directory.GetAccessControl then fails.
            AssignedServerName = strServerName

            '#5.1 set Security Object capture the permission details
            oDirectorySecurity = Directory.GetAccessControl(vFolderPath)

            ' Both explicit and inherited rules are requested (True, True). Identities come back
            ' as SecurityIdentifier, so IdentityReference.Value is a SID string such as
            ' S-1-5-32-545 rather than an account name, and no name translation happens here.
            FileSystemAccessRuleCol = oDirectorySecurity.GetAccessRules(True, True, GetType(SecurityIdentifier))
            ' Rules are visited in the order the collection returns them. Because each later rule
            ' for a key is prepended to the stored text, the final text for a key lists its rules
            ' in reverse of that order.
            For Each CurrentAccessControlEntry In FileSystemAccessRuleCol
                ' strAccountType, tested in the branches below, is expected to come from this
                ' call. strDomainName is also passed in but is not read anywhere later in this
                ' method.
                TranslateAccountSid(CurrentAccessControlEntry.IdentityReference, strServerName, strDomainName, strAccountType)

                'for app view folder
                FSAceToCommaSeperated = String.Empty
                ' FSAceToCommaSeperated is reset to empty and WellKnownOrRemoteMachine to False
                ' for each rule, so both start clean before InterpretAccessMaskBasicRights sees
                ' them.
                WellKnownOrRemoteMachine = False

                ' strPermission is the basic-rights text for this rule. It is what the _LongDate
                ' dictionaries store and concatenate.
                strPermission = InterpretAccessMaskBasicRights(CurrentAccessControlEntry.FileSystemRights, WellKnownOrRemoteMachine, FSAceToCommaSeperated)
                ' Works from the same FileSystemRights mask as the line above, so both texts
                ' describe the same rule.
                LongFSPerm = InterpretAccesMaskEffectiveRights(CurrentAccessControlEntry.FileSystemRights)
                StrFSperm = strPermission

                ' Overwrites FSAceToCommaSeperated with the effective-rights text right after the
                ' basic-rights call. The _SplPerm dictionaries therefore store LongFSPerm,
                ' whatever the earlier call left in that variable.
                FSAceToCommaSeperated = LongFSPerm

                ' AccessControlType has only Allow and Deny, so the Else branch further down
                ' handles exactly the Deny rules. The two branches differ only in which suffixes
                ' they append to the key.
                If CurrentAccessControlEntry.AccessControlType = AccessControlType.Allow Then

                    ' Aliases and groups are treated as one kind and share AllGroups and the two
                    ' group dictionaries. A SID reported as either type lands under the same keys.
                    If strAccountType = "Alias" Or strAccountType = "Group" Then
                        'For Getting Number Of Alias or Groups
                        If Not AllGroups.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value) Then
                            ' Added once per distinct SID, so a group named by several rules is
                            ' still counted once in AllGroups.
                            AllGroups.Add(CurrentAccessControlEntry.IdentityReference.Value, CurrentAccessControlEntry.IdentityReference.Value)
                        End If

                        'store permission view of all groups,with formating long date view
                        If CurrentAccessControlEntry.IsInherited = True Then
                            'for app view folder
                            If Not DominGroups_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) Then
                                ' First rule for this SID and suffix: the key is created with this
                                ' rule's basic-rights text as its whole value.
                                DominGroups_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, strPermission)
                            Else
                                Dim InheritedDominGroupsOrAliasRegLongDateVal As String = String.Empty
                                Dim bufferGrp As New System.Text.StringBuilder
                                DominGroups_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, InheritedDominGroupsOrAliasRegLongDateVal)
                                ' New text goes in front of the old. For example, with inherited
                                ' Allow texts "X" then "Y" for one group SID, the first rule
                                ' stores "X" and the second stores "Y" followed by "X", giving
                                ' "YX". No separator is inserted, so any separation has to come
                                ' from the rights text itself.
                                bufferGrp.Append(strPermission).Append(InheritedDominGroupsOrAliasRegLongDateVal)
                                DominGroups_LongDate(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) = bufferGrp.ToString
                                ' ToString already produced the string stored in the dictionary,
                                ' so clearing the builder and the temporary value does not change
                                ' the stored entry.
                                bufferGrp = Nothing
                                InheritedDominGroupsOrAliasRegLongDateVal = Nothing
                            End If
                            'store special permission of all groups
                            If Not DominGroupsOrAlias_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) Then
                                ' Uses the same key as the _LongDate entry just written, so for
                                ' groups the basic and effective texts of a SID and suffix always
                                ' sit under identical keys in the two dictionaries.
                                DominGroupsOrAlias_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, FSAceToCommaSeperated)
                            Else
                                Dim InheritedDominGroupsOrAliasLongDateVal As String = String.Empty
                                Dim buffSPallowGrp As New System.Text.StringBuilder
                                DominGroupsOrAlias_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, InheritedDominGroupsOrAliasLongDateVal)
                                ' Same prepend rule as the basic-rights text: the newest
                                ' effective-rights text comes first, with nothing between it and
                                ' the older text.
                                buffSPallowGrp.Append(FSAceToCommaSeperated).Append(InheritedDominGroupsOrAliasLongDateVal)
                                DominGroupsOrAlias_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) = buffSPallowGrp.ToString
                                buffSPallowGrp = Nothing
                                InheritedDominGroupsOrAliasLongDateVal = Nothing
                            End If
                        Else
                            'for app view folder
                            'group short date permision
                            If Not DominGroups_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") Then
                                ' Explicit Allow rules use a literal "$AllowNI" suffix instead of
                                ' ALLOW. Inherited and explicit rules for one SID therefore stay
                                ' in separate entries, for example S-1-5-32-545 plus ALLOW and
                                ' S-1-5-32-545$AllowNI.
                                DominGroups_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", strPermission)
                            Else
                                Dim DominGroupsOrAliasRegLongDateVal As String = String.Empty
                                Dim buffGrpNI As New System.Text.StringBuilder
                                DominGroups_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", DominGroupsOrAliasRegLongDateVal)
                                ' Several explicit Allow rules for one group merge here with the
                                ' newest text in front, as in the inherited case.
                                buffGrpNI.Append(strPermission).Append(DominGroupsOrAliasRegLongDateVal)
                                DominGroups_LongDate(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") = buffGrpNI.ToString
                                buffGrpNI = Nothing
                                DominGroupsOrAliasRegLongDateVal = Nothing
                            End If
                            'group special permision
                            If Not DominGroupsOrAlias_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") Then
                                ' Explicit group rules store their effective-rights text under the
                                ' same "$AllowNI" key used in DominGroups_LongDate.
                                DominGroupsOrAlias_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", FSAceToCommaSeperated)
                            Else
                                Dim DominGroupsOrAliasLongDateVal As String = String.Empty
                                Dim buffSPallowGrpNI As New System.Text.StringBuilder
                                DominGroupsOrAlias_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", DominGroupsOrAliasLongDateVal)
                                buffSPallowGrpNI.Append(FSAceToCommaSeperated).Append(DominGroupsOrAliasLongDateVal)
                                DominGroupsOrAlias_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") = buffSPallowGrpNI.ToString
                                buffSPallowGrpNI = Nothing
                                DominGroupsOrAliasLongDateVal = Nothing
                            End If
                        End If

                    ElseIf strAccountType = "User" Then
                        'for getting number of users
                        If Not AllUsers.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value) Then
                            ' Users are counted once per SID regardless of how many rules name
                            ' them or of their type and inheritance.
                            AllUsers.Add(CurrentAccessControlEntry.IdentityReference.Value, CurrentAccessControlEntry.IdentityReference.Value)
                        End If

                        'store permission view of all users,with formating long date view
                        If CurrentAccessControlEntry.IsInherited = True Then
                            'for app view
                            If Not DominUsers_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) Then
                                ' An inherited Allow rule for a user starts its own entry under
                                ' SID plus ALLOW, apart from any explicit "$AllowNI" entry for the
                                ' same SID.
                                DominUsers_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, strPermission)
                            Else
                                Dim InheritedDominUsersRegLongDateVal As String = String.Empty
                                Dim bufferUsr As New System.Text.StringBuilder
                                DominUsers_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, InheritedDominUsersRegLongDateVal)
                                ' For users too, the later rule's text is placed before the stored
                                ' text, with no separator.
                                bufferUsr.Append(strPermission).Append(InheritedDominUsersRegLongDateVal)
                                DominUsers_LongDate(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) = bufferUsr.ToString
                                bufferUsr = Nothing
                                InheritedDominUsersRegLongDateVal = Nothing
                            End If
                            'store special permission of all users
                            If Not DominUsers_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) Then
                                ' Keeps the user effective-rights map in step with
                                ' DominUsers_LongDate: same key, same add-or-prepend choice.
                                DominUsers_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, FSAceToCommaSeperated)
                            Else
                                Dim InheritedDominUsersLongDateVal As String = String.Empty
                                Dim buffSPallowUsr As New System.Text.StringBuilder
                                DominUsers_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, InheritedDominUsersLongDateVal)
                                buffSPallowUsr.Append(FSAceToCommaSeperated).Append(InheritedDominUsersLongDateVal)
                                DominUsers_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) = buffSPallowUsr.ToString
                                buffSPallowUsr = Nothing
                                InheritedDominUsersLongDateVal = Nothing
                            End If
                        Else
                            'for app view folder
                            'user short date permision
                            If Not DominUsers_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") Then
                                ' Explicit user Allow rules go under SID plus "$AllowNI", parallel
                                ' to the group case.
                                DominUsers_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", strPermission)
                            Else
                                Dim DominUsersRegLongDateVal As String = String.Empty
                                Dim bufferUsrNI As New System.Text.StringBuilder
                                DominUsers_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", DominUsersRegLongDateVal)
                                bufferUsrNI.Append(strPermission).Append(DominUsersRegLongDateVal)
                                DominUsers_LongDate(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") = bufferUsrNI.ToString
                                bufferUsrNI = Nothing
                                DominUsersRegLongDateVal = Nothing
                            End If
                            'user special permision
                            If Not DominUsers_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") Then
                                ' Explicit user effective-rights text shares the "$AllowNI" key
                                ' with the basic-rights entry written just above.
                                DominUsers_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", FSAceToCommaSeperated)
                            Else
                                Dim DominUsersLongDateVal As String = String.Empty
                                Dim buffSPallowUsrNI As New System.Text.StringBuilder
                                DominUsers_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", DominUsersLongDateVal)
                                buffSPallowUsrNI.Append(FSAceToCommaSeperated).Append(DominUsersLongDateVal)
                                DominUsers_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") = buffSPallowUsrNI.ToString
                                buffSPallowUsrNI = Nothing
                                DominUsersLongDateVal = Nothing
                            End If
                        End If

                    ElseIf strAccountType = "Well Known Sid" Then
                        'get number of wellknownusers
                        If Not AllWellKnown.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value) Then
                            ' Well-known SIDs are added to AllWellKnown before
                            ' IsPermissionAppllicable is consulted. A well-known SID can therefore
                            ' be counted while having no entry in either well-known text
                            ' dictionary.
                            AllWellKnown.Add(CurrentAccessControlEntry.IdentityReference.Value, CurrentAccessControlEntry.IdentityReference.Value)
                        End If

                        ' Unlike users and groups, every well-known write below is gated by
                        ' IsPermissionAppllicable. The rule is only filed when that check returns
                        ' True.
                        If CurrentAccessControlEntry.IsInherited = True Then
                            'captures total permission of each well known users,with formatting of long date view which is inherited
                            If IsPermissionAppllicable(CurrentAccessControlEntry) Then
                                ' Inherited well-known Allow text is keyed by SID plus ALLOW, the
                                ' same scheme as users and groups.
                                If Not DominWellKnown_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) Then
                                    DominWellKnown_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, strPermission)
                                Else
                                    Dim WellKnownLongDateVal As String = String.Empty
                                    Dim buffWELLGPerm As New System.Text.StringBuilder
                                    DominWellKnown_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, WellKnownLongDateVal)
                                    ' Prepending here follows the same order as the other kinds,
                                    ' so the newest applicable rule's text comes first.
                                    buffWELLGPerm.Append(strPermission).Append(WellKnownLongDateVal)
                                    DominWellKnown_LongDate(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) = buffWELLGPerm.ToString
                                    buffWELLGPerm = Nothing
                                    WellKnownLongDateVal = Nothing
                                End If
                            End If
                            ' IsPermissionAppllicable is evaluated again, separately for the
                            ' effective-rights dictionary, with the same rule as the check above.
                            If IsPermissionAppllicable(CurrentAccessControlEntry) Then
                                If Not DominWellKnown_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) Then
                                    ' First applicable inherited Allow rule for this well-known
                                    ' SID creates the effective-rights entry.
                                    DominWellKnown_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, FSAceToCommaSeperated)
                                Else
                                    Dim WellKnownSplPermAllowVal As String = String.Empty
                                    Dim buffWELLGSPA As New System.Text.StringBuilder
                                    DominWellKnown_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & ALLOW, WellKnownSplPermAllowVal)
                                    buffWELLGSPA.Append(FSAceToCommaSeperated).Append(WellKnownSplPermAllowVal)
                                    DominWellKnown_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & ALLOW) = buffWELLGSPA.ToString
                                    buffWELLGSPA = Nothing
                                    WellKnownSplPermAllowVal = Nothing
                                End If
                            End If
                        Else
                            'for app view
                            If IsPermissionAppllicable(CurrentAccessControlEntry) Then
                                ' Explicit well-known Allow rules use the "$AllowNI" suffix, under
                                ' the same applicability gate as the inherited ones.
                                If Not DominWellKnown_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") Then
                                    DominWellKnown_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", strPermission)
                                Else
                                    Dim WellKnownLongDateVal As String = String.Empty
                                    Dim buffWELLGPermNI As New System.Text.StringBuilder
                                    DominWellKnown_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", WellKnownLongDateVal)
                                    ' Combines with any earlier explicit Allow text for this
                                    ' well-known SID, newest first.
                                    buffWELLGPermNI.Append(strPermission).Append(WellKnownLongDateVal)
                                    DominWellKnown_LongDate(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") = buffWELLGPermNI.ToString
                                    buffWELLGPermNI = Nothing
                                    WellKnownLongDateVal = Nothing
                                End If
                            End If
                            ' The effective-rights write for explicit well-known rules has its own
                            ' applicability check, mirroring the inherited path.
                            If IsPermissionAppllicable(CurrentAccessControlEntry) Then
                                If Not DominWellKnown_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") Then
                                    DominWellKnown_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", FSAceToCommaSeperated)
                                Else
                                    Dim WellKnownSplPermAllowVal As String = String.Empty
                                    Dim buffWELLGSPA As New System.Text.StringBuilder
                                    DominWellKnown_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI", WellKnownSplPermAllowVal)
                                    buffWELLGSPA.Append(FSAceToCommaSeperated).Append(WellKnownSplPermAllowVal)
                                    DominWellKnown_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & "$AllowNI") = buffWELLGSPA.ToString
                                    buffWELLGSPA = Nothing
                                    WellKnownSplPermAllowVal = Nothing
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Deny rules follow the same structure as Allow rules. Only the key suffixes
                    ' change: DENY for inherited and "$DenyNI" for explicit.
                    If strAccountType = "Alias" Or strAccountType = "Group" Then
                        'for getting total groups list as well as group sid
                        If Not AllGroups.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value) Then
                            ' A group seen only in Deny rules is still counted in AllGroups, so
                            ' the set covers every group named on the folder either way.
                            AllGroups.Add(CurrentAccessControlEntry.IdentityReference.Value, CurrentAccessControlEntry.IdentityReference.Value)
                        End If

                        'store deny permission view of all groups,with formating long date view
                        If CurrentAccessControlEntry.IsInherited = True Then
                            If Not DominGroups_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & DENY) Then
                                ' Inherited Deny text for a group lives under SID plus DENY. It
                                ' sits in the same DominGroups_LongDate dictionary as the Allow
                                ' entries, told apart only by the suffix.
                                DominGroups_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & DENY, strPermission)
                            Else
                                Dim InheritedDominGroupsOrAliasLongDateVal As String = String.Empty
                                Dim buffGrp As New System.Text.StringBuilder
                                DominGroups_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & DENY, InheritedDominGroupsOrAliasLongDateVal)
                                ' Several inherited Deny rules for one group join into one string,
                                ' newest first, with no separator.
                                buffGrp.Append(strPermission).Append(InheritedDominGroupsOrAliasLongDateVal)
                                DominGroups_LongDate(CurrentAccessControlEntry.IdentityReference.Value & DENY) = buffGrp.ToString
                                buffGrp = Nothing
                                InheritedDominGroupsOrAliasLongDateVal = Nothing
                            End If

                            'store special permission of all groups
                            If Not DominGroupsOrAlias_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & DENY) Then
                                ' Deny effective-rights text for groups shares
                                ' DominGroupsOrAlias_SplPerm with the Allow text, under the DENY
                                ' suffix.
                                DominGroupsOrAlias_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & DENY, FSAceToCommaSeperated)
                            Else
                                Dim DominGroupsOrAliasSplPermDenyVal As String = String.Empty
                                Dim buffSPdenyGrp As New System.Text.StringBuilder
                                DominGroupsOrAlias_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & DENY, DominGroupsOrAliasSplPermDenyVal)
                                buffSPdenyGrp.Append(FSAceToCommaSeperated).Append(DominGroupsOrAliasSplPermDenyVal)
                                DominGroupsOrAlias_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & DENY) = buffSPdenyGrp.ToString
                                buffSPdenyGrp = Nothing
                                DominGroupsOrAliasSplPermDenyVal = Nothing
                            End If
                        Else
                            'for app view folder
                            If Not DominGroups_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") Then
                                ' Explicit Deny rules for groups are keyed with the literal
                                ' "$DenyNI" suffix.
                                DominGroups_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", strPermission)
                            Else
                                Dim DominGroupsOrAliasRegLongDateVal As String = String.Empty
                                Dim buffGrpNI As New System.Text.StringBuilder
                                DominGroups_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", DominGroupsOrAliasRegLongDateVal)
                                buffGrpNI.Append(strPermission).Append(DominGroupsOrAliasRegLongDateVal)
                                DominGroups_LongDate(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") = buffGrpNI.ToString
                                buffGrpNI = Nothing
                                DominGroupsOrAliasRegLongDateVal = Nothing
                            End If
                            If Not DominGroupsOrAlias_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") Then
                                ' Explicit group Deny effective-rights text uses the same
                                ' "$DenyNI" key as the basic-rights entry above.
                                DominGroupsOrAlias_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", FSAceToCommaSeperated)
                            Else
                                Dim DominGroupsOrAliasLongDateVal As String = String.Empty
                                Dim buffSPdenyGrpNI As New System.Text.StringBuilder
                                DominGroupsOrAlias_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", DominGroupsOrAliasLongDateVal)
                                buffSPdenyGrpNI.Append(FSAceToCommaSeperated).Append(DominGroupsOrAliasLongDateVal)
                                DominGroupsOrAlias_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") = buffSPdenyGrpNI.ToString
                                buffSPdenyGrpNI = Nothing
                                DominGroupsOrAliasLongDateVal = Nothing
                            End If
                        End If

                    ElseIf strAccountType = "User" Then
                        'for getting total number of users list
                        If Not AllUsers.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value) Then
                            ' Users named only by Deny rules are still counted in AllUsers.
                            AllUsers.Add(CurrentAccessControlEntry.IdentityReference.Value, CurrentAccessControlEntry.IdentityReference.Value)
                        End If

                        'store deny permission view of all users,with formating long date view
                        If CurrentAccessControlEntry.IsInherited = True Then
                            'for app view
                            If Not DominUsers_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & DENY) Then
                                ' Inherited Deny text for a user is keyed by SID plus DENY in the
                                ' same dictionary as that user's Allow entries.
                                DominUsers_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & DENY, strPermission)
                            Else
                                Dim InheritedDominUsersRegLongDateVal As String = String.Empty
                                Dim buffUsr As New System.Text.StringBuilder
                                DominUsers_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & DENY, InheritedDominUsersRegLongDateVal)
                                buffUsr.Append(strPermission).Append(InheritedDominUsersRegLongDateVal)
                                DominUsers_LongDate(CurrentAccessControlEntry.IdentityReference.Value & DENY) = buffUsr.ToString
                                buffUsr = Nothing
                                InheritedDominUsersRegLongDateVal = Nothing
                            End If
                            'store special permission of all users
                            If Not DominUsers_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & DENY) Then
                                ' Keeps the user effective-rights map in step with the
                                ' basic-rights map for inherited Deny rules.
                                DominUsers_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & DENY, FSAceToCommaSeperated)
                            Else
                                Dim InheritedDominUsersLongDateVal As String = String.Empty
                                Dim buffSPdenyUsr As New System.Text.StringBuilder
                                DominUsers_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & DENY, InheritedDominUsersLongDateVal)
                                buffSPdenyUsr.Append(FSAceToCommaSeperated).Append(InheritedDominUsersLongDateVal)
                                DominUsers_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & DENY) = buffSPdenyUsr.ToString
                                buffSPdenyUsr = Nothing
                                InheritedDominUsersLongDateVal = Nothing
                            End If
                        Else
                            'for Appview folder
                            'user short date permision
                            If Not DominUsers_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") Then
                                ' Explicit user Deny rules go under SID plus "$DenyNI".
                                DominUsers_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", strPermission)
                            Else
                                Dim DominUsersRegLongDateVal As String = String.Empty
                                Dim buffUsrNI As New System.Text.StringBuilder
                                DominUsers_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", DominUsersRegLongDateVal)
                                buffUsrNI.Append(strPermission).Append(DominUsersRegLongDateVal)
                                DominUsers_LongDate(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") = buffUsrNI.ToString
                                buffUsrNI = Nothing
                                DominUsersRegLongDateVal = Nothing
                            End If
                            'user special permision
                            If Not DominUsers_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") Then
                                ' Explicit user Deny effective-rights text, same key as the entry
                                ' just written in DominUsers_LongDate.
                                DominUsers_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", FSAceToCommaSeperated)
                            Else
                                Dim DominUsersLongDateVal As String = String.Empty
                                Dim buffSPdenyUsrNI As New System.Text.StringBuilder
                                DominUsers_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", DominUsersLongDateVal)
                                buffSPdenyUsrNI.Append(FSAceToCommaSeperated).Append(DominUsersLongDateVal)
                                DominUsers_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") = buffSPdenyUsrNI.ToString
                                buffSPdenyUsrNI = Nothing
                                DominUsersLongDateVal = Nothing
                            End If
                        End If

                    ElseIf strAccountType = "Well Known Sid" Then
                        'get number of wellknownusers
                        If Not AllWellKnown.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value) Then
                            ' As on the Allow side, the well-known SID is counted before the
                            ' applicability check, whether or not any text gets filed for it.
                            AllWellKnown.Add(CurrentAccessControlEntry.IdentityReference.Value, CurrentAccessControlEntry.IdentityReference.Value)
                        End If

                        ' Inherited and explicit well-known Deny rules are each filtered by
                        ' IsPermissionAppllicable, as the Allow rules are.
                        If CurrentAccessControlEntry.IsInherited = True Then
                            'captures total permission of each well known users,with formatting of long date view which is inherited
                            If IsPermissionAppllicable(CurrentAccessControlEntry) Then
                                ' An applicable inherited Deny rule for a well-known SID is filed
                                ' under SID plus DENY.
                                If Not DominWellKnown_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & DENY) Then
                                    DominWellKnown_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & DENY, strPermission)
                                Else
                                    Dim WellKnownLongDateVal As String = String.Empty
                                    Dim buffWELLGDeny As New System.Text.StringBuilder
                                    DominWellKnown_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & DENY, WellKnownLongDateVal)
                                    buffWELLGDeny.Append(strPermission).Append(WellKnownLongDateVal)
                                    DominWellKnown_LongDate(CurrentAccessControlEntry.IdentityReference.Value & DENY) = buffWELLGDeny.ToString
                                    buffWELLGDeny = Nothing
                                    WellKnownLongDateVal = Nothing
                                End If
                            End If
                            ' A separate applicability check guards the effective-rights write for
                            ' the same rule.
                            If IsPermissionAppllicable(CurrentAccessControlEntry) Then
                                If Not DominWellKnown_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & DENY) Then
                                    DominWellKnown_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & DENY, FSAceToCommaSeperated)
                                Else
                                    Dim WellKnownSplPermDenyVal As String = String.Empty
                                    Dim buffWELLGSPD As New System.Text.StringBuilder
                                    DominWellKnown_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & DENY, WellKnownSplPermDenyVal)
                                    buffWELLGSPD.Append(FSAceToCommaSeperated).Append(WellKnownSplPermDenyVal)
                                    DominWellKnown_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & DENY) = buffWELLGSPD.ToString
                                    buffWELLGSPD = Nothing
                                    WellKnownSplPermDenyVal = Nothing
                                End If
                            End If
                        Else
                            ' Explicit well-known Deny rules are keyed with "$DenyNI" once they
                            ' pass the applicability check.
                            If IsPermissionAppllicable(CurrentAccessControlEntry) Then
                                If Not DominWellKnown_LongDate.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") Then
                                    DominWellKnown_LongDate.Add(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", strPermission)
                                Else
                                    Dim WellKnownLongDateVal As String = String.Empty
                                    Dim buffWELLGPermNI As New System.Text.StringBuilder
                                    DominWellKnown_LongDate.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", WellKnownLongDateVal)
                                    buffWELLGPermNI.Append(strPermission).Append(WellKnownLongDateVal)
                                    DominWellKnown_LongDate(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") = buffWELLGPermNI.ToString
                                    buffWELLGPermNI = Nothing
                                    WellKnownLongDateVal = Nothing
                                End If
                            End If
                            ' The last write of the loop: effective-rights text for explicit,
                            ' applicable well-known Deny rules.
                            If IsPermissionAppllicable(CurrentAccessControlEntry) Then
                                If Not DominWellKnown_SplPerm.ContainsKey(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") Then
                                    DominWellKnown_SplPerm.Add(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", FSAceToCommaSeperated)
                                Else
                                    Dim WellKnownSplPermDenyVal As String = String.Empty
                                    Dim buffWELLGSPD As New System.Text.StringBuilder
                                    DominWellKnown_SplPerm.TryGetValue(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI", WellKnownSplPermDenyVal)
                                    buffWELLGSPD.Append(FSAceToCommaSeperated).Append(WellKnownSplPermDenyVal)
                                    DominWellKnown_SplPerm(CurrentAccessControlEntry.IdentityReference.Value & "$DenyNI") = buffWELLGSPD.ToString
                                    buffWELLGSPD = Nothing
                                    WellKnownSplPermDenyVal = Nothing
                                End If
                            End If
                        End If
                    End If
                End If

            Next

            ' Both handlers receive the same nine dictionaries, the two tables, the folder details
            ' and TYPE_FOLDER. Only the choice of handler depends on mSearchAccounts.
            If mSearchAccounts.Count > 0 Then
                ' Arguments go in the order users, groups, well-known. For each kind the SID set
                ' comes first, then its basic-rights map, then its effective-rights map, followed
                ' by the two table strings and the folder details.
                SearchForSpecificUsersPermissionFromDictionary(AllUsers, _
                                                     DominUsers_LongDate, _
                                                     DominUsers_SplPerm, _
                                                     AllGroups, _
                                                     DominGroups_LongDate, _
                                                     DominGroupsOrAlias_SplPerm, _
                                                     AllWellKnown, _
                                                     DominWellKnown_LongDate, _
                                                     DominWellKnown_SplPerm, _
                                                     UserTable, GroupTable, _
                                                     vFolderPath, vReportType, vReportTitle, TYPE_FOLDER)
            Else
                ' Receives the same arguments in the same order as the call above, so both
                ' handlers see identical dictionaries for a given folder.
                SearchAllItemsPermissionFromDictionary(AllUsers, _
                                                            DominUsers_LongDate, _
                                                            DominUsers_SplPerm, _
                                                            AllGroups, _
                                                            DominGroups_LongDate, _
                                                            DominGroupsOrAlias_SplPerm, _
                                                            AllWellKnown, _
                                                            DominWellKnown_LongDate, _
                                                            DominWellKnown_SplPerm, _
                                                            UserTable, GroupTable, _
                                                            vFolderPath, vReportType, vReportTitle, TYPE_FOLDER)
            End If

        Catch ex As Exception
            ' Inside a VB Catch, Err.Number and Err.Description reflect the caught exception.
            ' Failures are only logged and nothing is rethrown, so the caller cannot tell a failed
            ' folder from one whose handler produced no rows.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperateBasicandSpecialPermFromAceListForFolder")
        Finally
            ' Runs on success and failure alike, and only after any handler call has returned, so
            ' clearing these locals cannot affect what the handler received.
            DominWellKnown_LongDate = Nothing
            AllWellKnown = Nothing
            DominUsers_LongDate = Nothing
            AllUsers = Nothing
            DominGroups_LongDate = Nothing
            AllGroups = Nothing
            ' Clearing the security object and the rule collection releases the local references
            ' to the folder's ACL data once processing ends.
            oDirectorySecurity = Nothing
            FileSystemAccessRuleCol = Nothing
            ' The string locals are cleared as well. None of these values is returned, and the
            ' ByRef parameters are not reassigned in this method.
            strAccountType = Nothing
            strDomainName = Nothing
            strServerName = Nothing
            strPermission = Nothing
            StrFSperm = Nothing
            strMembers = Nothing
        End Try
    End Sub

End Class
