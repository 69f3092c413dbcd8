' Reads a folder's access control list and sorts each rule's rights by account SID into three
' pairs of dictionaries (users, groups or aliases, and well-known SIDs), then passes them to
' GetUsersEffectivePermissionFromDictionary_File to write the report sheet. Each rule's SID is
' resolved with TranslateAccountSid against the host parsed from the UNC path, and its mask
' becomes a rights string through InterpretAccesMaskEffectiveRights. Rights keys join the SID with
' a suffix for allow or deny and for inherited or explicit, and repeated keys build up their
' strings. For Report225, accounts listed in mSearchAccounts are resolved against serverName and
' added with empty rights when the ACL lacks them, so they still reach the report. Any exception
' is logged and the method returns without writing.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports ARKWECommon.mGlob

Partial Public Class BuiltinReports

#Region "Public Constants & Enumerators"
    '' Constants
    ' <summary>
    ' A resolved name equal to this, ignoring case, is logged as an account that could not be
    ' translated.
    ' </summary>
#End Region

#Region "Private Variables"
    '' Declaration of Dictionaries
    ' Builtin Reports
    Private mSearchAccounts As Dictionary(Of String, List(Of String))
#End Region

#Region "Private SubProcedures"
    ' Description: This subroutine gets the access rules of the given foldername and also seperates the access rights to different dictionaries
    '** These dictionaries are passed to another function to write the permission in Access database as MS-Excel Format **
    Private Sub SeperateUserAndGroupsFromAceListUsingDictionaryFolderFile(ByRef reportFile As String, ByRef reportSheet As String, ByRef fspath As String, ByVal serverName As String)
        ' Rights of well-known SIDs, keyed by SID plus an allow/deny suffix; it pairs with
        ' infETCDict below.
        Dim RegExDict As Dictionary(Of String, String)
        Dim accessList As System.Security.AccessControl.AuthorizationRuleCollection = Nothing
        Dim dirInfo As System.Security.AccessControl.DirectorySecurity = Nothing

        ' IdentityName and IdentityType are passed to TranslateAccountSid for each rule and
        ' IdentityType is read right after; they are declared outside the loop, so each rule
        ' depends on that call to set them afresh.
        Dim IdentityName = String.Empty
        Dim IdentityType As String = String.Empty
        Dim hostName As String = String.Empty
        Dim FinalRights As String = String.Empty
        Dim rights As String = String.Empty
        Dim SystemSid = String.Empty

        ' Rights of user accounts, keyed by SID plus suffix; it pairs with infUsrDict.
        Dim an_explicitE As New Dictionary(Of String, String)
        ' Rights of groups and aliases, keyed by SID plus suffix; it pairs with Denydir.
        Dim an_explicitD As New Dictionary(Of String, String)
        ' Holds every group or alias SID seen, from allow and deny rules alike, with the SID as
        ' both key and value; the Report225 step adds SIDs with the value "NEXP" instead.
        Dim Denydir As New Dictionary(Of String, String)
        RegExDict = New Dictionary(Of String, String)
        ' Set of user SIDs; the value is the SID for accounts found in the ACL and "NEXP" for
        ' accounts added only by the Report225 step.
        Dim infUsrDict As New Dictionary(Of String, String)
        ' Set of well-known SIDs, filled the same way as infUsrDict.
        Dim infETCDict As New Dictionary(Of String, String)
        ' Collects the SIDs matched in the Report225 step.
        Dim infDict = New Dictionary(Of String, String)

        Try
            'Gets the Server_Name from the UNCPath
            hostName = GetServerNameFromUNCPath(fspath)
            ' Set before the ACL is read, so AssignedServerName holds this folder's host even when
            ' reading the ACL then fails.
            AssignedServerName = hostName
            'Get the Access Control List of the given folder
            dirInfo = Directory.GetAccessControl(fspath)
            ' Both flags are True, so explicit and inherited rules are returned, and identities
            ' come back as SecurityIdentifier objects; IdentityReference.Value is therefore the
            ' SID string that serves as the key in every dictionary below.
            accessList = dirInfo.GetAccessRules(True, True, TryCast(GetType(SecurityIdentifier), Type))
            ' Rules from a DirectorySecurity are FileSystemAccessRule objects, so the loop
            ' variable's declared type matches each element.
            For Each accessRule As FileSystemAccessRule In accessList
                'To get the username & domain corresponding to the usersid
                TranslateAccountSid(accessRule.IdentityReference, hostName, IdentityName, IdentityType)

                ' The rights string for this rule; it is either stored under a new key or placed
                ' in front of an earlier string for the same key.
                FinalRights = InterpretAccesMaskEffectiveRights(accessRule.FileSystemRights)
                rights = FinalRights

                ' AccessControlType has only Allow and Deny, so the Else branch handles every deny
                ' rule.
                If accessRule.AccessControlType = AccessControlType.Allow Then
                    ' Rules whose IdentityType is none of "Alias", "Group", "User" or "Well Known
                    ' Sid" match no branch and leave no entry.
                    If (IdentityType = "Alias" Or IdentityType = "Group") Then
                        ' Local Alias names like administrators,users,guests & Domain Group names
                        ' Group names like "Domain\Group" : Get Members of the Group
                        If Denydir.ContainsKey(accessRule.IdentityReference.Value) = False Then
                            ' A SID with several rules is recorded once, whatever the mix of
                            ' allow, deny, inherited and explicit rules.
                            Denydir.Add(accessRule.IdentityReference.Value, accessRule.IdentityReference.Value)
                        End If
                        ' Inherited rules use the ALLOW suffix and explicit rules use "$AllowNI",
                        ' so the same group can hold two separate allow entries.
                        If accessRule.IsInherited = True Then
                            'If Key does not exist then add the key else update the key
                            If (Not an_explicitD.ContainsKey((accessRule.IdentityReference.Value & ALLOW))) Then
                                ' The first rule for this SID and suffix creates the entry.
                                an_explicitD.Add((accessRule.IdentityReference.Value & ALLOW), FinalRights)
                            Else
                                Dim PrevRightsIs As String = String.Empty
                                Dim newRightsIs As New StringBuilder()
                                an_explicitD.TryGetValue((accessRule.IdentityReference.Value & ALLOW), PrevRightsIs)
                                ' A later rule for the same key goes in front of the stored text:
                                ' with "A" already stored and "B" now arriving, the key becomes
                                ' "BA".
                                newRightsIs.Append(FinalRights).Append(PrevRightsIs)
                                an_explicitD.Item(accessRule.IdentityReference.Value & ALLOW) = newRightsIs.ToString()
                                newRightsIs = Nothing
                                PrevRightsIs = Nothing
                            End If

                        Else
                            ' If Permission is directly assigned to the user
                            'If Key does not exist then add the key else update the key
                            If Not (an_explicitD.ContainsKey((accessRule.IdentityReference.Value & "$AllowNI"))) Then
                                ' Explicit allow rights for a group or alias start here.
                                an_explicitD.Add((accessRule.IdentityReference.Value & "$AllowNI"), FinalRights)
                            Else
                                Dim PrevRights As String = String.Empty
                                Dim newRights As New StringBuilder()
                                an_explicitD.TryGetValue((accessRule.IdentityReference.Value & "$AllowNI"), PrevRights)
                                newRights.Append(FinalRights).Append(PrevRights)
                                ' Same prepend as the inherited case, so "A" then "B" becomes
                                ' "BA".
                                an_explicitD.Item(accessRule.IdentityReference.Value & "$AllowNI") = newRights.ToString()
                                newRights = Nothing
                                PrevRights = Nothing
                            End If
                        End If
                    ElseIf IdentityType = "User" Then
                        'Usernames 
                        If infUsrDict.ContainsKey(accessRule.IdentityReference.Value) = False Then
                            ' User SIDs go into infUsrDict, whose entries are always paired with
                            ' keys in an_explicitE.
                            infUsrDict.Add(accessRule.IdentityReference.Value, accessRule.IdentityReference.Value)
                        End If

                        ' User rights are split the same way, inherited under ALLOW and explicit
                        ' under "$AllowNI".
                        If accessRule.IsInherited = True Then
                            'If Key does not exist then add the key else update the key
                            If Not (an_explicitE.ContainsKey((accessRule.IdentityReference.Value & ALLOW))) Then
                                an_explicitE.Add((accessRule.IdentityReference.Value & ALLOW), FinalRights)

                            Else
                                Dim PrevRightsIs As String = String.Empty
                                Dim newRightsIs As New StringBuilder()
                                an_explicitE.TryGetValue((accessRule.IdentityReference.Value & ALLOW), PrevRightsIs)
                                ' Repeated user rules join newest-first, as for groups.
                                newRightsIs.Append(FinalRights).Append(PrevRightsIs)
                                an_explicitE.Item(accessRule.IdentityReference.Value & ALLOW) = newRightsIs.ToString()
                                newRightsIs = Nothing
                                PrevRightsIs = Nothing
                            End If
                        Else
                            'If Key does not exist then add the key else update the key
                            If Not (an_explicitE.ContainsKey((accessRule.IdentityReference.Value & "$AllowNI"))) Then
                                ' First explicit allow rule for this user.
                                an_explicitE.Add((accessRule.IdentityReference.Value & "$AllowNI"), FinalRights)
                            Else
                                Dim PrevRights As String = String.Empty
                                Dim newRights As New StringBuilder()
                                an_explicitE.TryGetValue((accessRule.IdentityReference.Value & "$AllowNI"), PrevRights)
                                newRights.Append(FinalRights).Append(PrevRights)
                                an_explicitE.Item(accessRule.IdentityReference.Value & "$AllowNI") = newRights.ToString()
                                newRights = Nothing
                                PrevRights = Nothing
                            End If
                        End If
                    ElseIf IdentityType = "Well Known Sid" Then
                        ' Primitive Account names like everyone
                        If infETCDict.ContainsKey(accessRule.IdentityReference.Value) = False Then
                            ' Well-known SIDs keep their own set and rights dictionary, apart from
                            ' users and groups.
                            infETCDict.Add(accessRule.IdentityReference.Value, accessRule.IdentityReference.Value)
                        End If
                        ' Inherited under ALLOW, explicit under "$AllowNI", as in the other two
                        ' categories.
                        If accessRule.IsInherited = True Then
                            'If Key does not exist then add the key else update the key
                            If Not (RegExDict.ContainsKey((accessRule.IdentityReference.Value & ALLOW))) Then
                                RegExDict.Add((accessRule.IdentityReference.Value & ALLOW), FinalRights)
                            Else

                                Dim PrevRightsIs As String = String.Empty
                                Dim newRightsIs As New StringBuilder()
                                RegExDict.TryGetValue((accessRule.IdentityReference.Value & ALLOW), PrevRightsIs)
                                ' Prepends the new rights to the stored text for this well-known
                                ' SID.
                                newRightsIs.Append(FinalRights).Append(PrevRightsIs)
                                RegExDict.Item(accessRule.IdentityReference.Value & ALLOW) = newRightsIs.ToString()
                                newRightsIs = Nothing
                                PrevRightsIs = Nothing
                            End If
                        Else

                            'If Key does not exist then add the key else update the key
                            If Not (RegExDict.ContainsKey((accessRule.IdentityReference.Value & "$AllowNI"))) Then
                                RegExDict.Add((accessRule.IdentityReference.Value & "$AllowNI"), FinalRights)

                            Else
                                Dim PrevRights As String = String.Empty
                                Dim newRights As New StringBuilder()
                                RegExDict.TryGetValue((accessRule.IdentityReference.Value & "$AllowNI"), PrevRights)
                                newRights.Append(FinalRights).Append(PrevRights)
                                RegExDict.Item(accessRule.IdentityReference.Value & "$AllowNI") = newRights.ToString()
                                newRights = Nothing
                                PrevRights = Nothing
                            End If
                        End If
                    End If
                Else
                    'Equivelent Comments as above for deny condition
                    If (IdentityType = "Alias" Or IdentityType = "Group") Then
                        ' Local Alias names like administrators,users,guests & Domain Group names
                        ' Group Names as "Domain\Group" : Get Members of the Group
                        If Denydir.ContainsKey(accessRule.IdentityReference.Value) = False Then
                            ' Deny rules add the group to the same Denydir set as allow rules, so
                            ' the set does not show which kind of rule put it there.
                            Denydir.Add(accessRule.IdentityReference.Value, accessRule.IdentityReference.Value)
                        End If
                        ' Deny keys use the DENY suffix for inherited rules and "$DenyNI" for
                        ' explicit ones, so allow and deny rights for one SID stay under separate
                        ' keys in the same dictionary.
                        If accessRule.IsInherited = True Then
                            If Not (an_explicitD.ContainsKey((accessRule.IdentityReference.Value & DENY))) Then
                                an_explicitD.Add((accessRule.IdentityReference.Value & DENY), FinalRights)
                            Else

                                Dim PrevRightsIs As String = String.Empty
                                Dim newRightsIs As New StringBuilder()
                                an_explicitD.TryGetValue((accessRule.IdentityReference.Value & DENY), PrevRightsIs)
                                ' Repeated deny rules for a key join newest-first, as on the allow
                                ' side.
                                newRightsIs.Append(FinalRights).Append(PrevRightsIs)
                                an_explicitD.Item(accessRule.IdentityReference.Value & DENY) = newRightsIs.ToString()
                                newRightsIs = Nothing
                                PrevRightsIs = Nothing
                            End If
                        Else
                            If Not (an_explicitD.ContainsKey((accessRule.IdentityReference.Value & "$DenyNI"))) Then
                                an_explicitD.Add((accessRule.IdentityReference.Value & "$DenyNI"), FinalRights)
                            Else

                                Dim PrevRights As String = String.Empty
                                Dim newRights As New StringBuilder()
                                an_explicitD.TryGetValue((accessRule.IdentityReference.Value & "$DenyNI"), PrevRights)
                                newRights.Append(FinalRights).Append(PrevRights)
                                an_explicitD.Item(accessRule.IdentityReference.Value & "$DenyNI") = newRights.ToString()
                                newRights = Nothing
                                PrevRights = Nothing
                            End If
                        End If
                    ElseIf IdentityType = "User" Then
                        'Usernames 
                        If infUsrDict.ContainsKey(accessRule.IdentityReference.Value) = False Then
                            ' User deny rules also register the SID in infUsrDict, so a user with
                            ' only deny rules still reaches the report.
                            infUsrDict.Add(accessRule.IdentityReference.Value, accessRule.IdentityReference.Value)
                        End If

                        If accessRule.IsInherited = True Then
                            ' Inherited user deny rights go under DENY.
                            If Not (an_explicitE.ContainsKey((accessRule.IdentityReference.Value & DENY))) Then
                                an_explicitE.Add((accessRule.IdentityReference.Value & DENY), FinalRights)

                            Else
                                Dim PrevRightsIs As String = String.Empty
                                Dim newRightsIs As New StringBuilder()
                                an_explicitE.TryGetValue((accessRule.IdentityReference.Value & DENY), PrevRightsIs)
                                newRightsIs.Append(FinalRights).Append(PrevRightsIs)
                                an_explicitE.Item(accessRule.IdentityReference.Value & DENY) = newRightsIs.ToString()
                                newRightsIs = Nothing
                                PrevRightsIs = Nothing
                            End If
                        Else
                            ' Explicit user deny rights go under "$DenyNI".
                            If Not (an_explicitE.ContainsKey((accessRule.IdentityReference.Value & "$DenyNI"))) Then
                                an_explicitE.Add((accessRule.IdentityReference.Value & "$DenyNI"), FinalRights)
                            Else

                                Dim PrevRights As String = String.Empty
                                Dim newRights As New StringBuilder()
                                an_explicitE.TryGetValue((accessRule.IdentityReference.Value & "$DenyNI"), PrevRights)
                                newRights.Append(FinalRights).Append(PrevRights)
                                an_explicitE.Item(accessRule.IdentityReference.Value & "$DenyNI") = newRights.ToString()
                                newRights = Nothing
                                PrevRights = Nothing
                            End If
                        End If
                    ElseIf IdentityType = "Well Known Sid" Then
                        ' Primitive Account names like everyone
                        If infETCDict.ContainsKey(accessRule.IdentityReference.Value) = False Then
                            ' Well-known SIDs with only deny rules are registered here too.
                            infETCDict.Add(accessRule.IdentityReference.Value, accessRule.IdentityReference.Value)
                        End If
                        If accessRule.IsInherited = True Then
                            ' Inherited deny rights of a well-known SID go under DENY.
                            If Not (RegExDict.ContainsKey((accessRule.IdentityReference.Value & DENY))) Then
                                RegExDict.Add((accessRule.IdentityReference.Value & DENY), FinalRights)
                            Else

                                Dim PrevRightsIs As String = String.Empty
                                Dim newRightsIs As New StringBuilder()
                                RegExDict.TryGetValue((accessRule.IdentityReference.Value & DENY), PrevRightsIs)
                                newRightsIs.Append(FinalRights).Append(PrevRightsIs)
                                RegExDict.Item(accessRule.IdentityReference.Value & DENY) = newRightsIs.ToString()
                                newRightsIs = Nothing
                                PrevRightsIs = Nothing
                            End If
                        Else
                            ' Explicit deny rights of a well-known SID go under "$DenyNI".
                            If Not (RegExDict.ContainsKey((accessRule.IdentityReference.Value & "$DenyNI"))) Then
                                RegExDict.Add((accessRule.IdentityReference.Value & "$DenyNI"), FinalRights)
                            Else

                                Dim PrevRights As String = String.Empty
                                Dim newRights As New StringBuilder()
                                RegExDict.TryGetValue((accessRule.IdentityReference.Value & "$DenyNI"), PrevRights)
                                newRights.Append(FinalRights).Append(PrevRights)
                                RegExDict.Item(accessRule.IdentityReference.Value & "$DenyNI") = newRights.ToString()
                                newRights = Nothing
                                PrevRights = Nothing
                            End If
                        End If
                    End If
                End If
            Next

            ' Only Report225 adds searched accounts before writing; every other report writes just
            ' what the ACL holds.
            If ReportId = "Report225" Then
                ' Each key is an account name matched against the name its SID resolves to; its
                ' list's first entry, when present, is the first place asked for the SID.
                For Each key In mSearchAccounts.Keys
                    ' These locals are re-declared on each pass, so an account whose SID cannot be
                    ' found keeps empty strings and nothing from the previous key is carried over.
                    Dim accountSid As String = String.Empty
                    Dim strIdentityName As String = String.Empty
                    Dim strIdentityType As String = String.Empty
                    Dim userName As String = String.Empty
                    Dim collectionList As List(Of String) = New List(Of String)()
                    Dim userAccount As String = String.Empty
                    userAccount = key
                    ' TryGetValue replaces the freshly created list with the one stored for this
                    ' key.
                    mSearchAccounts.TryGetValue(key, collectionList)
                    ' Whether IsInteractive is "Y" or not, a non-empty list has its first entry
                    ' tried first and serverName next if that gives no SID; an empty list leaves
                    ' accountSid empty.
                    If IsInteractive <> "Y" Then
                        If collectionList.Count > 0 Then
                            If String.IsNullOrEmpty(collectionList(0).ToString()) = False Then
                                ' The list's first entry goes to GetAccountSid in the same
                                ' argument position as serverName.
                                accountSid = GetAccountSid(key, collectionList(0).ToString())
                            End If
                            If (String.IsNullOrEmpty(accountSid)) Then
                                ' Fallback used when the first entry is empty or gave no SID.
                                accountSid = GetAccountSid(key, serverName)
                            End If
                        End If
                    ElseIf (collectionList.Count > 0) Then
                        If String.IsNullOrEmpty(collectionList(0).ToString()) = False Then
                            accountSid = GetAccountSid(key, collectionList(0).ToString())
                        End If
                        If (String.IsNullOrEmpty(accountSid)) Then
                            accountSid = GetAccountSid(key, serverName)
                        End If
                    End If
                    ' With no SID the account is only logged; strIdentityName stays empty, so the
                    ' name check below rejects it unless the key is empty.
                    If Not String.IsNullOrEmpty(accountSid) Then
                        'To get the username & domain corresponding to the usersid
                        Dim sid = New SecurityIdentifier(accountSid)
                        ' Searched accounts are resolved against serverName, while ACL rules above
                        ' use the host taken from fspath.
                        TranslateAccountSid(sid, serverName, strIdentityName, strIdentityType)

                        ' A resolved name equal to UNKNOWN_ACCOUNT is logged, and processing of
                        ' this key carries on.
                        If (String.Equals(strIdentityName, UNKNOWN_ACCOUNT, StringComparison.InvariantCultureIgnoreCase)) Then
                            WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & userAccount & Space(1) & "on" & Space(1) & serverName, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionaryFolderFile")
                        End If
                    Else
                        WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & userAccount & Space(1) & "on" & Space(1) & serverName, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionaryFolderFile")
                    End If
                    If String.Compare(userAccount, strIdentityName, True) = 0 Then
                        ' The resolved type chooses which set and rights dictionary receive the
                        ' account, mirroring the categories used for ACL rules; other types are
                        ' skipped.
                        Select Case strIdentityType
                            Case "User"
                                If infDict.ContainsKey(accountSid) = False Then
                                    infDict.Add(accountSid, accountSid)
                                End If
                                ' A SID already found in the ACL keeps its real rights; only a SID
                                ' absent from infUsrDict is added, and it is never in an_explicitE
                                ' either, because every key there was added together with its SID
                                ' in infUsrDict.
                                If Not (infUsrDict.ContainsKey(accountSid)) Then
                                    infUsrDict.Add(accountSid, "NEXP")
                                    ' An empty "$AllowNI" entry lets the account appear in the
                                    ' report with no rights, and "NEXP" marks it as absent from
                                    ' the ACL; a second key resolving to the same SID is skipped
                                    ' by the check above.
                                    an_explicitE.Add(accountSid & "$AllowNI", "")
                                End If
                            ' Groups and aliases go into Denydir and an_explicitD with the same
                            ' "NEXP" and empty-rights pattern.
                            Case "Group", "Alias"
                                If infDict.ContainsKey(accountSid) = False Then
                                    infDict.Add(accountSid, accountSid)
                                End If
                                If Not (Denydir.ContainsKey(accountSid)) Then
                                    Denydir.Add(accountSid, "NEXP")
                                    an_explicitD.Add(accountSid & "$AllowNI", "")
                                End If
                            ' Well-known SIDs go into infETCDict and RegExDict the same way.
                            Case "Well Known Sid"
                                If infDict.ContainsKey(accountSid) = False Then
                                    infDict.Add(accountSid, accountSid)
                                End If
                                If Not (infETCDict.ContainsKey(accountSid)) Then
                                    infETCDict.Add(accountSid, "NEXP")
                                    RegExDict.Add(accountSid & "$AllowNI", "")
                                End If
                        End Select

                    End If
                Next

                ' Receives the ACL entries plus any searched accounts added above.
                GetUsersEffectivePermissionFromDictionary_File(infUsrDict, an_explicitE, Denydir, an_explicitD, infETCDict, RegExDict, reportFile, reportSheet, fspath)
            Else
                ' Receives only what the ACL loop collected.
                GetUsersEffectivePermissionFromDictionary_File(infUsrDict, an_explicitE, Denydir, an_explicitD, infETCDict, RegExDict, reportFile, reportSheet, fspath)
            End If
        Catch ex As Exception
            ' Any failure, such as an unreadable path, a failed lookup or a bad SID string, is
            ' logged and the method returns, so nothing is written for this folder.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionaryFOLDERFILE")
            Exit Sub
        End Try
    End Sub
#End Region

End Class
