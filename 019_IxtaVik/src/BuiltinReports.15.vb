' Reads the access control list of one file and sorts every access rule into dictionaries by
' identity type, then passes them to one of two report methods. For each explicit or inherited
' rule, the owning SID is translated against the server named in the file's UNC path and
' classified as alias or group, user, or well-known SID. The rule's FileSystemRights are turned
' into a basic permission string and a special-permission column list. These are keyed by SID plus
' an Allow or Deny, inherited or non-inherited suffix, and repeated rules for the same key are
' joined into one string. After the loop, the count of the class field mArkACEList picks
' SearchForSpecificUsersPermissionFromDictionary or SearchAllItemsPermissionFromDictionary, and
' each receives the nine maps and the caller's five values unchanged. Any exception is logged and
' stops processing of this file.
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Windows
Imports System.DirectoryServices.AccountManagement
Imports System.IO

Partial Public Class BuiltinReports

    ''' <summary>
    ''' To store the aces arklist
    ''' </summary>
    ''' <remarks></remarks>
    Private mArkACEList As Dictionary(Of String, List(Of String))

    ' <summary>
    ' TO create a permission entry that has been ALLOW entry
    ' </summary>
    ' <remarks></remarks>

    ' <summary>
    ' To create a permission entry that has been DENY entry
    ' </summary>
    ' <remarks></remarks>

#Region "GENERATE REPORT FOR SPECIFIED FILE"

    ''' <summary>
    ''' Access Control List reports for specified file.
    ''' </summary>
    ''' <param name="pSID">ServerName wise SID Collection String</param>
    ''' <param name="pNTAccount">ServerName wise WindowsIdentity Collection String</param>
    ''' <param name="pPath">File path</param>
    ''' <param name="pTargetTID">The SQL Id for target server name to be stored to Directory table of current servername</param>
    ''' <param name="pQueuedWhen">Passed on to the tables the permissions are stored in</param>
    ''' <remarks></remarks>
    Private Sub SeperateBasicandSpecialPermFromAceFileListForFile(ByRef pSID As String, ByRef pNTAccount As String, ByRef pPath As String, ByRef pTargetTID As String, ByRef pQueuedWhen As String)

        'Security for the file
        Dim mFileSecurity As System.Security.AccessControl.FileSecurity = Nothing
        'To access the ACL entries of a file/folder/share
        Dim mFileSystemAccessRuleCollection As System.Security.AccessControl.AuthorizationRuleCollection = Nothing

        ' Passed to TranslateAccountSid for each rule. Afterwards mFormattedIdentity decides which
        ' identity branch the rule enters, and only the exact strings "Alias", "Group", "User" and
        ' "Well Known Sid" are matched. Any other value falls through every branch, so the rule
        ' adds nothing to any map.
        Dim mFormattedIdentity As String = String.Empty
        ' Given to TranslateAccountSid with each rule and not read anywhere else in this method.
        Dim mSourceSid As String = String.Empty
        ' Server name taken from pPath. It is stored in AssignedServerName and given to
        ' TranslateAccountSid as the server each rule's SID is translated against.
        Dim mServerNameFromServerNode As String = String.Empty

        ' Basic permission text for the current rule. It is recomputed every iteration and written
        ' into one of the three basic maps.
        Dim mPermission As String = String.Empty
        ' Column list that InterpretAccesMaskEffectiveRights builds from the current rule's
        ' rights. It becomes the value stored in the special maps.
        Dim mColumnName As String = String.Empty
        Dim mPermissionLookupValue As String = String.Empty
        Dim mInheritanceLookupValue As String = String.Empty
        ' Declared without a value and reset to String.Empty at the top of each rule, so that
        ' argument starts empty for every call to InterpretAccessMaskBasicRights.
        Dim mSpecialPermission As String

        'Basic permissions <accountname + access, permission>
        Dim mPermissionbyUser As New Dictionary(Of String, String)
        ' In every basic and special map, the key is the SID string followed by ALLOW or DENY for
        ' inherited rules, or by the literal "$AllowNI" or "$DenyNI" for rules that are not
        ' inherited.
        Dim mPermissionbyAliasGroup As New Dictionary(Of String, String)
        ' Well-known SIDs get entries here only when IsPermissionAppllicable accepts the rule.
        ' Users and groups have no such check.
        Dim mPermissionbyWellKnown As New Dictionary(Of String, String)

        'Accounts found in the ACL <accountname, accountname>
        Dim mSSIDbyUser As New Dictionary(Of String, String)
        ' Each SID map stores the SID string as both key and value. It records which accounts of
        ' that identity type appeared in the ACL, once each, however many rules they have.
        Dim mSSIDbyAliasGroup As New Dictionary(Of String, String)
        ' A well-known SID is added here before IsPermissionAppllicable is checked. It can
        ' therefore be listed with no entry in mPermissionbyWellKnown or
        ' mSpecialPermissionbyWellKnown.
        Dim mSSIDbyWellKnown As New Dictionary(Of String, String)

        'Special permissions <accountname + access, specialpermission>
        Dim mSpecialPermissionbyUser As New Dictionary(Of String, String)
        ' Special maps use the same keys as the matching basic maps. For users and groups, each
        ' key is written to both maps for every rule, so the two maps always hold the same set of
        ' keys.
        Dim mSpecialPermissionbyAliasGroup As New Dictionary(Of String, String)
        ' Holds the column lists for well-known SIDs. It is written only under the same
        ' IsPermissionAppllicable check as mPermissionbyWellKnown.
        Dim mSpecialPermissionbyWellKnown As New Dictionary(Of String, String)

        ' Everything from reading the path to dispatching the maps sits in one Try. The maps are
        ' only handed on after the loop, so a failure on any single rule means no report method is
        ' called for this file.
        Try

            'It also handles the issue with unnecessary 'N/A' entries in LocalUserPermissionTable when SourceTid != TargetTid
            '---BEGIN---
            mServerNameFromServerNode = GetServerNameFromUNCPath(pPath)
            ' Set before the ACL is read, so AssignedServerName holds this file's server even when
            ' GetAccessControl or a later step throws.
            Me.AssignedServerName = mServerNameFromServerNode
            '---END---

            'Get the security for the file
            mFileSecurity = System.IO.File.GetAccessControl(pPath)

            'Get the acl list defined for the file, both explicit and inherited rules
            mFileSystemAccessRuleCollection = mFileSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            'On Each access rules defined for the file
            For Each mFileSystemAccessRule As System.Security.AccessControl.FileSystemAccessRule In mFileSystemAccessRuleCollection

                'FIND THE IDENTITYTYPE AND NTACCOUNT VALUE FOR THE ACL DEFINED FOR A FILE
                'Eg:Group,DOMAIN\Developers
                'BEGIN---
                'IDENTITYTYPE, NTACCOUNT VALUE
                TranslateAccountSid(mFileSystemAccessRule.IdentityReference, mServerNameFromServerNode, mSourceSid, mFormattedIdentity)
                'END---

                mSpecialPermission = String.Empty
                'Get the basic permission string and the special permission
                mPermission = InterpretAccessMaskBasicRights(mFileSystemAccessRule.FileSystemRights, False, mSpecialPermission)

                'Get the special permission column name
                mColumnName = InterpretAccesMaskEffectiveRights(mFileSystemAccessRule.FileSystemRights)
                ' Both strings are computed for every rule before the identity type is tested. A
                ' rule whose type matches no branch still runs these calls but is stored nowhere.
                mPermissionLookupValue = mPermission
                ' The value InterpretAccessMaskBasicRights wrote back through
                ' mSpecialPermission is replaced here. The special maps therefore hold the column
                ' list built from the raw FileSystemRights, not that call's output.
                mSpecialPermission = mColumnName

                'ACCESS VALUES: ALLOW OR DENY
                'BEGIN
                '1. ALLOW
                If mFileSystemAccessRule.AccessControlType = System.Security.AccessControl.AccessControlType.Allow Then

                    'IDENTITYTYPE,NTACCOUNT
                    '1.ALIAS OR GROUP
                    If mFormattedIdentity = "Alias" Or mFormattedIdentity = "Group" Then

                        'Eg: DOMAIN\Developers

                        'NTACCOUNT,SID
                        'BEGIN---
                        If Not (mSSIDbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value)) Then
                            ' The rules were requested as SecurityIdentifier, so
                            ' IdentityReference.Value is a SID string of the form S-1-5-..., not
                            ' DOMAIN\name. Despite the NTACCOUNT labels, every key in these maps
                            ' is a SID string. The ContainsKey guard is needed because
                            ' Dictionary.Add throws on a duplicate key, and the same group can own
                            ' several rules.
                            mSSIDbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value, mFileSystemAccessRule.IdentityReference.Value)
                        End If
                        'END---

                        'NTACCOUNT,BASIC PERMISSION AND SPECIAL PERMISSION
                        'BEGIN---
                        If (mFileSystemAccessRule.IsInherited) Then

                            'ADD inherited allow
                            If ((Not mPermissionbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & ALLOW))) Then
                                ' The first inherited Allow rule for this SID creates the entry.
                                ' Any later one with the same key takes the Else branch and is
                                ' merged.
                                mPermissionbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mPermission)
                            Else
                                ' Merge path: the stored text is read back, the current rule's
                                ' text is put in front of it, and the result overwrites the entry.
                                ' Example: inherited Allow rules giving P1 and then P2 for one SID
                                ' leave P2P1 under that SID & ALLOW. The newest text comes first,
                                ' and this code adds no separator.
                                Dim mPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                ' TryGetValue cannot miss here, because ContainsKey has just
                                ' reported the key, so mPermissions always receives the stored
                                ' text.
                                mPermissionbyAliasGroup.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mPermissions)
                                sb.Append(mPermission).Append(mPermissions)

                                ' Assigning through Item replaces the existing value. Add would
                                ' throw, because the key is already present.
                                mPermissionbyAliasGroup.Item(mFileSystemAccessRule.IdentityReference.Value & ALLOW) = sb.ToString
                                ' Setting sb and mPermissions to Nothing only drops local
                                ' references. Both are scoped to this block and created anew on
                                ' the next merge.
                                sb = Nothing
                                mPermissions = Nothing

                            End If

                            ' The special map is keyed and merged exactly like the basic map. For
                            ' a given SID and suffix, both entries therefore come from the same
                            ' sequence of rules.
                            If ((Not mSpecialPermissionbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & ALLOW))) Then
                                mSpecialPermissionbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mSpecialPermission)
                            Else
                                Dim mSpecialPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                ' Same prepend order as the basic map. A newer column list C2
                                ' placed before a stored C1 gives C2C1.
                                mSpecialPermissionbyAliasGroup.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mSpecialPermissions)
                                sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                mSpecialPermissionbyAliasGroup.Item(mFileSystemAccessRule.IdentityReference.Value & ALLOW) = sb.ToString
                                sb = Nothing
                                mSpecialPermissions = Nothing

                            End If

                        Else

                            ' Rules set directly on the file, not inherited, go under the literal
                            ' "$AllowNI" suffix instead of ALLOW. A group with both an inherited
                            ' and an explicit Allow rule therefore gets two separate entries.
                            If ((Not mPermissionbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI"))) Then
                                mPermissionbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mPermission)
                            Else
                                Dim mPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mPermissionbyAliasGroup.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mPermissions)
                                ' Example: two explicit Allow rules for one group, giving P1 then
                                ' P2, end as P2P1 under the SID followed by "$AllowNI".
                                sb.Append(mPermission).Append(mPermissions)

                                mPermissionbyAliasGroup.Item(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI") = sb.ToString
                                sb = Nothing
                                mPermissions = Nothing

                            End If

                            ' The explicit Allow column list for the group is stored under the
                            ' same "$AllowNI" key as its basic text above.
                            If ((Not mSpecialPermissionbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI"))) Then
                                mSpecialPermissionbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mSpecialPermission)
                            Else
                                Dim mSpecialPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mSpecialPermissionbyAliasGroup.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mSpecialPermissions)
                                ' Prepending keeps the newest explicit Allow column list in front
                                ' of the ones already stored for this group.
                                sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                mSpecialPermissionbyAliasGroup.Item(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI") = sb.ToString
                                sb = Nothing
                                mSpecialPermissions = Nothing

                            End If

                        End If
                        'END---

                        '2.USER
                    ElseIf mFormattedIdentity = "User" Then

                        'Eg: DOMAIN\user1

                        'NTACCOUNT,SID
                        'BEGIN---

                        If Not (mSSIDbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value)) Then
                            ' User SIDs are recorded apart from groups and well-known SIDs. Each
                            ' identity type is passed on as its own triple of SID, basic and
                            ' special maps.
                            mSSIDbyUser.Add(mFileSystemAccessRule.IdentityReference.Value, mFileSystemAccessRule.IdentityReference.Value)
                        End If

                        'END---

                        'NTACCOUNT,BASIC PERMISSION AND SPECIAL PERMISSION
                        'BEGIN---
                        If (mFileSystemAccessRule.IsInherited) Then

                            'ADD inherited allow
                            If ((Not mPermissionbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & ALLOW))) Then
                                ' Inherited Allow for a user follows the same add-or-prepend rule
                                ' as for groups, but against the user maps.
                                mPermissionbyUser.Add(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mPermission)
                            Else
                                Dim mPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mPermissionbyUser.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mPermissions)
                                sb.Append(mPermission).Append(mPermissions)

                                mPermissionbyUser.Item(mFileSystemAccessRule.IdentityReference.Value & ALLOW) = sb.ToString
                                sb = Nothing
                                mPermissions = Nothing

                            End If

                            If ((Not mSpecialPermissionbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & ALLOW))) Then
                                ' A user's inherited Allow column list shares the basic entry's
                                ' key, so the two maps stay aligned for this SID.
                                mSpecialPermissionbyUser.Add(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mSpecialPermission)
                            Else
                                Dim mSpecialPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mSpecialPermissionbyUser.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mSpecialPermissions)
                                sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                mSpecialPermissionbyUser.Item(mFileSystemAccessRule.IdentityReference.Value & ALLOW) = sb.ToString
                                sb = Nothing
                                mSpecialPermissions = Nothing

                            End If

                        Else

                            ' Explicit Allow for a user is kept apart from the inherited entry by
                            ' the "$AllowNI" suffix.
                            If ((Not mPermissionbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI"))) Then
                                mPermissionbyUser.Add(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mPermission)
                            Else
                                Dim mPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mPermissionbyUser.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mPermissions)
                                ' Example: an explicit Allow P1 followed by another explicit Allow
                                ' P2 for the same user gives P2P1. An inherited rule for that user
                                ' would not touch this key.
                                sb.Append(mPermission).Append(mPermissions)

                                mPermissionbyUser.Item(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI") = sb.ToString
                                sb = Nothing
                                mPermissions = Nothing

                            End If

                            If ((Not mSpecialPermissionbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI"))) Then
                                ' The user's explicit Allow column list is stored under the same
                                ' "$AllowNI" key as its basic text.
                                mSpecialPermissionbyUser.Add(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mSpecialPermission)
                            Else
                                Dim mSpecialPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mSpecialPermissionbyUser.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mSpecialPermissions)
                                sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                mSpecialPermissionbyUser.Item(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI") = sb.ToString
                                sb = Nothing
                                mSpecialPermissions = Nothing

                            End If

                        End If
                        'END---

                        '3.WELL KNOWN SID
                    ElseIf mFormattedIdentity = "Well Known Sid" Then

                        'Eg: NT Authority\Network

                        'NTACCOUNT,SID
                        'BEGIN---

                        If Not (mSSIDbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value)) Then
                            ' The well-known SID is recorded here for every Allow rule, whether or
                            ' not the permission checks below accept it.
                            mSSIDbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value, mFileSystemAccessRule.IdentityReference.Value)
                        End If

                        'END---

                        'NTACCOUNT,BASIC PERMISSION AND SPECIAL PERMISSION
                        'BEGIN---
                        If (mFileSystemAccessRule.IsInherited) Then

                            ' Only well-known SIDs pass through IsPermissionAppllicable, which
                            ' receives the whole rule. When it returns False, the rule adds
                            ' nothing to either well-known permission map, although the SID has
                            ' already been recorded above.
                            If IsPermissionAppllicable(mFileSystemAccessRule) Then

                                'ADD inherited allow
                                If ((Not mPermissionbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & ALLOW))) Then
                                    ' When accepted, an inherited Allow for a well-known SID is
                                    ' added or merged under SID & ALLOW, as for users and groups.
                                    mPermissionbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mPermission)
                                Else
                                    Dim mPermissions As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    mPermissionbyWellKnown.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mPermissions)
                                    sb.Append(mPermission).Append(mPermissions)

                                    mPermissionbyWellKnown.Item(mFileSystemAccessRule.IdentityReference.Value & ALLOW) = sb.ToString
                                    sb = Nothing
                                    mPermissions = Nothing

                                End If

                            End If

                            ' The check is called again for the special map rather than reusing
                            ' the result from the block above. Both blocks pass it the same rule
                            ' object.
                            If IsPermissionAppllicable(mFileSystemAccessRule) Then

                                If ((Not mSpecialPermissionbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & ALLOW))) Then
                                    ' An accepted rule's column list goes under the same SID &
                                    ' ALLOW key as its basic text.
                                    mSpecialPermissionbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mSpecialPermission)
                                Else
                                    Dim mSpecialPermissions As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    mSpecialPermissionbyWellKnown.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & ALLOW, mSpecialPermissions)
                                    sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                    mSpecialPermissionbyWellKnown.Item(mFileSystemAccessRule.IdentityReference.Value & ALLOW) = sb.ToString
                                    sb = Nothing
                                    mSpecialPermissions = Nothing

                                End If

                            End If

                        Else

                            ' Explicit Allow for a well-known SID is gated by the same check as
                            ' the inherited case and stored under "$AllowNI".
                            If IsPermissionAppllicable(mFileSystemAccessRule) Then

                                If ((Not mPermissionbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI"))) Then
                                    mPermissionbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mPermission)
                                Else
                                    Dim mPermissions As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    mPermissionbyWellKnown.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mPermissions)
                                    ' Merges follow the same order here: newest text first, then
                                    ' what was already stored for this well-known SID.
                                    sb.Append(mPermission).Append(mPermissions)

                                    mPermissionbyWellKnown.Item(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI") = sb.ToString
                                    sb = Nothing
                                    mPermissions = Nothing

                                End If

                            End If

                            ' The special entry for an explicit Allow is written only when the
                            ' check passes again for this rule.
                            If IsPermissionAppllicable(mFileSystemAccessRule) Then

                                If ((Not mSpecialPermissionbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI"))) Then
                                    mSpecialPermissionbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mSpecialPermission)
                                Else
                                    Dim mSpecialPermissions As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    mSpecialPermissionbyWellKnown.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI", mSpecialPermissions)
                                    sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                    mSpecialPermissionbyWellKnown.Item(mFileSystemAccessRule.IdentityReference.Value & "$AllowNI") = sb.ToString
                                    sb = Nothing
                                    mSpecialPermissions = Nothing

                                End If

                            End If

                        End If
                        'END---
                    End If
                    '----------------------------------------------------

                Else

                    ' 2. DENY

                    '----------------------------------------------------
                    'IDENTITYTYPE,NTACCOUNT
                    '1.ALIAS OR GROUP
                    If mFormattedIdentity = "Alias" Or mFormattedIdentity = "Group" Then

                        'Eg: DOMAIN\Developers

                        'NTACCOUNT,SID
                        'BEGIN---
                        If Not (mSSIDbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value)) Then
                            ' Reached for every rule whose AccessControlType is not Allow, which
                            ' for FileSystemAccessRule means Deny. Deny rules share the SID maps
                            ' with Allow rules, so a group holding both is recorded once, and its
                            ' entries are told apart only by key suffix.
                            mSSIDbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value, mFileSystemAccessRule.IdentityReference.Value)
                        End If
                        'END---

                        'NTACCOUNT,BASIC PERMISSION AND SPECIAL PERMISSION
                        'BEGIN---

                        If (mFileSystemAccessRule.IsInherited) Then
                            'ADD inherited deny
                            If ((Not mPermissionbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & DENY))) Then
                                ' Inherited Deny uses the DENY suffix. Together with ALLOW,
                                ' "$AllowNI" and "$DenyNI", this gives each SID separate entries
                                ' per combination of access type and inheritance.
                                mPermissionbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value & DENY, mPermission)
                            Else
                                Dim mPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mPermissionbyAliasGroup.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & DENY, mPermissions)
                                ' Example: inherited Deny rules giving D1 and then D2 for one
                                ' group leave D2D1 under the SID & DENY. Allow text for that group
                                ' never mixes into this entry.
                                sb.Append(mPermission).Append(mPermissions)

                                mPermissionbyAliasGroup.Item(mFileSystemAccessRule.IdentityReference.Value & DENY) = sb.ToString
                                sb = Nothing
                                mPermissions = Nothing

                            End If

                            If ((Not mSpecialPermissionbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & DENY))) Then
                                ' The group's inherited Deny column list is stored under the same
                                ' SID & DENY key as its basic text.
                                mSpecialPermissionbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value & DENY, mSpecialPermission)
                            Else
                                Dim mSpecialPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mSpecialPermissionbyAliasGroup.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & DENY, mSpecialPermissions)
                                sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                mSpecialPermissionbyAliasGroup.Item(mFileSystemAccessRule.IdentityReference.Value & DENY) = sb.ToString
                                sb = Nothing
                                mSpecialPermissions = Nothing

                            End If

                        Else

                            ' Explicit Deny for a group uses the literal "$DenyNI" suffix.
                            If ((Not mPermissionbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI"))) Then
                                mPermissionbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mPermission)
                            Else
                                Dim mPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mPermissionbyAliasGroup.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mPermissions)
                                ' Newest explicit Deny text goes in front of what is already
                                ' stored under the group's "$DenyNI" key.
                                sb.Append(mPermission).Append(mPermissions)

                                mPermissionbyAliasGroup.Item(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI") = sb.ToString
                                sb = Nothing
                                mPermissions = Nothing

                            End If

                            If ((Not mSpecialPermissionbyAliasGroup.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI"))) Then
                                ' The explicit Deny column list for a group is written under
                                ' "$DenyNI", matching the basic entry above.
                                mSpecialPermissionbyAliasGroup.Add(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mSpecialPermission)
                            Else
                                Dim mSpecialPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mSpecialPermissionbyAliasGroup.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mSpecialPermissions)
                                sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                mSpecialPermissionbyAliasGroup.Item(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI") = sb.ToString
                                sb = Nothing
                                mSpecialPermissions = Nothing

                            End If

                        End If
                        'END---

                        '2.USER
                    ElseIf mFormattedIdentity = "User" Then

                        'Eg: DOMAIN\user3

                        'NTACCOUNT,SID
                        'BEGIN---
                        If Not (mSSIDbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value)) Then
                            ' The user is recorded once for Deny rules too. An Allow rule for the
                            ' same SID has already added it, so this guard prevents a
                            ' duplicate-key exception.
                            mSSIDbyUser.Add(mFileSystemAccessRule.IdentityReference.Value, mFileSystemAccessRule.IdentityReference.Value)
                        End If

                        'END---

                        'NTACCOUNT,BASIC PERMISSION AND SPECIAL PERMISSION
                        'BEGIN---

                        If (mFileSystemAccessRule.IsInherited) Then
                            'ADD inherited deny
                            If ((Not mPermissionbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & DENY))) Then
                                ' Inherited Deny for a user is added or merged under SID & DENY in
                                ' the user map.
                                mPermissionbyUser.Add(mFileSystemAccessRule.IdentityReference.Value & DENY, mPermission)
                            Else
                                Dim mPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mPermissionbyUser.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & DENY, mPermissions)
                                sb.Append(mPermission).Append(mPermissions)

                                mPermissionbyUser.Item(mFileSystemAccessRule.IdentityReference.Value & DENY) = sb.ToString
                                sb = Nothing
                                mPermissions = Nothing

                            End If

                            If ((Not mSpecialPermissionbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & DENY))) Then
                                ' A user's inherited Deny column list uses the same key as its
                                ' basic text.
                                mSpecialPermissionbyUser.Add(mFileSystemAccessRule.IdentityReference.Value & DENY, mSpecialPermission)
                            Else
                                Dim mSpecialPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mSpecialPermissionbyUser.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & DENY, mSpecialPermissions)
                                sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                mSpecialPermissionbyUser.Item(mFileSystemAccessRule.IdentityReference.Value & DENY) = sb.ToString
                                sb = Nothing
                                mSpecialPermissions = Nothing

                            End If

                        Else

                            ' Explicit Deny for a user is kept under "$DenyNI", apart from any
                            ' inherited Deny entry.
                            If ((Not mPermissionbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI"))) Then
                                mPermissionbyUser.Add(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mPermission)
                            Else
                                Dim mPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mPermissionbyUser.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mPermissions)
                                ' Example: explicit Deny rules D1 then D2 for one user produce
                                ' D2D1 under the user's "$DenyNI" key.
                                sb.Append(mPermission).Append(mPermissions)

                                mPermissionbyUser.Item(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI") = sb.ToString
                                sb = Nothing
                                mPermissions = Nothing

                            End If

                            If ((Not mSpecialPermissionbyUser.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI"))) Then
                                ' The explicit Deny column list for a user is stored under
                                ' "$DenyNI" alongside its basic text.
                                mSpecialPermissionbyUser.Add(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mSpecialPermission)
                            Else
                                Dim mSpecialPermissions As String = String.Empty
                                Dim sb As New System.Text.StringBuilder

                                mSpecialPermissionbyUser.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mSpecialPermissions)
                                sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                mSpecialPermissionbyUser.Item(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI") = sb.ToString
                                sb = Nothing
                                mSpecialPermissions = Nothing

                            End If

                        End If
                        'END---

                        '3.WELL KNOWN SID
                    ElseIf mFormattedIdentity = "Well Known Sid" Then

                        'Eg: NT Authority\Network

                        'NTACCOUNT,SID
                        'BEGIN---

                        If Not (mSSIDbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value)) Then
                            ' A well-known SID seen only in Deny rules is still recorded here
                            ' before any applicability check.
                            mSSIDbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value, mFileSystemAccessRule.IdentityReference.Value)
                        End If

                        'END---

                        'NTACCOUNT,BASIC PERMISSION AND SPECIAL PERMISSION
                        'BEGIN---
                        If (mFileSystemAccessRule.IsInherited) Then

                            ' Same applicability check as on the Allow side. A Deny for a
                            ' well-known SID is stored only when IsPermissionAppllicable returns
                            ' True.
                            If IsPermissionAppllicable(mFileSystemAccessRule) Then

                                'ADD inherited deny
                                If ((Not mPermissionbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & DENY))) Then
                                    mPermissionbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value & DENY, mPermission)
                                Else
                                    Dim mPermissions As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    mPermissionbyWellKnown.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & DENY, mPermissions)
                                    sb.Append(mPermission).Append(mPermissions)

                                    mPermissionbyWellKnown.Item(mFileSystemAccessRule.IdentityReference.Value & DENY) = sb.ToString
                                    sb = Nothing
                                    mPermissions = Nothing

                                End If

                            End If

                            ' The column list for an accepted inherited Deny goes under the same
                            ' SID & DENY key, after a second call to the check.
                            If IsPermissionAppllicable(mFileSystemAccessRule) Then

                                If ((Not mSpecialPermissionbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & DENY))) Then
                                    mSpecialPermissionbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value & DENY, mSpecialPermission)
                                Else
                                    Dim mSpecialPermissions As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    mSpecialPermissionbyWellKnown.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & DENY, mSpecialPermissions)
                                    sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                    mSpecialPermissionbyWellKnown.Item(mFileSystemAccessRule.IdentityReference.Value & DENY) = sb.ToString
                                    sb = Nothing
                                    mSpecialPermissions = Nothing

                                End If

                            End If

                        Else

                            ' Explicit Deny for a well-known SID is gated by the check and stored
                            ' under "$DenyNI".
                            If IsPermissionAppllicable(mFileSystemAccessRule) Then

                                If ((Not mPermissionbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI"))) Then
                                    mPermissionbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mPermission)
                                Else
                                    Dim mPermissions As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    mPermissionbyWellKnown.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mPermissions)
                                    sb.Append(mPermission).Append(mPermissions)

                                    mPermissionbyWellKnown.Item(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI") = sb.ToString
                                    sb = Nothing
                                    mPermissions = Nothing

                                End If

                            End If

                            ' The special entry for an explicit Deny on a well-known SID is
                            ' written only if the check passes again.
                            If IsPermissionAppllicable(mFileSystemAccessRule) Then

                                If ((Not mSpecialPermissionbyWellKnown.ContainsKey(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI"))) Then
                                    mSpecialPermissionbyWellKnown.Add(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mSpecialPermission)
                                Else
                                    Dim mSpecialPermissions As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    mSpecialPermissionbyWellKnown.TryGetValue(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI", mSpecialPermissions)
                                    sb.Append(mSpecialPermission).Append(mSpecialPermissions)

                                    mSpecialPermissionbyWellKnown.Item(mFileSystemAccessRule.IdentityReference.Value & "$DenyNI") = sb.ToString
                                    sb = Nothing
                                    mSpecialPermissions = Nothing

                                End If

                            End If

                        End If
                        'END---

                    End If
                    '------------------------------------------------------------------

                End If
                'END

            Next

            ' mArkACEList has to be assigned before this method runs. If it is Nothing, Count
            ' throws, the Catch logs it and nothing is stored for this file. Only its count
            ' matters here: a non-empty list goes to
            ' SearchForSpecificUsersPermissionFromDictionary, an empty one to
            ' SearchAllItemsPermissionFromDictionary. Both receive the same nine maps and TYPE_FILE.
            If mArkACEList.Count > 0 Then

                ' Specific-user path. Every argument after the nine maps is the caller's value
                ' passed straight through, unchanged by this method, followed by TYPE_FILE as the
                ' item type.
                SearchForSpecificUsersPermissionFromDictionary(mSSIDbyUser, mPermissionbyUser, mSpecialPermissionbyUser, mSSIDbyAliasGroup, mPermissionbyAliasGroup, mSpecialPermissionbyAliasGroup, mSSIDbyWellKnown, mPermissionbyWellKnown, mSpecialPermissionbyWellKnown, pSID, pNTAccount, pPath, pTargetTID, pQueuedWhen, TYPE_FILE)

            Else
                ' All-items path, taken when mArkACEList is empty. It gets exactly the same
                ' arguments as the specific-user call.
                SearchAllItemsPermissionFromDictionary(mSSIDbyUser, mPermissionbyUser, mSpecialPermissionbyUser, mSSIDbyAliasGroup, mPermissionbyAliasGroup, mSpecialPermissionbyAliasGroup, mSSIDbyWellKnown, mPermissionbyWellKnown, mSpecialPermissionbyWellKnown, pSID, pNTAccount, pPath, pTargetTID, pQueuedWhen, TYPE_FILE)

            End If

        Catch ex As Exception
            ' The VB runtime fills Err.Number and Err.Description from the caught exception, so
            ' the log entry carries that exception's details under this method's name. The
            ' exception is not rethrown, and the method returns normally after logging.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperateBasicandSpecialPermFromAceFileListForFile")
        Finally
            ' The Finally runs on success and failure alike. Setting these locals to Nothing only
            ' drops references and does not affect what has already been passed to the report
            ' methods.
            mPermissionbyWellKnown = Nothing
            mSSIDbyWellKnown = Nothing
            mPermissionbyUser = Nothing
            mSSIDbyUser = Nothing
            mPermissionbyAliasGroup = Nothing
            mSSIDbyAliasGroup = Nothing

            ' The file's security descriptor was only read, never written, so releasing these
            ' references is all that is needed.
            mFileSecurity = Nothing
            mFileSystemAccessRuleCollection = Nothing

            mFormattedIdentity = Nothing
            mSourceSid = Nothing
            mServerNameFromServerNode = Nothing

            mPermission = Nothing
            mPermissionLookupValue = Nothing
            mInheritanceLookupValue = Nothing

        End Try

    End Sub

#End Region

End Class
