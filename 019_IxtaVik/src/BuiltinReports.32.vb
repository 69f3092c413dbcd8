' Turns the audit rules on one file or folder into per-account text tables and passes them to a
' report. The method reads the path's SACL as SecurityIdentifier-based rules and asks
' TranslateAccountSid what kind of account each SID is. It renders each rule's FileSystemRights
' twice, once as basic and once as special-permission text. Those texts build up in nine
' dictionaries, three per account kind, keyed by SID plus a result-and-inheritance suffix. The
' dictionaries then go, with the server details, to one of two report methods, chosen by whether
' mSearchAccounts holds any entries. The instance's AssignedServerName is overwritten on every
' call, before anything else can fail.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports ARKWECommon

Partial Public Class BuiltinReports

#Region "Config File Read"
    ' <summary>
    ' These suffixes are appended to a SID string to build dictionary keys for inherited rules.
    ' The explicit-rule keys append "NI" to the same text as literals ("$SuccessNI", "$FailureNI",
    ' "$ALLNI"). Changing a constant here without changing the matching literals splits one SID's
    ' entries across unrelated keys.
    ' </summary>
    ' <summary>
    ' Suffix for rules that audit both success and failure at once.
    ' </summary>
    ' <summary>
    ' Suffix for rules that audit failures only.
    ' </summary>
#End Region

#Region "NTFS Aceslist report for file"

#Region "Core Functionalities for files/folder for server 2000"

    ''' <summary>
    ''' Sorts the audit entries (SACL) of one path into three account kinds: groups or aliases,
    ''' users, and well-known SIDs. Within each kind it splits them by audit result (success,
    ''' failure or both) and by inheritance. It then hands all nine dictionaries to the compliance
    ''' check, or to the plain report when no configuration is loaded. Any exception in the whole
    ''' chain, including inside the report calls, is logged and swallowed. Such a path therefore
    ''' yields no report output, and no error reaches the caller.
    ''' </summary>
    Private Sub SeperateBasicandSpecialPermFromAceFileListForConfiguration(ByRef strServerName As String, ByRef strServerGroup As String, ByRef rowList As String, ByRef strServerType As String, ByRef strServerOS As String)
        Dim objFileDirectorySecurity As FileSecurity = Nothing
        Dim objAuditRules As AuthorizationRuleCollection = Nothing
        ' The loop below branches only on the exact strings "Alias", "Group", "User" and "Well
        ' Known Sid" in this variable. Any other value, including the empty starting value, makes
        ' a rule fall through every branch. Its SID is then not even recorded in the seen-SID
        ' dictionaries.
        Dim memberType As String = String.Empty
        Dim DomainName As String = String.Empty
        ' Set once per call from the path and passed to TranslateAccountSid for every rule, so all
        ' SIDs on one path are resolved against the same computer name.
        Dim strComputerName As String = String.Empty
        ' Holds the basic-permission text of the rule being processed. It is overwritten at the
        ' top of each iteration and is the value stored in, or prepended to, the
        ' mKeyValueDictionary*All entries.
        Dim mlistString As String = String.Empty
        ' Special-permission text for the current rule. It is copied into PermissionBasic before
        ' any dictionary is touched, and that copy is what the SID* dictionaries receive.
        Dim mPermissionSpecial As String = String.Empty
        Dim mPermissionBasic As String = String.Empty
        Dim mAppliesTo As String = String.Empty
        ' Each account kind uses three dictionaries. One records which SIDs were seen, one holds
        ' the basic-permission text and one holds the special-permission text. The text
        ' dictionaries are keyed by SID plus a result and inheritance suffix.
        Dim mKeyValueDictionaryAppUserAll As New Dictionary(Of String, String)
        ' Basic-permission text for groups and aliases. Each SID can have up to six keys here, one
        ' per suffix: SUCCESS, FAILURE, ALL and their explicit "NI" forms. A group with both an
        ' inherited failure rule and an explicit success rule therefore has two separate entries.
        Dim mKeyValueDictionaryAppGrpAll As New Dictionary(Of String, String)
        ' Basic-permission text for well-known SIDs. Despite the name, it also receives failure
        ' and combined entries, but only for rules that pass IsPermissionAppllicableAudit.
        Dim mKeyValueDictionaryWellKnownSidSuccessAll As New Dictionary(Of String, String)
        ' Seen-set of user SIDs. Key and value are the same SID string, with one entry per user no
        ' matter how many rules name it or which audit result they carry.
        Dim mKeyValueDictionaryFailOrUser As New Dictionary(Of String, String)
        ' Seen-set of group and alias SIDs, filled the same way as the user set, from success,
        ' failure and combined rules alike.
        Dim mKeyValueDictionaryFailOrGrp As New Dictionary(Of String, String)
        ' Seen-set of well-known SIDs, keyed and valued by the SID string like the other two
        ' seen-sets.
        Dim mKeyValueDictionaryNotFound As New Dictionary(Of String, String)
        ' Despite their names, these three map by account kind, not by audit result.
        ' SIDKeyValueDictionarySuccess holds users, SIDKeyValueDictionaryAll holds groups, and
        ' SIDKeyValueDictionaryFailureOrUser holds well-known SIDs, for every audit result.
        Dim SIDKeyValueDictionarySuccess As New Dictionary(Of String, String)
        Dim SIDKeyValueDictionaryAll As New Dictionary(Of String, String)
        Dim SIDKeyValueDictionaryFailureOrUser As New Dictionary(Of String, String)

        ' An exception anywhere in this block, including on one rule partway through the loop,
        ' abandons the rules not yet visited and skips both report calls. The entries already
        ' collected for this path are then never used.
        Try
            ' rowList is the path itself, despite its name. The same string is passed to
            ' GetAccessControl and later to the report method as the item being reported.
            strComputerName = GetServerNameFromUNCPath(rowList)
            ' This is set before the ACL is read, so AssignedServerName names this path's server
            ' even when reading the ACL fails.
            Me.AssignedServerName = strComputerName
            ' Reading the Audit section requires the caller to hold the security privilege.
            ' Without it, this call throws and the Catch logs the error, so no report is produced
            ' for this path.
            objFileDirectorySecurity = File.GetAccessControl(rowList, AccessControlSections.Audit Or AccessControlSections.Owner)
            ' The first two arguments include both explicit and inherited rules. Without the
            ' second one, the IsInherited branches below would never be reached.
            objAuditRules = objFileDirectorySecurity.GetAuditRules(True, True, GetType(SecurityIdentifier))
            ' GetAuditRules on a FileSecurity yields FileSystemAuditRule objects. The loop's
            ' conversion to this type therefore succeeds and exposes FileSystemRights for the two
            ' rendering calls.
            Dim objAuditRule As FileSystemAuditRule
            ' Rules are visited in the order the collection returns them. Distinct keys never
            ' interact, so a different order changes only the concatenated text inside a key,
            ' never which keys exist. A path with no audit rules skips the loop, and all nine
            ' dictionaries reach the report call empty.
            For Each objAuditRule In objAuditRules
                ' The CType to SecurityIdentifier holds because GetAuditRules below was asked for
                ' SecurityIdentifier identities. Asking for NTAccount instead would make every
                ' cast in this loop throw. memberType and DomainName are declared outside the loop
                ' and are reused for each rule.
                TranslateAccountSid(CType(objAuditRule.IdentityReference, SecurityIdentifier), strComputerName, DomainName, memberType)
                ' Assigned only in the branches where a key already exists. Each merge creates a
                ' fresh builder, so no text carries over from one rule or key to another.
                Dim MBuilder As System.Text.StringBuilder
                ' The initializer runs on every iteration, so PermissionBasic starts empty for
                ' each rule before the ByRef call and the later overwrite.
                Dim PermissionBasic As String = String.Empty
                Dim IsSimplePerm As Boolean = False
                ' The Boolean and the ByRef string filled by this call are not read after the next
                ' lines.
                mlistString = InterpretAccessMaskBasicRights(objAuditRule.FileSystemRights, IsSimplePerm, PermissionBasic)
                ' Renders the same rule's FileSystemRights as special-permission text. The basic
                ' and special entries added for one rule therefore come from one rights value.
                mPermissionSpecial = InterpretAccesMaskEffectiveRights(objAuditRule.FileSystemRights)
                mPermissionBasic = mlistString
                ' From here on PermissionBasic holds the special-permission text, and that is what
                ' goes into the SID* dictionaries. Whatever InterpretAccessMaskBasicRights wrote
                ' into it through ByRef is replaced. The mKeyValueDictionary* maps receive
                ' mlistString instead.
                PermissionBasic = mPermissionSpecial
                ' AuditFlags is compared with =, not tested bit by bit. A rule flagged both
                ' Success and Failure skips this branch and the Failure branch and is handled only
                ' by the combined branch further down. A rule whose flags match none of the three
                ' branches adds nothing to any dictionary.
                If objAuditRule.AuditFlags = AuditFlags.Success Then
                    ' VB's Or evaluates both comparisons, which does no harm here because neither
                    ' has side effects. Groups and aliases share all three group dictionaries and
                    ' memberType is not stored, so afterwards an alias cannot be told apart from a
                    ' group.
                    If memberType = "Alias" Or memberType = "Group" Then

                        ' Records each distinct group or alias SID once, whatever its audit flags
                        ' or inheritance. The key and the value are both the SID string. The
                        ' ContainsKey guard is needed because several rules for the same SID would
                        ' otherwise make Add throw.
                        If Not mKeyValueDictionaryFailOrGrp.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            mKeyValueDictionaryFailOrGrp.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If
                        ' Inherited and explicit rules are kept apart by key suffix. Inherited
                        ' rules use SUCCESS; explicit ones use "$SuccessNI". The same SID can
                        ' therefore have both "S-1-5-32-545$Success" and "S-1-5-32-545$SuccessNI"
                        ' in one dictionary.
                        If objAuditRule.IsInherited Then
                            ' For an inherited group success rule, the key is the SID string
                            ' followed by SUCCESS. A Dictionary(Of String, String) built with no
                            ' comparer compares keys ordinally. The suffix must therefore match
                            ' exactly, including case, wherever these keys are built or looked up.
                            If Not mKeyValueDictionaryAppGrpAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) Then
                                ' The first rule for a key stores its text unchanged. A second Add
                                ' for the same key would throw, which is why the ContainsKey test
                                ' comes first.
                                mKeyValueDictionaryAppGrpAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, mlistString)
                            Else
                                ' The empty initial value is always replaced. This branch runs
                                ' only after ContainsKey found the key, so TryGetValue cannot fail
                                ' here.
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppGrpAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, CurrentValue)
                                ' The new rule's text goes in front of the stored text, with no
                                ' separator. For example, two inherited success rules for one
                                ' group, yielding "A" and then "B", leave "BA" under that key.
                                ' Keep prepend order and the missing separator consistent across
                                ' all branches, because every merge below follows the same
                                ' pattern.
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                ' Assigning through the indexer replaces the stored value with the
                                ' merged text. Calling Add here would throw, because the key
                                ' already exists.
                                mKeyValueDictionaryAppGrpAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) = MBuilder.ToString
                                ' Clearing the builder and the local only drops this method's
                                ' references; the merged string is already stored in the
                                ' dictionary.
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' For groups, this dictionary and mKeyValueDictionaryAppGrpAll always
                            ' receive the same keys from the same rules, because every group
                            ' branch adds to both. A key present in one is present in the other,
                            ' with basic text in the first and special text here.
                            If Not SIDKeyValueDictionaryAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) Then
                                ' A first special-permission entry for this key is stored as is,
                                ' mirroring the basic entry just above.
                                SIDKeyValueDictionaryAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionaryAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, CurrentValue)
                                ' Same prepend-and-concatenate merge as for the basic text,
                                ' applied here to the special-permission text.
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                ' Writes the merged special text back. The basic entry for the
                                ' same key was updated just above from the same rule, so both stay
                                ' in step rule by rule.
                                SIDKeyValueDictionaryAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        Else
                            ' Explicit group success rule. Apart from the key, this block is
                            ' identical to the inherited one. An inherited rule and an explicit
                            ' rule for one group therefore never merge into one string.
                            If Not mKeyValueDictionaryAppGrpAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") Then
                                ' The first explicit success rule for the group stores its basic
                                ' text under the "$SuccessNI" key unchanged.
                                mKeyValueDictionaryAppGrpAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppGrpAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppGrpAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Special text for the explicit success key, so this key also exists
                            ' in both group text dictionaries.
                            If Not SIDKeyValueDictionaryAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") Then
                                SIDKeyValueDictionaryAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionaryAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionaryAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If

                        End If
                    ElseIf memberType = "User" Then
                        ' Users are recorded in mKeyValueDictionaryFailOrUser for every audit
                        ' result, not only for failures. Their text goes to
                        ' mKeyValueDictionaryAppUserAll and SIDKeyValueDictionarySuccess.
                        If Not mKeyValueDictionaryFailOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            ' Key and value are both the SID string, as in the group seen-set, and
                            ' the ContainsKey guard keeps one entry per user.
                            mKeyValueDictionaryFailOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If
                        ' IsInherited is read per rule. A user with both an inherited and an
                        ' explicit success rule therefore gets both the SUCCESS key and the
                        ' "$SuccessNI" key.
                        If objAuditRule.IsInherited Then
                            ' User basic text goes to mKeyValueDictionaryAppUserAll. The key
                            ' layout and the prepend merge match the group branch; only the target
                            ' dictionaries differ.
                            If Not mKeyValueDictionaryAppUserAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) Then
                                mKeyValueDictionaryAppUserAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppUserAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                ' The merge works as in the group branch: an existing "R1"
                                ' followed by a new rule's "R2" gives "R2R1" under the SID plus
                                ' SUCCESS.
                                mKeyValueDictionaryAppUserAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' User special text goes to SIDKeyValueDictionarySuccess. As with
                            ' groups, every user branch adds to both user text dictionaries, so
                            ' their key sets are always equal.
                            If Not SIDKeyValueDictionarySuccess.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) Then
                                SIDKeyValueDictionarySuccess.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionarySuccess.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionarySuccess(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        Else
                            ' Explicit user success rule, keyed with "$SuccessNI" and merged the
                            ' same way.
                            If Not mKeyValueDictionaryAppUserAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") Then
                                mKeyValueDictionaryAppUserAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppUserAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppUserAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Paired special entry for the explicit user success key.
                            If Not SIDKeyValueDictionarySuccess.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") Then
                                SIDKeyValueDictionarySuccess.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionarySuccess.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionarySuccess(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        End If
                    ElseIf memberType = "Well Known Sid" Then
                        ' Well-known SIDs are recorded here before the applicability check, so
                        ' every well-known SID on the path appears in this dictionary.
                        If Not mKeyValueDictionaryNotFound.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            mKeyValueDictionaryNotFound.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If
                        If objAuditRule.IsInherited Then
                            ' Well-known SIDs are filtered through IsPermissionAppllicableAudit,
                            ' while groups and users are stored unfiltered. The SID was already
                            ' added to mKeyValueDictionaryNotFound above. So that dictionary can
                            ' list a well-known SID that has no entry in
                            ' mKeyValueDictionaryWellKnownSidSuccessAll or
                            ' SIDKeyValueDictionaryFailureOrUser.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                ' Basic text for an applicable inherited well-known success rule,
                                ' stored or merged under the SID plus SUCCESS exactly as for
                                ' groups.
                                If Not mKeyValueDictionaryWellKnownSidSuccessAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) Then
                                    mKeyValueDictionaryWellKnownSidSuccessAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, mlistString)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    mKeyValueDictionaryWellKnownSidSuccessAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, CurrentValue)
                                    MBuilder.Append(mlistString).Append(CurrentValue)
                                    mKeyValueDictionaryWellKnownSidSuccessAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                            ' This repeats the check from the block above. It decides whether the
                            ' special-permission text is stored as well, so both entries for a
                            ' well-known SID are present together or both absent.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not SIDKeyValueDictionaryFailureOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) Then
                                    SIDKeyValueDictionaryFailureOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, PermissionBasic)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    SIDKeyValueDictionaryFailureOrUser.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS, CurrentValue)
                                    MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                    SIDKeyValueDictionaryFailureOrUser(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + SUCCESS) = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                        Else
                            ' Explicit well-known success rule, filtered in the same way and keyed
                            ' with "$SuccessNI".
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not mKeyValueDictionaryWellKnownSidSuccessAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") Then
                                    mKeyValueDictionaryWellKnownSidSuccessAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", mlistString)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    mKeyValueDictionaryWellKnownSidSuccessAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", CurrentValue)
                                    MBuilder.Append(mlistString).Append(CurrentValue)
                                    mKeyValueDictionaryWellKnownSidSuccessAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not SIDKeyValueDictionaryFailureOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") Then
                                    SIDKeyValueDictionaryFailureOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", PermissionBasic)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    SIDKeyValueDictionaryFailureOrUser.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI", CurrentValue)
                                    MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                    SIDKeyValueDictionaryFailureOrUser(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$SuccessNI") = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                        End If
                    End If
                ElseIf objAuditRule.AuditFlags = AuditFlags.Failure Then

                    ' Failure rules reuse the same dictionaries as success rules and differ only
                    ' in the key suffix (FAILURE or "$FailureNI").
                    If memberType = "Alias" Or memberType = "Group" Then
                        ' This is the same group seen-set as in the success branch. A group with
                        ' both success and failure rules is therefore recorded only once.
                        If Not mKeyValueDictionaryFailOrGrp.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            mKeyValueDictionaryFailOrGrp.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If
                        If objAuditRule.IsInherited Then
                            ' For an inherited group failure rule, the key is the SID plus
                            ' FAILURE. One inherited success rule and one inherited failure rule
                            ' for the same group yield two entries, under SUCCESS and FAILURE, not
                            ' one concatenated string.
                            If Not mKeyValueDictionaryAppGrpAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) Then
                                mKeyValueDictionaryAppGrpAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppGrpAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppGrpAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Special text under the failure key, paired with the basic entry
                            ' above, so the two group text dictionaries keep equal key sets.
                            If Not SIDKeyValueDictionaryAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) Then
                                SIDKeyValueDictionaryAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionaryAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionaryAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        Else
                            ' Explicit group failure rules use the literal "$FailureNI" suffix,
                            ' kept apart from the inherited FAILURE key.
                            If Not mKeyValueDictionaryAppGrpAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") Then
                                mKeyValueDictionaryAppGrpAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppGrpAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppGrpAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Special text for the explicit failure key of the group.
                            If Not SIDKeyValueDictionaryAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") Then
                                SIDKeyValueDictionaryAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionaryAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionaryAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        End If

                    ElseIf memberType = "User" Then
                        ' Users also reach this set from failure rules. Whichever branch meets a
                        ' user first adds the SID, and later branches find it already present.
                        If Not mKeyValueDictionaryFailOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            mKeyValueDictionaryFailOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If
                        If objAuditRule.IsInherited Then
                            ' Inherited user failure text goes to the same user dictionary as
                            ' success text, under the FAILURE key.
                            If Not mKeyValueDictionaryAppUserAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) Then
                                mKeyValueDictionaryAppUserAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppUserAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppUserAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' SIDKeyValueDictionarySuccess receives failure entries too. Its keys,
                            ' not its name, tell success from failure.
                            If Not SIDKeyValueDictionarySuccess.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) Then
                                SIDKeyValueDictionarySuccess.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionarySuccess.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionarySuccess(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        Else
                            ' Explicit user failure rule, keyed with "$FailureNI" in the user
                            ' basic dictionary.
                            If Not mKeyValueDictionaryAppUserAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") Then
                                mKeyValueDictionaryAppUserAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppUserAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppUserAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Paired special entry for the explicit user failure key.
                            If Not SIDKeyValueDictionarySuccess.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") Then
                                SIDKeyValueDictionarySuccess.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionarySuccess.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionarySuccess(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        End If

                    ElseIf memberType = "Well Known Sid" Then

                        ' Recorded before the inheritance and applicability tests, as in the
                        ' success branch. A well-known SID whose rules are all rejected still
                        ' appears here.
                        If Not mKeyValueDictionaryNotFound.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            mKeyValueDictionaryNotFound.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If

                        If objAuditRule.IsInherited Then

                            ' Inherited well-known failure rules are stored only when
                            ' IsPermissionAppllicableAudit accepts the rule.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                ' Basic text under the SID plus FAILURE in the well-known
                                ' dictionary. The dictionary's name says Success, but it holds
                                ' every result.
                                If Not mKeyValueDictionaryWellKnownSidSuccessAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) Then
                                    mKeyValueDictionaryWellKnownSidSuccessAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, mlistString)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    mKeyValueDictionaryWellKnownSidSuccessAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, CurrentValue)
                                    MBuilder.Append(mlistString).Append(CurrentValue)
                                    mKeyValueDictionaryWellKnownSidSuccessAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                            ' A second call for the same rule decides the special-text entry,
                            ' mirroring the paired checks in the success branch.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not SIDKeyValueDictionaryFailureOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) Then
                                    SIDKeyValueDictionaryFailureOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, PermissionBasic)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    SIDKeyValueDictionaryFailureOrUser.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE, CurrentValue)
                                    MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                    SIDKeyValueDictionaryFailureOrUser(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + FAILURE) = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                        Else
                            ' Explicit well-known failure rule, filtered and keyed with
                            ' "$FailureNI".
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not mKeyValueDictionaryWellKnownSidSuccessAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") Then
                                    mKeyValueDictionaryWellKnownSidSuccessAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", mlistString)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    mKeyValueDictionaryWellKnownSidSuccessAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", CurrentValue)
                                    MBuilder.Append(mlistString).Append(CurrentValue)
                                    mKeyValueDictionaryWellKnownSidSuccessAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If

                            ' Paired special entry for the explicit well-known failure key, under
                            ' the same filter.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not SIDKeyValueDictionaryFailureOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") Then
                                    SIDKeyValueDictionaryFailureOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", PermissionBasic)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    SIDKeyValueDictionaryFailureOrUser.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI", CurrentValue)
                                    MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                    SIDKeyValueDictionaryFailureOrUser(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$FailureNI") = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                        End If
                    End If
                ElseIf objAuditRule.AuditFlags = (AuditFlags.Success Or AuditFlags.Failure) Then
                    ' Rules that audit both success and failure are stored under the $ALL / $ALLNI
                    ' suffixes, never under $Success or $Failure. A reader looking for a success
                    ' entry for a SID must also check $ALL.
                    If memberType = "Alias" Or memberType = "Group" Then
                        ' Groups named by a combined rule join the same seen-set as those named by
                        ' single-result rules.
                        If Not mKeyValueDictionaryFailOrGrp.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            mKeyValueDictionaryFailOrGrp.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If
                        If objAuditRule.IsInherited Then
                            ' A group with an inherited success-only rule and an inherited
                            ' combined rule ends up with separate SUCCESS and ALL entries, one per
                            ' rule.
                            If Not mKeyValueDictionaryAppGrpAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) Then
                                mKeyValueDictionaryAppGrpAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppGrpAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, CurrentValue)
                                ' For example, two inherited combined rules for one group whose
                                ' basic texts are "R1" and then "R2" leave "R2R1" under the SID
                                ' plus ALL.
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppGrpAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Special text under the ALL key, keeping the two group text
                            ' dictionaries' key sets equal.
                            If Not SIDKeyValueDictionaryAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) Then
                                SIDKeyValueDictionaryAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionaryAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionaryAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        Else
                            ' Explicit combined group rule, keyed with the literal "$ALLNI".
                            If Not mKeyValueDictionaryAppGrpAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") Then
                                mKeyValueDictionaryAppGrpAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppGrpAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppGrpAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Paired special entry for the explicit combined group key.
                            If Not SIDKeyValueDictionaryAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") Then
                                SIDKeyValueDictionaryAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionaryAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionaryAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        End If

                    ElseIf memberType = "User" Then
                        ' User seen-set entry for a combined rule, guarded like the success and
                        ' failure branches.
                        If Not mKeyValueDictionaryFailOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            mKeyValueDictionaryFailOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If
                        If objAuditRule.IsInherited Then
                            ' Inherited combined user rule, merged under the ALL key in the user
                            ' basic dictionary.
                            If Not mKeyValueDictionaryAppUserAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) Then
                                mKeyValueDictionaryAppUserAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppUserAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppUserAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Special text under the same ALL key in SIDKeyValueDictionarySuccess.
                            If Not SIDKeyValueDictionarySuccess.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) Then
                                SIDKeyValueDictionarySuccess.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionarySuccess.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionarySuccess(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        Else
                            ' Explicit combined user rule, keyed with "$ALLNI".
                            If Not mKeyValueDictionaryAppUserAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") Then
                                mKeyValueDictionaryAppUserAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", mlistString)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                mKeyValueDictionaryAppUserAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", CurrentValue)
                                MBuilder.Append(mlistString).Append(CurrentValue)
                                mKeyValueDictionaryAppUserAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                            ' Paired special entry for the explicit combined user key.
                            If Not SIDKeyValueDictionarySuccess.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") Then
                                SIDKeyValueDictionarySuccess.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", PermissionBasic)
                            Else
                                Dim CurrentValue As String = String.Empty
                                MBuilder = New System.Text.StringBuilder
                                SIDKeyValueDictionarySuccess.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", CurrentValue)
                                MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                SIDKeyValueDictionarySuccess(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") = MBuilder.ToString
                                MBuilder = Nothing
                                CurrentValue = Nothing
                            End If
                        End If
                    ElseIf memberType = "Well Known Sid" Then
                        ' Well-known seen-set entry, added before filtering, as for the other two
                        ' audit results.
                        If Not mKeyValueDictionaryNotFound.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value) Then
                            mKeyValueDictionaryNotFound.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value, CType(objAuditRule.IdentityReference, SecurityIdentifier).Value)
                        End If
                        If objAuditRule.IsInherited Then
                            ' Inherited combined well-known rule, stored only if
                            ' IsPermissionAppllicableAudit accepts it.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not mKeyValueDictionaryWellKnownSidSuccessAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) Then
                                    mKeyValueDictionaryWellKnownSidSuccessAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, mlistString)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    mKeyValueDictionaryWellKnownSidSuccessAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, CurrentValue)
                                    MBuilder.Append(mlistString).Append(CurrentValue)
                                    mKeyValueDictionaryWellKnownSidSuccessAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If

                            ' Special text for the same ALL key, under the same filter as the
                            ' basic text above.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not SIDKeyValueDictionaryFailureOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) Then
                                    SIDKeyValueDictionaryFailureOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, PermissionBasic)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    SIDKeyValueDictionaryFailureOrUser.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL, CurrentValue)
                                    MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                    SIDKeyValueDictionaryFailureOrUser(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + ALL) = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                        Else
                            ' Explicit combined well-known rule, keyed with "$ALLNI" and filtered
                            ' the same way.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not mKeyValueDictionaryWellKnownSidSuccessAll.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") Then
                                    mKeyValueDictionaryWellKnownSidSuccessAll.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", mlistString)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    mKeyValueDictionaryWellKnownSidSuccessAll.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", CurrentValue)
                                    MBuilder.Append(mlistString).Append(CurrentValue)
                                    mKeyValueDictionaryWellKnownSidSuccessAll(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If

                            ' Paired special entry for the explicit combined well-known key.
                            If IsPermissionAppllicableAudit(objAuditRule) Then
                                If Not SIDKeyValueDictionaryFailureOrUser.ContainsKey(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") Then
                                    SIDKeyValueDictionaryFailureOrUser.Add(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", PermissionBasic)
                                Else
                                    Dim CurrentValue As String = String.Empty
                                    MBuilder = New System.Text.StringBuilder
                                    SIDKeyValueDictionaryFailureOrUser.TryGetValue(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI", CurrentValue)
                                    MBuilder.Append(PermissionBasic).Append(CurrentValue)
                                    SIDKeyValueDictionaryFailureOrUser(CType(objAuditRule.IdentityReference, SecurityIdentifier).Value + "$ALLNI") = MBuilder.ToString
                                    MBuilder = Nothing
                                    CurrentValue = Nothing
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' mSearchAccounts holds the accounts to search that SearchShareFileAuditPermissions read. An empty
            ' dictionary selects the plain report, not the compliance check.
            If mSearchAccounts.Count > 0 Then
                ' Both report calls take the same nine dictionaries in the same order, so the two
                ' argument lists must be changed together. TYPE_FILE tells the receiver that the
                ' entries come from a file or folder.
                Me.SearchForSpecificUsersAuditFromDictionary(mKeyValueDictionaryFailOrUser, mKeyValueDictionaryAppUserAll, SIDKeyValueDictionarySuccess, mKeyValueDictionaryFailOrGrp, mKeyValueDictionaryAppGrpAll, SIDKeyValueDictionaryAll,
                                mKeyValueDictionaryNotFound, mKeyValueDictionaryWellKnownSidSuccessAll, SIDKeyValueDictionaryFailureOrUser, strServerName, strServerGroup, rowList,
                                strServerType, strServerOS, TYPE_FILE)
            Else
                ' The arguments run users first (seen-set, basic text, special text), then groups
                ' and aliases, then well-known SIDs. After them come the server name, server
                ' group, path, server type, OS and TYPE_FILE. Each dictionary is always created,
                ' so a kind with no rules is passed as an empty dictionary, not Nothing.
                Me.GetAllItemsPermissionFromDictionary(mKeyValueDictionaryFailOrUser, mKeyValueDictionaryAppUserAll, SIDKeyValueDictionarySuccess, mKeyValueDictionaryFailOrGrp, mKeyValueDictionaryAppGrpAll, SIDKeyValueDictionaryAll,
                                               mKeyValueDictionaryNotFound, mKeyValueDictionaryWellKnownSidSuccessAll, SIDKeyValueDictionaryFailureOrUser, strServerName, strServerGroup, rowList,
                                               strServerType, strServerOS, TYPE_FILE)
            End If

        Catch ex As Exception
            ' Err.Number and Err.Description reflect the exception caught here. The method name
            ' string is the one passed to the log, so rename it along with the method.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperateBasicandSpecialPermFromAceFileListForFile")
        Finally
            ' Only references are cleared here. The dictionaries have already been passed to the
            ' report call, which finished before this runs.
            mKeyValueDictionaryWellKnownSidSuccessAll = Nothing
            mKeyValueDictionaryNotFound = Nothing
            mKeyValueDictionaryAppUserAll = Nothing
            mKeyValueDictionaryFailOrUser = Nothing
            mKeyValueDictionaryAppGrpAll = Nothing
            mKeyValueDictionaryFailOrGrp = Nothing
            ' When GetAccessControl threw, these two are still Nothing at this point, and
            ' assigning Nothing again does no harm.
            objFileDirectorySecurity = Nothing
            objAuditRules = Nothing
            memberType = Nothing
            DomainName = Nothing
            strComputerName = Nothing
            mlistString = Nothing
            mPermissionBasic = Nothing
            mAppliesTo = Nothing
        End Try
    End Sub
#End Region

#End Region

#Region "User Rights Assignment"

    ''' <summary>
    ''' A non-empty dictionary routes the collected audit rights to the compliance check; an empty
    ''' one routes them to the plain security report.
    ''' </summary>
    Private m_BuiltinReportsConfig As Dictionary(Of String, List(Of String))
#End Region
End Class
