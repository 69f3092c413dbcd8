' Turns per-SID allow and deny permission strings into "Effective permission" report rows for
' folders and files, and supplies the account, membership and rule checks used along the way. For
' each SID, the store methods look up four dictionary entries (allow, deny, "$AllowNI" and
' "$DenyNI") and remove repeats. They combine the entries in two InterSectGrouprights passes and
' resolve the SID to an account name. Each resulting right then goes to StoreFolderSecurity or
' StoreFileSecuirty, or a single "Full control" row is written.
' GetUsersSpecificEffectivePermissionFromDictionary_File drives the file case by building an
' "Inherited from" text for each account before storing user rows and then group rows.
Imports System.Text
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports ARKWECommon.mGlob

Partial Public Class BuiltinReports


#Region "Effective permissions"
    ''' <summary>
    ''' Returns the string form of the SID for username on systemname. It returns an empty string
    ''' when no SID is resolved or an exception is logged. Each attempt makes two LookupAccountName
    ''' calls: the first reports buffer sizes in cbSid and sidNameUse, and the second fills a buffer
    ''' of cbSid bytes. A second attempt is made only when the first yields nothing and both the
    ''' session check and the registry check pass.
    ''' </summary>
    Public Function GetAccountSid(ByVal username As String, ByVal systemname As String) As String
        Dim pSid As IntPtr
        Dim ptrSid As IntPtr
        Dim strSid As String
        Dim sb As System.Text.StringBuilder
        Dim Result As Boolean
        Dim pDomain As IntPtr
        Dim sidNameUse As Integer
        Dim cbSid As Integer
        Dim peUse As Integer
        Dim AccName As String
        Dim AccSystemName As String
        strSid = String.Empty
        sb = New System.Text.StringBuilder()
        AccSystemName = String.Empty
        Try
            ' This call supplies no name buffer. It is used only for the sizes it writes into
            ' cbSid and sidNameUse, and its Result is overwritten by the next call.
            Result = LookupAccountName(systemname, username, pDomain, cbSid, Nothing, sidNameUse, peUse)
            pSid = Marshal.AllocHGlobal(cbSid)
            sb.EnsureCapacity(sidNameUse)
            ' Space(sidNameUse) builds a name buffer of the length reported by the probe call.
            Result = LookupAccountName(systemname, username, pSid, cbSid, Space(sidNameUse), sidNameUse, peUse)
            If Result Then
                ' The text SID is copied into a managed string before the native buffer from
                ' ConvertSidToStringSid is released.
                If ConvertSidToStringSid(pSid, ptrSid) Then
                    AccName = Marshal.PtrToStringAuto(ptrSid)
                    strSid = AccName
                    Marshal.FreeHGlobal(ptrSid)
                End If
            End If
            Marshal.FreeHGlobal(pSid)
            ' Exit Try jumps straight to the Return, so a SID found on the first attempt skips
            ' both checks and the retry.
            If (strSid <> "") Then Exit Try
            ' The retry runs only when CheckSessionStatus succeeds for IsInteractive and
            ' IsRegistryAccessAllowed permits reading the Uninstall key on systemname.
            If (strSid = "") AndAlso CheckSessionStatus(systemname, IsInteractive) = True Then
                If IsRegistryAccessAllowed(systemname, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                    Result = LookupAccountName(systemname, username, pDomain, cbSid, Nothing, sidNameUse, peUse)
                    pSid = Marshal.AllocHGlobal(cbSid)
                    sb.EnsureCapacity(sidNameUse)
                    Result = LookupAccountName(systemname, username, pSid, cbSid, Space(sidNameUse), sidNameUse, peUse)
                    If Result Then
                        If ConvertSidToStringSid(pSid, ptrSid) Then
                            AccName = Marshal.PtrToStringAuto(ptrSid)
                            strSid = AccName
                            Marshal.FreeHGlobal(ptrSid)
                        End If
                    End If
                    Marshal.FreeHGlobal(pSid)
                End If
            End If
        Catch ex As Exception
            ' On an exception the function still returns whatever strSid held, which is empty
            ' unless a SID was already converted.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetAccountSid")
        End Try
        Return strSid
    End Function
    ''' <summary>
    ''' Computes one account's effective folder permission and stores it as rows labelled with
    ''' AppliesTo. The four per-SID entries are de-duplicated first. The allow/deny result from the
    ''' first InterSectGrouprights pass is appended to AllowNI, so the second pass weighs it against
    ''' DenyNI too. Only the output of that second pass is kept and stored.
    ''' </summary>
    Private Sub StoreSpecificEffectivePermissionForUser(ByVal dicAllowPermission As Dictionary(Of String, String), ByRef SID As String, ByRef Resourcename As String, ByRef EntryTime As String, ByRef RecordID As String, ByRef AppliesTo As String, ByRef dicUserSpecific As Dictionary(Of String, String))
        Dim Allowpermission As String = String.Empty
        Dim DenyPermission As String = String.Empty
        Dim strTotalMemberPermission As String = String.Empty
        Dim TotalPermission As New System.Text.StringBuilder
        Dim AllowNI As String = String.Empty
        Dim DenyNI As String = String.Empty
        Dim NIPermission As String = String.Empty
        Dim AllowDeny() As String
        Dim sidString As SecurityIdentifier
        Dim strGroupAccount As String
        Dim GrantedGroup As String
        Try
            Allowpermission = String.Empty
            DenyPermission = String.Empty
            strTotalMemberPermission = String.Empty
            ' Exit Try leaves quietly: a SID that is not a key of dicUserSpecific produces no rows
            ' and no log entry.
            If dicUserSpecific.ContainsKey(SID) = False Then Exit Try
            ' A missing key sets the variable to Nothing, not String.Empty, so RemoveRepeatedPermissionsFromString
            ' and InterSectGrouprights must accept Nothing.
            dicAllowPermission.TryGetValue(SID + ALLOW, Allowpermission)
            dicAllowPermission.TryGetValue(SID + DENY, DenyPermission)
            dicAllowPermission.TryGetValue(SID + "$AllowNI", AllowNI)
            dicAllowPermission.TryGetValue(SID + "$DenyNI", DenyNI)
            Allowpermission = RemoveRepeatedPermissionsFromString(Allowpermission)
            DenyPermission = RemoveRepeatedPermissionsFromString(DenyPermission)
            AllowNI = RemoveRepeatedPermissionsFromString(AllowNI)
            DenyNI = RemoveRepeatedPermissionsFromString(DenyNI)
            ' The first pass writes its combined allow/deny result into strTotalMemberPermission,
            ' which is then carried into AllowNI rather than stored directly.
            InterSectGrouprights(Allowpermission, DenyPermission, strTotalMemberPermission)
            AllowNI = AllowNI & strTotalMemberPermission
            InterSectGrouprights(AllowNI, DenyNI, NIPermission)
            NIPermission = RemoveRepeatedPermissionsFromString(NIPermission)
            ' Only the second pass's output survives here; the first pass contributes only through
            ' AllowNI.
            strTotalMemberPermission = ""
            strTotalMemberPermission = strTotalMemberPermission & NIPermission
            strTotalMemberPermission = RemoveRepeatedPermissionsFromString(strTotalMemberPermission)
            ' A malformed SID string makes the SecurityIdentifier constructor throw
            ' ArgumentException, which is logged, and no rows are stored for this account.
            sidString = New SecurityIdentifier(SID)
            strGroupAccount = String.Empty
            GrantedGroup = String.Empty
            ' TranslateAccountSid resolves the SID against AssignedServerName. It fills the
            ' account name written on every row and the account type tested next.
            TranslateAccountSid(sidString, AssignedServerName, strGroupAccount, GrantedGroup)
            ' An account resolved as "User" that IsMemberOfAdminstrator reports also gets Read
            ' Permissions and Change Permissions. Both names end in "#" so the string keeps its
            ' "#"-terminated format. The RemoveRepeatedPermissionsFromString that follows drops
            ' them again if they were already granted.
            If GrantedGroup = "User" AndAlso IsMemberOfAdminstrator(strGroupAccount) = True Then
                strTotalMemberPermission = strTotalMemberPermission & "Read Permissions#Change Permissions#"
            End If
            strTotalMemberPermission = RemoveRepeatedPermissionsFromString(strTotalMemberPermission)
            ' Each right ends in "#", so "Read#Write#" splits into "Read", "Write" and a trailing
            ' empty element, which the loop below skips.
            AllowDeny = Split(strTotalMemberPermission, "#")
            ArrangePermissions(AllowDeny)
            ' When IsFullControl accepts the arranged rights, one "Full control" row replaces the
            ' individual rights.
            If IsFullControl(AllowDeny) Then
                StoreFolderSecurity(ModuleName, AssignedServerName, Resourcename, EntryTime, RecordID, strGroupAccount, "Full control", "Account", "Effective permission", AppliesTo)
                Exit Try
            End If
            For i = 0 To AllowDeny.Length - 1
                If AllowDeny(i) <> "" Then
                    StoreFolderSecurity(ModuleName, AssignedServerName, Resourcename, EntryTime, RecordID, strGroupAccount, AllowDeny(i), "Account", "Effective permission", AppliesTo)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSpecificEffectivePermissionForUser")
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same two-pass pipeline as StoreSpecificEffectivePermissionForUser for each key of
    ''' dicGroupMemberEffective that is also a key of dicUserSpecific. Values of
    ''' dicGroupMemberEffective are never read. Rows are labelled "Explicitly assigned group", and a
    ''' group judged full control gets one row before the loop moves to the next key.
    ''' </summary>
    Private Sub StoreSpecificEffectivePermission(ByVal dicAllowPermission As Dictionary(Of String, String), ByRef dicGroupMemberEffective As Dictionary(Of String, String), ByRef Resourcename As String, ByRef EntryTime As String, ByRef RecordID As String, ByRef dicUserSpecific As Dictionary(Of String, String))
        Dim strGroupSID As String
        Dim Allowpermission As String = String.Empty
        Dim DenyPermission As String = String.Empty
        Dim strTotalGroupPermission As String = String.Empty
        Dim AllowNI As String = String.Empty
        Dim DenyNI As String = String.Empty
        Dim NIPermission As String = String.Empty
        Dim AllowDeny() As String
        Dim sidString As SecurityIdentifier
        Dim strGroupAccount As String
        Dim GrantedGroup As String
        Try
            For Each strGroupSID In dicGroupMemberEffective.Keys
                'to reset value
                Allowpermission = String.Empty
                DenyPermission = String.Empty
                strTotalGroupPermission = String.Empty
                ' Group SIDs absent from dicUserSpecific are skipped without rows or logging.
                If dicUserSpecific.ContainsKey(strGroupSID) = True Then
                    dicAllowPermission.TryGetValue(strGroupSID + ALLOW, Allowpermission)
                    dicAllowPermission.TryGetValue(strGroupSID + DENY, DenyPermission)
                    dicAllowPermission.TryGetValue(strGroupSID + "$AllowNI", AllowNI)
                    dicAllowPermission.TryGetValue(strGroupSID + "$DenyNI", DenyNI)
                    Allowpermission = RemoveRepeatedPermissionsFromString(Allowpermission)
                    DenyPermission = RemoveRepeatedPermissionsFromString(DenyPermission)
                    AllowNI = RemoveRepeatedPermissionsFromString(AllowNI)
                    DenyNI = RemoveRepeatedPermissionsFromString(DenyNI)
                    InterSectGrouprights(Allowpermission, DenyPermission, strTotalGroupPermission)
                    AllowNI = AllowNI & strTotalGroupPermission
                    InterSectGrouprights(AllowNI, DenyNI, NIPermission)
                    NIPermission = RemoveRepeatedPermissionsFromString(NIPermission)
                    strTotalGroupPermission = ""
                    strTotalGroupPermission = strTotalGroupPermission & NIPermission
                    strTotalGroupPermission = RemoveRepeatedPermissionsFromString(strTotalGroupPermission)
                    sidString = New SecurityIdentifier(strGroupSID)
                    strGroupAccount = String.Empty
                    GrantedGroup = String.Empty
                    TranslateAccountSid(sidString, AssignedServerName, strGroupAccount, GrantedGroup)
                    If GrantedGroup = "User" AndAlso IsMemberOfAdminstrator(strGroupAccount) = True Then
                        strTotalGroupPermission = strTotalGroupPermission & "Read Permissions#Change Permissions#"
                    End If
                    strTotalGroupPermission = RemoveRepeatedPermissionsFromString(strTotalGroupPermission)
                    AllowDeny = Split(strTotalGroupPermission, "#")
                    ArrangePermissions(AllowDeny)
                    If IsFullControl(AllowDeny) Then
                        StoreFolderSecurity(ModuleName, AssignedServerName, Resourcename, EntryTime, RecordID, strGroupAccount, "Full control", "Account", "Effective permission", "Explicitly assigned group")
                        Continue For
                    End If
                    For i = 0 To AllowDeny.Length - 1
                        If AllowDeny(i) <> String.Empty Then
                            StoreFolderSecurity(ModuleName, AssignedServerName, Resourcename, EntryTime, RecordID, strGroupAccount, AllowDeny(i), "Account", "Effective permission", "Explicitly assigned group")
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSpecificEffectivePermission")
        End Try
    End Sub
    ''' <summary>
    ''' Stores file effective permissions: first one set of rows per account key in
    ''' DicAllPermission, then rows for the groups in DicGroupPermission and
    ''' DicDenyAllGroupPermission. For each account it collects the names of matching groups. It
    ''' passes each match to AddPermissionTolist and builds an AppliesTo text from the collected
    ''' names. For example, groups "Users" and "Authenticated Users" with a value other than "NEXP"
    ''' yield "Inherited from: Users", then "Inherited from: Authenticated Users", each on its own
    ''' line, followed by "Explicitly assigned".
    ''' </summary>
    Private Sub GetUsersSpecificEffectivePermissionFromDictionary_File(ByRef DicAllPermission As Dictionary(Of String, String), ByRef DicEveryonePermission As Dictionary(Of String, String), ByRef DicGroupPermission As Dictionary(Of String, String), ByRef DicDenyAllPermission As Dictionary(Of String, String), ByRef DicDenyAllGroupPermission As Dictionary(Of String, String), ByRef DicDenyEveryone As Dictionary(Of String, String), ByRef Resourcename As String, ByRef entryTime As String, ByVal RecordID As String, ByRef DicOfSpecific As Dictionary(Of String, String))
        Dim strAce As String = String.Empty
        Dim NIPermission As String = String.Empty
        Dim NIPermissionDeny As String = String.Empty
        Dim TotalPermission As String = String.Empty
        Dim diclist As New List(Of String)
        Dim SbUserspecific As New StringBuilder
        Dim strTemp As String = String.Empty
        Dim AceTypeName As String
        Try
            If DicAllPermission.Count > 0 Then
                ' AddPermissionTolist must not add to or remove from
                ' DicAllPermission, DicGroupPermission or DicDenyAllGroupPermission. Those
                ' dictionaries are being enumerated here, and changing one makes the For Each
                ' throw InvalidOperationException.
                For Each key_part In DicAllPermission.Keys
                    'ON Particular Users
                    If DicGroupPermission.Count > 0 Then
                        For Each Key In DicGroupPermission.Keys
                            strTemp = String.Empty
                            ' AndAlso short-circuits, so the membership lookup is skipped for
                            ' accounts missing from DicOfSpecific. strTemp is reset above so a
                            ' name from an earlier group is never reused.
                            If DicOfSpecific.ContainsKey(key_part) = True AndAlso IsUserBelongsToGroupUsingDictionary(key_part, Key, strTemp) = True Then
                                diclist.Add(strTemp)
                                AddPermissionTolist(Key, key_part, DicDenyAllPermission, DicEveryonePermission)
                            End If
                        Next
                        ' Only two keys trigger any work here. Authenticated Users (S-1-5-11)
                        ' applies to non-guest accounts and adds an "Inherited from" line.
                        ' Everyone (S-1-1-0) applies to every account but adds no line.
                        For Each grpKey In DicDenyAllGroupPermission.Keys
                            If IsGuestAccount(key_part) = False AndAlso grpKey = "S-1-5-11" Then
                                diclist.Add("Authenticated Users")
                                AddPermissionTolist(grpKey, key_part, DicDenyEveryone, DicEveryonePermission)
                            End If
                            If grpKey = "S-1-1-0" Then
                                AddPermissionTolist(grpKey, key_part, DicDenyEveryone, DicEveryonePermission)
                            End If
                        Next
                    Else
                        ' The same two-key handling as above runs when DicGroupPermission is
                        ' empty, so Everyone and Authenticated Users are merged even without other
                        ' groups.
                        For Each grpKey In DicDenyAllGroupPermission.Keys
                            If IsGuestAccount(key_part) = False AndAlso grpKey = "S-1-5-11" Then
                                diclist.Add("Authenticated Users")
                                AddPermissionTolist(grpKey, key_part, DicDenyEveryone, DicEveryonePermission)
                            End If
                            If grpKey = "S-1-1-0" Then
                                AddPermissionTolist(grpKey, key_part, DicDenyEveryone, DicEveryonePermission)
                            End If
                        Next
                    End If

                    For Each strGroupName In diclist
                        ' Both branches append the same text, so each collected name always
                        ' produces exactly one "Inherited from: name" line.
                        If SbUserspecific.ToString <> "" Then
                            SbUserspecific.Append(("Inherited from:")).Append(Space(1)).Append(strGroupName).Append(vbNewLine)
                        Else
                            SbUserspecific.Append(("Inherited from:")).Append(Space(1)).Append(strGroupName).Append(vbNewLine)
                        End If
                    Next

                    AceTypeName = String.Empty
                    ' The key comes from the enumeration, so the lookup succeeds. Only the value
                    ' "NEXP" suppresses the "Explicitly assigned" suffix.
                    DicAllPermission.TryGetValue(key_part, AceTypeName)
                    If AceTypeName <> "NEXP" Then SbUserspecific.Append("Explicitly assigned")

                    StoreSpecficEffectivePermissionForUser_File(DicEveryonePermission, key_part, Resourcename, entryTime, RecordID, SbUserspecific.ToString, DicOfSpecific)
                    ' Both collections are cleared per account so group names never carry over to
                    ' the next account's AppliesTo text.
                    diclist.Clear()
                    SbUserspecific.Length = 0
                Next
            End If
            ' Group rows are written even when DicAllPermission is empty. The first call draws
            ' permissions from DicDenyAllPermission for DicGroupPermission keys, and the second
            ' draws from DicDenyEveryone for DicDenyAllGroupPermission keys.
            StoreSpecificEffectivePermission(DicDenyAllPermission, DicGroupPermission, Resourcename, entryTime, RecordID, DicOfSpecific)
            StoreSpecificEffectivePermission(DicDenyEveryone, DicDenyAllGroupPermission, Resourcename, entryTime, RecordID, DicOfSpecific)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetUsersSpecificEffectivePermissionFromDictionary_File")
        Finally
            strAce = Nothing
            NIPermission = Nothing
            NIPermissionDeny = Nothing
            TotalPermission = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' File counterpart of StoreSpecificEffectivePermissionForUser with identical filtering,
    ''' two-pass combination and extra-rights rule, writing rows through StoreFileSecuirty. It
    ''' returns without rows unless SID is a key of dicUserSpecific.
    ''' </summary>
    Private Sub StoreSpecficEffectivePermissionForUser_File(ByVal dicAllowPermission As Dictionary(Of String, String), ByRef SID As String, ByRef Resourcename As String, ByRef EntryTime As String, ByRef RecordID As String, ByRef AppliesTo As String, ByRef dicUserSpecific As Dictionary(Of String, String))
        Dim Allowpermission As String = String.Empty
        Dim DenyPermission As String = String.Empty
        Dim strTotalMemberPermission As String = String.Empty
        Dim TotalPermission As New System.Text.StringBuilder
        Dim AllowNI As String = String.Empty
        Dim DenyNI As String = String.Empty
        Dim NIPermission As String = String.Empty
        Dim AllowDeny() As String
        Dim sidString As SecurityIdentifier
        Dim strGroupAccount As String
        Dim GrantedGroup As String
        Try
            Allowpermission = String.Empty
            DenyPermission = String.Empty
            strTotalMemberPermission = String.Empty
            If dicUserSpecific.ContainsKey(SID) = False Then Exit Try
            dicAllowPermission.TryGetValue(SID + ALLOW, Allowpermission)
            dicAllowPermission.TryGetValue(SID + DENY, DenyPermission)
            dicAllowPermission.TryGetValue(SID + "$AllowNI", AllowNI)
            dicAllowPermission.TryGetValue(SID + "$DenyNI", DenyNI)
            Allowpermission = RemoveRepeatedPermissionsFromString(Allowpermission)
            DenyPermission = RemoveRepeatedPermissionsFromString(DenyPermission)
            AllowNI = RemoveRepeatedPermissionsFromString(AllowNI)
            DenyNI = RemoveRepeatedPermissionsFromString(DenyNI)
            InterSectGrouprights(Allowpermission, DenyPermission, strTotalMemberPermission)
            AllowNI = AllowNI & strTotalMemberPermission
            InterSectGrouprights(AllowNI, DenyNI, NIPermission)
            NIPermission = RemoveRepeatedPermissionsFromString(NIPermission)
            strTotalMemberPermission = ""
            strTotalMemberPermission = strTotalMemberPermission & NIPermission
            strTotalMemberPermission = RemoveRepeatedPermissionsFromString(strTotalMemberPermission)
            sidString = New SecurityIdentifier(SID)
            strGroupAccount = String.Empty
            GrantedGroup = String.Empty
            TranslateAccountSid(sidString, AssignedServerName, strGroupAccount, GrantedGroup)
            If GrantedGroup = "User" AndAlso IsMemberOfAdminstrator(strGroupAccount) = True Then
                strTotalMemberPermission = strTotalMemberPermission & "Read Permissions#Change Permissions#"
            End If
            strTotalMemberPermission = RemoveRepeatedPermissionsFromString(strTotalMemberPermission)
            AllowDeny = Split(strTotalMemberPermission, "#")
            ArrangePermissions(AllowDeny)
            If IsFullControl(AllowDeny) Then
                StoreFileSecuirty(ModuleName, AssignedServerName, Resourcename, EntryTime, RecordID, strGroupAccount, "Full control", "Account", "Effective permission", AppliesTo)
                Exit Try
            End If
            For i = 0 To AllowDeny.Length - 1
                If AllowDeny(i) <> "" Then
                    StoreFileSecuirty(ModuleName, AssignedServerName, Resourcename, EntryTime, RecordID, strGroupAccount, AllowDeny(i), "Account", "Effective permission", AppliesTo)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSpecficEffectivePermissionForUser_File")
        End Try
    End Sub


    ''' <summary>
    ''' Unlike StoreSpecificEffectivePermission, this processes every key of dicGroupMemberEffective
    ''' with no dicUserSpecific filter. It resolves names through TranslateAccountSidWithoutType, so
    ''' no account type is known and the Read/Change Permissions addition never applies. Rows go
    ''' through StoreFileSecuirty labelled "Explicitly assigned group".
    ''' </summary>
    Private Sub StoreSpecificEffectivePermission_File(ByVal dicAllowPermission As Dictionary(Of String, String), ByRef dicGroupMemberEffective As Dictionary(Of String, String), ByRef Resourcename As String, ByRef EntryTime As String, ByRef RecordID As String)
        Dim strGroupSID As String
        Dim Allowpermission As String = String.Empty
        Dim DenyPermission As String = String.Empty
        Dim strTotalGroupPermission As String = String.Empty
        Dim TotalPermission As New System.Text.StringBuilder
        Dim AllowNI As String = String.Empty
        Dim DenyNI As String = String.Empty
        Dim NIPermission As String = String.Empty
        Dim AllowDeny() As String
        Dim sidString As SecurityIdentifier
        Dim strGroupAccount As String
        Try
            For Each strGroupSID In dicGroupMemberEffective.Keys
                'to reset value
                Allowpermission = String.Empty
                DenyPermission = String.Empty
                strTotalGroupPermission = String.Empty
                dicAllowPermission.TryGetValue(strGroupSID + ALLOW, Allowpermission)
                dicAllowPermission.TryGetValue(strGroupSID + DENY, DenyPermission)
                dicAllowPermission.TryGetValue(strGroupSID + "$AllowNI", AllowNI)
                dicAllowPermission.TryGetValue(strGroupSID + "$DenyNI", DenyNI)
                Allowpermission = RemoveRepeatedPermissionsFromString(Allowpermission)
                DenyPermission = RemoveRepeatedPermissionsFromString(DenyPermission)
                AllowNI = RemoveRepeatedPermissionsFromString(AllowNI)
                DenyNI = RemoveRepeatedPermissionsFromString(DenyNI)
                InterSectGrouprights(Allowpermission, DenyPermission, strTotalGroupPermission)
                AllowNI = AllowNI & strTotalGroupPermission
                InterSectGrouprights(AllowNI, DenyNI, NIPermission)
                NIPermission = RemoveRepeatedPermissionsFromString(NIPermission)
                strTotalGroupPermission = ""
                strTotalGroupPermission = strTotalGroupPermission & NIPermission
                strTotalGroupPermission = RemoveRepeatedPermissionsFromString(strTotalGroupPermission)

                sidString = New SecurityIdentifier(strGroupSID)
                strGroupAccount = String.Empty
                ' Passing sidString.Value means the key has already been checked by the
                ' SecurityIdentifier constructor; a malformed key throws and ends the whole loop
                ' through the Catch.
                TranslateAccountSidWithoutType(sidString.Value, AssignedServerName, strGroupAccount)

                AllowDeny = Split(strTotalGroupPermission, "#")
                ArrangePermissions(AllowDeny)
                If IsFullControl(AllowDeny) Then
                    StoreFileSecuirty(ModuleName, AssignedServerName, Resourcename, EntryTime, RecordID, strGroupAccount, "Full control", "Account", "Effective permission", "Explicitly assigned group")
                    Continue For
                End If
                For i = 0 To AllowDeny.Length - 1
                    If AllowDeny(i) <> "" Then
                        StoreFileSecuirty(ModuleName, AssignedServerName, Resourcename, EntryTime, RecordID, strGroupAccount, AllowDeny(i), "Account", "Effective permission", "Explicitly assigned group")
                    End If
                Next
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSpecificEffectivePermission_File")
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether username belongs to ReferenceGroupName on Servername. A domain prefix is
    ''' dropped first, with "/" treated like "\". "Users" returns True without any lookup. Names
    ''' accepted by IsLocalBultinAccount go to CheckBultinGroupMembership along with the original
    ''' full name, and every other name goes to CheckLocalCustomGroupMemberhip. For example,
    ''' "SRV/Administrators" becomes "SRV\Administrators", splits into "SRV" and "Administrators",
    ''' and takes the built-in branch.
    ''' </summary>
    Public Function CheckLocalMemberShip(ByVal Servername As String, ByVal username As String, ByVal ReferenceGroupName As String) As Boolean
        Dim spath As IntPtr
        Dim Checked As Integer = 0
        Dim Result As Boolean = False
        Dim SplittedGroup As String = String.Empty
        Dim SplittedDomain() As String
        Try
            SplittedGroup = ReferenceGroupName
            SplittedGroup = SplittedGroup.Replace("/", "\")
            SplittedDomain = SplittedGroup.Split("\"c)
            If SplittedGroup.Contains("\") Then
                If SplittedDomain IsNot Nothing Then
                    If SplittedDomain.Length = 1 Then
                        SplittedGroup = SplittedDomain(0)
                    ElseIf SplittedDomain.Length > 0 Then
                        ' Only the second segment is kept, so a name with more than one separator
                        ' drops everything after it.
                        SplittedGroup = SplittedDomain(1)
                    End If
                End If
            End If
            If SplittedGroup = "Users" Then
                Result = True
            ElseIf IsLocalBultinAccount(SplittedGroup) = True Then
                Result = CheckBultinGroupMembership(Servername, username, ReferenceGroupName, SplittedGroup)
            Else
                Result = CheckLocalCustomGroupMemberhip(Servername, SplittedGroup, username)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CheckLocalMemberShip")
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' True when the SID string ends in "-501" (the built-in Guest account RID) or "-514" (the
    ''' Domain Guests group RID). A Nothing usersid throws, is logged, and returns False.
    ''' </summary>
    Public Function IsGuestAccount(ByVal usersid As String) As Boolean
        Dim guestaccount As Boolean = False
        Try
            If usersid.EndsWith("-501") Or usersid.EndsWith("-514") Then
                guestaccount = True
            Else
                guestaccount = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsGuestAccount")
        End Try
        Return guestaccount
    End Function
    ''' <summary>
    ''' Returns False only for an Everyone (S-1-1-0) rule whose PropagationFlags equals exactly
    ''' InheritOnly; every other rule returns True. A rule with InheritOnly combined with
    ''' NoPropagateInherit does not equal InheritOnly and so returns True. An exception leaves the
    ''' default False.
    ''' </summary>
    Public Function IsPermissionAppllicable(ByVal objAce As System.Security.AccessControl.FileSystemAccessRule) As Boolean
        Dim isOnlysubfile As Boolean
        Dim issubcontainerinheritace As Boolean
        Dim isSubfileInheritace As Boolean
        Dim isAppliesToThis_subfolders_files As Boolean
        isOnlysubfile = False
        issubcontainerinheritace = False
        isSubfileInheritace = False
        Try
            If objAce.IdentityReference.Value = "S-1-1-0" Then
                If objAce.PropagationFlags = PropagationFlags.InheritOnly Then isOnlysubfile = True
                If objAce.InheritanceFlags <> InheritanceFlags.None Then

                    issubcontainerinheritace = True
                End If
                If objAce.InheritanceFlags <> InheritanceFlags.None Then

                    isSubfileInheritace = True
                End If


                If isOnlysubfile = False Then
                    If issubcontainerinheritace = True Or isSubfileInheritace = True Then
                        isAppliesToThis_subfolders_files = True
                    Else
                        isAppliesToThis_subfolders_files = True
                    End If

                End If
            Else
                isAppliesToThis_subfolders_files = True
            End If



        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsPermissionAppllicable")
        End Try
        Return isAppliesToThis_subfolders_files
    End Function
    ''' <summary>
    ''' Applies the same test to audit rules. It is False only for an Everyone rule whose
    ''' PropagationFlags is exactly InheritOnly, and also False when an exception is logged.
    ''' </summary>
    Public Function IsPermissionAppllicableAudit(ByVal objAce As System.Security.AccessControl.FileSystemAuditRule) As Boolean
        Dim isOnlysubfile As Boolean
        Dim issubcontainerinheritace As Boolean
        Dim isSubfileInheritace As Boolean
        Dim isAppliesToThis_subfolders_files As Boolean
        isOnlysubfile = False
        issubcontainerinheritace = False
        isSubfileInheritace = False
        Try
            If objAce.IdentityReference.Value = "S-1-1-0" Then
                If objAce.PropagationFlags = PropagationFlags.InheritOnly Then isOnlysubfile = True
                If objAce.InheritanceFlags <> InheritanceFlags.None Then

                    issubcontainerinheritace = True
                End If
                If objAce.InheritanceFlags <> InheritanceFlags.None Then

                    isSubfileInheritace = True
                End If


                If isOnlysubfile = False Then
                    If issubcontainerinheritace = True Or isSubfileInheritace = True Then
                        isAppliesToThis_subfolders_files = True
                    Else
                        isAppliesToThis_subfolders_files = True
                    End If

                End If
            Else
                isAppliesToThis_subfolders_files = True
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsPermissionAppllicable")
        End Try
        Return isAppliesToThis_subfolders_files
    End Function
    ''' <summary>
    ''' True for exactly the ten local group names listed, compared as whole strings. Any other
    ''' name, including Nothing, falls through every Case and returns False.
    ''' </summary>
    Public Function IsLocalBultinAccount(ByVal groupname As String) As Boolean
        Dim Result As Boolean
        Try
            Select Case groupname
                Case "Backup Operators"
                    Result = True
                Case "Administrators"
                    Result = True
                Case "Guests"
                    Result = True
                Case "HelpServicesGroup"
                    Result = True
                Case "Network Configuration Operators"
                    Result = True
                Case "Offer Remote Assistance Helpers"
                    Result = True
                Case "Power Users"
                    Result = True
                Case "Remote Desktop Users"
                    Result = True
                Case "Replicator"
                    Result = True
                Case "Users"
                    Result = True

            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsLocalBultinAccount")
        End Try
        Return Result
    End Function

#End Region
End Class
