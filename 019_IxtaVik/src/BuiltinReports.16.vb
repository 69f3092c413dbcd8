' Collects the access rules of shared folders and files, sorts them by account type, and passes
' the results to the report writers. SearchSharedFolderPermissions walks the share list, clears
' cached server and credential state when the server changes, and sets mSearchAccounts before each
' share is scanned. SeperatePrincipalsFromAceListUsingDictionaryForShare turns one folder's rules
' into dictionaries keyed by SID plus an allow/deny and inherited/non-inherited suffix. It then
' picks the specific-accounts or the all-items report routine depending on mSearchAccounts. The
' mask helpers turn a rights value into a '#'-terminated rights list and match it against fixed
' lists to name a basic category, or flag it as special. SearchFileObjectPermissions writes one
' file or folder row, either as its own object or as same-as-parent.
Imports ARKWECommon

Partial Public Class BuiltinReports

    ' <summary>
    ' Key suffixes that mark inherited allow and deny entries in the permission dictionaries.
    ' Non-inherited entries use "$AllowNI" and "$DenyNI" instead.
    ' </summary>
    ' <summary>
    ' Written as both the inherited-from text and the permission message for objects reported as
    ' taking their rights from the parent.
    ' </summary>

    'Purpose - Seperate Principals From AceList Using Dictionary
    Private Sub SeperatePrincipalsFromAceListUsingDictionaryForShare(ByRef strServerName As String, ByRef strShareName As String, ByRef strFolderPath As String, ByRef strServerNameFromPath As String, ByRef strFolderNameFromPath As String)
        Dim objDirSecFolder As Security.AccessControl.DirectorySecurity = Nothing
        Dim objACLs As Security.AccessControl.AuthorizationRuleCollection = Nothing
        Dim strSid As String = String.Empty
        Dim strUserDomain As String = String.Empty
        Dim strServer As String = String.Empty
        Dim strPermission As String = String.Empty
        Dim strMainPermission As String = String.Empty
        Dim strObjectName As String = String.Empty
        Dim strObjectPath As String = String.Empty
        Dim strPermission_Special As String
        ' Users go into this dictionary for all four allow/deny and inherited/non-inherited cases.
        ' The key suffix, not the dictionary, says which case an entry belongs to.
        Dim dctPrincipalsWithYesInheritance As New Dictionary(Of String, String)
        Dim dctUser_MemberOf_MemberOfType As New Dictionary(Of String, String)
        Dim dctPrincipalsWith_NO_Inheritance As New Dictionary(Of String, String)
        ' dctGroups, dctUsers and dctWellKnownSid map each SID string to itself. They only record
        ' which principals were seen, whatever their rights.
        Dim dctGroups As New Dictionary(Of String, String)
        Dim dctUsers As New Dictionary(Of String, String)
        Dim dctWellKnownSid As New Dictionary(Of String, String)
        ' Groups and aliases keep their accumulated rights text here, and well-known SIDs keep
        ' theirs in dctPermissions_WellKnownSid. For example, a group with SID S gets keys like S
        ' & ALLOW and S & "$DenyNI".
        Dim dctPermissions_GroupsAndUsers As New Dictionary(Of String, String)
        Dim dctPermissions_WellKnownSid As New Dictionary(Of String, String)
        Dim dctGroups_Users_WKS As New Dictionary(Of String, String)
        Dim objACL As Security.AccessControl.FileSystemAccessRule
        Dim strTempInheritedPermission As String
        Dim strAllowInheritPermission As System.Text.StringBuilder
        Dim strTempAllowInheritPermission As String
        Dim strAllowNonInheritPermission As System.Text.StringBuilder
        Dim strTempAllowNonInheritPermission As String
        Dim strDenyInheritPermission As System.Text.StringBuilder
        Dim strTempDenyInheritPermission As String
        Dim strDenyNonInheritPermission As System.Text.StringBuilder
        Dim strTempDenyNonInheritPermission As String
        Try
            ' AssignedServerName is also read by SearchSharedFolderPermissions. It compares this
            ' value with the next share's server to decide whether to clear the cached domain and
            ' credential fields.
            strServer = GetServerNameFromUNCPath(strFolderPath)
            AssignedServerName = strServer
            objDirSecFolder = IO.Directory.GetAccessControl(strFolderPath)
            ' Both explicit and inherited rules are requested, with identities as
            ' SecurityIdentifier values. This lets the CType in the loop treat every
            ' IdentityReference as a SID.
            objACLs = objDirSecFolder.GetAccessRules(True, True, GetType(Security.Principal.SecurityIdentifier))
            Dim blnFlagGroup As Boolean
            For Each objACL In objACLs
                ' TranslateAccountSid resolves the SID against strServer and fills strSid and
                ' strUserDomain by reference. strUserDomain carries the account type text that
                ' picks the branch below. A rule whose type is not "Alias", "Group", "User" or
                ' "Well Known Sid" falls through every branch and is left out of all dictionaries.
                TranslateAccountSid(CType(objACL.IdentityReference, Security.Principal.SecurityIdentifier), strServer, strSid, strUserDomain)
                strPermission_Special = String.Empty
                blnFlagGroup = False
                ' The three permission variables all hold the same rights text. Only
                ' strPermission_Special is stored.
                strMainPermission = InterpretAccesMaskEffectiveRights(objACL.FileSystemRights)
                strPermission = strMainPermission
                strPermission_Special = strMainPermission
                ' Any type other than Allow, in practice Deny, takes the Else branch. That branch
                ' uses the DENY and "$DenyNI" suffixes in place of ALLOW and "$AllowNI".
                If objACL.AccessControlType = Security.AccessControl.AccessControlType.Allow Then
                    If (strUserDomain = "Alias") Or (strUserDomain = "Group") Then
                        ' The membership check comes before the Add, so a principal with several
                        ' rules is recorded only once and Add does not throw on a duplicate key.
                        If Not dctGroups.ContainsKey(objACL.IdentityReference.Value) Then
                            dctGroups.Add(objACL.IdentityReference.Value, objACL.IdentityReference.Value)
                        End If
                        ' Inherited and explicit rules for the same SID go under different keys. A
                        ' principal with both can therefore be reported in both columns.
                        If objACL.IsInherited = True Then
                            If Not dctPermissions_GroupsAndUsers.ContainsKey(objACL.IdentityReference.Value & ALLOW) Then
                                dctPermissions_GroupsAndUsers.Add(objACL.IdentityReference.Value & ALLOW, strPermission_Special)
                            Else
                                strTempInheritedPermission = String.Empty
                                strAllowInheritPermission = New System.Text.StringBuilder
                                ' If one SID has several matching rules, their rights text is
                                ' joined with the newest rule first. For example, "A#" stored
                                ' earlier plus a new "B#" becomes "B#A#".
                                dctPermissions_GroupsAndUsers.TryGetValue(objACL.IdentityReference.Value & ALLOW, strTempInheritedPermission)
                                strAllowInheritPermission.Append(strPermission_Special).Append(strTempInheritedPermission)
                                dctPermissions_GroupsAndUsers(objACL.IdentityReference.Value & ALLOW) = strAllowInheritPermission.ToString
                                strAllowInheritPermission = Nothing
                                strTempInheritedPermission = Nothing
                            End If
                        Else
                            ' This is the non-inherited counterpart of the block above. It
                            ' accumulates the same way under the "$AllowNI" key.
                            If Not dctPermissions_GroupsAndUsers.ContainsKey(objACL.IdentityReference.Value & "$AllowNI") Then
                                dctPermissions_GroupsAndUsers.Add(objACL.IdentityReference.Value & "$AllowNI", strPermission_Special)
                            Else
                                strTempInheritedPermission = String.Empty
                                strAllowInheritPermission = New System.Text.StringBuilder
                                dctPermissions_GroupsAndUsers.TryGetValue(objACL.IdentityReference.Value & "$AllowNI", strTempInheritedPermission)
                                strAllowInheritPermission.Append(strPermission_Special).Append(strTempInheritedPermission)
                                dctPermissions_GroupsAndUsers(objACL.IdentityReference.Value & "$AllowNI") = strAllowInheritPermission.ToString
                                strAllowInheritPermission = Nothing
                                strTempInheritedPermission = Nothing
                            End If

                        End If
                    ElseIf (strUserDomain = "User") Then
                        If Not dctUsers.ContainsKey(objACL.IdentityReference.Value) Then
                            dctUsers.Add(objACL.IdentityReference.Value, objACL.IdentityReference.Value)
                        End If
                        If objACL.IsInherited = True Then
                            ' Inherited allow rules for users are joined under SID & ALLOW in
                            ' dctPrincipalsWithYesInheritance. The earlier value is appended after
                            ' the new one, so the latest rule comes first.
                            If Not dctPrincipalsWithYesInheritance.ContainsKey(objACL.IdentityReference.Value & ALLOW) Then
                                dctPrincipalsWithYesInheritance.Add(objACL.IdentityReference.Value & ALLOW, strPermission_Special)
                            Else
                                strTempAllowInheritPermission = String.Empty
                                strAllowInheritPermission = New System.Text.StringBuilder
                                dctPrincipalsWithYesInheritance.TryGetValue(objACL.IdentityReference.Value & ALLOW, strTempAllowInheritPermission)
                                strAllowInheritPermission.Append(strPermission_Special).Append(strTempAllowInheritPermission)
                                dctPrincipalsWithYesInheritance(objACL.IdentityReference.Value & ALLOW) = strAllowInheritPermission.ToString
                                strAllowInheritPermission = Nothing
                                strTempAllowInheritPermission = Nothing
                            End If
                        Else
                            ' Explicit allow rules for users also go into
                            ' dctPrincipalsWithYesInheritance. They are kept apart from inherited
                            ' ones only by the "$AllowNI" suffix.
                            If Not dctPrincipalsWithYesInheritance.ContainsKey(objACL.IdentityReference.Value & "$AllowNI") Then
                                dctPrincipalsWithYesInheritance.Add(objACL.IdentityReference.Value & "$AllowNI", strPermission_Special)
                            Else
                                strTempAllowNonInheritPermission = String.Empty
                                strAllowNonInheritPermission = New System.Text.StringBuilder
                                dctPrincipalsWithYesInheritance.TryGetValue(objACL.IdentityReference.Value & "$AllowNI", strTempAllowNonInheritPermission)
                                strAllowNonInheritPermission.Append(strPermission_Special).Append(strTempAllowNonInheritPermission)
                                dctPrincipalsWithYesInheritance(objACL.IdentityReference.Value & "$AllowNI") = strAllowNonInheritPermission.ToString
                                strAllowNonInheritPermission = Nothing
                                strTempAllowNonInheritPermission = Nothing
                            End If
                        End If
                    ElseIf (strUserDomain = "Well Known Sid") Then
                        ' The well-known SID is recorded even when IsPermissionAppllicable rejects
                        ' the rule below. It can then appear among the principals without any
                        ' rights entry.
                        If Not dctWellKnownSid.ContainsKey(objACL.IdentityReference.Value) Then
                            dctWellKnownSid.Add(objACL.IdentityReference.Value, objACL.IdentityReference.Value)
                        End If
                        If objACL.IsInherited = True Then
                            ' Well-known SID rights are stored only when
                            ' IsPermissionAppllicable(objACL) returns True. Groups and users have
                            ' no such filter.
                            If IsPermissionAppllicable(objACL) Then
                                If Not dctPermissions_WellKnownSid.ContainsKey(objACL.IdentityReference.Value & ALLOW) Then
                                    dctPermissions_WellKnownSid.Add(objACL.IdentityReference.Value & ALLOW, strPermission_Special)
                                Else
                                    strTempAllowInheritPermission = String.Empty
                                    strAllowInheritPermission = New System.Text.StringBuilder
                                    dctPermissions_WellKnownSid.TryGetValue(objACL.IdentityReference.Value & ALLOW, strTempAllowInheritPermission)
                                    strAllowInheritPermission.Append(strPermission_Special).Append(strTempAllowInheritPermission)
                                    dctPermissions_WellKnownSid(objACL.IdentityReference.Value & ALLOW) = strAllowInheritPermission.ToString
                                    strAllowInheritPermission = Nothing
                                    strTempAllowInheritPermission = Nothing
                                End If
                            End If

                        Else
                            If IsPermissionAppllicable(objACL) Then
                                If Not dctPermissions_WellKnownSid.ContainsKey(objACL.IdentityReference.Value & "$AllowNI") Then
                                    dctPermissions_WellKnownSid.Add(objACL.IdentityReference.Value & "$AllowNI", strPermission_Special)
                                Else
                                    strTempAllowNonInheritPermission = String.Empty
                                    strAllowNonInheritPermission = New System.Text.StringBuilder
                                    dctPermissions_WellKnownSid.TryGetValue(objACL.IdentityReference.Value & "$AllowNI", strTempAllowNonInheritPermission)
                                    strAllowNonInheritPermission.Append(strPermission_Special).Append(strTempAllowNonInheritPermission)
                                    dctPermissions_WellKnownSid(objACL.IdentityReference.Value & "$AllowNI") = strAllowNonInheritPermission.ToString
                                    strAllowNonInheritPermission = Nothing
                                    strTempAllowNonInheritPermission = Nothing
                                End If
                            End If
                        End If

                    End If
                Else
                    ' The deny branch mirrors the allow branch step by step for each account type.
                    ' The only difference is the key suffix.
                    If (strUserDomain = "Alias") Or (strUserDomain = "Group") Then
                        If Not dctGroups.ContainsKey(objACL.IdentityReference.Value) Then
                            dctGroups.Add(objACL.IdentityReference.Value, objACL.IdentityReference.Value)
                        End If
                        ' Inherited deny rules for groups are joined under SID & DENY, with the
                        ' newest rule text first.
                        If objACL.IsInherited = True Then
                            If Not dctPermissions_GroupsAndUsers.ContainsKey(objACL.IdentityReference.Value & DENY) Then
                                dctPermissions_GroupsAndUsers.Add(objACL.IdentityReference.Value & DENY, strPermission_Special)
                            Else
                                strTempInheritedPermission = String.Empty
                                strDenyInheritPermission = New System.Text.StringBuilder
                                dctPermissions_GroupsAndUsers.TryGetValue(objACL.IdentityReference.Value & DENY, strTempInheritedPermission)
                                strDenyInheritPermission.Append(strPermission_Special).Append(strTempInheritedPermission)
                                dctPermissions_GroupsAndUsers(objACL.IdentityReference.Value & DENY) = strDenyInheritPermission.ToString
                                strDenyInheritPermission = Nothing
                                strTempInheritedPermission = Nothing
                            End If

                        Else
                            ' Explicit deny rules for groups are joined under SID & "$DenyNI".
                            If Not dctPermissions_GroupsAndUsers.ContainsKey(objACL.IdentityReference.Value & "$DenyNI") Then
                                dctPermissions_GroupsAndUsers.Add(objACL.IdentityReference.Value & "$DenyNI", strPermission_Special)
                            Else
                                strTempDenyNonInheritPermission = String.Empty
                                strDenyNonInheritPermission = New System.Text.StringBuilder
                                dctPermissions_GroupsAndUsers.TryGetValue(objACL.IdentityReference.Value & "$DenyNI", strTempDenyNonInheritPermission)
                                strDenyNonInheritPermission.Append(strPermission_Special).Append(strTempDenyNonInheritPermission)
                                dctPermissions_GroupsAndUsers(objACL.IdentityReference.Value & "$DenyNI") = strDenyNonInheritPermission.ToString
                                strDenyNonInheritPermission = Nothing
                                strTempDenyNonInheritPermission = Nothing
                            End If
                        End If

                    ElseIf (strUserDomain = "User") Then
                        ' As on the allow side, a user is added to dctUsers once, however many
                        ' deny rules they have.
                        If Not dctUsers.ContainsKey(objACL.IdentityReference.Value) Then
                            dctUsers.Add(objACL.IdentityReference.Value, objACL.IdentityReference.Value)
                        End If
                        If objACL.IsInherited = True Then
                            ' Inherited and explicit deny rules for users share
                            ' dctPrincipalsWithYesInheritance with the allow entries. DENY and
                            ' "$DenyNI" keep them apart.
                            If Not dctPrincipalsWithYesInheritance.ContainsKey(objACL.IdentityReference.Value & DENY) Then
                                dctPrincipalsWithYesInheritance.Add(objACL.IdentityReference.Value & DENY, strPermission_Special)
                            Else
                                strTempDenyInheritPermission = String.Empty
                                strDenyInheritPermission = New System.Text.StringBuilder
                                dctPrincipalsWithYesInheritance.TryGetValue(objACL.IdentityReference.Value & DENY, strTempDenyInheritPermission)
                                strDenyInheritPermission.Append(strPermission_Special).Append(strTempDenyInheritPermission)
                                dctPrincipalsWithYesInheritance(objACL.IdentityReference.Value & DENY) = strDenyInheritPermission.ToString
                                strDenyInheritPermission = Nothing
                                strTempDenyInheritPermission = Nothing
                            End If

                        Else
                            If Not dctPrincipalsWithYesInheritance.ContainsKey(objACL.IdentityReference.Value & "$DenyNI") Then
                                dctPrincipalsWithYesInheritance.Add(objACL.IdentityReference.Value & "$DenyNI", strPermission_Special)
                            Else
                                strTempDenyNonInheritPermission = String.Empty
                                strDenyNonInheritPermission = New System.Text.StringBuilder
                                dctPrincipalsWithYesInheritance.TryGetValue(objACL.IdentityReference.Value & "$DenyNI", strTempDenyNonInheritPermission)
                                strDenyNonInheritPermission.Append(strPermission_Special).Append(strTempDenyNonInheritPermission)
                                dctPrincipalsWithYesInheritance(objACL.IdentityReference.Value & "$DenyNI") = strDenyNonInheritPermission.ToString
                                strDenyNonInheritPermission = Nothing
                                strTempDenyNonInheritPermission = Nothing
                            End If
                        End If

                    ElseIf (strUserDomain = "Well Known Sid") Then
                        If Not dctWellKnownSid.ContainsKey(objACL.IdentityReference.Value) Then
                            dctWellKnownSid.Add(objACL.IdentityReference.Value, objACL.IdentityReference.Value)
                        End If
                        If objACL.IsInherited = True Then
                            ' Deny rules for well-known SIDs pass through the same
                            ' IsPermissionAppllicable filter as allow rules.
                            If IsPermissionAppllicable(objACL) Then
                                If Not dctPermissions_WellKnownSid.ContainsKey(objACL.IdentityReference.Value & DENY) Then
                                    dctPermissions_WellKnownSid.Add(objACL.IdentityReference.Value & DENY, strPermission_Special)
                                Else
                                    strTempDenyInheritPermission = String.Empty
                                    strDenyInheritPermission = New System.Text.StringBuilder
                                    dctPermissions_WellKnownSid.TryGetValue(objACL.IdentityReference.Value & DENY, strTempDenyInheritPermission)
                                    strDenyInheritPermission.Append(strPermission_Special).Append(strTempDenyInheritPermission)
                                    dctPermissions_WellKnownSid(objACL.IdentityReference.Value & DENY) = strDenyInheritPermission.ToString
                                    strDenyInheritPermission = Nothing
                                    strTempDenyInheritPermission = Nothing
                                End If
                            End If

                        Else
                            If IsPermissionAppllicable(objACL) Then
                                If Not dctPermissions_WellKnownSid.ContainsKey(objACL.IdentityReference.Value & "$DenyNI") Then
                                    dctPermissions_WellKnownSid.Add(objACL.IdentityReference.Value & "$DenyNI", strPermission_Special)
                                Else
                                    strTempDenyNonInheritPermission = String.Empty
                                    strDenyNonInheritPermission = New System.Text.StringBuilder
                                    dctPermissions_WellKnownSid.TryGetValue(objACL.IdentityReference.Value & "$DenyNI", strTempDenyNonInheritPermission)
                                    strDenyNonInheritPermission.Append(strPermission_Special).Append(strTempDenyNonInheritPermission)
                                    dctPermissions_WellKnownSid(objACL.IdentityReference.Value & "$DenyNI") = strDenyNonInheritPermission.ToString
                                    strDenyNonInheritPermission = Nothing
                                    strTempDenyNonInheritPermission = Nothing
                                End If
                            End If
                        End If
                    End If
                End If

            Next
            ' mSearchAccounts must already be set by SearchSharedFolderPermissions for the current share. A
            ' non-empty selection sends the same dictionaries to the default share permissions
            ' report; otherwise they go to the built-in report builder.
            If mSearchAccounts.Count > 0 Then
                ' Both report routines get the same nine dictionaries and the path parts, with
                ' TYPE_FOLDER as the object type. Only the routine differs.
                SearchForSpecificUsersPermissionFromDictionary(dctUsers, dctUser_MemberOf_MemberOfType, dctPrincipalsWithYesInheritance, dctGroups, dctPrincipalsWith_NO_Inheritance, dctPermissions_GroupsAndUsers, dctWellKnownSid, dctGroups_Users_WKS, dctPermissions_WellKnownSid, strServerName, strShareName, strFolderPath, strServerNameFromPath, strFolderNameFromPath, TYPE_FOLDER)
            Else
                SearchAllItemsPermissionFromDictionary(dctUsers, dctUser_MemberOf_MemberOfType, dctPrincipalsWithYesInheritance, dctGroups, dctPrincipalsWith_NO_Inheritance, dctPermissions_GroupsAndUsers, dctWellKnownSid, dctGroups_Users_WKS, dctPermissions_WellKnownSid, strServerName, strShareName, strFolderPath, strServerNameFromPath, strFolderNameFromPath, TYPE_FOLDER)
            End If 'End If for GetAccountsToSearch
        Catch ex As Exception
            ' An exception anywhere in the loop skips the remaining rules and the report call, so
            ' the folder gets no rows. The log names the method without its ForShare suffix.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperatePrincipalsFromAceListUsingDictionary")
        Finally
            ' The locals are set to Nothing on both the success and the failure paths.
            dctWellKnownSid = Nothing
            dctGroups_Users_WKS = Nothing
            dctPrincipalsWith_NO_Inheritance = Nothing
            dctUser_MemberOf_MemberOfType = Nothing
            dctGroups = Nothing
            dctUsers = Nothing
            objDirSecFolder = Nothing
            objACLs = Nothing
            strSid = Nothing
            strUserDomain = Nothing
            strServer = Nothing
            strMainPermission = Nothing
            strPermission = Nothing
            strObjectPath = Nothing
        End Try
    End Sub
#Region "Permissions"
    'Purpose    : Buit-in Reports where Bitwise Permission is display along with Basic and Special
    Private Function InterpretAccessMaskBasicRights(ByVal objRights As Security.AccessControl.FileSystemRights, ByRef blnIsSpecial As Boolean, ByRef strSpecialPermissions As String) As String
        ' Builds the effective rights text and maps it to a basic category. Unlike the two
        ' variants below, it returns the (empty) category even when the rights are special.
        Dim strBasic As String = String.Empty
        Dim strMainPermission As String = String.Empty
        Try
            strMainPermission = String.Empty
            ' The variable was cleared on the line above, so this check always passes and the
            ' mapping always runs.
            If String.IsNullOrEmpty(strMainPermission) Then
                strMainPermission = InterpretAccesMaskEffectiveRights(objRights)
                ' GetBasicCategory sets blnIsSpecial and strSpecialPermissions through the
                ' caller's ByRef arguments, so the caller sees them directly.
                strMainPermission = GetBasicCategory(strMainPermission, blnIsSpecial, strSpecialPermissions) 'This IsSpecial Flag is only for ACE List Reports
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InterpretAccessMaskBasicRights")
        End Try
        ' If InterpretAccesMaskEffectiveRights or the mapping throws, the error is logged and
        ' whatever strMainPermission held at that point is returned.
        Return strMainPermission
    End Function
    ''' <summary>
    ''' Uses GetBasicCategorySpecial, whose result is a '#'-terminated list of category names rather
    ''' than a single name.
    ''' </summary>
    Private Function InterpretAccessMaskBasicRights_Special(ByVal objRights As Security.AccessControl.FileSystemRights, ByRef blnIsSpecial As Boolean, ByRef strSpecialPermissions As String) As String
        Dim strBasic As String = String.Empty
        Dim strMainPermission As String = String.Empty
        Try
            strMainPermission = String.Empty
            If String.IsNullOrEmpty(strMainPermission) Then
                strMainPermission = InterpretAccesMaskEffectiveRights(objRights)
                strMainPermission = GetBasicCategorySpecial(strMainPermission, blnIsSpecial, strSpecialPermissions) 'This IsSpecial Flag is only for ACE List Reports
                ' When the rights match no basic list, the result is emptied. The caller then has
                ' to read strSpecialPermissions for the raw rights text.
                If blnIsSpecial = True Then
                    strMainPermission = String.Empty
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InterpretAccessMaskBasicRights_Special")
        End Try
        Return strMainPermission
    End Function
    ''' <summary>
    ''' Does the same as InterpretAccessMaskBasicRights but returns an empty string for special
    ''' rights. Its empty-on-special result matches the _Special variant while keeping the
    ''' single-name format.
    ''' </summary>
    Private Function InterpretAccessMaskBasicRightsForDefaultreports(ByVal objRights As Security.AccessControl.FileSystemRights, ByRef blnIsSpecial As Boolean, ByRef strSpecialPermissions As String) As String
        Dim strBasic As String = String.Empty
        Dim strMainPermission As String = String.Empty
        Try
            strMainPermission = String.Empty
            If String.IsNullOrEmpty(strMainPermission) Then
                strMainPermission = InterpretAccesMaskEffectiveRights(objRights)
                strMainPermission = GetBasicCategory(strMainPermission, blnIsSpecial, strSpecialPermissions) 'This IsSpecial Flag is only for ACE List Reports
                ' GetBasicCategory already returns an empty string in the special case, so this
                ' clear does not change the value it returns.
                If blnIsSpecial = True Then
                    strMainPermission = String.Empty
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InterpretAccessMaskBasicRightsForDefaultreports")
        End Try
        Return strMainPermission
    End Function
#End Region
#Region "New Built In Reports"
    'Purpose    : New Built-in Reports
    ''' <summary>
    ''' This function return Basic Category, Special Permission Name and IsSpecial Permission Flag
    ''' </summary>
    ''' <param name="strAceRight"></param>
    ''' <param name="blnIsSpecial"></param>
    ''' <param name="SpecialPermissions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBasicCategory(ByVal strAceRight As String, ByRef blnIsSpecial As Boolean, ByRef SpecialPermissions As String) As String
        ' Stays empty unless the whole strAceRight string equals one of the fixed lists below. A
        ' list that contains or overlaps a basic set, but is not exactly equal to it, is treated
        ' as special.
        Dim strBasicPermission As String = String.Empty
        Try
            ' The flag is reset on every call. An earlier True in the caller's variable does not
            ' carry over.
            blnIsSpecial = False
            ' The rights text must match exactly, including the order of names and the trailing
            ' '#'. For example, "List Folder / Read Data#Read Attributes#Read Extended
            ' Attributes#Read Permissions#" gives READ with blnIsSpecial False.
            If String.Equals(strAceRight, "List Folder / Read Data#Read Attributes#Read Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = READ
            End If
            If String.Equals(strAceRight, "Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = WRITE
            End If
            ' This comparison and the Full Control one below use the default ordinal,
            ' case-sensitive String.Equals. All the others ignore case.
            If String.Equals(strAceRight, "List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Read Permissions#") Then
                strBasicPermission = READ_AND_WRITE
            End If
            If String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = "Read,Write and Execute"
            End If
            ' The short form "Read and ExecuteM#" is accepted here as well as the full list. The
            ' same holds for "ModifyM#" below. GetBasicCategorySpecial does not accept these short
            ' forms.
            If String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(strAceRight, "Read and ExecuteM#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = "Read and Execute (List Folder Contents)"
            End If
            If String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(strAceRight, "ModifyM#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = "Modify"
            End If
            ' The fixed strings are all different, so at most one If sets strBasicPermission.
            If String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete Subfolders and Files#Delete#Read Permissions#Change Permissions#Take Ownership#") Then
                strBasicPermission = "Full Control"
            End If

            ' With no match, the raw text is passed back. For example, "Delete#" returns "" with
            ' blnIsSpecial True and SpecialPermissions "Delete#".
            If String.IsNullOrEmpty(strBasicPermission) Then
                blnIsSpecial = True
                SpecialPermissions = strAceRight
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetBasicCategory")
        End Try
        Return strBasicPermission
    End Function
    ''' <summary>
    ''' This function return Basic Category, Special Permission Name and IsSpecial Permission Flag
    ''' Special Permission consicts with Basic Permission 
    ''' </summary>
    ''' <param name="strAceRight"></param>
    ''' <param name="blnIsSpecial"></param>
    ''' <param name="SpecialPermissions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBasicCategorySpecial(ByVal strAceRight As String, ByRef blnIsSpecial As Boolean, ByRef SpecialPermissions As String) As String
        ' Uses the same fixed lists as GetBasicCategory, but returns the matched category names as
        ' a '#'-terminated list built in strStringBuilder.
        Dim strBasicPermission As String = String.Empty
        Dim strStringBuilder As New System.Text.StringBuilder
        ' Each appended category name ends with this symbol, in the same way as the rights text
        ' produced by InterpretAccesMaskEffectiveRights.
        Dim strSeperatorSymbol As String = "#"
        Try
            blnIsSpecial = False
            If String.Equals(strAceRight, "List Folder / Read Data#Read Attributes#Read Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = READ
                strStringBuilder.Append(strBasicPermission).Append(strSeperatorSymbol)
            End If
            If String.Equals(strAceRight, "Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = WRITE
                strStringBuilder.Append(strBasicPermission).Append(strSeperatorSymbol)
            End If
            ' A read-and-write match yields READ & "#" & WRITE & "#", the two separate names, not
            ' the READ_AND_WRITE constant. strBasicPermission is set but not returned.
            If String.Equals(strAceRight, "List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Read Permissions#") Then
                strBasicPermission = READ_AND_WRITE
                strStringBuilder.Append(READ).Append(strSeperatorSymbol)
                strStringBuilder.Append(WRITE).Append(strSeperatorSymbol)
            End If
            If String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = "Read,Write and Execute"
                strStringBuilder.Append(strBasicPermission).Append(strSeperatorSymbol)
            End If
            ' Unlike GetBasicCategory, only the full rights list matches here. "Read and
            ' ExecuteM#" and "ModifyM#" come back as special.
            If String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = "Read and Execute (List Folder Contents)"
                strStringBuilder.Append(strBasicPermission).Append(strSeperatorSymbol)
            End If
            If String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete#Read Permissions#", StringComparison.InvariantCultureIgnoreCase) Then
                strBasicPermission = "Modify"
                strStringBuilder.Append(strBasicPermission).Append(strSeperatorSymbol)
            End If
            If String.Equals(strAceRight, "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete Subfolders and Files#Delete#Read Permissions#Change Permissions#Take Ownership#") Then
                strBasicPermission = "Full Control"
                strStringBuilder.Append(strBasicPermission).Append(strSeperatorSymbol)
            End If

            ' The special test uses the builder rather than strBasicPermission, because the
            ' builder holds the value that is returned.
            If String.IsNullOrEmpty(strStringBuilder.ToString) Then
                blnIsSpecial = True
                SpecialPermissions = strAceRight
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetBasicCategorySpecial")
        End Try
        ' If an exception is logged, whatever was appended before it is still returned.
        Return strStringBuilder.ToString
    End Function
    ''' <summary>
    ''' This function will display Result in two seperate tables of Principals having Security Descriptor and their respective Access permission and Shared Paths having Permission allocated on it.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Sub SearchSharedFolderPermissions(ByVal varShareFoldersList() As Object, ByVal varEnumShareFolderslevel() As Object, ByVal varSubFolderlevelList() As Object, ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList() As Object)
        ' Walks the parallel arrays for each share: the path, whether to enumerate subfolders, the
        ' subfolder depth and the domain. All are read at the same index intCount.
        Dim strServerName As String = String.Empty
        Try
            ' The cursor is set once at the start of the scan, not per share.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow
            ' Stores the two result table names for the scan. g_strFolderSecurityTable is later passed to
            ' StoreFileSecuirty as the table for file rows.
            g_strMainTable = strTableName1
            ' g_strMainTable and g_strFolderSecurityTable are class-wide, so every share scanned
            ' in this call writes to the same pair of tables.
            g_strFolderSecurityTable = strTableName2
            Dim intCount As Integer
            For intCount = 0 To varShareFoldersList.GetUpperBound(0) - 1
                ' Cancellation is checked only between shares. A share already being scanned runs
                ' to the end before the loop stops.
                If g_blnCancel = True Then
                    Exit For
                End If
                strServerName = GetServerNameFromUNCPath(CStr(varShareFoldersList(intCount)))
                ' AssignedServerName holds the server of the last folder scanned, as set in
                ' SeperatePrincipalsFromAceListUsingDictionaryForShare. A different server clears
                ' the cached domain controller, server, domain and user credentials held on the
                ' class.
                If String.Compare(strServerName, Me.AssignedServerName) <> 0 Then
                    'If the data is results of second server initialize these variables 
                    Me.AssignedDomainController = String.Empty
                    Me.AssignedServerName = String.Empty
                    Me.AssignedDomainName = String.Empty
                    mstrCurrentUserName = String.Empty
                    mstrCurrentUsersPassword = String.Empty
                End If
                ' The report selection is worked out again for every share.
                ' SeperatePrincipalsFromAceListUsingDictionary reads mSearchAccounts to choose its report
                ' routine.
                mSearchAccounts = GetAccountsToSearch(ReportName)

                ' CBool and CLng throw on array elements that cannot convert. The Catch below then
                ' logs the error and ends the loop for all remaining shares.
                SearchSubFolderPermissions(strServerName, CStr(varShareFoldersList(intCount)), CBool(varEnumShareFolderslevel(intCount)), CLng(varSubFolderlevelList(intCount)), blnHideIdenticalPermissons, CStr(varShareDomainList(intCount)))
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchShareFoldersPermissions")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Writes one file or folder row. If the object's rules differ from its parent's, it sends the
    ''' object to the file or folder page writer. If they are the same, it writes a same-as-parent
    ''' row, but only when blnSubfolders is False.
    ''' </summary>
    Private Sub SearchFileObjectPermissions(ByVal strServerName As String, ByVal strFolderPath As String, ByVal blnSubfolders As Boolean)
        Dim objDirSecurityFolder As Object = Nothing
        Dim objFileSecurity As Object = Nothing
        Dim objFileSecurityFolder As Security.AccessControl.FileSecurity = Nothing
        Dim objACLs As Security.AccessControl.AuthorizationRuleCollection = Nothing
        Dim strServer As String = String.Empty
        Dim strObjectName As String = ""
        Dim strObjectPath As String = ""
        Dim strObjectType As String = ""
        Dim strShareName As String = ""
        Dim strInheritedFrom As String = ""
        Dim strIsInherited As String = ""
        Dim strIsSuppressed As String = ""
        Dim strPermAndInheritMsg As String = ""
        Dim tempObjectPath As String = String.Empty
        Try

            ' The security descriptor is read with the file API whatever the object type.
            ' GetFileOwnerName takes the resulting FileSecurity and fills strServer by reference.
            objFileSecurityFolder = IO.File.GetAccessControl(strFolderPath)
            objACLs = objFileSecurityFolder.GetAccessRules(True, True, GetType(Security.Principal.SecurityIdentifier))
            GetFileOwnerName(objFileSecurityFolder, strServerName, strServer)
            ' CheckResourceType sets strObjectType by reference to TYPE_FILE or TYPE_FOLDER. That
            ' value chooses both how the object path is derived and which page writer is used.
            CheckResourceType(strFolderPath, strObjectType)
            ' The share name is the last segment of the share root path in mstrCurrentFolderPath,
            ' not of the object path. Every object under one share therefore gets the same share
            ' name.
            strShareName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            strShareName = System.IO.Path.GetFileName(strShareName)
            ' Only the last path segment is stored as the object path. For example, if the helper
            ' gives "srv\share\docs\a.txt", Path.GetFileName yields "a.txt".
            If strObjectType = TYPE_FILE Then
                GetShareFolderNameFromUNCPathForFile(strFolderPath, tempObjectPath)
                strObjectPath = System.IO.Path.GetFileName(tempObjectPath)
            ElseIf strObjectType = TYPE_FOLDER Then
                ' For the share root itself, strObjectPath is the root folder's own name.
                If String.Equals(mstrCurrentFolderPath, strFolderPath) Then
                    tempObjectPath = mstrCurrentFolderPath
                    strObjectPath = GetShareFolderNameFromUNCPath(strFolderPath)
                    strObjectPath = System.IO.Path.GetFileName(strObjectPath)
                Else
                    ' For a subfolder, tempObjectPath becomes the parent path with "\\" put back
                    ' in front. For example, "srv\share\docs" gives "srv\share" and then
                    ' "\\srv\share". strObjectPath still takes just the last segment, "docs".
                    tempObjectPath = GetShareFolderNameFromUNCPath(strFolderPath)
                    tempObjectPath = System.IO.Path.GetDirectoryName(tempObjectPath)
                    tempObjectPath = "\\" & tempObjectPath
                    strObjectPath = GetShareFolderNameFromUNCPath(strFolderPath)
                    strObjectPath = System.IO.Path.GetFileName(strObjectPath)
                End If
            End If
            ' In non-interactive runs, each path is written to the validator stream and the status
            ' file before its rules are checked. This happens even if checking it fails
            ' afterwards.
            If Me.IsInteractive = "N" Then
                ValidatorInfo.OpenStream.WriteLine(strFolderPath)
                WriteToStatusFile(ValidatorInfo, strFolderPath)
            End If

            'TO CHK WHETHER OBJECT IS LOCAL TO SHARE
            If Not IsEqualACE_File(strFolderPath) Then
                'REPORT - OBJECTS WHOSE INHERITANCE IS ENABLED AND ARE NON - LOCAL
                If StoreFileProperties(MainTable, strServerName, strShareName, strObjectPath, strObjectType, strFolderPath, strServer) Then
                    ' Pages are written only when StoreFileProperties returns True. Files
                    ' and folders go to different page writers.
                    If strObjectType = TYPE_FILE Then
                        SeperateUserAndGroupsFromAceListUsingDictionaryFile(strShareName, strObjectPath, strFolderPath, strServerName)
                    Else
                        SeperateUserAndGroupsFromAceListUsingDictionaryFolderFile(strShareName, strObjectPath, strFolderPath, strServerName)
                    End If
                End If
            Else
                'TO CHK WHETHER OBJECT IS A SUBFOLDER REPORT - SELF-CONTAINED OBJECTS
                If Not blnSubfolders Then
                    ' Same-as-parent objects are stored with SAME_AS_PARENT as both the message
                    ' and the inherited-from text, YES as inherited, and an empty suppressed flag.
                    strPermAndInheritMsg = SAME_AS_PARENT
                    strInheritedFrom = SAME_AS_PARENT
                    strIsInherited = YES
                    ' The return value of StoreFileProperties is not checked on this path. The
                    ' security row is written whether or not the property row was stored.
                    StoreFileProperties(MainTable, strServerName, strShareName, strObjectPath, strObjectType, strFolderPath, strServer)

                    'Call FOr Files
                    StoreFileSecuirty(g_strFolderSecurityTable, strServerName, strShareName, strObjectPath, strFolderPath, strInheritedFrom, strPermAndInheritMsg, strIsInherited, strIsSuppressed, strObjectType)
                End If
            End If

        Catch ex As Exception
            ' When Err.Number is 5, a fixed "Access is denied" text is logged in place of the
            ' exception description.
            If Err.Number = 5 Then 'Access Denied
                mGlob.WriteToLog(Err.Number, "Access is denied", "Built-in Reports", " SearchFileObjectPermission")
            Else
                mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", " SearchFileObjectPermission")
            End If
        Finally
            ' The fields are cleared on both the success and the failure paths.
            objFileSecurityFolder = Nothing
            objACLs = Nothing
            tempObjectPath = Nothing
            strObjectPath = Nothing
            strPermAndInheritMsg = Nothing
            strIsSuppressed = Nothing
            strIsInherited = Nothing
            strInheritedFrom = Nothing
        End Try
    End Sub
End Class
