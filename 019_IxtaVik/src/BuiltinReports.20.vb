' Builds per-file permission listings for the built-in reports and turns stored listings into
' report rows. The file routine reads a file's access rules as SIDs and resolves each SID's
' account type. It interprets each rule's rights mask and files the resulting text into
' dictionaries keyed by the SID plus a suffix that marks the rule as Allow or Deny and as
' inherited or not. Those dictionaries go to one of two merge routines, chosen by whether
' mSearchAccounts holds any entries. SearchAllItemsForFullControlPermissions reads dictionaries
' with the same key shape for one SID. It splits the stored text on "#" and, gated by the
' class-level InheritanceMode setting, hands a permission found in CommonPermissions to
' StoreSearchBasicPermission.
Imports System.IO
Imports System.Text
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.AccessControl
Imports ARKWECommon.mGlob
Imports Microsoft.Win32
Imports ARKWECommon.ListViewSorter

Partial Public Class BuiltinReports

    ' <summary>
    ' Suffixes appended to a principal's SID text to build dictionary keys, giving a key such as
    ' "S-1-5-32-544$Allow". The non-inherited keys use the literals "$AllowNI" and "$DenyNI". SID
    ' text never contains "$", so a key can't collide with another principal's key.
    ' </summary>
    ' <summary>
    ' Passed to StoreSearchBasicPermission as the inherited flag. YES goes with the inherited
    ' keys ($Allow, $Deny) and NO with the non-inherited ones ($AllowNI, $DenyNI).
    ' </summary>
    ' <summary>
    ' The InheritanceType values that SearchAllItemsForFullControlPermissions accepts. Any other
    ' value writes nothing.
    ' </summary>
    ''' <summary>
    ''' Reads every access rule of one file and sorts it by principal type (group/alias, user,
    ''' well-known SID), by Allow or Deny ACE, and by inherited or explicit. The resulting nine
    ''' dictionaries are handed to one of the two merge routines. Any failure is logged and
    ''' swallowed, so the caller gets no exception and nothing is merged for that file.
    ''' </summary>
    Private Sub SeperatePrincipalsFromAceListUsingDictionary_FILE(ByRef InheritedBasicPermssions As String, ByRef InheritedAdvancedPermissions As String, ByRef strFolderPath As String, ByRef strShareName As String, ByRef strShareFolderName As String)
        Dim folderSecurity As FileSecurity = Nothing
        Dim authorizationRuleCollection As AuthorizationRuleCollection = Nothing
        ' Holds every principal that has at least one rule on the file, whatever it was filed
        ' under below. Key and value are both the SID string, so these three dictionaries work as
        ' sets of principals per account type.
        Dim UserPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim GroupPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim WellknownPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' The three "Allow" dictionaries receive the basic listing whenever
        ' InterpretAccessMaskBasicRights leaves AllowPermission False. This happens for Allow and
        ' Deny rules alike; the rule's own type is carried only by the key suffix ($Allow,
        ' $AllowNI, $Deny or $DenyNI).
        Dim UserAllowPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim GroupAllowPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim WellknownAllowPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' The three "Deny" dictionaries receive the advanced listing whenever AllowPermission
        ' comes back True, again for both Allow and Deny rules. The same key suffixes tell the
        ' rule types apart.
        Dim UserDenyPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim GroupDenyPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim WellknownDenyPrincipalsWithACE As Dictionary(Of String, String) = New Dictionary(Of String, String)

        ' Set by TranslateAccountSid for each rule and compared below against "Alias", "Group",
        ' "User" and "Well Known Sid". A rule whose type matches none of these is not recorded in
        ' any dictionary.
        Dim objectType As String = String.Empty
        Dim result_userGroupSid As String = String.Empty
        Dim strServerName As String = String.Empty
        Dim strPermissionListing As String = String.Empty
        Dim strListingAllow As String = String.Empty
        Dim strMixedList As String = String.Empty
        ' Declared outside the loop and overwritten on every rule, so it only ever holds the basic
        ' listing of the current rule.
        Dim extractAllowPermission As String = String.Empty

        Try
            ' The server name taken from the UNC path is used to resolve every SID on this file.
            ' It is also stored in AssignedServerName, so that field holds the server of the file
            ' most recently processed here.
            strServerName = GetServerNameFromUNCPath(strFolderPath)
            AssignedServerName = strServerName
            ' Reads the file's security descriptor. A missing path or denied access throws here,
            ' which skips the loop and both merges and goes straight to the Catch.
            folderSecurity = File.GetAccessControl(strFolderPath)
            ' Both flags are True, so explicit and inherited rules are returned together. Asking
            ' for SecurityIdentifier makes IdentityReference.Value a SID string such as
            ' "S-1-5-32-544", and that string is the prefix of every key built below.
            authorizationRuleCollection = folderSecurity.GetAccessRules(True, True, GetType(Security.Principal.SecurityIdentifier))

            ' The collection can hold several rules for the same SID, for example one explicit and
            ' one inherited, or two inherited ones. The append branches below fold such repeats
            ' into a single key.
            For Each perm As FileSystemAccessRule In authorizationRuleCollection

                ''Get the current SID      
                TranslateAccountSid(perm.IdentityReference, strServerName, result_userGroupSid, objectType)

                ''Get permissions
                Dim extractAllowPermissionAdvanced As String = String.Empty
                ' The explicit "= False" matters: in VB a Dim inside a loop body without an
                ' initializer keeps its value from the previous pass. Without it, one rule's flag
                ' could decide which dictionary the next rule lands in.
                Dim AllowPermission As Boolean = False

                ' Returns the basic listing. The code below relies on the call also filling
                ' AllowPermission and extractAllowPermissionAdvanced for this rule.
                ' AllowPermission then picks which of the two listings is stored, and for which
                ' set of dictionaries.
                extractAllowPermission = InterpretAccessMaskBasicRights(perm.FileSystemRights, AllowPermission, extractAllowPermissionAdvanced)

                ' This copy of the basic listing is what every "Allow" dictionary receives in the
                ' branches below.
                strListingAllow = extractAllowPermission

                ''Find all Allow permissions
                If perm.AccessControlType = AccessControlType.Allow Then

                    ''Place all ACE in the listing
                    If objectType = "Alias" Or objectType = "Group" Then
                        ' Alias and Group share the Group dictionaries. The ContainsKey check is
                        ' required because Dictionary.Add throws on a duplicate key, and that
                        ' exception would abandon the whole file through the Catch.
                        If Not GroupPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value) Then
                            GroupPrincipalsWithACE.Add(perm.IdentityReference.Value, perm.IdentityReference.Value)

                        End If

                        ''Place all inherited container Allow permissions into the listing
                        If perm.IsInherited Then
                            ' Reached for inherited Allow rules, which take the ALLOW suffix.
                            ' Explicit Allow rules take "$AllowNI" in the Else branch further
                            ' down.
                            If AllowPermission = False Then
                                If Not GroupAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & ALLOW) Then
                                    ' The first listing for a key is stored as it is; later rules
                                    ' for the same SID and suffix go through the Else branch.
                                    GroupAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & ALLOW, strListingAllow)

                                Else
                                    ' When the key already exists, the new listing is put in front
                                    ' of the stored one with no separator. A stored "Read#"
                                    ' followed by a new "Write#" gives "Write#Read#". The later
                                    ' split on "#" only separates the two if each listing carries
                                    ' its own trailing delimiter.
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    GroupAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & ALLOW, getValue)
                                    sb.Append(strListingAllow).Append(getValue)
                                    GroupAllowPrincipalsWithACE(perm.IdentityReference.Value & ALLOW) = sb.ToString()

                                    ' Clearing sb and getValue only drops the local references;
                                    ' the dictionary already holds the combined string.
                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            Else
                                ' Here AllowPermission is True, so the advanced listing is stored
                                ' instead, in the Group "Deny" dictionary. The key still carries
                                ' ALLOW because the rule itself is an Allow rule.
                                If Not GroupDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & ALLOW) Then
                                    GroupDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & ALLOW, extractAllowPermissionAdvanced)

                                Else
                                    ' Same front-insertion as for the basic listing: the newest
                                    ' advanced listing comes first in the combined value.
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    GroupDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & ALLOW, getValue)
                                    sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                    GroupDenyPrincipalsWithACE(perm.IdentityReference.Value & ALLOW) = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            End If

                            ''Place all non-inherited Allow permission into listing
                        Else
                            If AllowPermission = False Then
                                ' The "$AllowNI" literal must stay identical to the one
                                ' SearchAllItemsForFullControlPermissions looks up. Changing
                                ' either copy alone makes explicit Allow rules invisible to that
                                ' search.
                                If Not GroupAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$AllowNI") Then
                                    GroupAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & "$AllowNI", strListingAllow)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    GroupAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$AllowNI", getValue)
                                    sb.Append(strListingAllow).Append(getValue)
                                    GroupAllowPrincipalsWithACE(perm.IdentityReference.Value & "$AllowNI") = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            Else
                                ' Explicit Allow rule with AllowPermission True: the advanced
                                ' listing goes under "$AllowNI" in the Group "Deny" dictionary.
                                If Not GroupDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$AllowNI") Then
                                    GroupDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & "$AllowNI", extractAllowPermissionAdvanced)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    GroupDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$AllowNI", getValue)
                                    sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                    GroupDenyPrincipalsWithACE(perm.IdentityReference.Value & "$AllowNI") = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            End If

                        End If

                    ElseIf objectType = "User" Then
                        ' User accounts follow exactly the Group layout, but use the three User
                        ' dictionaries.
                        If Not UserPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value) Then
                            UserPrincipalsWithACE.Add(perm.IdentityReference.Value, perm.IdentityReference.Value)

                        End If

                        ''Place all inherited container Allow permissions into the listing
                        If perm.IsInherited Then
                            ' Inherited Allow rule for a user, keyed with ALLOW: the basic listing
                            ' goes to UserAllowPrincipalsWithACE, or the advanced listing to
                            ' UserDenyPrincipalsWithACE when AllowPermission is True.
                            If AllowPermission = False Then
                                If Not UserAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & ALLOW) Then
                                    UserAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & ALLOW, strListingAllow)

                                Else
                                    ' Repeat rule for the same user and suffix: the new basic
                                    ' listing is put before the stored text.
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    UserAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & ALLOW, getValue)
                                    sb.Append(strListingAllow).Append(getValue)
                                    UserAllowPrincipalsWithACE(perm.IdentityReference.Value & ALLOW) = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            Else
                                ' The advanced listing of an inherited Allow rule is filed under
                                ' the ALLOW key in the User "Deny" dictionary.
                                If Not UserDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & ALLOW) Then
                                    UserDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & ALLOW, extractAllowPermissionAdvanced)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    UserDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & ALLOW, getValue)
                                    sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                    UserDenyPrincipalsWithACE(perm.IdentityReference.Value & ALLOW) = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            End If

                            ''Place all non-inherited Allow permission into listing
                        Else
                            If AllowPermission = False Then
                                ' An explicit Allow rule for a user is keyed with "$AllowNI".
                                If Not UserAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$AllowNI") Then
                                    UserAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & "$AllowNI", strListingAllow)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    UserAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$AllowNI", getValue)
                                    sb.Append(strListingAllow).Append(getValue)
                                    UserAllowPrincipalsWithACE(perm.IdentityReference.Value & "$AllowNI") = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            Else
                                ' An explicit Allow rule whose AllowPermission is True puts its
                                ' advanced listing under "$AllowNI" in UserDenyPrincipalsWithACE.
                                If Not UserDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$AllowNI") Then
                                    UserDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & "$AllowNI", extractAllowPermissionAdvanced)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    UserDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$AllowNI", getValue)
                                    sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                    UserDenyPrincipalsWithACE(perm.IdentityReference.Value & "$AllowNI") = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            End If

                        End If

                    ElseIf objectType = "Well Known Sid" Then
                        ' The well-known SID is added to the principal set before the
                        ' IsPermissionAppllicable checks below. A rule that fails the check
                        ' therefore still makes the SID appear here, with no listing under any of
                        ' its suffixed keys.
                        If Not WellknownPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value) Then
                            WellknownPrincipalsWithACE.Add(perm.IdentityReference.Value, perm.IdentityReference.Value)

                        End If

                        ''Place all inherited container Allow permissions into the listing
                        If perm.IsInherited Then
                            If AllowPermission = False Then
                                ' Only well-known SIDs pass through IsPermissionAppllicable. A
                                ' False result drops this rule's listing, while the same rule for
                                ' a user or group would have been stored.
                                If IsPermissionAppllicable(perm) = True Then
                                    If Not WellknownAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & ALLOW) Then
                                        WellknownAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & ALLOW, strListingAllow)

                                    Else
                                        ' A rule that passes the check and repeats an existing key
                                        ' is put in front of the stored text, as in the other
                                        ' branches.
                                        Dim getValue As String = String.Empty
                                        Dim sb As New System.Text.StringBuilder

                                        WellknownAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & ALLOW, getValue)
                                        sb.Append(strListingAllow).Append(getValue)
                                        WellknownAllowPrincipalsWithACE(perm.IdentityReference.Value & ALLOW) = sb.ToString()

                                        sb = Nothing
                                        getValue = Nothing
                                    End If
                                End If

                            Else
                                ' The advanced listing of a well-known SID needs the same
                                ' IsPermissionAppllicable result before it is stored under ALLOW.
                                If IsPermissionAppllicable(perm) = True Then
                                    If Not WellknownDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & ALLOW) Then
                                        WellknownDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & ALLOW, extractAllowPermissionAdvanced)

                                    Else
                                        Dim getValue As String = String.Empty
                                        Dim sb As New System.Text.StringBuilder

                                        WellknownDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & ALLOW, getValue)
                                        sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                        WellknownDenyPrincipalsWithACE(perm.IdentityReference.Value & ALLOW) = sb.ToString()

                                        sb = Nothing
                                        getValue = Nothing
                                    End If
                                End If

                            End If

                            ''Place all non-inherited Allow permission into listing
                        Else
                            If AllowPermission = False Then
                                ' Explicit Allow rules for well-known SIDs are filtered the same
                                ' way before being filed under "$AllowNI".
                                If IsPermissionAppllicable(perm) = True Then
                                    If Not WellknownAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$AllowNI") Then
                                        WellknownAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & "$AllowNI", strListingAllow)

                                    Else
                                        Dim getValue As String = String.Empty
                                        Dim sb As New System.Text.StringBuilder

                                        WellknownAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$AllowNI", getValue)
                                        sb.Append(strListingAllow).Append(getValue)
                                        WellknownAllowPrincipalsWithACE(perm.IdentityReference.Value & "$AllowNI") = sb.ToString()

                                        sb = Nothing
                                        getValue = Nothing
                                    End If
                                End If

                            Else
                                ' The advanced listing of an explicit Allow rule for a well-known
                                ' SID is stored only when IsPermissionAppllicable returns True.
                                If IsPermissionAppllicable(perm) = True Then
                                    If Not WellknownDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$AllowNI") Then
                                        WellknownDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & "$AllowNI", extractAllowPermissionAdvanced)

                                    Else
                                        Dim getValue As String = String.Empty
                                        Dim sb As New System.Text.StringBuilder

                                        WellknownDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$AllowNI", getValue)
                                        sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                        WellknownDenyPrincipalsWithACE(perm.IdentityReference.Value & "$AllowNI") = sb.ToString()

                                        sb = Nothing
                                        getValue = Nothing
                                    End If
                                End If

                            End If

                        End If
                    End If

                    ''Find all Deny permissions
                Else
                    ''Place all ACE in the listing
                    If objectType = "Alias" Or objectType = "Group" Then
                        ' Deny rules are filed through the same three account-type branches as
                        ' Allow rules. Only the suffixes change, to DENY and "$DenyNI".
                        If Not GroupPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value) Then
                            GroupPrincipalsWithACE.Add(perm.IdentityReference.Value, perm.IdentityReference.Value)

                        End If

                        ''Place all inherited container Deny permissions into the listing
                        If perm.IsInherited Then
                            If AllowPermission = False Then
                                ' The basic listing of an inherited Deny rule goes into the
                                ' "Allow" dictionary, under a DENY key. A SID with both an
                                ' inherited Allow and an inherited Deny rule therefore gets two
                                ' separate entries in the same dictionary.
                                If Not GroupAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & DENY) Then
                                    GroupAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & DENY, strListingAllow)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    GroupAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & DENY, getValue)
                                    sb.Append(strListingAllow).Append(getValue)
                                    GroupAllowPrincipalsWithACE(perm.IdentityReference.Value & DENY) = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            Else
                                ' With AllowPermission True, the advanced listing of an inherited
                                ' Deny rule goes into GroupDenyPrincipalsWithACE under the DENY
                                ' key.
                                If Not GroupDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & DENY) Then
                                    GroupDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & DENY, extractAllowPermissionAdvanced)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    GroupDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & DENY, getValue)
                                    sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                    GroupDenyPrincipalsWithACE(perm.IdentityReference.Value & DENY) = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            End If

                            ''Place all non-inherited Deny permission into listing
                        Else
                            If AllowPermission = False Then
                                ' An explicit Deny rule is keyed with "$DenyNI", the literal the
                                ' search routine uses for non-inherited Deny lookups.
                                If Not GroupAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$DenyNI") Then
                                    GroupAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & "$DenyNI", strListingAllow)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    GroupAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$DenyNI", getValue)
                                    sb.Append(strListingAllow).Append(getValue)
                                    GroupAllowPrincipalsWithACE(perm.IdentityReference.Value & "$DenyNI") = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            Else
                                ' The advanced listing of an explicit Deny rule for a group is
                                ' stored or put in front under "$DenyNI".
                                If Not GroupDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$DenyNI") Then
                                    GroupDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & "$DenyNI", extractAllowPermissionAdvanced)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    GroupDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$DenyNI", getValue)
                                    sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                    GroupDenyPrincipalsWithACE(perm.IdentityReference.Value & "$DenyNI") = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            End If

                        End If

                    ElseIf objectType = "User" Then
                        ' A user's Deny rules mirror the group case, using the User dictionaries.
                        If Not UserPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value) Then
                            UserPrincipalsWithACE.Add(perm.IdentityReference.Value, perm.IdentityReference.Value)

                        End If

                        ''Place all inherited container Deny permissions into the listing
                        If perm.IsInherited Then
                            If AllowPermission = False Then
                                ' The basic listing of a user's inherited Deny rule is stored
                                ' under the DENY key in UserAllowPrincipalsWithACE.
                                If Not UserAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & DENY) Then
                                    UserAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & DENY, strListingAllow)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    UserAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & DENY, getValue)
                                    sb.Append(strListingAllow).Append(getValue)
                                    UserAllowPrincipalsWithACE(perm.IdentityReference.Value & DENY) = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            Else
                                ' The advanced listing of a user's inherited Deny rule is stored
                                ' under DENY in UserDenyPrincipalsWithACE.
                                If Not UserDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & DENY) Then
                                    UserDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & DENY, extractAllowPermissionAdvanced)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    UserDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & DENY, getValue)
                                    sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                    UserDenyPrincipalsWithACE(perm.IdentityReference.Value & DENY) = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            End If

                            ''Place all non-inherited Deny permission into listing
                        Else
                            If AllowPermission = False Then
                                ' The basic listing of a user's explicit Deny rule is stored under
                                ' "$DenyNI".
                                If Not UserAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$DenyNI") Then
                                    UserAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & "$DenyNI", strListingAllow)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    UserAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$DenyNI", getValue)
                                    sb.Append(strListingAllow).Append(getValue)
                                    UserAllowPrincipalsWithACE(perm.IdentityReference.Value & "$DenyNI") = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            Else
                                ' The advanced listing of a user's explicit Deny rule is stored
                                ' under "$DenyNI" in UserDenyPrincipalsWithACE.
                                If Not UserDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$DenyNI") Then
                                    UserDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & "$DenyNI", extractAllowPermissionAdvanced)

                                Else
                                    Dim getValue As String = String.Empty
                                    Dim sb As New System.Text.StringBuilder

                                    UserDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$DenyNI", getValue)
                                    sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                    UserDenyPrincipalsWithACE(perm.IdentityReference.Value & "$DenyNI") = sb.ToString()

                                    sb = Nothing
                                    getValue = Nothing
                                End If

                            End If

                        End If
                    ElseIf objectType = "Well Known Sid" Then
                        ' As on the Allow side, the well-known SID is recorded before any
                        ' applicability filtering.
                        If Not WellknownPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value) Then
                            WellknownPrincipalsWithACE.Add(perm.IdentityReference.Value, perm.IdentityReference.Value)

                        End If

                        ''Place all inherited container Deny permissions into the listing
                        If perm.IsInherited Then
                            If AllowPermission = False Then
                                ' An inherited Deny rule for a well-known SID is kept only if
                                ' IsPermissionAppllicable accepts it.
                                If IsPermissionAppllicable(perm) = True Then
                                    If Not WellknownAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & DENY) Then
                                        WellknownAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & DENY, strListingAllow)

                                    Else
                                        Dim getValue As String = String.Empty
                                        Dim sb As New System.Text.StringBuilder

                                        WellknownAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & DENY, getValue)
                                        sb.Append(strListingAllow).Append(getValue)
                                        WellknownAllowPrincipalsWithACE(perm.IdentityReference.Value & DENY) = sb.ToString()

                                        sb = Nothing
                                        getValue = Nothing
                                    End If
                                End If

                            Else
                                ' The advanced listing of an inherited Deny rule for a well-known
                                ' SID goes under DENY, but only after the same check.
                                If IsPermissionAppllicable(perm) = True Then
                                    If Not WellknownDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & DENY) Then
                                        WellknownDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & DENY, extractAllowPermissionAdvanced)

                                    Else
                                        Dim getValue As String = String.Empty
                                        Dim sb As New System.Text.StringBuilder

                                        WellknownDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & DENY, getValue)
                                        sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                        WellknownDenyPrincipalsWithACE(perm.IdentityReference.Value & DENY) = sb.ToString()

                                        sb = Nothing
                                        getValue = Nothing
                                    End If
                                End If

                            End If

                            ''Place all non-inherited Deny permission into listing
                        Else
                            If AllowPermission = False Then
                                ' An explicit Deny rule for a well-known SID is filtered before
                                ' its basic listing is stored under "$DenyNI".
                                If IsPermissionAppllicable(perm) = True Then
                                    If Not WellknownAllowPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$DenyNI") Then
                                        WellknownAllowPrincipalsWithACE.Add(perm.IdentityReference.Value & "$DenyNI", strListingAllow)

                                    Else
                                        Dim getValue As String = String.Empty
                                        Dim sb As New System.Text.StringBuilder

                                        WellknownAllowPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$DenyNI", getValue)
                                        sb.Append(strListingAllow).Append(getValue)
                                        WellknownAllowPrincipalsWithACE(perm.IdentityReference.Value & "$DenyNI") = sb.ToString()

                                        sb = Nothing
                                        getValue = Nothing
                                    End If
                                End If

                            Else
                                ' The advanced listing of an explicit Deny rule for a well-known
                                ' SID is filtered and then stored under "$DenyNI".
                                If IsPermissionAppllicable(perm) = True Then
                                    If Not WellknownDenyPrincipalsWithACE.ContainsKey(perm.IdentityReference.Value & "$DenyNI") Then
                                        WellknownDenyPrincipalsWithACE.Add(perm.IdentityReference.Value & "$DenyNI", extractAllowPermissionAdvanced)

                                    Else
                                        Dim getValue As String = String.Empty
                                        Dim sb As New System.Text.StringBuilder

                                        WellknownDenyPrincipalsWithACE.TryGetValue(perm.IdentityReference.Value & "$DenyNI", getValue)
                                        sb.Append(extractAllowPermissionAdvanced).Append(getValue)
                                        WellknownDenyPrincipalsWithACE(perm.IdentityReference.Value & "$DenyNI") = sb.ToString()

                                        sb = Nothing
                                        getValue = Nothing
                                    End If
                                End If

                            End If

                        End If

                    End If

                End If
            Next

            ' mSearchAccounts's count decides which merge runs. Both receive the same nine dictionaries, the
            ' two ByRef inherited listings and the TYPE_FILE tag. If mSearchAccounts has never been assigned,
            ' this line throws, and the Catch logs it instead of merging.
            If mSearchAccounts.Count > 0 Then
                ' The two inherited-listing strings are passed ByRef, so the merge can change the
                ' caller's strings. strFolderPath, strShareName and strShareFolderName are passed
                ' on as they came in.
                SearchForSpecificUsersPermissionFromDictionary(UserPrincipalsWithACE, UserAllowPrincipalsWithACE, UserDenyPrincipalsWithACE, GroupPrincipalsWithACE, GroupAllowPrincipalsWithACE, GroupDenyPrincipalsWithACE, WellknownPrincipalsWithACE, WellknownAllowPrincipalsWithACE, WellknownDenyPrincipalsWithACE, InheritedBasicPermssions, InheritedAdvancedPermissions, strFolderPath, strShareName, strShareFolderName, TYPE_FILE)
            Else
                ' Reached when mSearchAccounts is empty, so every principal collected above is
                ' handed to the all-items merge.
                SearchAllItemsPermissionFromDictionary(UserPrincipalsWithACE, UserAllowPrincipalsWithACE, UserDenyPrincipalsWithACE, GroupPrincipalsWithACE, GroupAllowPrincipalsWithACE, GroupDenyPrincipalsWithACE, WellknownPrincipalsWithACE, WellknownAllowPrincipalsWithACE, WellknownDenyPrincipalsWithACE, InheritedBasicPermssions, InheritedAdvancedPermissions, strFolderPath, strShareName, strShareFolderName, TYPE_FILE)

            End If

        Catch ex As Exception
            ' In VB a Catch block fills the Err object from the caught exception, so Err.Number
            ' and Err.Description describe this failure. The exception is not rethrown.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperatePrincipalsFromAceListUsingDictionary_FILE")
        Finally
            ' Clearing these locals runs on both the success and the failure path. It does not
            ' touch the ByRef parameters or anything the merge routines received.
            WellknownAllowPrincipalsWithACE = Nothing
            WellknownPrincipalsWithACE = Nothing
            UserAllowPrincipalsWithACE = Nothing
            UserPrincipalsWithACE = Nothing
            GroupAllowPrincipalsWithACE = Nothing
            GroupPrincipalsWithACE = Nothing
            folderSecurity = Nothing
            authorizationRuleCollection = Nothing
            objectType = Nothing
            result_userGroupSid = Nothing
            strServerName = Nothing
            extractAllowPermission = Nothing
            strListingAllow = Nothing
            strMixedList = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' For one SID and one rule type, checks up to four stored listings: the basic and the advanced
    ''' dictionary, each under the inherited and the non-inherited key. Each listing can yield at
    ''' most one StoreSearchBasicPermission call, so one call of this function writes between zero
    ''' and four rows. The two dictionaries are only read, although they are passed ByRef.
    ''' </summary>
    Public Function SearchAllItemsForFullControlPermissions(ByRef HoldingBasicPermssions As Dictionary(Of String, String), ByRef HoldingAdvancedPermissions As Dictionary(Of String, String), ByVal Username As String, ByVal strFolderPath As String, ByVal strCurrentSID As String, ByVal InheritanceType As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ObjectType As String) As Boolean
        Try
            Dim ImmediateParentResult As New List(Of String)
            Dim InheritedParentResult As New List(Of String)

            ' A one-element separator array for String.Split. With RemoveEmptyEntries, a trailing
            ' "#" or a doubled "##" yields no empty permission names.
            Dim arr() As String = New String(0) {}
            arr(0) = "#"
            Dim strStandardPermissions As String = String.Empty
            Dim UserResults As String = String.Empty
            Dim arrStandardPermissions As String()
            Dim arrAdvancedPermissions As String()

            ' These three flags are derived from the class-level InheritanceMode on every call.
            ' That setting must therefore be assigned before the search runs.
            Dim SearchForContainerInheritance As Boolean = False
            Dim SearchForObjectInheritance As Boolean = False
            Dim SearchForBoth As Boolean = False


            ' Mode 0 allows both inherited and non-inherited keys. Mode 1 allows only the
            ' inherited keys (ALLOW, DENY) and mode 2 only the non-inherited ones ("$AllowNI",
            ' "$DenyNI"). Any other value leaves all three flags False, so the lookups and splits
            ' still run but nothing is stored.
            If InheritanceMode = 0 Then
                SearchForBoth = True

            ElseIf InheritanceMode = 1 Then
                SearchForContainerInheritance = True

            ElseIf InheritanceMode = 2 Then
                SearchForObjectInheritance = True

            End If


            ''Gets the approriate type of ACE for reporting purposes
            Select Case InheritanceType
                ' Only the ALLOW and "$AllowNI" keys are read, and every row is stored with
                ' ALLOW_ONLY as its type.
                Case ALLOW_ONLY
                    ''Parse the inherited Allow permissions
                    If HoldingBasicPermssions.ContainsKey(strCurrentSID & ALLOW) Then
                        ' The key is the SID text plus the suffix. For "S-1-5-32-544" this reads
                        ' "S-1-5-32-544$Allow", the same shape the file routine writes.
                        HoldingBasicPermssions.TryGetValue(strCurrentSID & ALLOW, UserResults)
                        ' Splitting "Modify#Read#" gives {"Modify", "Read"}. The variable name
                        ' says advanced, but the text comes from the basic dictionary.
                        arrAdvancedPermissions = UserResults.Split(arr, StringSplitOptions.RemoveEmptyEntries)

                        For Each Permission As String In arrAdvancedPermissions

                            ' Only names held in CommonPermissions can produce a row; any other
                            ' permission in the listing is passed over.
                            If CommonPermissions.Contains(Permission) Then
                                If SearchForContainerInheritance = True Or SearchForBoth = True Then
                                    ' YES marks the row as inherited, matching the ALLOW key just
                                    ' read.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Permission, strCurrentSID, ALLOW_ONLY, YES, ObjectType)
                                    ' Exit For sits inside the mode check. Only the first matching
                                    ' name is stored: in the example, "Modify" is stored and
                                    ' "Read" is not. When the mode forbids inherited rows, the
                                    ' loop keeps scanning but stores nothing.
                                    Exit For
                                End If
                            End If
                        Next

                    End If

                    ' Each TryGetValue below is reached only after ContainsKey succeeds, so it
                    ' always overwrites UserResults. The reset just keeps the previous listing
                    ' from lingering.
                    UserResults = String.Empty

                    ' A separate lookup in the advanced dictionary under the same ALLOW key. If
                    ' both dictionaries match, the same SID gets two inherited Allow rows.
                    If HoldingAdvancedPermissions.ContainsKey(strCurrentSID & ALLOW) Then
                        HoldingAdvancedPermissions.TryGetValue(strCurrentSID & ALLOW, UserResults)
                        arrStandardPermissions = UserResults.Split(arr, StringSplitOptions.RemoveEmptyEntries)

                        For Each Permission As String In arrStandardPermissions

                            If CommonPermissions.Contains(Permission) Then
                                If SearchForContainerInheritance = True Or SearchForBoth = True Then
                                    ' The advanced dictionary's first common permission is stored
                                    ' as an inherited Allow row, subject to the same mode check.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Permission, strCurrentSID, ALLOW_ONLY, YES, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' Clearing the arrays between the inherited and non-inherited halves has no
                    ' effect on the lookups, since each split assigns them again.
                    arrAdvancedPermissions = Nothing
                    arrStandardPermissions = Nothing

                    ''Parse the non-inherited Allow permissions
                    If HoldingBasicPermssions.ContainsKey(strCurrentSID & "$AllowNI") Then
                        ' Non-inherited Allow listings are read with the "$AllowNI" literal the
                        ' file routine uses.
                        HoldingBasicPermssions.TryGetValue(strCurrentSID & "$AllowNI", UserResults)
                        arrAdvancedPermissions = UserResults.Split(arr, StringSplitOptions.RemoveEmptyEntries)

                        For Each Permission As String In arrAdvancedPermissions

                            If CommonPermissions.Contains(Permission) Then
                                ' Explicit rules are reported only in mode 0 or 2.
                                If SearchForObjectInheritance = True Or SearchForBoth = True Then
                                    ' NO marks the row as not inherited.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Permission, strCurrentSID, ALLOW_ONLY, NO, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next

                    End If

                    UserResults = String.Empty

                    ' The advanced dictionary's "$AllowNI" entry, reported under the same mode
                    ' rule as the basic one.
                    If HoldingAdvancedPermissions.ContainsKey(strCurrentSID & "$AllowNI") Then
                        HoldingAdvancedPermissions.TryGetValue(strCurrentSID & "$AllowNI", UserResults)
                        arrStandardPermissions = UserResults.Split(arr, StringSplitOptions.RemoveEmptyEntries)

                        For Each Permission As String In arrStandardPermissions

                            If CommonPermissions.Contains(Permission) Then
                                If SearchForObjectInheritance = True Or SearchForBoth = True Then
                                    ' At most one explicit Allow row comes from the advanced
                                    ' dictionary.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Permission, strCurrentSID, ALLOW_ONLY, NO, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                ' Mirrors the ALLOW_ONLY case with the DENY and "$DenyNI" keys, storing every row
                ' with DENY_ONLY as its type.
                Case DENY_ONLY
                    ''Parse the inherited Deny permissions
                    If HoldingBasicPermssions.ContainsKey(strCurrentSID & DENY) Then
                        HoldingBasicPermssions.TryGetValue(strCurrentSID & DENY, UserResults)
                        ' Inherited Deny listing from the basic dictionary, split the same way on
                        ' "#".
                        arrAdvancedPermissions = UserResults.Split(arr, StringSplitOptions.RemoveEmptyEntries)

                        For Each Permission As String In arrAdvancedPermissions

                            If CommonPermissions.Contains(Permission) Then
                                If SearchForContainerInheritance = True Or SearchForBoth = True Then
                                    ' The first common permission becomes an inherited Deny row,
                                    ' in mode 0 or 1 only.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Permission, strCurrentSID, DENY_ONLY, YES, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next

                    End If

                    UserResults = String.Empty

                    If HoldingAdvancedPermissions.ContainsKey(strCurrentSID & DENY) Then
                        ' The advanced dictionary's inherited Deny entry is checked on its own and
                        ' can add a second inherited Deny row.
                        HoldingAdvancedPermissions.TryGetValue(strCurrentSID & DENY, UserResults)
                        arrStandardPermissions = UserResults.Split(arr, StringSplitOptions.RemoveEmptyEntries)

                        For Each Permission As String In arrStandardPermissions

                            If CommonPermissions.Contains(Permission) Then
                                If SearchForContainerInheritance = True Or SearchForBoth = True Then
                                    ' The first common permission in the advanced listing is
                                    ' stored with DENY_ONLY and YES.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Permission, strCurrentSID, DENY_ONLY, YES, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    arrAdvancedPermissions = Nothing
                    arrStandardPermissions = Nothing

                    ''Parse the non-inherited Deny permissions
                    If HoldingBasicPermssions.ContainsKey(strCurrentSID & "$DenyNI") Then
                        ' Non-inherited Deny listing, read with the "$DenyNI" literal.
                        HoldingBasicPermssions.TryGetValue(strCurrentSID & "$DenyNI", UserResults)
                        arrAdvancedPermissions = UserResults.Split(arr, StringSplitOptions.RemoveEmptyEntries)

                        For Each Permission As String In arrAdvancedPermissions

                            If CommonPermissions.Contains(Permission) Then
                                If SearchForObjectInheritance = True Or SearchForBoth = True Then
                                    ' Explicit Deny rows need mode 0 or 2 and are stored with NO.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Permission, strCurrentSID, DENY_ONLY, NO, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next

                    End If

                    UserResults = String.Empty

                    If HoldingAdvancedPermissions.ContainsKey(strCurrentSID & "$DenyNI") Then
                        ' The last of the four lookups, the advanced dictionary's "$DenyNI" entry.
                        HoldingAdvancedPermissions.TryGetValue(strCurrentSID & "$DenyNI", UserResults)
                        arrStandardPermissions = UserResults.Split(arr, StringSplitOptions.RemoveEmptyEntries)

                        For Each Permission As String In arrStandardPermissions

                            If CommonPermissions.Contains(Permission) Then
                                If SearchForObjectInheritance = True Or SearchForBoth = True Then
                                    ' The first common permission of the explicit advanced Deny
                                    ' listing is stored, and the rest are ignored.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, Permission, strCurrentSID, DENY_ONLY, NO, ObjectType)
                                    Exit For
                                End If
                            End If

                        Next
                    End If

            End Select

        Catch ex As Exception
            ' Any exception stops the remaining lookups for this SID. Rows already written by
            ' StoreSearchBasicPermission stay written.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForFullControlPermissions")

        End Try

    End Function

End Class
