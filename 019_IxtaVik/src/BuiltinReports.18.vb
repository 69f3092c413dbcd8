' Gathers the basic and advanced permissions recorded for one principal's security ID and hands
' them to StoreSearchPermissionsCompacted1; it also writes folder or file rows to the report
' database. SearchEntriesForPrincipalPermissions reads '#'-joined permission strings from the
' basic dictionary, using keys made of the SID plus an allow or deny suffix. It splits those
' strings into names found in Me.BasicPermissions and extra names, then passes both to
' SearchForAdvancedPermissions. That method looks up the matching advanced strings and stores an
' inherited and a not-inherited result, as the member InheritanceMode allows. The small helpers
' split, de-duplicate and test these strings. StoreSearchProperties inserts a row through an ADO
' connection or through SqlClient, and each method here logs its own exceptions with WriteToLog
' instead of throwing.
Imports ARKWECommon.mGlob
Imports DatabaseModule
Imports ARKWECommon
Partial Public Class BuiltinReports
    ' <summary>
    ' These suffixes are appended to a SID to form the dictionary keys. The not-inherited keys add
    ' "NI", for example SID &amp; "$AllowNI".
    ' </summary>
    ' <summary>
    ' YES and NO mark whether a stored row is inherited. They go paired with "I" and NOTINHERITED
    ' respectively.
    ' </summary>


    Public Function SearchEntriesForPrincipalPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), ByVal Acetypes As List(Of String), ByVal SearchObjectSID As String, ByVal strUserName As String, strFolderpath As String, PrincipalobjectType As String, strFoldername As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ItemObjectType As String) As Boolean

        Dim strCombiinedAllowPermissions As String = String.Empty
        Dim SelectedPermissionList As New List(Of String)
        ' Basic permissions from the SID's inherited and not-inherited allow and deny strings that
        ' are also in Me.BasicPermissions. They are declared outside the ACE-type loop, so they
        ' persist across iterations, and the Contains checks keep each name once.
        Dim NewAllowAdvPerms As New List(Of String)
        Dim NewAllowNIAdvPerms As New List(Of String)
        Dim NewDenyAdvPerms As New List(Of String)
        Dim NewDenyNIAdvPerms As New List(Of String)

        ' Tokens from the same strings that are not in Me.BasicPermissions. They travel alongside
        ' the matching lists so SearchForAdvancedPermissions can forward them to
        ' StoreSearchPermissionsCompacted1.
        Dim ExtraAllowPermissionList As New List(Of String)
        Dim ExtraAllowNIPermissionlist As New List(Of String)
        Dim ExtraDenyPermissionlist As New List(Of String)
        Dim ExtraDenyNIPermissionlist As New List(Of String)
        Try
            '-------------------------------------------------If Object SID is not empty-------------------------------

            For Each acetype In Acetypes
                ' Reset for each ACE type, so a string read in the allow case does not carry into
                ' the deny case.
                Dim strCombiinedPermissions As String = String.Empty

                ' No key can be built from an empty SID, so the iteration only logs. The check
                ' runs once per ACE type, giving one log line for each entry in Acetypes.
                If Not String.IsNullOrEmpty(SearchObjectSID) Then


                    ' Acetypes values other than ALLOW_ONLY and DENY_ONLY match no Case and are
                    ' skipped without logging.
                    Select Case acetype
                        Case ALLOW_ONLY

                            '-------------------------Basic Allow Permission From Advanced-------------------------------
                            If Me.BasicPermissions.Count > 0 Then
                                ' The key is the SID plus the ALLOW suffix, which holds the
                                ' inherited allow string.
                                If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW) Then
                                    ExistingBasicPermDict.TryGetValue((SearchObjectSID & ALLOW), strCombiinedPermissions)
                                    If Not String.IsNullOrEmpty(strCombiinedPermissions) Then
                                        Dim SeperatedPermissionsList As New List(Of String)
                                        ' Example: a stored value "Modify#Read#X", with
                                        ' BasicPermissions holding Modify and Read, splits to
                                        ' [Modify, Read, X]. Modify and Read go to
                                        ' NewAllowAdvPerms and X goes to ExtraAllowPermissionList.
                                        SeperatedPermissionsList = Me.GetSeperatedBasicPermissions(strCombiinedPermissions)
                                        ' The split list is partitioned only when
                                        ' IsBasicPermission accepts it. Otherwise none of its
                                        ' tokens is recorded, not even as extras.
                                        If IsBasicPermission(SeperatedPermissionsList) = True Then
                                            For Each strSecurityType In SeperatedPermissionsList
                                                If Me.BasicPermissions.Contains(strSecurityType) Then
                                                    If NewAllowAdvPerms.Contains(strSecurityType) = False Then
                                                        NewAllowAdvPerms.Add(strSecurityType)
                                                    End If
                                                Else
                                                    If Not Me.BasicPermissions.Contains(strSecurityType) Then
                                                        If ExtraAllowPermissionList.Contains(strSecurityType) = False Then
                                                            ExtraAllowPermissionList.Add(strSecurityType)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If


                                End If
                            End If

                            ' The same partition is applied to the string under the SID plus
                            ' "$AllowNI", filling the not-inherited allow lists.
                            If Me.BasicPermissions.Count > 0 Then
                                strCombiinedPermissions = String.Empty
                                ' Cleared so a repeated ALLOW_ONLY entry in Acetypes rebuilds the
                                ' not-inherited list instead of appending to it.
                                NewAllowNIAdvPerms.Clear()
                                If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$AllowNI") Then
                                    ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$AllowNI", strCombiinedPermissions)
                                    If Not String.IsNullOrEmpty(strCombiinedPermissions) Then
                                        Dim SeperatedPermissionsList As New List(Of String)
                                        SeperatedPermissionsList = Me.GetSeperatedBasicPermissions(strCombiinedPermissions)
                                        If IsBasicPermission(SeperatedPermissionsList) Then
                                            For Each strSecurityType In SeperatedPermissionsList
                                                If Me.BasicPermissions.Contains(strSecurityType) Then
                                                    If NewAllowNIAdvPerms.Contains(strSecurityType) = False Then
                                                        NewAllowNIAdvPerms.Add(strSecurityType)
                                                    End If
                                                Else
                                                    If Not Me.BasicPermissions.Contains(strSecurityType) Then
                                                        If ExtraAllowNIPermissionlist.Contains(strSecurityType) = False Then
                                                            ExtraAllowNIPermissionlist.Add(strSecurityType)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                            ' Both halves are gathered before this call because
                            ' SearchForAdvancedPermissions handles the inherited and the
                            ' not-inherited basic lists together, pairing each with the advanced
                            ' strings stored under the same SID in ExistingAdvancedPermsDict.
                            Me.SearchForAdvancedPermissions(NewAllowAdvPerms, NewAllowNIAdvPerms, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, ExtraAllowPermissionList, ExtraAllowNIPermissionlist)

                            ' Called for every ALLOW_ONLY entry, whether or not any basic
                            ' permission was found above.
                            SearchAllItemsForFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType)

                        ' Mirrors the allow case, using the DENY and "$DenyNI" keys and the deny
                        ' lists, and ends with the same two calls passing DENY_ONLY.
                        Case DENY_ONLY


                            '--------------------- Basic Deny Permissions -------------------------
                            If Me.BasicPermissions.Count > 0 Then
                                ' The key is the SID plus the DENY suffix, which holds the
                                ' inherited deny string.
                                If ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY) Then
                                    ExistingBasicPermDict.TryGetValue((SearchObjectSID & DENY), strCombiinedPermissions)
                                    If Not String.IsNullOrEmpty(strCombiinedPermissions) Then
                                        Dim SeperatedPermissionsList As New List(Of String)
                                        SeperatedPermissionsList = Me.GetSeperatedBasicPermissions(strCombiinedPermissions)
                                        If IsBasicPermission(SeperatedPermissionsList) = True Then
                                            For Each strSecurityType In SeperatedPermissionsList
                                                If Me.BasicPermissions.Contains(strSecurityType) Then
                                                    If NewDenyAdvPerms.Contains(strSecurityType) = False Then
                                                        NewDenyAdvPerms.Add(strSecurityType)
                                                    End If
                                                Else
                                                    If Not Me.BasicPermissions.Contains(strSecurityType) Then
                                                        If ExtraDenyPermissionlist.Contains(strSecurityType) = False Then
                                                            ExtraDenyPermissionlist.Add(strSecurityType)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                            '--------------------- Basic Deny (NI) Permissions -------------------------
                            strCombiinedPermissions = String.Empty
                            If Me.BasicPermissions.Count > 0 Then
                                ' The not-inherited deny string is partitioned into
                                ' NewDenyNIAdvPerms and ExtraDenyNIPermissionlist in the same way.
                                If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$DenyNI") Then
                                    ExistingBasicPermDict.TryGetValue((SearchObjectSID & "$DenyNI"), strCombiinedPermissions)
                                    If Not String.IsNullOrEmpty(strCombiinedPermissions) Then
                                        Dim SeperatedPermissionsList As New List(Of String)
                                        SeperatedPermissionsList = Me.GetSeperatedBasicPermissions(strCombiinedPermissions)
                                        If IsBasicPermission(SeperatedPermissionsList) = True Then
                                            For Each strSecurityType In SeperatedPermissionsList
                                                If Me.BasicPermissions.Contains(strSecurityType) Then
                                                    If NewDenyNIAdvPerms.Contains(strSecurityType) = False Then
                                                        NewDenyNIAdvPerms.Add(strSecurityType)
                                                    End If
                                                Else
                                                    If Not Me.BasicPermissions.Contains(strSecurityType) Then
                                                        If ExtraDenyNIPermissionlist.Contains(strSecurityType) = False Then
                                                            ExtraDenyNIPermissionlist.Add(strSecurityType)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                            End If
                            ' The deny lists are complete here, so the advanced search sees both
                            ' deny halves in one call.
                            Me.SearchForAdvancedPermissions(NewDenyAdvPerms, NewDenyNIAdvPerms, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, ExtraDenyPermissionlist, ExtraDenyNIPermissionlist)
                            SearchAllItemsForFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType)

                    End Select
                Else
                    WriteToLog(Err.Number, "Unable to translate SID", "Built-in Reports", "SearchEntriesForPrincipalPermissions")
                End If
            Next

        Catch ex As Exception
            ' An exception ends the loop, so any remaining ACE types are not processed; it is
            ' logged and the function returns normally.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchEntriesForPrincipalPermissions")
        End Try

    End Function

    ''' <summary>
    ''' Pairs the basic lists built by SearchEntriesForPrincipalPermissions with the advanced
    ''' strings stored under the same SID, and passes them to StoreSearchPermissionsCompacted1. Each
    ''' run makes at most one inherited call and one not-inherited call. InheritanceType selects the
    ''' ALLOW or DENY keys, and the member InheritanceMode selects which halves run.
    ''' </summary>
    Public Function SearchForAdvancedPermissions(ByVal PresentBaseInheritedPermissions As List(Of String), ByVal PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), ByVal Username As String, ByVal strFolderPath As String, strCurrentSID As String, InheritanceType As String, ByVal strShareName As String, strShareFolderName As String, strServerName As String, ItemObejectType As String, ByVal PresentBaseInheritedExtraPermisions As List(Of String), ByVal PresentBaseNotInheritedExtraPermisions As List(Of String)) As Boolean

        ' Filled by SearchForEqualityPermissions from one stored advanced string. Both lists are
        ' cleared between the inherited and not-inherited halves, so the second half starts empty.
        Dim NewInheritedAdvPerms As New List(Of String)
        Dim NewNotInheritdAdvPerms As New List(Of String)
        Dim strAdvancedPermissions As String = String.Empty
        ' Set once the inherited half has stored its result, so the fallback below does not store
        ' it a second time. AdvancedPermissionsNIsPresent does the same for the not-inherited
        ' half.
        Dim AdvancedPermissionsInheritedsPresent As Boolean = False
        Dim AdvancedPermissionsNIsPresent As Boolean = False
        Dim AppendToInherited As Boolean = False
        Dim AppendToNI As Boolean = False
        Dim AppendToNotInherited As Boolean = False

        Try

            ' InheritanceMode 0 enables both halves, 1 only the inherited half and 2 only the
            ' not-inherited half. Any other value leaves all three flags False, and nothing is
            ' stored.
            If InheritanceMode = 0 Then
                AppendToInherited = True
            ElseIf InheritanceMode = 1 Then
                AppendToNI = True
            ElseIf InheritanceMode = 2 Then
                AppendToNotInherited = True
            End If

            Select Case InheritanceType
                Case ALLOW_ONLY
                    'Searching in Basic AdvancedPermissions-----------------Inherited-----------------
                    If Me.AdvancedPermissions.Count > 0 Then
                        ' The inherited advanced string is stored under the SID plus ALLOW, the
                        ' same key form the basic dictionary uses.
                        If (HoldingAdvancePerms.ContainsKey((strCurrentSID & ALLOW))) Then
                            HoldingAdvancePerms.TryGetValue((strCurrentSID & ALLOW), strAdvancedPermissions)

                            If Not String.IsNullOrEmpty(strAdvancedPermissions) Then

                                ' SearchForEqualityPermissions receives Me.AdvancedPermissions,
                                ' the stored string and both lists; only NewInheritedAdvPerms is
                                ' tested afterwards.
                                Me.SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, strAdvancedPermissions, NewInheritedAdvPerms, NewNotInheritdAdvPerms)
                                If AppendToInherited = True Or AppendToNI = True Then
                                    ' A result is stored when either basic or advanced matches
                                    ' exist, so a SID with only advanced matches still appears.
                                    If (PresentBaseInheritedPermissions.Count > 0 OrElse NewInheritedAdvPerms.Count > 0) Then

                                        '----------------------------Search for direct Permissions----------------------------------

                                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, NewInheritedAdvPerms, NewNotInheritdAdvPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)

                                        AdvancedPermissionsInheritedsPresent = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If AppendToInherited = True Or AppendToNI = True Then
                        ' Fallback for basic matches that have not been stored yet. It is reached
                        ' only when no advanced string was processed above, so the advanced lists
                        ' passed here are still empty.
                        If PresentBaseInheritedPermissions.Count > 0 AndAlso AdvancedPermissionsInheritedsPresent = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, NewInheritedAdvPerms, NewNotInheritdAdvPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                        End If
                    End If
                    ' Cleared because the not-inherited half reuses the same lists and string.
                    NewInheritedAdvPerms.Clear()

                    NewNotInheritdAdvPerms.Clear()
                    strAdvancedPermissions = String.Empty
                    'Searching in Basic AdvancedPermissions-----------------Not Inherited-----------------
                    If Me.AdvancedPermissions.Count > 0 Then
                        ' The not-inherited advanced string is stored under the SID plus
                        ' "$AllowNI".
                        If (HoldingAdvancePerms.ContainsKey((strCurrentSID & "$AllowNI"))) Then
                            HoldingAdvancePerms.TryGetValue((strCurrentSID & "$AllowNI"), strAdvancedPermissions)

                            If Not String.IsNullOrEmpty(strAdvancedPermissions) Then

                                Me.SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, strAdvancedPermissions, NewInheritedAdvPerms, NewNotInheritdAdvPerms)
                                If AppendToInherited = True Or AppendToNotInherited = True Then
                                    ' This half tests PresentBaseNotInheritedPermissions, together
                                    ' with NewInheritedAdvPerms as now filled from the "$AllowNI"
                                    ' string.
                                    If (PresentBaseNotInheritedPermissions.Count > 0 OrElse NewInheritedAdvPerms.Count > 0) Then


                                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, NewInheritedAdvPerms, NewNotInheritdAdvPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AdvancedPermissionsNIsPresent = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If AppendToInherited = True Or AppendToNotInherited = True Then
                        ' Same fallback for not-inherited basic matches when the advanced step
                        ' above stored nothing.
                        If PresentBaseNotInheritedPermissions.Count > 0 AndAlso AdvancedPermissionsNIsPresent = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, NewInheritedAdvPerms, NewNotInheritdAdvPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                        End If
                    End If


                ' The same two halves for deny, reading the DENY and "$DenyNI" keys and passing
                ' DENY_ONLY.
                Case DENY_ONLY

                    If Me.AdvancedPermissions.Count > 0 Then
                        If (HoldingAdvancePerms.ContainsKey((strCurrentSID & DENY))) Then
                            HoldingAdvancePerms.TryGetValue((strCurrentSID & DENY), strAdvancedPermissions)

                            If Not String.IsNullOrEmpty(strAdvancedPermissions) Then
                                'Checking with tempory permission table

                                Me.SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, strAdvancedPermissions, NewInheritedAdvPerms, NewNotInheritdAdvPerms)
                                If AppendToInherited = True Or AppendToNI = True Then
                                    If (PresentBaseInheritedPermissions.Count > 0 OrElse NewInheritedAdvPerms.Count > 0) Then


                                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, NewInheritedAdvPerms, NewNotInheritdAdvPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AdvancedPermissionsInheritedsPresent = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If AppendToInherited = True Or AppendToNI = True Then
                        If PresentBaseInheritedPermissions.Count > 0 AndAlso AdvancedPermissionsInheritedsPresent = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, NewInheritedAdvPerms, NewNotInheritdAdvPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                        End If
                    End If
                    ' Cleared before the not-inherited deny half for the same reason as in the
                    ' allow case.
                    NewInheritedAdvPerms.Clear()

                    NewNotInheritdAdvPerms.Clear()
                    strAdvancedPermissions = String.Empty
                    'Checking for not inherited permissions
                    If Me.AdvancedPermissions.Count > 0 Then
                        If (HoldingAdvancePerms.ContainsKey((strCurrentSID & "$DenyNI"))) Then
                            HoldingAdvancePerms.TryGetValue((strCurrentSID & "$DenyNI"), strAdvancedPermissions)

                            If Not String.IsNullOrEmpty(strAdvancedPermissions) Then
                                'Checking with tempory permission table

                                Me.SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, strAdvancedPermissions, NewInheritedAdvPerms, NewNotInheritdAdvPerms)
                                If AppendToInherited = True Or AppendToNotInherited = True Then
                                    If (PresentBaseNotInheritedPermissions.Count > 0 OrElse NewInheritedAdvPerms.Count > 0) Then


                                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, NewInheritedAdvPerms, NewNotInheritdAdvPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AdvancedPermissionsNIsPresent = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If AppendToInherited = True Or AppendToNotInherited = True Then
                        If PresentBaseNotInheritedPermissions.Count > 0 AndAlso AdvancedPermissionsNIsPresent = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, NewInheritedAdvPerms, NewNotInheritdAdvPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' An exception in the first half skips the second half, and anything already stored
            ' stays stored.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForAdvancedPermissions")

        End Try

    End Function

    ''' <summary>
    ''' Rewrites every value in place with the result of RemoveRepeatedPermissionsFromString. The keys stay the same.
    ''' </summary>
    Public Function FilterExactPermissions(ByRef HoldingPermissions As Dictionary(Of String, String)) As Boolean
        Dim strPermissions As String

        Try
            Dim PermissionKeys As System.Collections.Generic.Dictionary(Of String, String).KeyCollection
            PermissionKeys = HoldingPermissions.Keys
            ' The keys are copied into a new list first, so the loop does not enumerate the live
            ' KeyCollection while the indexer rewrites values, which can invalidate that
            ' enumerator.
            For Each PermissionKey In New List(Of String)(PermissionKeys)
                strPermissions = String.Empty
                ' Every key comes from the dictionary itself, so this lookup finds a value.
                HoldingPermissions.TryGetValue(PermissionKey, strPermissions)
                HoldingPermissions(PermissionKey) = RemoveRepeatedPermissionsFromString(strPermissions)

            Next
        Catch ex As Exception
            ' A failure stops the pass partway, leaving earlier keys rewritten and later ones
            ' untouched.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "FilterExactPermissions")
        End Try
    End Function

    ''' <summary>
    ''' Splits a '#'-joined string and sorts each distinct token into those in SelectedPermissions
    ''' and the rest, then replaces both ByRef output lists. Example: "Read##Write#Read" with
    ''' SelectedPermissions {Read} gives PresentPermissions [Read] and Extrapermissions [Write].
    ''' </summary>
    Public Function GetMatchingPermissions(ByRef SelectedPermissions As List(Of String), ByVal ObjectSID As String, ByVal StoredPermissions As String, ByRef PresentPermissions As List(Of String), ByRef Extrapermissions As List(Of String)) As Boolean
        Dim CurrentPermissionAvailable() As String
        Dim TempID As String

        Dim MatchingPermissionList As New List(Of String)
        Dim ExtraPermissionList As New List(Of String)
        Try
            ' Visual Basic Split keeps the empty tokens that doubled or edge separators produce;
            ' the IsNullOrEmpty check below drops them.
            CurrentPermissionAvailable = Split(StoredPermissions, "#")
            For Each TempID In CurrentPermissionAvailable
                If Not String.IsNullOrEmpty(TempID) Then
                    If SelectedPermissions.Contains(TempID) = True Then
                        If MatchingPermissionList.Contains(TempID) = False Then
                            MatchingPermissionList.Add(TempID)

                        End If
                    Else
                        If ExtraPermissionList.Contains(TempID) = False Then
                            ExtraPermissionList.Add(TempID)
                        End If
                    End If

                End If
            Next
            ' The caller's list references are replaced rather than filled. If an exception occurs
            ' they keep whatever they referred to before the call.
            PresentPermissions = MatchingPermissionList
            Extrapermissions = ExtraPermissionList

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetMatchingPermissions")

        End Try
    End Function

    ''' <summary>
    ''' Inserts one row holding ReportName, host, share, folder or file name, path and owner into
    ''' TableName. It returns True only after the row has been committed, and False when the
    ''' connection fails to open or the insert fails.
    ''' </summary>
    Private Function StoreSearchProperties(ByVal TableName As String, ByVal strServer As String, ByVal ShareName As String, ByVal FolderName As String, ByVal FolderPath As String, ByVal Owner As String, ByVal DomainName As String, ByVal SearchKeywords As String) As Boolean
        Dim AccessCon As Object = Nothing
        Dim AccessRst As Object = Nothing
        Dim strQuery As String = String.Empty
        Dim FullFilePath As String = String.Empty
        Try
            ' BackEndDatabase 0 selects the ADO path against the file returned by CurrentPath; any
            ' other value uses SQL Server.
            If ADConnectionManager.BackEndDatabase = 0 Then

                ' The stored path is FullFilePath as produced by GetSharePathFromUNCPathForStoring, not FolderPath as
                ' passed in.
                GetSharePathFromUNCPathForStoring(FolderPath, FullFilePath)
                If OpenConnection(AccessCon, CurrentPath("PowerSearch.dat")) Then
                    ' The condition 1=2 returns no rows but keeps the table's columns, giving an
                    ' empty recordset that AddNew can append to.
                    strQuery = "SELECT * FROM " & TableName & " Where 1=2"

                    If OpenRecordSet(AccessRst, strQuery, AccessCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                        ' Cleared so the Err.Number check below reflects only the new row and its
                        ' field assignments.
                        Err.Clear()
                        AccessRst.AddNew()
                        AccessRst("TaskName") = ReportName
                        AccessRst("Host Name") = strServer
                        AccessRst("Share Name") = ShareName
                        AccessRst("Folder or File Name") = FolderName
                        AccessRst("Folder or File Path") = FullFilePath
                        AccessRst("Owner") = Owner
                        ' The pending row is committed with Update only when Err.Number stayed 0;
                        ' otherwise CancelUpdate discards it and False is returned.
                        If Err.Number <> 0 Then
                            AccessRst.CancelUpdate()
                            StoreSearchProperties = False
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchProperties-RecordSetStore")
                        Else
                            AccessRst.Update()
                            StoreSearchProperties = True
                        End If


                    End If
                    ' Runs whenever the connection opened, whether or not the recordset did, and
                    ' comes before the connection is closed.
                    CloseRecordset(AccessRst, True)

                End If
                CloseConnection(AccessCon)
            Else
                StoreSearchProperties = StoreSearchPropertiesInSQL(TableName, strServer, ShareName, FolderName, FolderPath, Owner, DomainName, SearchKeywords)
            End If
        Catch ex As Exception
            StoreSearchProperties = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchProperties")
            ' The normal close calls are skipped by an exception, so the catch closes whichever
            ' objects were created.
            If AccessRst IsNot Nothing Then CloseRecordset(AccessRst, True)
            If AccessCon IsNot Nothing Then CloseConnection(AccessCon)
        Finally
            AccessCon = Nothing
            AccessRst = Nothing
            FullFilePath = Nothing
        End Try
    End Function

    Private Function StoreSearchPropertiesInSQL(ByVal TableName As String, ByVal strServer As String, ByVal ShareName As String, ByVal FolderName As String, ByVal FolderPath As String, ByVal Owner As String, ByVal DomainName As String, ByVal SearchKeywords As String) As Boolean
        Dim objCon As New System.Data.SqlClient.SqlConnection
        Dim objCommand As System.Data.SqlClient.SqlCommand
        Dim strQuery As String = String.Empty
        Dim FullFilePath As String = String.Empty

        Try
            ' As in the ADO path, the stored path is the FullFilePath produced here rather than
            ' FolderPath.
            GetSharePathFromUNCPathForStoring(FolderPath, FullFilePath)
            strQuery = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo." & TableName & " Where 1=2"
            If OpenSQLConnection(objCon, "Master") Then
                ' The VALUES list names no columns, so TableName must have exactly six columns in
                ' this order: report name, host, share, folder name, path, owner.
                Dim sqlStr As String = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo." & TableName & " values (@ReportName,@HostName,@ShareName,@FolderName,@FolderPath,@Owner)"
                objCommand = New System.Data.SqlClient.SqlCommand(sqlStr, objCon)
                ' If(CObj(x), DBNull.Value) turns a Nothing argument into DBNull, so the parameter
                ' is sent as SQL NULL instead of being treated as not supplied.
                objCommand.Parameters.AddWithValue("@ReportName", If(CObj(ReportName), DBNull.Value))
                objCommand.Parameters.AddWithValue("@HostName", If(CObj(strServer), DBNull.Value))
                objCommand.Parameters.AddWithValue("@ShareName", If(CObj(ShareName), DBNull.Value))
                objCommand.Parameters.AddWithValue("@FolderName", If(CObj(FolderName), DBNull.Value))
                objCommand.Parameters.AddWithValue("@FolderPath", If(CObj(FullFilePath), DBNull.Value))
                objCommand.Parameters.AddWithValue("@Owner", If(CObj(Owner), DBNull.Value))
                Err.Clear()
                objCommand.ExecuteNonQuery()
                ' True is returned only when ExecuteNonQuery left Err.Number at 0; otherwise the
                ' command is cancelled and the failure logged.
                If Err.Number <> 0 Then
                    objCommand.Cancel()
                    StoreSearchPropertiesInSQL = False
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchPropertiesInSQL")
                Else
                    StoreSearchPropertiesInSQL = True
                End If
            End If
            ' The connection is closed here on the normal path and again in the catch, because
            ' Finally only drops the references.
            CloseSQLConnection(objCon, True)
        Catch ex As Exception
            StoreSearchPropertiesInSQL = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchPropertiesInSQL")
            CloseSQLConnection(objCon, True)

        Finally
            objCon = Nothing
            objCommand = Nothing
            FullFilePath = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits on '#', drops empty entries and keeps the first occurrence of each token in order.
    ''' Example: "Modify#Read##Modify" gives [Modify, Read]. A Nothing input throws inside the Try,
    ''' is logged, and an empty list is returned, so callers get a list either way.
    ''' </summary>
    Public Function GetSeperatedBasicPermissions(ByVal strCombinedPermissions As String) As List(Of String)
        Dim SeperatorList() As String
        Dim SeperatedBasicPermissionsListt As New List(Of String)
        Dim strSeperator() As String = {"#"}
        Try
            SeperatorList = strCombinedPermissions.Split(strSeperator, System.StringSplitOptions.RemoveEmptyEntries)
            For Each strPermission In SeperatorList
                If Not String.IsNullOrEmpty(strPermission) Then
                    If SeperatedBasicPermissionsListt.Contains(strPermission) = False Then
                        SeperatedBasicPermissionsListt.Add(strPermission)
                    End If
                End If

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSeperatedBasicPermissions")
        End Try
        Return SeperatedBasicPermissionsListt
    End Function

    ''' <summary>
    ''' Returns True when at least one entry equals one of the listed names or the READ, WRITE or
    ''' READ_AND_WRITE constants; other entries never reset it to False. An empty list returns
    ''' False, and errors are logged under the name "IsBasicPermission".
    ''' </summary>
    Public Function IsBasicPermission1(ByVal strSecurity As List(Of String)) As Boolean
        Dim blnIsBasic As Boolean = False
        Dim strType As String

        Try
            For Each strType In strSecurity
                Select Case strType


                    Case "Full Control", "Modify", "Read and Execute (List Folder Contents)", "Read,Write and Execute", READ, WRITE, READ_AND_WRITE

                        blnIsBasic = True
                End Select
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsBasicPermission")

        End Try
        Return blnIsBasic
    End Function
End Class
