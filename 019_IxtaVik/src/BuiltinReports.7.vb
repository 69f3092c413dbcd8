' Reads the security descriptor of one file or folder for a built-in permissions report and stores
' rows describing which accounts hold which rights on it. GetFileObjectEffectivePermission reads
' the item's owner and works out its share and folder names. When IsEqualACE_File reports that the
' item's rules match its parent, it stores only a "Same as parent" row; otherwise it hands the
' item to a file or folder routine that splits the rules by account. For files,
' SeperateUserAndGroupsFromAceListUsingDictionaryFile files each access rule into per-class
' dictionaries keyed by SID plus an allow/deny and inherited/explicit suffix.
' GetUsersEffectivePermissionFromDictionary_File then merges into each user the groups and
' built-in accounts that apply, and stores user, group and built-in rows. Every method here
' catches its own exceptions and logs them through WriteToLog instead of rethrowing.
Imports ARKWECommon

Partial Public Class BuiltinReports
    ''' <summary>
    ''' Table name passed to StoreFileSecuirty for the "Same as parent" row; this file reads it but
    ''' never assigns it.
    ''' </summary>
    Private reportTableName As String
    Private uniqueSortedUsers As Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Entry point for one scanned item. Any exception, including a failed ACL read on pfilepath,
    ''' ends processing of this item, and the item gets no rows beyond what was already stored.
    ''' </summary>
    Private Sub GetFileObjectEffectivePermission(ByVal pRootLevel As String, ByVal pfilepath As String, ByVal pShare As Boolean)
        Dim Fsitemsicl As System.Security.AccessControl.FileSecurity = Nothing
        Dim Fsitemsicl1 As System.Security.AccessControl.AuthorizationRuleCollection = Nothing
        Dim permitems As Object = Nothing
        Dim obj As Object = Nothing
        Dim filefolderame As String = String.Empty
        Dim srvname As String = String.Empty
        Dim SharedFolderName As String = String.Empty
        Dim SharedFolderNameForFile As String = String.Empty
        Dim folderOrFileOwner As String = String.Empty
        Dim fileOwner As String = String.Empty
        Dim folderOwner As String = String.Empty
        Dim FsecAcl As String = String.Empty
        Dim fileOrFolder As String = String.Empty
        Dim folderName As String = String.Empty

        Try
            Fsitemsicl = IO.File.GetAccessControl(pfilepath)
            Fsitemsicl1 = Fsitemsicl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
            ' The owner lands in folderOrFileOwner, which is the value handed to
            ' StoreFileProperties in both the changed-ACL and the same-as-parent branches.
            GetFileOwnerName(Fsitemsicl, pRootLevel, folderOrFileOwner)

            ' CheckResourceType fills fileOrFolder. If it matches neither TYPE_FILE nor
            ' TYPE_FOLDER, folderName stays empty for every row stored below.
            CheckResourceType(pfilepath, fileOrFolder)
            ' The share name comes from mstrCurrentFolderPath, not from pfilepath, so every item in one scan is
            ' stored under the same share name.
            SharedFolderName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            ' Keeps only the last segment of the share path, so rows carry a short share name
            ' rather than a full UNC path.
            SharedFolderName = System.IO.Path.GetFileName(SharedFolderName)


            If fileOrFolder = TYPE_FILE Then
                ' For a file, the helper writes into SharedFolderNameForFile through its argument,
                ' and folderName becomes the last segment of that value.
                GetShareFolderNameFromUNCPathForFile(pfilepath, SharedFolderNameForFile)
                folderName = IO.Path.GetFileName(SharedFolderNameForFile)
            ElseIf fileOrFolder = TYPE_FOLDER Then

                ' The scan root itself is the folder: its folderName is the last segment of the
                ' root path, and SharedFolderNameForFile is the root unchanged.
                If (String.Equals(mstrCurrentFolderPath, pfilepath)) Then
                    SharedFolderNameForFile = mstrCurrentFolderPath
                    folderName = GetShareFolderNameFromUNCPath(pfilepath)
                    folderName = System.IO.Path.GetFileName(folderName)
                Else
                    ' For a nested folder, the helper's result is split with the standard Path
                    ' methods. For example, a result of srv\share\a\b gives a folder name of b and
                    ' a directory part of srv\share\a, and the directory part is then prefixed
                    ' with two backslashes.
                    SharedFolderNameForFile = GetShareFolderNameFromUNCPath(pfilepath)
                    SharedFolderNameForFile = System.IO.Path.GetDirectoryName(SharedFolderNameForFile)
                    SharedFolderNameForFile = "\\" + SharedFolderNameForFile
                    folderName = GetShareFolderNameFromUNCPath(pfilepath)
                    folderName = System.IO.Path.GetFileName(folderName)
                End If
            End If


            ' Only non-interactive runs record each visited path, to the validator stream and the
            ' status file. This happens before the rules are compared, so a path is recorded even
            ' if a later step fails.
            If IsInteractive = "N" Then
                ValidatorInfo.OpenStream.WriteLine(pfilepath)
                WriteToStatusFile(ValidatorInfo, pfilepath)
            End If


            ' A False result means the item's rules differ from its parent's and need a full
            ' per-account breakdown. A True result means a single summary row is enough.
            If Not IsEqualACE_File(pfilepath) Then
                If StoreFileProperties(MainTable, pRootLevel, SharedFolderName, folderName, fileOrFolder, pfilepath, folderOrFileOwner) Then
                    ' The literal "File" picks the file routine. Any other value of fileOrFolder,
                    ' folders included, goes to the folder routine.
                    If fileOrFolder = "File" Then
                        SeperateUserAndGroupsFromAceListUsingDictionaryFile(SharedFolderName, folderName, pfilepath, pRootLevel)
                    Else
                        SeperateUserAndGroupsFromAceListUsingDictionaryFolderFile(SharedFolderName, folderName, pfilepath, pRootLevel)

                    End If
                    ' Leaves the Sub from inside Try, so the Finally block still runs. If
                    ' StoreFileProperties returns False, no per-account rows are written and
                    ' control simply reaches the end of the Try.
                    Exit Sub
                End If
            Else
                ' For a share (pShare True) whose rules equal its parent's, nothing at all is
                ' stored for the item.
                If pShare = False Then
                    fileOwner = "Same as parent"
                    folderOwner = "Same as parent"
                    FsecAcl = "Yes"
                    StoreFileProperties(MainTable, pRootLevel, SharedFolderName, folderName, fileOrFolder, pfilepath, folderOrFileOwner)
                    ' The argument mapping here puts SharedFolderName into the "Host Name" column,
                    ' folderName into SecShareName, "Yes" into Effective Permissions and the
                    ' still-empty srvname into the type column. The two "Same as parent" values go
                    ' to Aclname and AclOwner, and fileOrFolder goes to FsType.
                    StoreFileSecuirty(reportTableName, pRootLevel, SharedFolderName, folderName, pfilepath, folderOwner, fileOwner, FsecAcl, srvname, fileOrFolder)
                End If
            End If

        Catch ex As Exception
            ' Err.Number 5 is logged with the fixed text "Access is denied"; any other number is
            ' logged with Err.Description.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", " GetFileObjectEffectivePermission")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", " GetFileObjectEffectivePermission")
            End If
        Finally
            Fsitemsicl = Nothing
            Fsitemsicl1 = Nothing
            SharedFolderNameForFile = Nothing
            folderName = Nothing
            fileOwner = Nothing
            srvname = Nothing
            FsecAcl = Nothing
            folderOwner = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Splits the access rules of a single file by account class and by allow/deny and
    ''' inherited/explicit, then passes the results on to be merged and stored. The ByRef string
    ''' parameters are only read here.
    ''' </summary>
    Private Sub SeperateUserAndGroupsFromAceListUsingDictionaryFile(ByRef pSharedFolderName As String, ByRef pFolderName As String, ByRef pfilepath As String, ByVal pRootLevel As String)
        Dim Fsitemsicl1 As System.Security.AccessControl.AuthorizationRuleCollection = Nothing
        Dim Fsitemsicl As System.Security.AccessControl.FileSecurity = Nothing
        Dim su As System.Security.AccessControl.FileSystemAccessRule
        Dim Useraccountname As String = String.Empty
        Dim srvName As String = String.Empty
        Dim UserPermissions As String = String.Empty
        Dim fname As String = String.Empty
        Dim fileOrFolderOwner As String = String.Empty
        Dim fileOwner As String = String.Empty
        Dim dicUser As New Dictionary(Of String, String)
        Dim dicBuiltIn As New Dictionary(Of String, String)
        Dim dicGroup As New Dictionary(Of String, String)
        Dim dicUsErNoInfo As New Dictionary(Of String, String)
        Dim dicGroupNoInfo As New Dictionary(Of String, String)
        Dim dicBuiltinNoInfo As New Dictionary(Of String, String)
        Dim dicusersidAsKey As New Dictionary(Of String, String)

        Try
            ' AssignedServerName is shared state that is set before any SID is translated. Every
            ' translation for this file uses srvName, which is taken from the file's own UNC path.
            srvName = GetServerNameFromUNCPath(pfilepath)
            AssignedServerName = srvName
            Fsitemsicl = IO.File.GetAccessControl(pfilepath)
            ' Requesting both explicit and inherited rules, with identities as SecurityIdentifier,
            ' makes su.IdentityReference.Value the SID string that all dictionary keys below are
            ' built on.
            Fsitemsicl1 = Fsitemsicl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
            For Each su In Fsitemsicl1
                ' TranslateAccountSid fills fname with the account class. A rule whose class is
                ' not Alias, Group, User or Well Known Sid matches no branch below and is dropped
                ' from the report.
                TranslateAccountSid(su.IdentityReference, srvName, Useraccountname, fname)
                UserPermissions = InterpretAccesMaskEffectiveRights(su.FileSystemRights)
                fileOwner = UserPermissions
                If su.AccessControlType = System.Security.AccessControl.AccessControlType.Allow Then

                    If fname = "Alias" Or fname = "Group" Then
                        ' The ...NoInfo dictionaries hold each SID once, with the SID as its own
                        ' value. Later code walks these key lists to find the accounts to report,
                        ' so any account with at least one rule appears exactly once.
                        If Not dicGroupNoInfo.ContainsKey(su.IdentityReference.Value) Then
                            dicGroupNoInfo.Add(su.IdentityReference.Value, su.IdentityReference.Value)
                        End If
                        ' The key suffix records how the rule applies: ALLOW for inherited allow
                        ' rules and "$AllowNI" for explicit ones. A single SID can therefore hold
                        ' up to four entries in one dictionary.
                        If su.IsInherited Then
                            If Not dicGroup.ContainsKey(su.IdentityReference.Value + ALLOW) Then
                                dicGroup.Add(su.IdentityReference.Value + ALLOW, UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicGroup.TryGetValue(su.IdentityReference.Value + ALLOW, oldPermissions)
                                ' A repeated key keeps the rights of every matching rule. The
                                ' newest text goes in front of the older text with no separator,
                                ' so a first rule giving "Read" and a second giving "Write" leave
                                ' "WriteRead".
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicGroup.Item(su.IdentityReference.Value + ALLOW) = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        Else
                            ' Explicit (not inherited) allow rules use the literal suffix
                            ' "$AllowNI". Inherited ones use the ALLOW constant.
                            If Not dicGroup.ContainsKey(su.IdentityReference.Value + "$AllowNI") Then
                                dicGroup.Add(su.IdentityReference.Value + "$AllowNI", UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicGroup.TryGetValue(su.IdentityReference.Value + "$AllowNI", oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicGroup.Item(su.IdentityReference.Value + "$AllowNI") = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        End If
                    ElseIf fname = "User" Then
                        ' User accounts follow the same key scheme, but in dicUser and
                        ' dicUsErNoInfo, so group and user rights never mix at this stage.
                        If Not dicUsErNoInfo.ContainsKey(su.IdentityReference.Value) Then
                            dicUsErNoInfo.Add(su.IdentityReference.Value, su.IdentityReference.Value)
                        End If
                        If su.IsInherited Then
                            If Not dicUser.ContainsKey(su.IdentityReference.Value + ALLOW) Then
                                dicUser.Add(su.IdentityReference.Value + ALLOW, UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicUser.TryGetValue(su.IdentityReference.Value + ALLOW, oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicUser.Item(su.IdentityReference.Value + ALLOW) = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        Else
                            If Not dicUser.ContainsKey(su.IdentityReference.Value + "$AllowNI") Then
                                dicUser.Add(su.IdentityReference.Value + "$AllowNI", UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicUser.TryGetValue(su.IdentityReference.Value + "$AllowNI", oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicUser.Item(su.IdentityReference.Value + "$AllowNI") = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        End If

                    ElseIf fname = "Well Known Sid" Then
                        ' Well-known SIDs, such as Everyone and Authenticated Users, go to
                        ' dicBuiltIn, where the merge step looks them up by their fixed SID
                        ' strings.
                        If Not dicBuiltinNoInfo.ContainsKey(su.IdentityReference.Value) Then
                            dicBuiltinNoInfo.Add(su.IdentityReference.Value, su.IdentityReference.Value)
                        End If
                        If su.IsInherited Then
                            If Not dicBuiltIn.ContainsKey(su.IdentityReference.Value + ALLOW) Then
                                dicBuiltIn.Add(su.IdentityReference.Value + ALLOW, UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicBuiltIn.TryGetValue(su.IdentityReference.Value + ALLOW, oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicBuiltIn.Item(su.IdentityReference.Value + ALLOW) = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        Else
                            If Not dicBuiltIn.ContainsKey(su.IdentityReference.Value + "$AllowNI") Then
                                dicBuiltIn.Add(su.IdentityReference.Value + "$AllowNI", UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicBuiltIn.TryGetValue(su.IdentityReference.Value + "$AllowNI", oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicBuiltIn.Item(su.IdentityReference.Value + "$AllowNI") = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        End If
                    End If

                    '--------end allow

                Else
                    '--------deny
                    If fname = "Alias" Or fname = "Group" Then
                        ' Deny rules mirror the allow branch, using the DENY constant for
                        ' inherited rules and "$DenyNI" for explicit ones. The SID still goes into
                        ' the same NoInfo dictionary, so an account with only deny rules still
                        ' gets a row.
                        If Not dicGroupNoInfo.ContainsKey(su.IdentityReference.Value) Then
                            dicGroupNoInfo.Add(su.IdentityReference.Value, su.IdentityReference.Value)
                        End If
                        If su.IsInherited Then
                            If Not dicGroup.ContainsKey(su.IdentityReference.Value + DENY) Then
                                dicGroup.Add(su.IdentityReference.Value + DENY, UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicGroup.TryGetValue(su.IdentityReference.Value + DENY, oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicGroup.Item(su.IdentityReference.Value + DENY) = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        Else
                            If Not dicGroup.ContainsKey(su.IdentityReference.Value + "$DenyNI") Then
                                dicGroup.Add(su.IdentityReference.Value + "$DenyNI", UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicGroup.TryGetValue(su.IdentityReference.Value + "$DenyNI", oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicGroup.Item(su.IdentityReference.Value + "$DenyNI") = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        End If

                    ElseIf fname = "User" Then
                        If Not dicUsErNoInfo.ContainsKey(su.IdentityReference.Value) Then
                            dicUsErNoInfo.Add(su.IdentityReference.Value, su.IdentityReference.Value)
                        End If
                        If su.IsInherited Then
                            If Not dicUser.ContainsKey(su.IdentityReference.Value + DENY) Then
                                dicUser.Add(su.IdentityReference.Value + DENY, UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicUser.TryGetValue(su.IdentityReference.Value + DENY, oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicUser.Item(su.IdentityReference.Value + DENY) = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        Else
                            If Not dicUser.ContainsKey(su.IdentityReference.Value + "$DenyNI") Then
                                dicUser.Add(su.IdentityReference.Value + "$DenyNI", UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicUser.TryGetValue(su.IdentityReference.Value + "$DenyNI", oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicUser.Item(su.IdentityReference.Value + "$DenyNI") = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        End If
                    ElseIf fname = "Well Known Sid" Then
                        If Not dicBuiltinNoInfo.ContainsKey(su.IdentityReference.Value) Then
                            dicBuiltinNoInfo.Add(su.IdentityReference.Value, su.IdentityReference.Value)
                        End If
                        If su.IsInherited Then
                            If Not dicBuiltIn.ContainsKey(su.IdentityReference.Value + DENY) Then
                                dicBuiltIn.Add(su.IdentityReference.Value + DENY, UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicBuiltIn.TryGetValue(su.IdentityReference.Value + DENY, oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicBuiltIn.Item(su.IdentityReference.Value + DENY) = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        Else
                            If Not dicBuiltIn.ContainsKey(su.IdentityReference.Value + "$DenyNI") Then
                                dicBuiltIn.Add(su.IdentityReference.Value + "$DenyNI", UserPermissions)
                            Else
                                Dim oldPermissions As String = String.Empty
                                Dim newPermissions As New Text.StringBuilder
                                dicBuiltIn.TryGetValue(su.IdentityReference.Value + "$DenyNI", oldPermissions)
                                newPermissions.Append(UserPermissions).Append(oldPermissions)
                                dicBuiltIn.Item(su.IdentityReference.Value + "$DenyNI") = newPermissions.ToString
                                newPermissions = Nothing
                                oldPermissions = Nothing
                            End If
                        End If
                    End If
                End If
            Next

            ' Report225 also lists the selected accounts (mSearchAccounts) that have no rule on this file.
            ' Such an account gets the marker "NEXP" and an empty "$AllowNI" entry, so it still
            ' shows up with no permissions.
            If Not ReportId = "Report225" Then
                ' In every report other than Report225, only accounts that actually have a rule on
                ' the file are passed on.
                GetUsersEffectivePermissionFromDictionary_File(dicUsErNoInfo, dicUser, dicGroupNoInfo, dicGroup, dicBuiltinNoInfo, dicBuiltIn, pSharedFolderName, pFolderName, pfilepath)
            Else
                For Each user As String In mSearchAccounts.Keys
                    Dim userSid As String = String.Empty
                    Dim expandedNameName As String = String.Empty
                    Dim objectClass As String = String.Empty
                    Dim accountname As String = String.Empty
                    Dim listOfUsers As New List(Of String)
                    Dim uniqueUser As String = String.Empty
                    uniqueUser = user
                    ' The first entry in the account's list is tried as the second argument to
                    ' GetAccountSid, and pRootLevel is the fallback when that gives no SID. An
                    ' empty list leaves userSid empty, and the account is then logged as
                    ' untranslatable.
                    mSearchAccounts.TryGetValue(user, listOfUsers)

                    ' Interactive and non-interactive runs use the same lookup order.
                    If IsInteractive <> "Y" Then
                        If listOfUsers.Count > 0 Then
                            If Not String.IsNullOrEmpty(listOfUsers(0).ToString) Then
                                userSid = GetAccountSid(user, listOfUsers(0).ToString)
                            End If
                            If String.IsNullOrEmpty(userSid) Then
                                userSid = GetAccountSid(user, pRootLevel)
                            End If
                        End If
                    Else
                        If listOfUsers.Count > 0 Then
                            If Not String.IsNullOrEmpty(listOfUsers(0).ToString) Then
                                userSid = GetAccountSid(user, listOfUsers(0).ToString)
                            End If
                            If String.IsNullOrEmpty(userSid) Then

                                userSid = GetAccountSid(user, pRootLevel)
                            End If
                        End If
                    End If
                    If Not String.IsNullOrEmpty(userSid) Then
                        ' A SID string the constructor cannot parse throws here. The outer Catch
                        ' then ends the loop, so no later account in mSearchAccounts is added
                        ' for this file.
                        Dim oSid As New System.Security.Principal.SecurityIdentifier(userSid)
                        ' The SID is translated back on pRootLevel to get the account's class and
                        ' its resolved name, which decide below whether and where a placeholder is
                        ' added.
                        TranslateAccountSid(oSid, pRootLevel, expandedNameName, objectClass)
                        If String.Equals(expandedNameName, "Unknown Account", StringComparison.InvariantCultureIgnoreCase) Then
                            WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & uniqueUser & Space(1) & "on" & Space(1) & pRootLevel, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionaryFile")
                        End If
                    Else
                        WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & uniqueUser & Space(1) & "on" & Space(1) & pRootLevel, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionaryFile")
                    End If


                    ' A placeholder is added only when the resolved name equals the requested
                    ' name, ignoring case. After a failed lookup expandedNameName stays empty, so
                    ' a non-empty account name is skipped. For example, a request for CORP\jsmith
                    ' that resolves to corp\JSmith is accepted.
                    If String.Compare(uniqueUser, expandedNameName, True) = 0 Then
                        Select Case objectClass
                            Case Is = "User"
                                If Not dicusersidAsKey.ContainsKey(userSid) Then
                                    dicusersidAsKey.Add(userSid, userSid)
                                End If
                                ' The rule loop fills dicUsErNoInfo whenever it fills dicUser, so
                                ' a SID missing here has no "$AllowNI" key yet and the Add below
                                ' cannot meet a duplicate. An account that already has real rules
                                ' keeps them untouched.
                                If Not dicUsErNoInfo.ContainsKey(userSid) Then
                                    dicUsErNoInfo.Add(userSid, "NEXP")
                                    dicUser.Add(userSid + "$AllowNI", "")
                                End If
                            Case Is = "Group", "Alias"
                                If Not dicusersidAsKey.ContainsKey(userSid) Then
                                    dicusersidAsKey.Add(userSid, userSid)
                                End If
                                ' Same placeholder logic for groups. A placeholder group is later
                                ' tested for membership like any other group, which can add a
                                ' "Inherited from:" line to a user's row.
                                If Not dicGroupNoInfo.ContainsKey(userSid) Then
                                    dicGroupNoInfo.Add(userSid, "NEXP")
                                    dicGroup.Add(userSid + "$AllowNI", "")
                                End If
                            Case Is = "Well Known Sid"
                                If Not dicusersidAsKey.ContainsKey(userSid) Then
                                    dicusersidAsKey.Add(userSid, userSid)
                                End If
                                If Not dicBuiltinNoInfo.ContainsKey(userSid) Then
                                    dicBuiltinNoInfo.Add(userSid, "NEXP")
                                    dicBuiltIn.Add(userSid + "$AllowNI", "")
                                End If
                        End Select
                    End If
                Next
                ' Runs the same merge and store step as the other reports, now with the
                ' placeholders included.
                GetUsersEffectivePermissionFromDictionary_File(dicUsErNoInfo, dicUser, dicGroupNoInfo, dicGroup, dicBuiltinNoInfo, dicBuiltIn, pSharedFolderName, pFolderName, pfilepath)
            End If
        Catch ex As Exception
            ' An exception here, including one from the SID constructor, skips the merge step for
            ' this file, so the file gets no per-account rows.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperateUserAndGroupsFromAceListUsingDictionary_FILE")
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row per user and notes where that user's permissions come from. Each group the
    ''' user belongs to is named by IsUserBelongsToGroupUsingDictionary. Authenticated Users
    ''' (S-1-5-11) counts only for non-guest users. Everyone (S-1-1-0) counts for all users but is
    ''' not named in the source text. Group and built-in rows are stored afterwards.
    ''' </summary>
    Private Sub GetUsersEffectivePermissionFromDictionary_File(ByRef dicUsErNoInfo As Dictionary(Of String, String), ByRef dicUser As Dictionary(Of String, String), ByRef dicGroupNoInfo As Dictionary(Of String, String), _
        ByRef dicGroup As Dictionary(Of String, String), ByRef dicBuiltinNoInfo As Dictionary(Of String, String), ByRef dicBuiltIn As Dictionary(Of String, String), _
        ByRef pSharedFolderName As String, ByRef pFolderName As String, ByVal pFilePath As String)

        ' lstUsers and strType are reused for every user and are reset at the end of each
        ' iteration.
        Dim user As String
        Dim lstUsers As New List(Of String)
        Dim strType As New Text.StringBuilder
        Dim folderName As String = String.Empty
        Dim srvname As String = String.Empty
        Dim permissionType As String = String.Empty
        Dim inherited As String = String.Empty

        Dim effPermission As String = String.Empty

        Try
            ' With no user SIDs, no per-user rows are written, but group and built-in rows are
            ' still stored further down.
            If dicUsErNoInfo.Count > 0 Then
                For Each user In dicUsErNoInfo.Keys
                    ' Group membership is checked only when the file has group rules. The built-in
                    ' loop runs the same way whether or not groups exist.
                    If dicGroupNoInfo.Count > 0 Then
                        For Each ur As String In dicGroupNoInfo.Keys
                            permissionType = String.Empty
                            ' permissionType is cleared before each check so a false result leaves
                            ' no stale label. On a true result its value becomes one "Inherited
                            ' from:" source for this user.
                            If IsUserBelongsToGroupUsingDictionary(user, ur, permissionType) Then

                                lstUsers.Add(permissionType)
                                AddPermissionTolist(ur, user, dicGroup, dicUser)
                            End If
                        Next
                        ' Only the two well-known SIDs tested here are merged into a user's
                        ' entries. Any other built-in account appears only in its own row stored
                        ' by the second StoreEffectivePermission_File call.
                        For Each ur As String In dicBuiltinNoInfo.Keys

                            If Not IsGuestAccount(user) Then
                                If ur = "S-1-5-11" Then
                                    lstUsers.Add("Authenticated Users")
                                    AddPermissionTolist(ur, user, dicBuiltIn, dicUser)
                                End If
                            End If

                            If ur = "S-1-1-0" Then
                                AddPermissionTolist(ur, user, dicBuiltIn, dicUser)

                            End If

                        Next

                    Else
                        For Each ur As String In dicBuiltinNoInfo.Keys

                            If Not IsGuestAccount(user) Then
                                If ur = "S-1-5-11" Then
                                    lstUsers.Add("Authenticated Users")
                                    AddPermissionTolist(ur, user, dicBuiltIn, dicUser)
                                End If
                            End If


                            If ur = "S-1-1-0" Then
                                AddPermissionTolist(ur, user, dicBuiltIn, dicUser)

                            End If
                        Next
                    End If
                    ' Each collected source becomes one line. For a user in one matching group
                    ' labelled Admins who is not a guest and where Authenticated Users has a rule,
                    ' the text is "Inherited from: Admins", a CRLF, "Inherited from: Authenticated
                    ' Users", a CRLF, then "Explicitly assigned".
                    For Each str As String In lstUsers
                        If strType.ToString <> "" Then
                            strType.Append("Inherited from:").Append(Space(1)).Append(str).Append(vbCrLf)
                        Else
                            strType.Append("Inherited from:").Append(Space(1)).Append(str).Append(vbCrLf)

                        End If
                    Next
                    strType.Append("Explicitly assigned")
                    ' dicUser at this point includes whatever AddPermissionTolist merged in for
                    ' this user's groups and built-ins.
                    StoreEffectivePermissionForUser_File(dicUser, user, pSharedFolderName, pFolderName, pFilePath, strType.ToString)
                    ' Both buffers must be cleared here, or the next user's row would carry this
                    ' user's source lines.
                    lstUsers.Clear()
                    strType.Length = 0

                Next
            End If
            ' Group and built-in rows are stored after all user rows, each from its own rights
            ' dictionary and key list.
            StoreEffectivePermission_File(dicGroup, dicGroupNoInfo, pSharedFolderName, pFolderName, pFilePath)
            StoreEffectivePermission_File(dicBuiltIn, dicBuiltinNoInfo, pSharedFolderName, pFolderName, pFilePath)
        Catch ex As Exception
            ' An exception partway through stops the remaining users and also skips both group and
            ' built-in stores for this file.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetUsersEffectivePermissionFromDictionary_File")
        Finally

            effPermission = Nothing
            inherited = Nothing
            folderName = Nothing
            srvname = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Writes one report row. With BackEndDatabase 0, the row goes through an ADO recordset.
    ''' Otherwise StoreFileSecuirtySQl takes every argument. pRootLevel, AclOwner and FsType are used only on
    ''' the StoreFileSecuirtySQl path.
    ''' </summary>
    Private Function StoreFileSecuirty(ByVal tbname As String, ByVal pRootLevel As String, ByVal lvhitem0 As String, ByVal lvhitem1 As String, ByVal pfilepath As String, ByVal AclOwner As String, ByVal Aclname As String, _
                                       ByVal AccessContProp As String, ByVal AclType As String, ByVal FsType As String) As Boolean
        Dim FsConnObj As Object = Nothing
        Dim RsnObj As Object = Nothing
        Dim sqlQuery As String = String.Empty
        Dim strFolderPath As String = String.Empty
        ' Starts as False, so a failed connection or recordset open, or an exception before
        ' Update, reports that nothing was stored.
        StoreFileSecuirty = False
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' Only the recordset path derives the folder path column from pfilepath; the SQL
                ' path receives pfilepath as is.
                GetSharePathFromUNCPathForStoring(pfilepath, strFolderPath)
                ' The resolved path is written back into the shared DatabaseName before the
                ' connection is opened.
                DatabaseName = CurrentPath(DatabaseName)
                If OpenConnection(FsConnObj, DatabaseName) Then
                    ' The always-false condition opens an empty recordset that still carries the
                    ' table's columns, which is all AddNew needs.
                    sqlQuery = "SELECT * FROM " & tbname & " Where 1=2"
                    If OpenRecordSet(RsnObj, sqlQuery, FsConnObj) Then
                        ' Clears any error number left from earlier work, so that only an error
                        ' raised during the field assignments below can cancel this row.
                        Err.Clear()
                        RsnObj.AddNew()
                        ' Column mapping: lvhitem0 goes to "Host Name" and lvhitem1 to
                        ' SecShareName. The callers in this file pass the share name and folder
                        ' name in those positions.
                        RsnObj.Item("Host Name") = lvhitem0
                        RsnObj.Item("SecShareName") = lvhitem1
                        RsnObj.Item("SecFolder/FileName") = pfilepath
                        RsnObj.Item("SecFolder/FilePath") = strFolderPath

                        RsnObj.Item("User/Group Name") = Aclname

                        RsnObj.Item("Effective Permissions") = AccessContProp
                        RsnObj.Item("Type (Inherited & Explicit)") = AclType
                        ' A set error number cancels the pending row instead of saving a partial
                        ' record, and the function returns False.
                        If Err.Number <> 0 Then
                            StoreFileSecuirty = False
                            RsnObj.CancelUpdate
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileSecuirty(Storedata)")
                        Else
                            RsnObj.Update()
                            StoreFileSecuirty = True
                        End If
                        ' On the normal path the recordset and connection are closed here. The
                        ' Catch block closes them only when an exception skipped these lines.
                        CloseRecordset(RsnObj)
                    End If
                    CloseConnection(FsConnObj)
                End If
            Else
                ' The SQL path receives every argument, including pRootLevel, AclOwner and FsType,
                ' which the recordset path never stores.
                StoreFileSecuirty = StoreFileSecuirtySQl(tbname, lvhitem0, lvhitem1, pRootLevel, pfilepath, AclOwner, Aclname, AccessContProp, AclType, FsType)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileSecuirty")
            ' Both objects are released when set, so an exception does not leave the database
            ' connection open.
            If RsnObj IsNot Nothing Then CloseRecordset(RsnObj)
            If FsConnObj IsNot Nothing Then CloseConnection(FsConnObj)
        Finally
            FsConnObj = Nothing
            RsnObj = Nothing
            sqlQuery = Nothing
            strFolderPath = Nothing

        End Try
    End Function
End Class
