' Collects the audit rules (SACL) set on or inherited by one folder and files each rule into nine
' string dictionaries. Rules are grouped by how TranslateAccountSid classifies the account, by the
' rule's audit outcome and by whether it was inherited. Each rule's rights mask is rendered twice,
' by InterpretAccessMaskBasicRights and by InterpretAccesMaskEffectiveRights. Each rendering lands
' in its own dictionary under a key made of the SID string and a suffix. Once every rule is filed,
' the dictionaries go to SearchForSpecificUsersAuditFromDictionary or
' GetAllItemsPermissionFromDictionary, chosen by whether the class-level mSearchAccounts has
' entries. The method writes the shared AssignedServerName and reports failures only through
' mGlob's log, so a caller walking many folders carries on past one whose SACL cannot be read.
Imports System.Data.OleDb
Imports System.ServiceProcess
Imports System.Management
Imports System.DirectoryServices
Imports System.Windows.Forms
Imports ARKWECommon
Imports DirectoryServices = System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Security
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Runtime.InteropServices.Marshal
Partial Public Class BuiltinReports

    ' <summary>
    ' Suffixes appended to a SID to form the rights keys. Inherited rules use these as they are;
    ' rules set directly on the folder add "NI" to them.
    ' </summary>
#Region "Auditing"
    ''' <summary>
    ''' Reads the audit entries (SACL) of one folder and sorts each rule into dictionaries by
    ''' account kind, audit outcome and inheritance. It then hands all nine dictionaries to a sorter
    ''' that builds the report rows. Nothing is returned, and a failure is only logged. The ByRef
    ''' arguments are not reassigned here; they are passed on unchanged to the sorter.
    ''' </summary>
    Private Sub SeperateAuditEntriesFromAceListForFolder(ByRef AccountType As String, ByRef SubAccountType As String, ByRef FolderPath As String, ByRef SubFilename As String, ByRef SubfolderName As String)
        ' Despite the name, only the audit section is requested into this object, so its
        ' access-list part is not loaded. It stays Nothing if the Try fails before the read.
        Dim dacl As DirectorySecurity = Nothing
        ' Filled from the security object with both explicit and inherited audit rules. The loop
        ' treats every element as a FileSystemAuditRule, which is the rule type a
        ' DirectorySecurity produces.
        Dim rulesauditbk As AuthorizationRuleCollection = Nothing

        ' Written through ByRef by TranslateAccountSid on each pass. The string it receives routes
        ' the rule to the group, user or well-known family of dictionaries.
        Dim strIdentityType As String = String.Empty
        ' Receives the account name from TranslateAccountSid. Every dictionary key and name entry
        ' in this method uses the SID string instead, so accounts are matched by SID, not by name.
        Dim strIdentity As String = String.Empty
        ' Computed once from FolderPath before the loop, so every SID on this folder is resolved
        ' against the same server.
        Dim FolderServerName As String = String.Empty

        ' Holds the InterpretAccessMaskBasicRights text of the rule being processed. It is the
        ' value written into the first dictionary of each pair: dictAllowGroup, dictAllowUserNI
        ' and dictAllowDistinctName.
        Dim AllowSysRights As String = String.Empty
        ' Holds the InterpretAccesMaskEffectiveRights text of the same rule. It feeds the second
        ' dictionary of each pair: dictAllowPermission, dictAllowNonPrincipals and
        ' dictAllowPermissionSysName.
        Dim AllowSpecialSysPermission As String = String.Empty
        Dim DenySysRights As String = String.Empty
        Dim currentUserName As String = String.Empty

        ' Basic-rights text for accounts typed "User", keyed by SID plus an outcome suffix with or
        ' without "NI". Every key written here is also written to dictAllowNonPrincipals in the
        ' same branch.
        Dim dictAllowUserNI As New Dictionary(Of String, String)
        ' Basic-rights text for "Alias" and "Group" accounts. Its key set matches
        ' dictAllowPermission's because the two are written together in each group branch.
        Dim dictAllowGroup As New Dictionary(Of String, String)
        ' Basic-rights text for "Well Known Sid" accounts. A key appears here only for rules that
        ' IsPermissionAppllicableAudit accepted.
        Dim dictAllowDistinctName As New Dictionary(Of String, String)
        ' Distinct set of user SIDs: key and value are the bare SID with no suffix, so it records
        ' who was seen, not what they audit.
        Dim dictAllowUser As New Dictionary(Of String, String)
        ' Distinct set of group and alias SIDs, filled with the same key-equals-value pattern as
        ' dictAllowUser.
        Dim dictAllowGroupName As New Dictionary(Of String, String)
        ' Distinct set of well-known SIDs, filled before any applicability test runs.
        Dim dictAllowGroupPrincipal As New Dictionary(Of String, String)
        ' Effective-rights text for users, under the same keys as dictAllowUserNI.
        Dim dictAllowNonPrincipals As New Dictionary(Of String, String)
        ' Effective-rights text for groups and aliases, under the same keys as dictAllowGroup.
        Dim dictAllowPermission As New Dictionary(Of String, String)
        ' Effective-rights text for well-known accounts, under the same keys as
        ' dictAllowDistinctName.
        Dim dictAllowPermissionSysName As New Dictionary(Of String, String)
        ' One Try spans the server lookup, the SACL read, the whole loop and the sorter call. An
        ' exception in any one rule therefore abandons the entire folder rather than skipping just
        ' that rule.
        Try
            ' The server name is taken from the UNC path and passed to TranslateAccountSid. Each SID is
            ' therefore resolved against the server that holds the share.
            FolderServerName = GetServerNameFromUNCPath(FolderPath)
            ' AssignedServerName is class-level state and is set before the SACL is read. It keeps
            ' the server name even when the read below fails.
            AssignedServerName = FolderServerName

            ' Only the Audit section is read. Reading a SACL needs the security privilege on the
            ' target. Without it this call throws, the Catch below logs the error, and no rows are
            ' produced for the folder.
            dacl = Directory.GetAccessControl(FolderPath, System.Security.AccessControl.AccessControlSections.Audit)
            ' Both explicit and inherited rules are requested, and identities come back as SIDs.
            ' That is what makes the CType to SecurityIdentifier below succeed. Asking for
            ' NTAccount instead would make that cast fail on every rule.
            rulesauditbk = dacl.GetAuditRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            ' Each pass only adds keys or prepends text, so the order of the rules affects only
            ' the order of text inside a merged value. For example, inherited success rules A then
            ' B for one group leave B's text before A's.
            For Each ar As FileSystemAuditRule In rulesauditbk
                ' TranslateAccountSid fills strIdentity and strIdentityType through ByRef. Only the type
                ' strings "Alias", "Group", "User" and "Well Known Sid" are matched below. A rule
                ' whose account resolves to any other type is skipped for every dictionary.
                TranslateAccountSid(CType(ar.IdentityReference, SecurityIdentifier), FolderServerName, strIdentity, strIdentityType)

                Dim FolderACE As String = String.Empty
                ' Both values are reset for every rule, so flags or text from one rule cannot
                ' carry over to the next.
                Dim FoundSysFiles As Boolean = False

                ' The basic text is produced once per rule and reused by whichever branch is
                ' taken, so inherited and direct entries are built the same way.
                AllowSysRights = InterpretAccessMaskBasicRights(ar.FileSystemRights, FoundSysFiles, FolderACE)

                ' The same FileSystemRights value is rendered two ways. Each rendering goes into
                ' the matching dictionary of each pair.
                AllowSpecialSysPermission = InterpretAccesMaskEffectiveRights(ar.FileSystemRights)
                DenySysRights = AllowSysRights
                FolderACE = AllowSpecialSysPermission

                ' AuditFlags is compared with "=", not tested bit by bit. A rule audits success
                ' only, failure only, or both (the last ElseIf), and each case gets its own
                ' suffix. A rule carrying both flags is filed under "$ALL" only, never under
                ' "$Success" or "$Failure" as well. A rule with neither flag matches no branch and
                ' is left out of every dictionary.
                If ar.AuditFlags = AuditFlags.Success Then
                    ' Local aliases and domain groups are treated as one kind and share the group
                    ' dictionaries.
                    If strIdentityType = "Alias" Or strIdentityType = "Group" Then
                        ' The name dictionaries act as distinct sets: key and value are both the
                        ' SID string. Each account is added once, whatever the outcome, the
                        ' inheritance or the number of rules it has.
                        If Not dictAllowGroupName.ContainsKey(ar.IdentityReference.Value) Then
                            ' The rules were requested as SecurityIdentifier, so Value is the SID
                            ' in string form, such as "S-1-5-21-...-1104". That string is both key
                            ' and value here.
                            dictAllowGroupName.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        ' The inherited branch builds keys from the class constants SUCCESS,
                        ' FAILURE and ALL, while the direct branch writes "$SuccessNI" and its
                        ' siblings as literals. Changing a constant's text without the matching
                        ' literal would make the two key families stop lining up.
                        If ar.IsInherited = True Then
                            ' Every rights key is the SID string plus a suffix, so one account can
                            ' hold up to six keys per dictionary. For example, a SID
                            ' "S-1-5-21-...-1104" becomes "S-1-5-21-...-1104$Success" for an
                            ' inherited rule and "S-1-5-21-...-1104$SuccessNI" for a direct one.
                            ' "$Success" is a prefix of "$SuccessNI", so any code that splits a
                            ' key back apart must compare the whole suffix, not just its start.
                            If Not dictAllowGroup.ContainsKey(ar.IdentityReference.Value + BuiltinReports.SUCCESS) Then
                                ' The first inherited success rule for this group creates the
                                ' entry with its basic text unchanged.
                                dictAllowGroup.Add(ar.IdentityReference.Value + BuiltinReports.SUCCESS, AllowSysRights)
                            Else
                                ' Only reached when ContainsKey has just returned True, so the
                                ' TryGetValue below always finds a stored value to merge.
                                Dim AllowsysRight As String = String.Empty
                                Dim builder As New StringBuilder
                                ' A second rule with the same SID, outcome and inheritance is
                                ' merged into the existing value rather than rejected. The newest
                                ' rights string goes in front of the stored one, with no separator
                                ' added here. For example, stored "R" followed by a new rule "W"
                                ' gives "WR". Every merge branch below uses this same new-then-old
                                ' order.
                                dictAllowGroup.TryGetValue(ar.IdentityReference.Value + BuiltinReports.SUCCESS, AllowsysRight)
                                ' The new text is appended before the stored text. Swapping these
                                ' two Append calls would reverse the order in every merged value.
                                builder.Append(AllowSysRights).Append(AllowsysRight)
                                ' Writing through the indexer replaces the existing value. Calling
                                ' Add with a key that already exists would throw and send the
                                ' whole folder to the Catch.
                                dictAllowGroup(ar.IdentityReference.Value + BuiltinReports.SUCCESS) = builder.ToString
                                ' Setting the builder and scratch string to Nothing only drops the
                                ' references early; they go out of scope at End If in any case.
                                builder = Nothing
                                AllowsysRight = Nothing
                            End If

                            ' Each group key is written to two dictionaries. dictAllowGroup holds
                            ' the InterpretAccessMaskBasicRights form and dictAllowPermission holds the
                            ' InterpretAccesMaskEffectiveRights form of the same rule, under the same key.
                            If Not dictAllowPermission.ContainsKey(ar.IdentityReference.Value + BuiltinReports.SUCCESS) Then
                                ' Uses the same key as the dictAllowGroup entry just written, so
                                ' one key looks up both renderings of the same inherited success
                                ' rule.
                                dictAllowPermission.Add(ar.IdentityReference.Value + BuiltinReports.SUCCESS, AllowSpecialSysPermission)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder1 As New StringBuilder
                                ' The effective text merges in the same new-then-old order: stored
                                ' "X" followed by a new rule rendered "Y" leaves "YX".
                                dictAllowPermission.TryGetValue(ar.IdentityReference.Value + BuiltinReports.SUCCESS, AllowsysRight)
                                builder1.Append(AllowSpecialSysPermission).Append(AllowsysRight)
                                dictAllowPermission(ar.IdentityReference.Value + BuiltinReports.SUCCESS) = builder1.ToString
                                builder1 = Nothing
                                AllowsysRight = Nothing
                            End If
                        Else
                            ' A rule set directly on this folder (not inherited) is kept apart by
                            ' the "NI" suffix. Direct and inherited rights for the same account
                            ' therefore never merge into one value.
                            If Not dictAllowGroup.ContainsKey(ar.IdentityReference.Value + "$SuccessNI") Then
                                ' First direct success rule for this group. An inherited rule for
                                ' the same SID sits under the suffix without "NI" and is left
                                ' untouched.
                                dictAllowGroup.Add(ar.IdentityReference.Value + "$SuccessNI", AllowSysRights)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowGroup.TryGetValue(ar.IdentityReference.Value + "$SuccessNI", AllowsysRight)
                                ' With a direct rule already stored as "R" and a second direct
                                ' rule rendered "W", the key "S-1-5-21-...-1104$SuccessNI" ends up
                                ' holding "WR".
                                builder.Append(AllowSysRights).Append(AllowsysRight)
                                dictAllowGroup(ar.IdentityReference.Value + "$SuccessNI") = builder.ToString
                                builder = Nothing
                                AllowsysRight = Nothing
                            End If

                            ' Written with the same "$SuccessNI" key as dictAllowGroup above, so
                            ' the two renderings stay paired.
                            If Not dictAllowPermission.ContainsKey(ar.IdentityReference.Value + "$SuccessNI") Then
                                dictAllowPermission.Add(ar.IdentityReference.Value + "$SuccessNI", AllowSpecialSysPermission)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowPermission.TryGetValue(ar.IdentityReference.Value + "$SuccessNI", AllowsysRight)
                                builder1.Append(AllowSpecialSysPermission).Append(AllowsysRight)
                                dictAllowPermission(ar.IdentityReference.Value + "$SuccessNI") = builder1.ToString
                                builder1 = Nothing
                                AllowsysRight = Nothing
                            End If
                        End If
                    ElseIf strIdentityType = "User" Then
                        ' A user is entered here once, however many rules name it. A user with one
                        ' success rule and one failure rule has one entry here but two keys in
                        ' each rights dictionary.
                        If Not dictAllowUser.ContainsKey(ar.IdentityReference.Value) Then
                            dictAllowUser.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        ' Same inheritance split as the group branch; only the target dictionaries
                        ' differ.
                        If ar.IsInherited = True Then
                            ' Despite its name, dictAllowUserNI holds both inherited ("$Success")
                            ' and non-inherited ("$SuccessNI") keys. Only the suffix tells them
                            ' apart.
                            If Not dictAllowUserNI.ContainsKey(ar.IdentityReference.Value + BuiltinReports.SUCCESS) Then
                                ' The first inherited success rule for this user stores its basic
                                ' text as it is.
                                dictAllowUserNI.Add(ar.IdentityReference.Value + BuiltinReports.SUCCESS, AllowSysRights)
                            Else
                                Dim strUserRights As String = String.Empty
                                Dim builder As New StringBuilder
                                ' The stored user text is fetched so the new rule's text can be
                                ' placed in front of it.
                                dictAllowUserNI.TryGetValue(ar.IdentityReference.Value + BuiltinReports.SUCCESS, strUserRights)
                                builder.Append(AllowSysRights).Append(strUserRights)
                                dictAllowUserNI(ar.IdentityReference.Value + BuiltinReports.SUCCESS) = builder.ToString
                                builder = Nothing
                                strUserRights = Nothing
                            End If

                            ' The user pair follows the same pattern as the group pair:
                            ' dictAllowUserNI holds the InterpretAccessMaskBasicRights form and
                            ' dictAllowNonPrincipals the InterpretAccesMaskEffectiveRights form.
                            If Not dictAllowNonPrincipals.ContainsKey(ar.IdentityReference.Value + BuiltinReports.SUCCESS) Then
                                ' Keeps the effective text under the same "$Success" key used in
                                ' dictAllowUserNI.
                                dictAllowNonPrincipals.Add(ar.IdentityReference.Value + BuiltinReports.SUCCESS, AllowSpecialSysPermission)
                            Else
                                Dim strSpecialUserRights As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowNonPrincipals.TryGetValue(ar.IdentityReference.Value + BuiltinReports.SUCCESS, strSpecialUserRights)
                                ' The newer rule's effective text comes first and the stored text
                                ' second, matching the basic-text merge above.
                                builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                dictAllowNonPrincipals(ar.IdentityReference.Value + BuiltinReports.SUCCESS) = builder1.ToString
                                builder1 = Nothing
                                strSpecialUserRights = Nothing
                            End If
                        Else
                            ' Direct success rules for users get "$SuccessNI" keys, so an
                            ' inherited rule and a direct rule for the same user yield two
                            ' separate entries.
                            If Not dictAllowUserNI.ContainsKey(ar.IdentityReference.Value + "$SuccessNI") Then
                                dictAllowUserNI.Add(ar.IdentityReference.Value + "$SuccessNI", AllowSysRights)
                            Else
                                Dim strUserRights As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowUserNI.TryGetValue(ar.IdentityReference.Value + "$SuccessNI", strUserRights)
                                ' New basic text first, then the stored value.
                                builder.Append(AllowSysRights).Append(strUserRights)
                                dictAllowUserNI(ar.IdentityReference.Value + "$SuccessNI") = builder.ToString
                                builder = Nothing
                                strUserRights = Nothing
                            End If

                            ' Effective text for the direct user rule, under the same key as the
                            ' dictAllowUserNI entry just written.
                            If Not dictAllowNonPrincipals.ContainsKey(ar.IdentityReference.Value + "$SuccessNI") Then
                                dictAllowNonPrincipals.Add(ar.IdentityReference.Value + "$SuccessNI", AllowSpecialSysPermission)
                            Else
                                Dim strSpecialUserRights As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowNonPrincipals.TryGetValue(ar.IdentityReference.Value + "$SuccessNI", strSpecialUserRights)
                                builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                dictAllowNonPrincipals(ar.IdentityReference.Value + "$SuccessNI") = builder1.ToString
                                builder1 = Nothing
                                strSpecialUserRights = Nothing
                            End If
                        End If

                    ElseIf strIdentityType = "Well Known Sid" Then
                        ' Well-known accounts use their own pair: dictAllowDistinctName and
                        ' dictAllowPermissionSysName.
                        If Not dictAllowGroupPrincipal.ContainsKey(ar.IdentityReference.Value) Then
                            ' Every well-known SID whose rule reaches an outcome branch is
                            ' gathered here, whether or not the tests below let it into the rights
                            ' dictionaries.
                            dictAllowGroupPrincipal.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        ' Inheritance picks the suffix, while IsPermissionAppllicableAudit decides
                        ' whether anything is written at all.
                        If ar.IsInherited = True Then

                            ' Only well-known SIDs pass through IsPermissionAppllicableAudit;
                            ' groups and users are recorded without it. The account name is still
                            ' added to dictAllowGroupPrincipal above, so a well-known account can
                            ' appear in the name list with no rights entry at all.
                            If IsPermissionAppllicableAudit(ar) Then
                                ' Once the rule passes the test, the add-or-merge steps are the
                                ' same as for groups and users.
                                If Not dictAllowDistinctName.ContainsKey(ar.IdentityReference.Value + BuiltinReports.SUCCESS) Then
                                    dictAllowDistinctName.Add(ar.IdentityReference.Value + BuiltinReports.SUCCESS, AllowSysRights)
                                Else
                                    Dim strUserRights As String = String.Empty
                                    Dim builder As New StringBuilder
                                    dictAllowDistinctName.TryGetValue(ar.IdentityReference.Value + BuiltinReports.SUCCESS, strUserRights)
                                    ' Prepends the newer basic text, as in every other merge.
                                    builder.Append(AllowSysRights).Append(strUserRights)
                                    dictAllowDistinctName(ar.IdentityReference.Value + BuiltinReports.SUCCESS) = builder.ToString
                                    builder = Nothing
                                    strUserRights = Nothing
                                End If
                            End If

                            ' The same test is applied again for the second dictionary. As long as
                            ' it depends only on the rule, a well-known SID's entry lands in both
                            ' dictionaries or in neither.
                            If IsPermissionAppllicableAudit(ar) Then
                                ' The effective text goes in under the same "$Success" key chosen
                                ' for dictAllowDistinctName.
                                If Not dictAllowPermissionSysName.ContainsKey(ar.IdentityReference.Value + BuiltinReports.SUCCESS) Then
                                    dictAllowPermissionSysName.Add(ar.IdentityReference.Value + BuiltinReports.SUCCESS, AllowSpecialSysPermission)
                                Else
                                    Dim strSpecialUserRights As String = String.Empty
                                    Dim builder1 As New StringBuilder
                                    dictAllowPermissionSysName.TryGetValue(ar.IdentityReference.Value + BuiltinReports.SUCCESS, strSpecialUserRights)
                                    ' New effective text goes in front of the stored one.
                                    builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                    dictAllowPermissionSysName(ar.IdentityReference.Value + BuiltinReports.SUCCESS) = builder1.ToString
                                    builder1 = Nothing
                                    strSpecialUserRights = Nothing
                                End If
                            End If
                        Else

                            ' IsPermissionAppllicableAudit runs up to twice per well-known rule,
                            ' each time on the same rule object.
                            If IsPermissionAppllicableAudit(ar) Then
                                ' Direct well-known rules use "$SuccessNI" and never mix with
                                ' inherited ones.
                                If Not dictAllowDistinctName.ContainsKey(ar.IdentityReference.Value + "$SuccessNI") Then
                                    dictAllowDistinctName.Add(ar.IdentityReference.Value + "$SuccessNI", AllowSysRights)
                                Else
                                    Dim strUserRights As String = String.Empty
                                    Dim builder As New StringBuilder
                                    dictAllowDistinctName.TryGetValue(ar.IdentityReference.Value + "$SuccessNI", strUserRights)
                                    builder.Append(AllowSysRights).Append(strUserRights)
                                    dictAllowDistinctName(ar.IdentityReference.Value + "$SuccessNI") = builder.ToString
                                    builder = Nothing
                                    strUserRights = Nothing
                                End If
                            End If
                            ' Second test, this time before the effective-text write for the
                            ' direct well-known rule.
                            If IsPermissionAppllicableAudit(ar) Then
                                If Not dictAllowPermissionSysName.ContainsKey(ar.IdentityReference.Value + "$SuccessNI") Then
                                    dictAllowPermissionSysName.Add(ar.IdentityReference.Value + "$SuccessNI", AllowSpecialSysPermission)
                                Else
                                    Dim strSpecialUserRights As String = String.Empty
                                    Dim builder1 As New StringBuilder
                                    dictAllowPermissionSysName.TryGetValue(ar.IdentityReference.Value + "$SuccessNI", strSpecialUserRights)
                                    builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                    dictAllowPermissionSysName(ar.IdentityReference.Value + "$SuccessNI") = builder1.ToString
                                    builder1 = Nothing
                                    strSpecialUserRights = Nothing
                                End If
                            End If
                        End If
                    End If
                ElseIf ar.AuditFlags = AuditFlags.Failure Then
                    ' The failure branch mirrors the success branch. The only difference is the
                    ' "$Failure" / "$FailureNI" suffix, so a change to one branch must be repeated
                    ' in all three outcome branches.
                    If strIdentityType = "Alias" Or strIdentityType = "Group" Then
                        ' Failure rules for groups register the SID once in the shared name set.
                        ' If a success rule already added it, nothing changes here.
                        If Not dictAllowGroupName.ContainsKey(ar.IdentityReference.Value) Then
                            dictAllowGroupName.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        If ar.IsInherited = True Then
                            ' Inherited failure rules use the FAILURE constant, giving keys such
                            ' as "S-1-5-21-...-1104$Failure" that sit beside any "$Success" key
                            ' for the same group.
                            If Not dictAllowGroup.ContainsKey(ar.IdentityReference.Value + BuiltinReports.FAILURE) Then
                                dictAllowGroup.Add(ar.IdentityReference.Value + BuiltinReports.FAILURE, AllowSysRights)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowGroup.TryGetValue(ar.IdentityReference.Value + BuiltinReports.FAILURE, AllowsysRight)
                                ' Failure rules merge in the same order as success rules: new
                                ' text, then stored text.
                                builder.Append(AllowSysRights).Append(AllowsysRight)
                                dictAllowGroup(ar.IdentityReference.Value + BuiltinReports.FAILURE) = builder.ToString
                                builder = Nothing
                                AllowsysRight = Nothing
                            End If

                            If Not dictAllowPermission.ContainsKey(ar.IdentityReference.Value + BuiltinReports.FAILURE) Then
                                ' Effective text of the inherited failure rule, under the same key
                                ' as in dictAllowGroup.
                                dictAllowPermission.Add(ar.IdentityReference.Value + BuiltinReports.FAILURE, AllowSpecialSysPermission)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowPermission.TryGetValue(ar.IdentityReference.Value + BuiltinReports.FAILURE, AllowsysRight)
                                builder1.Append(AllowSpecialSysPermission).Append(AllowsysRight)
                                dictAllowPermission(ar.IdentityReference.Value + BuiltinReports.FAILURE) = builder1.ToString
                                builder1 = Nothing
                                AllowsysRight = Nothing
                            End If
                        Else
                            ' Direct failure rules for a group get "$FailureNI". For example, one
                            ' inherited and one direct failure rule produce two keys, "$Failure"
                            ' and "$FailureNI".
                            If Not dictAllowGroup.ContainsKey(ar.IdentityReference.Value + "$FailureNI") Then
                                dictAllowGroup.Add(ar.IdentityReference.Value + "$FailureNI", AllowSysRights)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowGroup.TryGetValue(ar.IdentityReference.Value + "$FailureNI", AllowsysRight)
                                ' New basic text first again.
                                builder.Append(AllowSysRights).Append(AllowsysRight)
                                dictAllowGroup(ar.IdentityReference.Value + "$FailureNI") = builder.ToString
                                builder = Nothing
                                AllowsysRight = Nothing
                            End If

                            If Not dictAllowPermission.ContainsKey(ar.IdentityReference.Value + "$FailureNI") Then
                                ' Pairs the effective text of the direct failure rule with the
                                ' basic-text key above.
                                dictAllowPermission.Add(ar.IdentityReference.Value + "$FailureNI", AllowSpecialSysPermission)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowPermission.TryGetValue(ar.IdentityReference.Value + "$FailureNI", AllowsysRight)
                                builder1.Append(AllowSpecialSysPermission).Append(AllowsysRight)
                                dictAllowPermission(ar.IdentityReference.Value + "$FailureNI") = builder1.ToString
                                builder1 = Nothing
                                AllowsysRight = Nothing
                            End If
                        End If
                    ElseIf strIdentityType = "User" Then
                        ' A user whose only rules are failure rules is first registered here.
                        If Not dictAllowUser.ContainsKey(ar.IdentityReference.Value) Then
                            dictAllowUser.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        If ar.IsInherited = True Then
                            ' Inherited failure rules for users are keyed with the FAILURE
                            ' constant.
                            If Not dictAllowUserNI.ContainsKey(ar.IdentityReference.Value + BuiltinReports.FAILURE) Then
                                dictAllowUserNI.Add(ar.IdentityReference.Value + BuiltinReports.FAILURE, AllowSysRights)
                            Else
                                Dim strUserRights As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowUserNI.TryGetValue(ar.IdentityReference.Value + BuiltinReports.FAILURE, strUserRights)
                                ' The newer rule's text is placed before the stored one.
                                builder.Append(AllowSysRights).Append(strUserRights)
                                dictAllowUserNI(ar.IdentityReference.Value + BuiltinReports.FAILURE) = builder.ToString
                                builder = Nothing
                                strUserRights = Nothing
                            End If

                            ' Effective text for the same inherited failure key.
                            If Not dictAllowNonPrincipals.ContainsKey(ar.IdentityReference.Value + BuiltinReports.FAILURE) Then
                                dictAllowNonPrincipals.Add(ar.IdentityReference.Value + BuiltinReports.FAILURE, AllowSpecialSysPermission)
                            Else
                                Dim strSpecialUserRights As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowNonPrincipals.TryGetValue(ar.IdentityReference.Value + BuiltinReports.FAILURE, strSpecialUserRights)
                                builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                dictAllowNonPrincipals(ar.IdentityReference.Value + BuiltinReports.FAILURE) = builder1.ToString
                                builder1 = Nothing
                                strSpecialUserRights = Nothing
                            End If
                        Else
                            ' Direct failure rules for users use the literal "$FailureNI".
                            If Not dictAllowUserNI.ContainsKey(ar.IdentityReference.Value + "$FailureNI") Then
                                dictAllowUserNI.Add(ar.IdentityReference.Value + "$FailureNI", AllowSysRights)
                            Else
                                Dim strUserRights As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowUserNI.TryGetValue(ar.IdentityReference.Value + "$FailureNI", strUserRights)
                                builder.Append(AllowSysRights).Append(strUserRights)
                                dictAllowUserNI(ar.IdentityReference.Value + "$FailureNI") = builder.ToString
                                builder = Nothing
                                strUserRights = Nothing
                            End If

                            ' Effective text for the direct failure rule, under the same key.
                            If Not dictAllowNonPrincipals.ContainsKey(ar.IdentityReference.Value + "$FailureNI") Then
                                dictAllowNonPrincipals.Add(ar.IdentityReference.Value + "$FailureNI", AllowSpecialSysPermission)
                            Else
                                Dim strSpecialUserRights As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowNonPrincipals.TryGetValue(ar.IdentityReference.Value + "$FailureNI", strSpecialUserRights)
                                builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                dictAllowNonPrincipals(ar.IdentityReference.Value + "$FailureNI") = builder1.ToString
                                builder1 = Nothing
                                strSpecialUserRights = Nothing
                            End If
                        End If
                    ElseIf strIdentityType = "Well Known Sid" Then
                        ' Registers the well-known SID for a failure rule, even if the tests below
                        ' reject the rule.
                        If Not dictAllowGroupPrincipal.ContainsKey(ar.IdentityReference.Value) Then
                            dictAllowGroupPrincipal.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        If ar.IsInherited = True Then

                            ' Applicability is checked before each write, as in the success
                            ' branch.
                            If IsPermissionAppllicableAudit(ar) Then
                                ' Inherited failure keys for well-known SIDs use the FAILURE
                                ' constant.
                                If Not dictAllowDistinctName.ContainsKey(ar.IdentityReference.Value + BuiltinReports.FAILURE) Then
                                    dictAllowDistinctName.Add(ar.IdentityReference.Value + BuiltinReports.FAILURE, AllowSysRights)
                                Else
                                    Dim strUserRights As String = String.Empty
                                    Dim builder As New StringBuilder
                                    dictAllowDistinctName.TryGetValue(ar.IdentityReference.Value + BuiltinReports.FAILURE, strUserRights)
                                    builder.Append(AllowSysRights).Append(strUserRights)
                                    dictAllowDistinctName(ar.IdentityReference.Value + BuiltinReports.FAILURE) = builder.ToString
                                    builder = Nothing
                                    strUserRights = Nothing
                                End If
                            End If
                            If IsPermissionAppllicableAudit(ar) Then
                                ' The same test runs again before the effective text is written
                                ' under the matching key.
                                If Not dictAllowPermissionSysName.ContainsKey(ar.IdentityReference.Value + BuiltinReports.FAILURE) Then
                                    dictAllowPermissionSysName.Add(ar.IdentityReference.Value + BuiltinReports.FAILURE, AllowSpecialSysPermission)
                                Else
                                    Dim strSpecialUserRights As String = String.Empty
                                    Dim builder1 As New StringBuilder
                                    dictAllowPermissionSysName.TryGetValue(ar.IdentityReference.Value + BuiltinReports.FAILURE, strSpecialUserRights)
                                    builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                    dictAllowPermissionSysName(ar.IdentityReference.Value + BuiltinReports.FAILURE) = builder1.ToString
                                    builder1 = Nothing
                                    strSpecialUserRights = Nothing
                                End If
                            End If
                        Else
                            If IsPermissionAppllicableAudit(ar) Then
                                ' Direct failure keys for well-known SIDs end in "$FailureNI".
                                If Not dictAllowDistinctName.ContainsKey(ar.IdentityReference.Value + "$FailureNI") Then
                                    dictAllowDistinctName.Add(ar.IdentityReference.Value + "$FailureNI", AllowSysRights)
                                Else
                                    Dim strUserRights As String = String.Empty
                                    Dim builder As New StringBuilder
                                    dictAllowDistinctName.TryGetValue(ar.IdentityReference.Value + "$FailureNI", strUserRights)
                                    builder.Append(AllowSysRights).Append(strUserRights)
                                    dictAllowDistinctName(ar.IdentityReference.Value + "$FailureNI") = builder.ToString
                                    builder = Nothing
                                    strUserRights = Nothing
                                End If
                            End If
                            If IsPermissionAppllicableAudit(ar) Then
                                ' Effective text for the direct well-known failure rule.
                                If Not dictAllowPermissionSysName.ContainsKey(ar.IdentityReference.Value + "$FailureNI") Then
                                    dictAllowPermissionSysName.Add(ar.IdentityReference.Value + "$FailureNI", AllowSpecialSysPermission)
                                Else
                                    Dim strSpecialUserRights As String = String.Empty
                                    Dim builder1 As New StringBuilder
                                    dictAllowPermissionSysName.TryGetValue(ar.IdentityReference.Value + "$FailureNI", strSpecialUserRights)
                                    builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                    dictAllowPermissionSysName(ar.IdentityReference.Value + "$FailureNI") = builder1.ToString
                                    builder1 = Nothing
                                    strSpecialUserRights = Nothing
                                End If
                            End If
                        End If
                    End If
                ElseIf ar.AuditFlags = (AuditFlags.Success Or AuditFlags.Failure) Then
                    ' A rule that audits both outcomes goes through the same three identity
                    ' branches. A group with one success rule and one both-outcome rule ends up
                    ' with separate "$Success" and "$ALL" keys in each rights dictionary, never
                    ' one combined value.
                    If strIdentityType = "Alias" Or strIdentityType = "Group" Then
                        ' The group is registered once, whatever mix of outcomes its rules carry.
                        If Not dictAllowGroupName.ContainsKey(ar.IdentityReference.Value) Then
                            dictAllowGroupName.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        If ar.IsInherited = True Then
                            ' "$ALL" and "$ALLNI" follow the same key and merge rules as the
                            ' success and failure keys.
                            If Not dictAllowGroup.ContainsKey(ar.IdentityReference.Value + BuiltinReports.ALL) Then
                                ' The first inherited both-outcome rule for this group stores its
                                ' basic text.
                                dictAllowGroup.Add(ar.IdentityReference.Value + BuiltinReports.ALL, AllowSysRights)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowGroup.TryGetValue(ar.IdentityReference.Value + BuiltinReports.ALL, AllowsysRight)
                                ' Merged both-outcome text is built new-then-old, like the other
                                ' outcomes.
                                builder.Append(AllowSysRights).Append(AllowsysRight)
                                dictAllowGroup(ar.IdentityReference.Value + BuiltinReports.ALL) = builder.ToString
                                builder = Nothing
                                AllowsysRight = Nothing
                            End If

                            If Not dictAllowPermission.ContainsKey(ar.IdentityReference.Value + BuiltinReports.ALL) Then
                                ' Effective text for the inherited both-outcome rule, under the
                                ' same "$ALL" key.
                                dictAllowPermission.Add(ar.IdentityReference.Value + BuiltinReports.ALL, AllowSpecialSysPermission)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowPermission.TryGetValue(ar.IdentityReference.Value + BuiltinReports.ALL, AllowsysRight)
                                builder1.Append(AllowSpecialSysPermission).Append(AllowsysRight)
                                dictAllowPermission(ar.IdentityReference.Value + BuiltinReports.ALL) = builder1.ToString
                                builder1 = Nothing
                                AllowsysRight = Nothing
                            End If
                        Else
                            ' Direct both-outcome group rules take the literal "$ALLNI".
                            If Not dictAllowGroup.ContainsKey(ar.IdentityReference.Value + "$ALLNI") Then
                                dictAllowGroup.Add(ar.IdentityReference.Value + "$ALLNI", AllowSysRights)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowGroup.TryGetValue(ar.IdentityReference.Value + "$ALLNI", AllowsysRight)
                                builder.Append(AllowSysRights).Append(AllowsysRight)
                                dictAllowGroup(ar.IdentityReference.Value + "$ALLNI") = builder.ToString
                                builder = Nothing
                                AllowsysRight = Nothing
                            End If

                            ' Paired effective entry under "$ALLNI".
                            If Not dictAllowPermission.ContainsKey(ar.IdentityReference.Value + "$ALLNI") Then
                                dictAllowPermission.Add(ar.IdentityReference.Value + "$ALLNI", AllowSpecialSysPermission)
                            Else
                                Dim AllowsysRight As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowPermission.TryGetValue(ar.IdentityReference.Value + "$ALLNI", AllowsysRight)
                                builder1.Append(AllowSpecialSysPermission).Append(AllowsysRight)
                                dictAllowPermission(ar.IdentityReference.Value + "$ALLNI") = builder1.ToString
                                builder1 = Nothing
                                AllowsysRight = Nothing
                            End If
                        End If
                    ElseIf strIdentityType = "User" Then
                        ' The user is registered for a both-outcome rule.
                        If Not dictAllowUser.ContainsKey(ar.IdentityReference.Value) Then
                            dictAllowUser.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        If ar.IsInherited = True Then
                            ' Inherited both-outcome user rules are keyed with the ALL constant.
                            If Not dictAllowUserNI.ContainsKey(ar.IdentityReference.Value + BuiltinReports.ALL) Then
                                dictAllowUserNI.Add(ar.IdentityReference.Value + BuiltinReports.ALL, AllowSysRights)
                            Else
                                Dim strUserRights As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowUserNI.TryGetValue(ar.IdentityReference.Value + BuiltinReports.ALL, strUserRights)
                                builder.Append(AllowSysRights).Append(strUserRights)
                                dictAllowUserNI(ar.IdentityReference.Value + BuiltinReports.ALL) = builder.ToString
                                builder = Nothing
                                strUserRights = Nothing
                            End If

                            ' Effective text under the same "$ALL" key.
                            If Not dictAllowNonPrincipals.ContainsKey(ar.IdentityReference.Value + BuiltinReports.ALL) Then
                                dictAllowNonPrincipals.Add(ar.IdentityReference.Value + BuiltinReports.ALL, AllowSpecialSysPermission)
                            Else
                                Dim strSpecialUserRights As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowNonPrincipals.TryGetValue(ar.IdentityReference.Value + BuiltinReports.ALL, strSpecialUserRights)
                                builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                dictAllowNonPrincipals(ar.IdentityReference.Value + BuiltinReports.ALL) = builder1.ToString
                                builder1 = Nothing
                                strSpecialUserRights = Nothing
                            End If
                        Else
                            ' Direct both-outcome user rules use "$ALLNI".
                            If Not dictAllowUserNI.ContainsKey(ar.IdentityReference.Value + "$ALLNI") Then
                                dictAllowUserNI.Add(ar.IdentityReference.Value + "$ALLNI", AllowSysRights)
                            Else
                                Dim strUserRights As String = String.Empty
                                Dim builder As New StringBuilder
                                dictAllowUserNI.TryGetValue(ar.IdentityReference.Value + "$ALLNI", strUserRights)
                                builder.Append(AllowSysRights).Append(strUserRights)
                                dictAllowUserNI(ar.IdentityReference.Value + "$ALLNI") = builder.ToString
                                builder = Nothing
                                strUserRights = Nothing
                            End If

                            ' Matching effective entry for the direct rule.
                            If Not dictAllowNonPrincipals.ContainsKey(ar.IdentityReference.Value + "$ALLNI") Then
                                dictAllowNonPrincipals.Add(ar.IdentityReference.Value + "$ALLNI", AllowSpecialSysPermission)
                            Else
                                Dim strSpecialUserRights As String = String.Empty
                                Dim builder1 As New StringBuilder
                                dictAllowNonPrincipals.TryGetValue(ar.IdentityReference.Value + "$ALLNI", strSpecialUserRights)
                                builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                dictAllowNonPrincipals(ar.IdentityReference.Value + "$ALLNI") = builder1.ToString
                                builder1 = Nothing
                                strSpecialUserRights = Nothing
                            End If
                        End If
                    ElseIf strIdentityType = "Well Known Sid" Then
                        ' The well-known SID is registered for a both-outcome rule before any
                        ' filtering.
                        If Not dictAllowGroupPrincipal.ContainsKey(ar.IdentityReference.Value) Then
                            dictAllowGroupPrincipal.Add(ar.IdentityReference.Value, ar.IdentityReference.Value)
                        End If
                        If ar.IsInherited = True Then

                            ' Only rules accepted by IsPermissionAppllicableAudit add "$ALL"
                            ' entries for a well-known SID.
                            If IsPermissionAppllicableAudit(ar) Then
                                If Not dictAllowDistinctName.ContainsKey(ar.IdentityReference.Value + BuiltinReports.ALL) Then
                                    dictAllowDistinctName.Add(ar.IdentityReference.Value + BuiltinReports.ALL, AllowSysRights)
                                Else
                                    Dim strUserRights As String = String.Empty
                                    Dim builder As New StringBuilder
                                    dictAllowDistinctName.TryGetValue(ar.IdentityReference.Value + BuiltinReports.ALL, strUserRights)
                                    builder.Append(AllowSysRights).Append(strUserRights)
                                    dictAllowDistinctName(ar.IdentityReference.Value + BuiltinReports.ALL) = builder.ToString
                                    builder = Nothing
                                    strUserRights = Nothing
                                End If
                            End If

                            If IsPermissionAppllicableAudit(ar) Then
                                ' The effective text goes under the same "$ALL" key if the test
                                ' passes again.
                                If Not dictAllowPermissionSysName.ContainsKey(ar.IdentityReference.Value + BuiltinReports.ALL) Then
                                    dictAllowPermissionSysName.Add(ar.IdentityReference.Value + BuiltinReports.ALL, AllowSpecialSysPermission)
                                Else
                                    Dim strSpecialUserRights As String = String.Empty
                                    Dim builder1 As New StringBuilder
                                    dictAllowPermissionSysName.TryGetValue(ar.IdentityReference.Value + BuiltinReports.ALL, strSpecialUserRights)
                                    builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                    dictAllowPermissionSysName(ar.IdentityReference.Value + BuiltinReports.ALL) = builder1.ToString
                                    builder1 = Nothing
                                    strSpecialUserRights = Nothing
                                End If
                            End If
                        Else
                            If IsPermissionAppllicableAudit(ar) Then
                                ' Direct both-outcome well-known rules take "$ALLNI".
                                If Not dictAllowDistinctName.ContainsKey(ar.IdentityReference.Value + "$ALLNI") Then
                                    dictAllowDistinctName.Add(ar.IdentityReference.Value + "$ALLNI", AllowSysRights)
                                Else
                                    Dim strUserRights As String = String.Empty
                                    Dim builder As New StringBuilder
                                    dictAllowDistinctName.TryGetValue(ar.IdentityReference.Value + "$ALLNI", strUserRights)
                                    builder.Append(AllowSysRights).Append(strUserRights)
                                    dictAllowDistinctName(ar.IdentityReference.Value + "$ALLNI") = builder.ToString
                                    builder = Nothing
                                    strUserRights = Nothing
                                End If
                            End If
                            If IsPermissionAppllicableAudit(ar) Then
                                ' Effective text for the direct well-known both-outcome rule.
                                If Not dictAllowPermissionSysName.ContainsKey(ar.IdentityReference.Value + "$ALLNI") Then
                                    dictAllowPermissionSysName.Add(ar.IdentityReference.Value + "$ALLNI", AllowSpecialSysPermission)
                                Else
                                    Dim strSpecialUserRights As String = String.Empty
                                    Dim builder1 As New StringBuilder
                                    dictAllowPermissionSysName.TryGetValue(ar.IdentityReference.Value + "$ALLNI", strSpecialUserRights)
                                    builder1.Append(AllowSpecialSysPermission).Append(strSpecialUserRights)
                                    dictAllowPermissionSysName(ar.IdentityReference.Value + "$ALLNI") = builder1.ToString
                                    builder1 = Nothing
                                    strSpecialUserRights = Nothing
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' mSearchAccounts must be assigned before this method runs; only its Count is read. A non-empty mSearchAccounts
            ' routes the results to SearchForSpecificUsersAuditFromDictionary, and an empty one to
            ' GetAllItemsPermissionFromDictionary. Both take the same arguments in the same order.
            If mSearchAccounts.Count > 0 Then
                ' The nine dictionaries are passed as three groups of names plus two rights forms:
                ' users, then groups, then well-known accounts. The sorter's parameter order must
                ' stay in step with this call.
                SearchForSpecificUsersAuditFromDictionary(dictAllowUser, dictAllowUserNI, dictAllowNonPrincipals, dictAllowGroupName, dictAllowGroup, dictAllowPermission, dictAllowGroupPrincipal, dictAllowDistinctName, dictAllowPermissionSysName, AccountType, SubAccountType, FolderPath, SubFilename, SubfolderName, TYPE_FOLDER)
            Else
                ' Both sorters receive the identical argument list. Adding or reordering a
                ' dictionary means changing both calls together with both sorters' parameter
                ' lists.
                GetAllItemsPermissionFromDictionary(dictAllowUser, dictAllowUserNI, dictAllowNonPrincipals, dictAllowGroupName, dictAllowGroup, dictAllowPermission, dictAllowGroupPrincipal, dictAllowDistinctName, dictAllowPermissionSysName, AccountType, SubAccountType, FolderPath, SubFilename, SubfolderName, TYPE_FOLDER)
            End If

        Catch ex As Exception
            ' The exception is logged and not rethrown, so the caller carries on to the next
            ' folder. Any dictionaries filled before the failure are dropped without being handed
            ' to the sorter.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperateBasicandSpecialPermFromAceListForFolder")
        Finally
            ' The Finally runs after success and after a logged failure alike. It only clears
            ' local references, which would be released when the Sub returns anyway.
            dictAllowDistinctName = Nothing
            dictAllowGroupPrincipal = Nothing
            dictAllowUserNI = Nothing
            dictAllowUser = Nothing
            dictAllowGroup = Nothing
            dictAllowGroupName = Nothing
            ' If GetAccessControl threw, these are already Nothing, and assigning Nothing again
            ' has no effect.
            dacl = Nothing
            rulesauditbk = Nothing
            ' The string locals are cleared as well; none of them is read after this point.
            strIdentityType = Nothing
            strIdentity = Nothing
            FolderServerName = Nothing
            AllowSysRights = Nothing
            DenySysRights = Nothing
            currentUserName = Nothing
        End Try
    End Sub
#End Region

End Class
