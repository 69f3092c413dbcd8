' Computes the effective NTFS rights that each account has on one folder for the built-in
' permission reports, and writes rows to the report table.
' SeperateUserAndGroupsFromAceListUsingDictionary reads the folder's access rules. It sorts them
' by trustee kind into account lists and into permission buckets keyed by SID plus an allow/deny,
' inherited/explicit suffix. For Report224 it also seeds the searched accounts.
' GetUsersEffectivePermissionFromDictionary merges group and well-known rights into each user and
' builds the inheritance text, then hands users to StoreEffectivePermissionForUser and groups and
' well-known SIDs to StoreEffectivePermission. Both store methods reduce the four buckets to one
' '#'-separated list and write one row per right, a single Full control row, or a blank row, to
' Cassandra directly or to SQL Server through a bulk insert; AssignedServerName, set first from
' the UNC path, is shared by every later translation and write.
Imports System.DirectoryServices
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Principal
Imports IxtaVik.ADAccount
Imports System.DirectoryServices.AccountManagement
Imports System.Management
Imports System.Text
Imports ARKWECommon

Imports System.Security.AccessControl

Partial Public Class BuiltinReports

    ''' <summary>
    ''' Passed unchanged as the table argument of every StoreFileSecuirty,
    ''' CreateFileSecBulkInsertQuery and InsertBulkFileSecurity call below, so it has to name the
    ''' target table before any of these methods run.
    ''' </summary>
    Private mReportTableName As String
    ' <summary>
    ' Suffix for inherited allow text in a permission key; explicit rules use the literal
    ' "$AllowNI" and "$DenyNI".
    ' </summary>
    ' <summary>
    ' Compared case-insensitively against resolved names to detect a SID that could not be
    ' translated.
    ' </summary>
    ''' <summary>
    ''' SID keys of accounts to resolve for Report224; each list's first entry is tried as the
    ''' domain for the lookup. It is read here, not filled.
    ''' </summary>
    Private mUnresolvedAccountList As Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Entry point for one folder: collects the folder's access rules into six local dictionaries
    ''' and passes them to GetUsersEffectivePermissionFromDictionary, which does all the storing.
    ''' Three list dictionaries record which SIDs were seen as users, as groups (Alias or Group) or
    ''' as well-known SIDs. Three permission dictionaries hold rights text under keys of SID plus
    ''' one of four suffixes. Any exception reaching this Try is logged and swallowed, so the caller
    ''' gets no signal that a folder produced no rows.
    ''' </summary>
    Private Sub SeperateUserAndGroupsFromAceListUsingDictionary(ByRef pDomainName As String,
                                                                ByRef pServerName As String,
                                                                ByRef pFolderPath As String,
                                                                ByRef pAccountDomainName As String,
                                                                ByRef pAdditionalInfo As String)

        Dim mDirectorySecurity As DirectorySecurity = Nothing
        Dim mAuthorizationRuleCollection As AuthorizationRuleCollection = Nothing
        Dim mDirAccessRule As FileSystemAccessRule
        Dim mTrusteeType As String = String.Empty
        Dim mTrusteeName As String = String.Empty
        Dim mServerName As String = String.Empty
        Dim mAccessMask As String = String.Empty
        Dim mPermission As String = String.Empty
        Dim mInheritance As String = String.Empty

        ' Permission dictionaries: the key is the trustee SID string plus a suffix, ALLOW or DENY
        ' for inherited rules and "$AllowNI" or "$DenyNI" for explicit ones; the value is the
        ' accumulated rights text for that bucket.
        Dim mDicUserPermission As New Dictionary(Of String, String)
        Dim mDicGroupPermission As New Dictionary(Of String, String)
        Dim mDicWellKnownSidPermission As New Dictionary(Of String, String)
        ' The list dictionaries are used as sets, and downstream only their Keys are read. The
        ' value is the SID itself for rule trustees and "NEXP" for accounts added only by the
        ' Report224 search.
        Dim mUserDicList As New Dictionary(Of String, String)
        Dim mGroupDicList As New Dictionary(Of String, String)
        Dim mWellKnownSidDicList As New Dictionary(Of String, String)
        Dim mAllowDeny As String = String.Empty
        Dim mResolvedUsers As New Dictionary(Of String, String)

        Try
            ' AssignedServerName is set before anything else because TranslateAccountSid in both
            ' store methods, and every row they write, use it as the server.
            mServerName = GetServerNameFromUNCPath(pFolderPath)
            AssignedServerName = mServerName

            ' Both explicit and inherited rules are requested, with identities as
            ' SecurityIdentifier, so every IdentityReference.Value used as a key below is a SID
            ' string such as S-1-5-11 rather than an account name. A missing folder or a denied
            ' read throws here and ends the method through the Catch, and nothing is written.
            mDirectorySecurity = Directory.GetAccessControl(pFolderPath)
            mAuthorizationRuleCollection = mDirectorySecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            ' Each rule is handled on its own, so one SID with several rules can fill several of
            ' its four buckets.
            For Each mDirAccessRule In mAuthorizationRuleCollection
                ' The translated name is not used in this loop; only mTrusteeType matters, because
                ' it picks the branch. A type other than Alias, Group, User or Well Known Sid
                ' falls through both Select Case blocks, so that rule is dropped and its SID never
                ' reaches any list.
                TranslateAccountSid(CType(mDirAccessRule.IdentityReference, SecurityIdentifier), mServerName, mTrusteeName, mTrusteeType)

                ' When the same key already has text, the new text is put in front of the old with
                ' no separator added. Rules R1 then R2 for one key therefore give text(R2)
                ' followed by text(R1). Repeats are removed later by
                ' RemoveRepeatedPermissionsFromString.
                mAccessMask = InterpretAccesMaskEffectiveRights(mDirAccessRule.FileSystemRights)

                mPermission = mAccessMask
                ''ALLOW LOGIC
                If mDirAccessRule.AccessControlType = AccessControlType.Allow Then
                    Select Case mTrusteeType
                        Case "Alias", "Group"
                            'IF GROUP IS NOT IN GROUP DICTIONARY THE ADD IT ''
                            If mGroupDicList.ContainsKey(mDirAccessRule.IdentityReference.Value) = False Then
                                mGroupDicList.Add(mDirAccessRule.IdentityReference.Value, mDirAccessRule.IdentityReference.Value)
                            End If
                            ' Inherited rules go to the ALLOW bucket and explicit ones to
                            ' "$AllowNI". The store methods apply the inherited deny only to
                            ' inherited allow, but apply the explicit deny to both.
                            If mDirAccessRule.IsInherited = True Then
                                If mDicGroupPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + ALLOW) = False Then
                                    mDicGroupPermission.Add(mDirAccessRule.IdentityReference.Value + ALLOW, mAccessMask)
                                Else
                                    ' Append case: read the current text, put the new mask in
                                    ' front, and write it back through the indexer, which replaces
                                    ' the value of an existing key.
                                    Dim mTempString As String = String.Empty
                                    Dim mSB As New Text.StringBuilder


                                    mDicGroupPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + ALLOW, mTempString)
                                    mSB.Append(mAccessMask).Append(mTempString)

                                    mDicGroupPermission(mDirAccessRule.IdentityReference.Value + ALLOW) = mSB.ToString

                                    mSB = Nothing
                                    mTempString = Nothing
                                End If
                            Else
                                ' The Report224 seeding below adds a "$AllowNI" key only for SIDs
                                ' not already listed, so it never overwrites text stored here.
                                If mDicGroupPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + "$AllowNI") = False Then
                                    mDicGroupPermission.Add(mDirAccessRule.IdentityReference.Value + "$AllowNI", mAccessMask)

                                Else
                                    Dim mTempString As String = String.Empty
                                    Dim mSB As New Text.StringBuilder


                                    mDicGroupPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + "$AllowNI", mTempString)
                                    mSB.Append(mAccessMask).Append(mTempString)

                                    mDicGroupPermission(mDirAccessRule.IdentityReference.Value + "$AllowNI") = mSB.ToString

                                    mSB = Nothing
                                    mTempString = Nothing
                                End If
                            End If
                        ' Users are kept apart from groups because only users are evaluated
                        ' against group membership later; groups are stored with their own rights
                        ' only.
                        Case "User"

                            'IF USER IS NOT IN USER DICTIONARY THE ADD IT ''
                            If mUserDicList.ContainsKey(mDirAccessRule.IdentityReference.Value) = False Then
                                mUserDicList.Add(mDirAccessRule.IdentityReference.Value, mDirAccessRule.IdentityReference.Value)
                            End If


                            If mDirAccessRule.IsInherited = True Then
                                If mDicUserPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + ALLOW) = False Then
                                    mDicUserPermission.Add(mDirAccessRule.IdentityReference.Value + ALLOW, mAccessMask)
                                Else
                                    Dim mTempString As String = String.Empty
                                    Dim mSB As New Text.StringBuilder


                                    mDicUserPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + ALLOW, mTempString)
                                    mSB.Append(mAccessMask).Append(mTempString)

                                    mDicUserPermission(mDirAccessRule.IdentityReference.Value + ALLOW) = mSB.ToString

                                    mSB = Nothing
                                    mTempString = Nothing
                                End If
                            Else
                                If mDicUserPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + "$AllowNI") = False Then
                                    mDicUserPermission.Add(mDirAccessRule.IdentityReference.Value + "$AllowNI", mAccessMask)

                                Else
                                    Dim mTempString As String = String.Empty
                                    Dim mSB As New Text.StringBuilder


                                    mDicUserPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + "$AllowNI", mTempString)
                                    mSB.Append(mAccessMask).Append(mTempString)

                                    mDicUserPermission(mDirAccessRule.IdentityReference.Value + "$AllowNI") = mSB.ToString

                                    mSB = Nothing
                                    mTempString = Nothing
                                End If
                            End If

                        ' Well-known SIDs are kept apart because only S-1-5-11 and S-1-1-0 among
                        ' them are later merged into users.
                        Case "Well Known Sid"

                            'IF ACCOUNT IS NOT IN WELL KNOWN SID DICTIONARY THE ADD IT ''
                            If mWellKnownSidDicList.ContainsKey(mDirAccessRule.IdentityReference.Value) = False Then
                                mWellKnownSidDicList.Add(mDirAccessRule.IdentityReference.Value, mDirAccessRule.IdentityReference.Value)
                            End If

                            If mDirAccessRule.IsInherited = True Then
                                ' A well-known SID rule is kept only when IsPermissionAppllicable
                                ' accepts it. The SID was still added to mWellKnownSidDicList
                                ' above, so a rejected rule leaves a listed SID with no bucket,
                                ' and StoreEffectivePermission then reads all its buckets as
                                ' Nothing.
                                If IsPermissionAppllicable(mDirAccessRule) = True Then
                                    If mDicWellKnownSidPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + ALLOW) = False Then
                                        mDicWellKnownSidPermission.Add(mDirAccessRule.IdentityReference.Value + ALLOW, mAccessMask)
                                    Else
                                        Dim mTempString As String = String.Empty
                                        Dim mSB As New Text.StringBuilder


                                        mDicWellKnownSidPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + ALLOW, mTempString)
                                        mSB.Append(mAccessMask).Append(mTempString)

                                        mDicWellKnownSidPermission(mDirAccessRule.IdentityReference.Value + ALLOW) = mSB.ToString

                                        mSB = Nothing
                                        mTempString = Nothing
                                    End If
                                End If
                            Else
                                If IsPermissionAppllicable(mDirAccessRule) = True Then
                                    If mDicWellKnownSidPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + "$AllowNI") = False Then
                                        mDicWellKnownSidPermission.Add(mDirAccessRule.IdentityReference.Value + "$AllowNI", mAccessMask)

                                    Else
                                        Dim mTempString As String = String.Empty
                                        Dim mSB As New Text.StringBuilder


                                        mDicWellKnownSidPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + "$AllowNI", mTempString)
                                        mSB.Append(mAccessMask).Append(mTempString)

                                        mDicWellKnownSidPermission(mDirAccessRule.IdentityReference.Value + "$AllowNI") = mSB.ToString

                                        mSB = Nothing
                                        mTempString = Nothing
                                    End If
                                End If
                            End If
                    End Select
                    ''END OF ALLOW LOGIC
                Else
                    ' Deny branch: the same bucketing, with DENY for inherited rules and "$DenyNI"
                    ' for explicit rules.
                    Select Case mTrusteeType
                        Case "Alias", "Group"
                            'IF GROUP IS NOT IN GROUP DICTIONARY THE ADD IT ''
                            If mGroupDicList.ContainsKey(mDirAccessRule.IdentityReference.Value) = False Then
                                mGroupDicList.Add(mDirAccessRule.IdentityReference.Value, mDirAccessRule.IdentityReference.Value)
                            End If
                            If mDirAccessRule.IsInherited = True Then
                                If mDicGroupPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + DENY) = False Then
                                    mDicGroupPermission.Add(mDirAccessRule.IdentityReference.Value + DENY, mAccessMask)
                                Else

                                    Dim mTempString As String = String.Empty
                                    Dim mSB As New Text.StringBuilder


                                    mDicGroupPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + DENY, mTempString)
                                    mSB.Append(mAccessMask).Append(mTempString)

                                    mDicGroupPermission(mDirAccessRule.IdentityReference.Value + DENY) = mSB.ToString

                                    mSB = Nothing
                                    mTempString = Nothing
                                End If

                            Else
                                If mDicGroupPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + "$DenyNI") = False Then
                                    mDicGroupPermission.Add(mDirAccessRule.IdentityReference.Value + "$DenyNI", mAccessMask)

                                Else

                                    Dim mTempString As String = String.Empty
                                    Dim mSB As New Text.StringBuilder


                                    mDicGroupPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + "$DenyNI", mTempString)
                                    mSB.Append(mAccessMask).Append(mTempString)

                                    mDicGroupPermission(mDirAccessRule.IdentityReference.Value + "$DenyNI") = mSB.ToString

                                    mSB = Nothing
                                    mTempString = Nothing
                                End If
                            End If
                        Case "User"
                            'IF USER IS NOT IN USER DICTIONARY THE ADD IT ''
                            If mUserDicList.ContainsKey(mDirAccessRule.IdentityReference.Value) = False Then
                                mUserDicList.Add(mDirAccessRule.IdentityReference.Value, mDirAccessRule.IdentityReference.Value)
                            End If


                            If mDirAccessRule.IsInherited = True Then

                                If mDicUserPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + DENY) = False Then
                                    mDicUserPermission.Add(mDirAccessRule.IdentityReference.Value + DENY, mAccessMask)
                                Else

                                    Dim mTempString As String = String.Empty
                                    Dim mSB As New Text.StringBuilder


                                    mDicUserPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + DENY, mTempString)
                                    mSB.Append(mAccessMask).Append(mTempString)

                                    mDicUserPermission(mDirAccessRule.IdentityReference.Value + DENY) = mSB.ToString

                                    mSB = Nothing
                                    mTempString = Nothing
                                End If

                            Else
                                If mDicUserPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + "$DenyNI") = False Then
                                    mDicUserPermission.Add(mDirAccessRule.IdentityReference.Value + "$DenyNI", mAccessMask)

                                Else
                                    Dim mTempString As String = String.Empty
                                    Dim mSB As New Text.StringBuilder


                                    mDicUserPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + "$DenyNI", mTempString)
                                    mSB.Append(mAccessMask).Append(mTempString)

                                    mDicUserPermission(mDirAccessRule.IdentityReference.Value + "$DenyNI") = mSB.ToString

                                    mSB = Nothing
                                    mTempString = Nothing
                                End If
                            End If
                        Case "Well Known Sid"
                            'IF ACCOUNT IS NOT IN WELL KNOWN SID DICTIONARY THE ADD IT ''
                            If mWellKnownSidDicList.ContainsKey(mDirAccessRule.IdentityReference.Value) = False Then
                                mWellKnownSidDicList.Add(mDirAccessRule.IdentityReference.Value, mDirAccessRule.IdentityReference.Value)
                            End If

                            ' Deny rules of well-known SIDs pass through the same
                            ' IsPermissionAppllicable filter as allow rules.
                            If mDirAccessRule.IsInherited = True Then
                                If IsPermissionAppllicable(mDirAccessRule) = True Then
                                    If mDicWellKnownSidPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + DENY) = False Then
                                        mDicWellKnownSidPermission.Add(mDirAccessRule.IdentityReference.Value + DENY, mAccessMask)

                                    Else
                                        Dim mTempString As String = String.Empty
                                        Dim mSB As New Text.StringBuilder


                                        mDicWellKnownSidPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + DENY, mTempString)
                                        mSB.Append(mAccessMask).Append(mTempString)

                                        mDicWellKnownSidPermission(mDirAccessRule.IdentityReference.Value + DENY) = mSB.ToString

                                        mSB = Nothing
                                        mTempString = Nothing
                                    End If
                                End If
                            Else
                                If IsPermissionAppllicable(mDirAccessRule) = True Then
                                    If mDicWellKnownSidPermission.ContainsKey(mDirAccessRule.IdentityReference.Value + "$DenyNI") = False Then
                                        mDicWellKnownSidPermission.Add(mDirAccessRule.IdentityReference.Value + "$DenyNI", mAccessMask)

                                    Else
                                        Dim mTempString As String = String.Empty
                                        Dim mSB As New Text.StringBuilder


                                        mDicWellKnownSidPermission.TryGetValue(mDirAccessRule.IdentityReference.Value + "$DenyNI", mTempString)
                                        mSB.Append(mAccessMask).Append(mTempString)

                                        mDicWellKnownSidPermission(mDirAccessRule.IdentityReference.Value + "$DenyNI") = mSB.ToString

                                        mSB = Nothing
                                        mTempString = Nothing
                                    End If
                                End If
                            End If
                    End Select
                End If
            Next

            ' Only Report224 also adds the selected accounts (mSearchAccounts), so they can appear in
            ' the report even with no rule on this folder.
            If ReportId <> "Report224" Then
                ' For every report other than Report224, only trustees named in the folder's rules
                ' are evaluated.
                GetUsersEffectivePermissionFromDictionary(mUserDicList, mDicUserPermission, mGroupDicList,
                                                   mDicGroupPermission, mWellKnownSidDicList, mDicWellKnownSidPermission,
                                                   pDomainName, pServerName, pFolderPath, pAccountDomainName, pAdditionalInfo)
            Else
                Dim mSid As String


                ' Each key of mSearchAccounts maps to a list whose first entry, when present and
                ' non-empty, names the domain to try first. pAccountDomainName is the fallback
                ' when that lookup gives nothing. An empty list leaves mgroupSid empty, so the
                ' account is only logged.
                For Each mSid In mSearchAccounts.Keys
                    Dim mgroupSid As String = String.Empty
                    Dim mAccountName As String = String.Empty
                    Dim mAccountType As String = String.Empty
                    Dim mGroupName As String = String.Empty
                    Dim mAceList As List(Of String)

                    mgroupSid = String.Empty
                    mAccountName = String.Empty
                    mAccountType = String.Empty
                    mGroupName = String.Empty
                    mAceList = New List(Of String)
                    Dim mOriginalAccountSid As String = String.Empty


                    mOriginalAccountSid = mSid

                    ' This lookup cannot miss, because mSid comes from the same dictionary's Keys.
                    mSearchAccounts.TryGetValue(mSid, mAceList)

                    If IsInteractive <> "Y" Then
                        If mAceList.Count > 0 Then
                            If String.IsNullOrEmpty(mAceList(0).ToString) = False Then
                                ' GetAccountSid takes the searched key and a domain and returns a
                                ' SID string. An empty or Nothing result is treated as not found
                                ' and triggers the fallback domain.
                                mgroupSid = GetAccountSid(mSid, mAceList(0).ToString)
                            End If
                            If String.IsNullOrEmpty(mgroupSid) Then
                                mgroupSid = GetAccountSid(mSid, pAccountDomainName)
                            End If
                        End If
                    Else
                        If mAceList.Count > 0 Then
                            If String.IsNullOrEmpty(mAceList(0).ToString) = False Then
                                mgroupSid = GetAccountSid(mSid, mAceList(0).ToString)
                            End If
                            If String.IsNullOrEmpty(mgroupSid) Then
                                mgroupSid = GetAccountSid(mSid, pAccountDomainName)
                            End If
                        End If
                    End If

                    If String.IsNullOrEmpty(mgroupSid) = False Then
                        ' The resolved SID is translated against the account domain, not
                        ' AssignedServerName, to get the name and type that choose the list below.
                        TranslateAccountSid(New SecurityIdentifier(mgroupSid), pAccountDomainName, mAccountName, mAccountType)
                        If String.Equals(mAccountName, UNKNOWN_ACCOUNT, StringComparison.InvariantCultureIgnoreCase) = True Then
                            ' A translation that gives UNKNOWN_ACCOUNT is logged, but processing
                            ' continues; the comparison below still decides whether the account is
                            ' added.
                            mGlob.WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & mOriginalAccountSid & Space(1) & "on" & Space(1) & pAccountDomainName, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionary")

                        End If
                    Else
                        ' When no SID was found, mAccountName is still empty, so the comparison
                        ' below skips the account after this log entry.
                        mGlob.WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & mOriginalAccountSid & Space(1) & "on" & Space(1) & pAccountDomainName, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionary")

                    End If
                    ' The account is added only when the returned name, ignoring case, equals the
                    ' original key from mSearchAccounts. When the lookup failed,
                    ' mAccountName is empty and nothing is added.
                    If String.Compare(mOriginalAccountSid, mAccountName, True) = 0 Then
                        ' Each type adds the SID to its list with the marker "NEXP" and an empty
                        ' "$AllowNI" bucket, so the account is evaluated and gets a row even with
                        ' no rule on the folder. This Add cannot hit an existing key: in the rule
                        ' loop a permission key is created only after its SID is in the matching
                        ' list, and this branch runs only when the SID is not in that list.
                        Select Case mAccountType
                            Case "User"
                                If mResolvedUsers.ContainsKey(mgroupSid) = False Then
                                    mResolvedUsers.Add(mgroupSid, mgroupSid)
                                End If
                                If mUserDicList.ContainsKey(mgroupSid) = False Then
                                    mUserDicList.Add(mgroupSid, "NEXP")
                                    mDicUserPermission.Add(mgroupSid + "$AllowNI", "")
                                End If
                            Case "Group", "Alias"
                                If mResolvedUsers.ContainsKey(mgroupSid) = False Then
                                    mResolvedUsers.Add(mgroupSid, mgroupSid)
                                End If
                                If mGroupDicList.ContainsKey(mgroupSid) = False Then
                                    mGroupDicList.Add(mgroupSid, "NEXP")
                                    mDicGroupPermission.Add(mgroupSid + "$AllowNI", "")
                                End If
                            Case "Well Known Sid"
                                If mResolvedUsers.ContainsKey(mgroupSid) = False Then
                                    mResolvedUsers.Add(mgroupSid, mgroupSid)
                                End If
                                If mWellKnownSidDicList.ContainsKey(mgroupSid) = False Then
                                    mWellKnownSidDicList.Add(mgroupSid, "NEXP")
                                    mDicWellKnownSidPermission.Add(mgroupSid + "$AllowNI", "")
                                End If
                        End Select

                    End If

                Next

                ' Same evaluation as for the other reports, now including the seeded accounts.
                GetUsersEffectivePermissionFromDictionary(mUserDicList, mDicUserPermission, mGroupDicList,
                                               mDicGroupPermission, mWellKnownSidDicList, mDicWellKnownSidPermission,
                                               pDomainName, pServerName, pFolderPath, pAccountDomainName, pAdditionalInfo)

            End If


            ' Exit Sub inside Try still runs the Finally block.
            Exit Sub
        Catch ex As Exception
            ' Err.Description carries the message of the caught exception, so the log names what
            ' failed for this folder.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionary")
        Finally
            ' Finally only drops local references; nothing passed in is changed here.
            mDicWellKnownSidPermission = Nothing
            mWellKnownSidDicList = Nothing

            mDicUserPermission = Nothing
            mUserDicList = Nothing

            mDicGroupPermission = Nothing
            mGroupDicList = Nothing

            mDirectorySecurity = Nothing
            mAuthorizationRuleCollection = Nothing

            mTrusteeType = Nothing
            mTrusteeName = Nothing
            mServerName = Nothing
            mAccessMask = Nothing
            mPermission = Nothing

            mInheritance = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Evaluates each user by merging into that user's buckets the rights of the groups it belongs
    ''' to and of the Authenticated Users and Everyone SIDs, then stores the user; groups and
    ''' well-known SIDs are stored afterwards with only their own rights. AddPermissionTolist
    ''' receives the source dictionary and pDicUserPermission, so any merge it performs is in place
    ''' before StoreEffectivePermissionForUser reads that user's buckets.
    ''' </summary>
    Private Sub GetUsersEffectivePermissionFromDictionary(ByRef pUserDicList As Dictionary(Of String, String),
                                                          ByRef pDicUserPermission As Dictionary(Of String, String),
                                                          ByRef pGroupDicList As Dictionary(Of String, String),
                                                          ByRef pDicGroupPermission As Dictionary(Of String, String),
                                                          ByRef pWellKnownSidDicList As Dictionary(Of String, String),
                                                          ByRef pDicWellKnownSidPermission As Dictionary(Of String, String),
                                                          ByRef pDomainName As String, ByRef pServerName As String,
                                                          ByVal pFolderPath As String, ByVal pAccountDomainName As String, ByVal pAdditionalInfo As String)
        Dim mTempName As String = String.Empty
        Dim mParentName As String = String.Empty
        Dim mTempAllowString As String = String.Empty
        Dim mTempDenyString As String = String.Empty

        ' Sources for the current user's inheritance text; cleared after each user.
        Dim mInheritedList As New List(Of String)
        Dim mExplicitList As New List(Of String)
        Dim mInheritance As New StringBuilder
        Dim mInheritedFrom As String = String.Empty

        Try
            ' With no users, only group and well-known rows are written.
            If pUserDicList.Count > 0 Then
                For Each mUser As String In pUserDicList.Keys

                    ' Group membership is checked only when some group was seen. mInheritedFrom is
                    ' reset before each check, so the name recorded comes from that check alone.
                    If pGroupDicList.Count > 0 Then
                        For Each mGroup As String In pGroupDicList.Keys
                            mInheritedFrom = String.Empty
                            ' On membership, the source name returned by
                            ' IsUserBelongsToGroupUsingDictionary is recorded for the inheritance
                            ' text, and the group's buckets are merged into the user's.
                            If IsUserBelongsToGroupUsingDictionary(mUser, mGroup, mInheritedFrom) = True Then
                                mInheritedList.Add(mInheritedFrom)
                                AddPermissionTolist(mGroup, mUser, pDicGroupPermission, pDicUserPermission)
                            End If
                        Next
                        ' Of the well-known SIDs, S-1-5-11 (Authenticated Users) applies only when
                        ' IsGuestAccount returns False, and is named in the inheritance text.
                        ' S-1-1-0 (Everyone) applies to every user but is not named. No other
                        ' well-known SID is merged into a user.
                        For Each mEntry As String In pWellKnownSidDicList.Keys
                            If IsGuestAccount(mUser) = False Then
                                If mEntry = "S-1-5-11" Then
                                    mInheritedList.Add("Authenticated Users")
                                    AddPermissionTolist(mEntry, mUser, pDicWellKnownSidPermission, pDicUserPermission)
                                End If
                            End If
                            If mEntry = "S-1-1-0" Then
                                AddPermissionTolist(mEntry, mUser, pDicWellKnownSidPermission, pDicUserPermission)
                            End If
                        Next
                    Else
                        For Each mEntry As String In pWellKnownSidDicList.Keys
                            If IsGuestAccount(mUser) = False Then
                                If mEntry = "S-1-5-11" Then
                                    mInheritedList.Add("Authenticated Users")
                                    AddPermissionTolist(mEntry, mUser, pDicWellKnownSidPermission, pDicUserPermission)
                                End If
                            End If
                            If mEntry = "S-1-1-0" Then
                                AddPermissionTolist(mEntry, mUser, pDicWellKnownSidPermission, pDicUserPermission)
                            End If
                        Next
                    End If

                    ' Builds one "Inherited from: <source>" line per recorded source, group
                    ' sources first, then always ends with "Explicitly assigned". A non-guest user
                    ' in a group with source name S, with S-1-5-11 on the folder, gets the lines
                    ' "Inherited from: S", "Inherited from: Authenticated Users" and "Explicitly
                    ' assigned", joined by CRLF; a user with no sources gets only "Explicitly
                    ' assigned".
                    For Each mEntry As String In mInheritedList
                        If mInheritance.ToString <> "" Then
                            mInheritance.Append("Inherited from:").Append(Space(1)).Append(mEntry).Append(vbCrLf)
                        Else
                            mInheritance.Append("Inherited from:").Append(Space(1)).Append(mEntry).Append(vbCrLf)
                        End If
                    Next

                    mInheritance.Append("Explicitly assigned")

                    ' The same inheritance text is attached to every row stored for this user.
                    StoreEffectivePermissionForUser(pDicUserPermission, mUser, pDomainName, pServerName, pFolderPath, mInheritance.ToString)

                    ' Clearing the list and the builder after each user keeps one user's sources
                    ' out of the next user's text.
                    mInheritedList.Clear()

                    mInheritance.Length = 0
                Next

            End If

            ' Groups and well-known SIDs are stored after all users, each with the fixed
            ' inheritance text "Explicitly assigned group".
            StoreEffectivePermission(pDicGroupPermission, pGroupDicList, pDomainName, pServerName, pFolderPath)
            StoreEffectivePermission(pDicWellKnownSidPermission, pWellKnownSidDicList, pDomainName, pServerName, pFolderPath)

            Exit Sub
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetUsersEffectivePermissionFromDictionary")
        Finally
            mTempName = Nothing
            mParentName = Nothing
            mTempAllowString = Nothing
            mTempDenyString = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Turns one user's four buckets into rows. InterSectGrouprights first combines inherited allow
    ''' with inherited deny. That result is appended to the explicit allow and combined with the
    ''' explicit deny, so the explicit deny acts on both kinds of allow while the inherited deny
    ''' never reaches explicit allow text. pUserName must be a SID string: New SecurityIdentifier
    ''' throws on anything else, and the Catch then logs and writes no row for this user.
    ''' </summary>
    Private Sub StoreEffectivePermissionForUser(ByVal pDicPermissionList As Dictionary(Of String, String), ByRef pUserName As String, ByRef pDomain As String, ByRef pServer As String, ByRef pFolder As String, ByRef pInheritance As String)
        Dim mIgnoreUser As List(Of String)
        Dim mResultStringArray() As String
        Dim mTempAllowUserPermission As String = String.Empty
        Dim mTempDeniedUserPermission As String = String.Empty
        Dim mEffectivePermission As String = String.Empty
        Dim mTempComboString As New StringBuilder
        Dim mTempAllowNIPermissionForUser As String = String.Empty
        Dim mTempDeniedNIPermissionForUser As String = String.Empty
        Dim mCalculatedEffectivePermission As String = String.Empty
        mIgnoreUser = New List(Of String)
        Try
            mTempAllowUserPermission = String.Empty
            mTempDeniedUserPermission = String.Empty
            mEffectivePermission = String.Empty

            ' TryGetValue sets the out value to Nothing when a key is missing, so absent buckets
            ' reach RemoveRepeatedPermissionsFromString as Nothing.
            pDicPermissionList.TryGetValue(pUserName + ALLOW, mTempAllowUserPermission)
            pDicPermissionList.TryGetValue(pUserName + DENY, mTempDeniedUserPermission)
            pDicPermissionList.TryGetValue(pUserName + "$AllowNI", mTempAllowNIPermissionForUser)
            pDicPermissionList.TryGetValue(pUserName + "$DenyNI", mTempDeniedNIPermissionForUser)

            ' Every bucket is de-duplicated first, so a right repeated by several rules or merged
            ' groups counts once.
            mTempAllowUserPermission = RemoveRepeatedPermissionsFromString(mTempAllowUserPermission)
            mTempDeniedUserPermission = RemoveRepeatedPermissionsFromString(mTempDeniedUserPermission)
            mTempAllowNIPermissionForUser = RemoveRepeatedPermissionsFromString(mTempAllowNIPermissionForUser)
            mTempDeniedNIPermissionForUser = RemoveRepeatedPermissionsFromString(mTempDeniedNIPermissionForUser)


            ' First stage: inherited allow against inherited deny, with the result in
            ' mEffectivePermission.
            InterSectGrouprights(mTempAllowUserPermission, mTempDeniedUserPermission, mEffectivePermission)


            ' With explicit allow "A#", inherited allow "B#" and no inherited deny, this gives
            ' "A#" followed by what the first stage kept of "B#". The explicit deny then decides
            ' what of the combined text survives.
            mTempAllowNIPermissionForUser = mTempAllowNIPermissionForUser + mEffectivePermission


            ' Second stage: explicit allow plus the first-stage result, against explicit deny.
            InterSectGrouprights(mTempAllowNIPermissionForUser, mTempDeniedNIPermissionForUser, mCalculatedEffectivePermission)


            mCalculatedEffectivePermission = RemoveRepeatedPermissionsFromString(mCalculatedEffectivePermission)

            mEffectivePermission = ""

            mEffectivePermission = mEffectivePermission + mCalculatedEffectivePermission

            'Remove all zero from strings
            mEffectivePermission = RemoveRepeatedPermissionsFromString(mEffectivePermission)

            Dim mSid As New SecurityIdentifier(pUserName)
            Dim mUserAccount As String = String.Empty
            Dim mAccountType As String = String.Empty

            ' Translation uses AssignedServerName, which must already be set by
            ' SeperateUserAndGroupsFromAceListUsingDictionary. The stored account value is
            ' mUserAccount, not the SID.
            TranslateAccountSid(mSid, AssignedServerName, mUserAccount, mAccountType)
            ' A user for whom IsMemberOfAdminstrator is True also gets Read Permissions and Change
            ' Permissions. The text is then de-duplicated again, so a right already present is not
            ' doubled.
            If mAccountType = "User" Then
                If IsMemberOfAdminstrator(mUserAccount) = True Then
                    mEffectivePermission += "Read Permissions#Change Permissions#"
                End If
            End If

            mEffectivePermission = RemoveRepeatedPermissionsFromString(mEffectivePermission)

            ' The list is '#'-separated with a trailing '#', so Split yields an empty last
            ' element. For "A#B#" the array is {"A","B",""}; the loop skips the empty element and
            ' writes two rows.
            mResultStringArray = Split(mEffectivePermission, "#")


            ' Only the Cassandra and SQL Server back ends write anything; any other
            ' BackEndDatabase value stores no row.
            If ADConnectionManager.BackEndDatabase = DatabaseType.APACHE_CASSANDRA Then
                ' An empty list still writes one row with a blank right, so the account appears in
                ' the report. The IsFullControl check below runs either way.
                If IsEmptyList(mResultStringArray) = True Then
                    StoreFileSecuirty(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mUserAccount, "", "", "", pInheritance)

                End If

                ' When IsFullControl holds, a single "Full control" row replaces the individual
                ' rights.
                If IsFullControl(mResultStringArray) Then
                    StoreFileSecuirty(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mUserAccount, "Full control", "", "", pInheritance)
                Else
                    Dim mNewLoop As Integer
                    For mNewLoop = 0 To mResultStringArray.Length - 1
                        If mResultStringArray(mNewLoop) <> String.Empty Then
                            StoreFileSecuirty(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mUserAccount, mResultStringArray(mNewLoop), "", "", pInheritance)
                        End If
                    Next mNewLoop

                End If

            ElseIf ADConnectionManager.BackEndDatabase = DatabaseType.SQL_SERVER Then

                If IsEmptyList(mResultStringArray) = True Then
                    ' Only CreateFileSecBulkInsertQuery adds to mIgnoreUser; the Cassandra branch
                    ' never collects ignored users.
                    CreateFileSecBulkInsertQuery(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mUserAccount, "", "", "", pInheritance, mIgnoreUser)

                End If

                ' Same choices as on the Cassandra path: a blank row, a single Full control row,
                ' or one row per non-empty right.
                If IsFullControl(mResultStringArray) Then
                    CreateFileSecBulkInsertQuery(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mUserAccount, "Full control", "", "", pInheritance, mIgnoreUser)
                Else
                    Dim mNewLoop As Integer
                    For mNewLoop = 0 To mResultStringArray.Length - 1
                        If String.IsNullOrEmpty(mResultStringArray(mNewLoop)) = False Then
                            CreateFileSecBulkInsertQuery(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mUserAccount, mResultStringArray(mNewLoop), "", "", pInheritance, mIgnoreUser)
                        End If
                    Next mNewLoop

                End If
            End If

            ' Ignored accounts are joined with ';', so two entries X and Y give "X;Y".
            If ADConnectionManager.BackEndDatabase = DatabaseType.SQL_SERVER Then
                Dim mIgnoreUserinString As String = String.Empty
                If mIgnoreUser.Count > 0 Then
                    mIgnoreUserinString = String.Join(";", mIgnoreUser.ToArray)

                End If
                ' On SQL Server this is called once per user, with an empty string when nothing
                ' was ignored. StoreEffectivePermission calls InsertBulkFileSecurity only when its list
                ' is non-empty.
                InsertBulkFileSecurity(mReportTableName, mIgnoreUserinString)

            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreEffectivePermissionForUser")
        End Try

    End Sub

    ''' <summary>
    ''' Stores each SID key of pDicList, groups or well-known SIDs, with the same four-bucket
    ''' reduction, admin addition, splitting and Full control rule as
    ''' StoreEffectivePermissionForUser, but with the inheritance text "Explicitly assigned group".
    ''' Unlike the user method, one ignore list is shared across all keys and the bulk insert is
    ''' sent once after the loop. An exception on any key, such as a key that is not a valid SID,
    ''' ends the loop, skipping the keys after it and that final insert.
    ''' </summary>
    Private Sub StoreEffectivePermission(ByVal pDicPermissionList As Dictionary(Of String, String), ByRef pDicList As Dictionary(Of String, String), ByRef pDomain As String, ByRef pServer As String, ByRef pFolder As String)
        Dim mIgnoreUserForSql As List(Of String)
        Dim mResultStringArray() As String
        Dim mTempAllowGroupPermission As String = String.Empty
        Dim mTempDeniedGroupPermission As String = String.Empty
        Dim mEffectivePermission As String = String.Empty
        Dim mTempAllowNIPermissionForGroup As String = String.Empty
        Dim mTempDeniedNIPermissionForGroup As String = String.Empty
        Dim mCalculatedEffectivePermission As String = String.Empty
        mIgnoreUserForSql = New List(Of String)
        Try
            ' Keys come from the list dictionary, so a listed SID with no buckets is still visited
            ' and gets a blank row when IsEmptyList holds.
            For Each mSid As String In pDicList.Keys
                mTempAllowGroupPermission = String.Empty
                mTempDeniedGroupPermission = String.Empty
                mEffectivePermission = String.Empty

                ' The "$AllowNI" and "$DenyNI" variables are not reset at the top of the loop, but
                ' TryGetValue overwrites them for every key, so no value carries over from the
                ' previous SID.
                pDicPermissionList.TryGetValue(mSid + ALLOW, mTempAllowGroupPermission)
                pDicPermissionList.TryGetValue(mSid + DENY, mTempDeniedGroupPermission)
                pDicPermissionList.TryGetValue(mSid + "$AllowNI", mTempAllowNIPermissionForGroup)
                pDicPermissionList.TryGetValue(mSid + "$DenyNI", mTempDeniedNIPermissionForGroup)

                mTempAllowGroupPermission = RemoveRepeatedPermissionsFromString(mTempAllowGroupPermission)
                mTempDeniedGroupPermission = RemoveRepeatedPermissionsFromString(mTempDeniedGroupPermission)
                mTempAllowNIPermissionForGroup = RemoveRepeatedPermissionsFromString(mTempAllowNIPermissionForGroup)
                mTempDeniedNIPermissionForGroup = RemoveRepeatedPermissionsFromString(mTempDeniedNIPermissionForGroup)


                ' Same two stages as for users: the inherited pair first, then explicit allow plus
                ' that result against explicit deny.
                InterSectGrouprights(mTempAllowGroupPermission, mTempDeniedGroupPermission, mEffectivePermission)

                mTempAllowNIPermissionForGroup = mTempAllowNIPermissionForGroup + mEffectivePermission

                InterSectGrouprights(mTempAllowNIPermissionForGroup, mTempDeniedNIPermissionForGroup, mCalculatedEffectivePermission)


                mCalculatedEffectivePermission = RemoveRepeatedPermissionsFromString(mCalculatedEffectivePermission)

                mEffectivePermission = ""

                mEffectivePermission = mEffectivePermission + mCalculatedEffectivePermission

                'Remove all zero from strings
                mEffectivePermission = RemoveRepeatedPermissionsFromString(mEffectivePermission)

                Dim mGroupSid As New SecurityIdentifier(mSid)
                Dim mAccountName As String = String.Empty
                Dim mAccountType As String = String.Empty


                ' Translated against AssignedServerName; the resulting name, not the SID, is
                ' stored. The admin addition below applies only when the key translates to type
                ' User.
                TranslateAccountSid(mGroupSid, AssignedServerName, mAccountName, mAccountType)
                If mAccountType = "User" Then
                    If IsMemberOfAdminstrator(mAccountName) = True Then
                        mEffectivePermission += "Read Permissions#Change Permissions#"
                    End If
                End If

                mEffectivePermission = RemoveRepeatedPermissionsFromString(mEffectivePermission)

                ' The trailing '#' makes the last element empty; the loops below skip empty
                ' elements.
                mResultStringArray = Split(mEffectivePermission, "#")


                If ADConnectionManager.BackEndDatabase = DatabaseType.APACHE_CASSANDRA Then
                    If IsEmptyList(mResultStringArray) = True Then
                        StoreFileSecuirty(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mAccountName, "", "", "", "Explicitly assigned group")
                    End If

                    If IsFullControl(mResultStringArray) Then
                        StoreFileSecuirty(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mAccountName, "Full control", "", "", "Explicitly assigned group")
                    Else
                        Dim mNewLoop As Integer
                        For mNewLoop = 0 To mResultStringArray.Length - 1
                            If String.IsNullOrEmpty(mResultStringArray(mNewLoop)) = False Then
                                StoreFileSecuirty(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mAccountName, mResultStringArray(mNewLoop), "", "", "Explicitly assigned group")
                            End If
                        Next mNewLoop
                    End If
                ElseIf ADConnectionManager.BackEndDatabase = DatabaseType.SQL_SERVER Then
                    ' Rows for every key share mIgnoreUserForSql, which is created once before the
                    ' loop.
                    If IsEmptyList(mResultStringArray) = True Then
                        CreateFileSecBulkInsertQuery(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mAccountName, "", "", "", "Explicitly assigned group", mIgnoreUserForSql)
                    End If

                    If IsFullControl(mResultStringArray) Then
                        CreateFileSecBulkInsertQuery(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mAccountName, "Full control", "", "", "Explicitly assigned group", mIgnoreUserForSql)
                    Else
                        Dim mNewLoop As Integer
                        For mNewLoop = 0 To mResultStringArray.Length - 1
                            If String.IsNullOrEmpty(mResultStringArray(mNewLoop)) = False Then
                                CreateFileSecBulkInsertQuery(mReportTableName, AssignedServerName, pDomain, pServer, pFolder, mAccountName, mResultStringArray(mNewLoop), "", "", "Explicitly assigned group", mIgnoreUserForSql)
                            End If
                        Next mNewLoop
                    End If

                End If

            Next

            If ADConnectionManager.BackEndDatabase = DatabaseType.SQL_SERVER Then
                Dim mIgnoreUserList As String = String.Empty
                If mIgnoreUserForSql.Count > 0 Then
                    mIgnoreUserList = String.Join(";", mIgnoreUserForSql.ToArray)
                    InsertBulkFileSecurity(mReportTableName, mIgnoreUserList)
                End If

            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreEffectivePermission")
        End Try

    End Sub

End Class
