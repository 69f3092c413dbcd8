Imports ARKWECommon.mGlob
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Text
Imports System.Security.AccessControl
Imports System.Security.Principal

Partial Public Class BuiltinReports
    ' <summary>
    ' SUCCESS, FAILURE and ALL serve two purposes. They are the key suffixes appended to a SID in
    ' the permission dictionaries, and they are the InheritanceType values that select a case in
    ' SearchForAuditAdvancedPermissions. Keys for explicit entries add "NI" directly, as in
    ' "$SuccessNI", and these are written out as literals. The "_ONLY" strings, YES, NO and
    ' NOTINHERITED are the values stored with each inserted row.
    ' </summary>
    ' <summary>
    ' This is compared, ignoring case, with the translated account name to detect a SID that could
    ' not be turned back into an account.
    ' </summary>

#Region "PermissionDictionaries"
#End Region

#Region "SearchForSpecificUsersPermissionFromDictionary()"
    'This function will search the audit entries for basic permissions
    'to get the audit info using ACE matches.
    Private Sub SearchForSpecificUsersAuditFromDictionary(ByRef UserSidDict As Dictionary(Of String, String), ByRef UserBasicPermDict As Dictionary(Of String, String), ByRef UserAdvancedPermsDict As Dictionary(Of String, String), ByRef GroupSidDict As Dictionary(Of String, String), ByRef GroupBasicPermDict As Dictionary(Of String, String), ByRef GroupAdvancedPermsDict As Dictionary(Of String, String), ByRef WellKnownSidDict As Dictionary(Of String, String), ByRef WellKnownBasicPermDict As Dictionary(Of String, String), ByRef WellKnownAdvancedPermsDict As Dictionary(Of String, String), ByRef strFoldername As String, ByRef strShareFolderName As String, ByVal strFolderpath As String, ByVal strServerName As String, ByVal strReserved As String, ByVal ItemObjectType As String)
        Dim strTemp1 As String
        Dim strTemp2 As String
        Dim strTemp3 As String
        Dim strTemp4 As String
        strTemp3 = String.Empty
        strTemp4 = String.Empty
        strTemp2 = String.Empty
        strTemp1 = String.Empty
        Dim lstTemp1 As New List(Of String)
        Dim lstTemp2 As New List(Of String)
        Dim sbTemp As New StringBuilder
        Dim strTemp5 As String = String.Empty
        ' For each account the loop resolves a SID and translates it back to a name and type. The
        ' audit entries are searched only when that name equals the dictionary key and the SID is
        ' present in the dictionary for its account type.
        Try
            'Iterating through the EntityTypeName of the respective users who are eligible
            ' for an audit report

            For Each strAccountKey As String In mSearchAccounts.Keys
                Dim strSid As String = String.Empty
                Dim strAccountName As String = String.Empty
                Dim strExtraInfo As String = String.Empty
                Dim strAccountType As String = String.Empty
                Dim lstAccountInfo As New List(Of String)
                Dim strKeyName As String = String.Empty
                strKeyName = strAccountKey
                ' The key comes from mSearchAccounts.Keys, so this lookup finds an entry. Its first item is the
                ' first place used to resolve the SID.
                mSearchAccounts.TryGetValue(strAccountKey, lstAccountInfo)
                ' Both branches resolve the SID in the same way, so IsInteractive does not change
                ' the outcome of this step.
                If IsInteractive <> "Y" Then 'sch3
                    If lstAccountInfo.Count > 0 Then
                        If Not String.IsNullOrEmpty(lstAccountInfo(0).ToString) Then
                            ' The first item of the account list is tried first. When that yields
                            ' no SID, strServerName is tried next.
                            strSid = GetAccountSid(strAccountKey, lstAccountInfo(0).ToString)
                        End If
                        If String.IsNullOrEmpty(strSid) Then
                            strSid = GetAccountSid(strAccountKey, strServerName)
                        End If
                    End If
                Else
                    If lstAccountInfo.Count > 0 Then  'sch2 sch1 Alpha
                        If Not String.IsNullOrEmpty(lstAccountInfo(0).ToString) Then
                            strSid = GetAccountSid(strAccountKey, lstAccountInfo(0).ToString)
                        End If
                        If String.IsNullOrEmpty(strSid) Then
                            strSid = GetAccountSid(strAccountKey, strServerName)
                        End If
                    End If
                End If
                If Not String.IsNullOrEmpty(strSid) Then
                    ' SecurityIdentifier throws ArgumentException for a string that is not a valid
                    ' SID. That exception reaches the Catch at the end of the loop, so the
                    ' remaining accounts are not searched.
                    Dim sidAccount As New SecurityIdentifier(strSid)
                    'Getting the Account translated
                    TranslateAccountSid(sidAccount, strServerName, strAccountName, strAccountType)
                    ' An unknown account is only logged here. Its name is then "Unknown Account",
                    ' which fails the key comparison below unless the key is that same text, so
                    ' the account gets no rows.
                    If String.Equals(strAccountName, BuiltinReports.UNKNOWN_ACCOUNT, StringComparison.InvariantCultureIgnoreCase) Then
                        WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & strKeyName & Space(1) & "on" & Space(1) & strServerName, "Built-in Reports", "SearchForSpecificUsersPermissionFromDictionary") 'sch1 
                    End If
                Else

                    ' With no SID, strAccountName stays empty and strAccountType is never set, so
                    ' this account is only logged and is not searched.
                    WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & strKeyName & Space(1) & "on" & Space(1) & strServerName, "Built-in Reports", "SearchForSpecificUsersPermissionFromDictionary")
                End If
                'function will get the particular object SID from the dictionary 
                If String.Equals(strKeyName, strAccountName, StringComparison.InvariantCultureIgnoreCase) Then
                    ' The account type picks which SID and permission dictionaries are used. Any
                    ' type other than "User", "Group", "Alias" or "Well Known Sid" is skipped
                    ' silently.
                    If strAccountType = "User" Then
                        ' The SID dictionaries are keyed by SID, not by name. An account whose SID
                        ' is absent here produces no rows, even though it translated correctly.
                        If (UserSidDict.ContainsKey(strSid)) Then       'sch1 sch2
                            'If the AdvancedPermissions(List) from options window is greater than Zero,
                            'we are calling SearchAuditEntriesForPrincipalPermissions function to Get the permission

                            If AdvancedPermissions.Count > 0 Then
                                ' The success, failure and all flags come from
                                ' AuditReportInfoSelection, so the report selection decides which
                                ' kinds of audit entry are read for every account.
                                SearchAuditEntriesForPrincipalPermissions(UserBasicPermDict, UserAdvancedPermsDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, strSid, strAccountName, strFolderpath, strAccountType, strFoldername, strShareFolderName, strServerName, ItemObjectType, AuditReportInfoSelection.IsAll)
                            Else
                                'if AdvancedPermissions count equals to Zero then we are 
                                ' calling SearchAuditEntriesForPrincipalAllPermissions function
                                SearchAuditEntriesForPrincipalAllPermissions(UserBasicPermDict, UserAdvancedPermsDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, strSid, strAccountName, strFolderpath, strAccountType, strFoldername, strShareFolderName, strServerName, ItemObjectType, AuditReportInfoSelection.IsAll)

                            End If
                        End If
                    ElseIf strAccountType = "Group" OrElse strAccountType = "Alias" Then
                        If (GroupSidDict.ContainsKey(strSid)) Then   'sch2 sch1 
                            'If the AdvancedPermissions count is greater than Zero,
                            'we are calling SearchAuditEntriesForPrincipalPermissions function to Get the permission

                            If AdvancedPermissions.Count > 0 Then
                                SearchAuditEntriesForPrincipalPermissions(GroupBasicPermDict, GroupAdvancedPermsDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, strSid, strAccountName, strFolderpath, strAccountType, strFoldername, strShareFolderName, strServerName, ItemObjectType, AuditReportInfoSelection.IsAll)

                            Else
                                'if AdvancedPermissions count equals to Zero then we are 
                                ' calling SearchAuditEntriesForPrincipalAllPermissions functionss
                                SearchAuditEntriesForPrincipalAllPermissions(GroupBasicPermDict, GroupAdvancedPermsDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, strSid, strAccountName, strFolderpath, strAccountType, strFoldername, strShareFolderName, strServerName, ItemObjectType, AuditReportInfoSelection.IsAll)

                            End If
                        End If
                    ElseIf strAccountType = "Well Known Sid" Then
                        If (WellKnownSidDict.ContainsKey(strSid)) Then   'sch1 sch2 
                            'If the AdvancedPermissions count is greater than Zero,
                            'we are calling SearchAuditEntriesForPrincipalPermissions function to Get the permission

                            If AdvancedPermissions.Count > 0 Then
                                SearchAuditEntriesForPrincipalPermissions(WellKnownBasicPermDict, WellKnownAdvancedPermsDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, strSid, strAccountName, strFolderpath, strAccountType, strFoldername, strShareFolderName, strServerName, ItemObjectType, AuditReportInfoSelection.IsAll)

                            Else
                                'if AdvancedPermissions count equals to Zero then we are 
                                ' calling SearchAuditEntriesForPrincipalAllPermissions function

                                SearchAuditEntriesForPrincipalAllPermissions(WellKnownBasicPermDict, WellKnownAdvancedPermsDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, strSid, strAccountName, strFolderpath, strAccountType, strFoldername, strShareFolderName, strServerName, ItemObjectType, AuditReportInfoSelection.IsAll)

                            End If

                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            ' An exception raised for one account ends the whole loop, so the accounts after it in
            ' mSearchAccounts are not searched.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAuditEntriesForPrincipalPermissions")
        Finally
            strTemp3 = Nothing
            strTemp4 = Nothing
            strTemp1 = Nothing
            strTemp2 = Nothing
        End Try

    End Sub

#End Region

#Region "SearchEntriesForPrincipalPermissions()"
    '     Purpose                       :   To Perform Advanced Permission Match To Remove All Entries With Only 
    '                                       The Basic Permissions Matched.
    '     Function/Sub Called In        :   This Sub Is Called By The Caller SearchForSpecificUsersPermissionFromDictionary() Sub.
    '     Arguments                     :   ExistingBasicPermDict - Accepts the existing dictionary.
    '                                       ExistingAdvancedPermsDict - Accepts the existing Advanced Permission dictionary (GLB_AdvPermissionsDict).
    '     Functions/Sub Called By This  :   GetSeperatedBasicPermissions, IsBasicPermission, SearchForAuditAdvancedPermissions.
    '     (Inner Calls)
    '     Date Created/Modified         :   04-May-2006.

    Public Function SearchAuditEntriesForPrincipalPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), ByVal IsSuccess As Boolean, ByVal IsFailure As Boolean, ByVal SearchObjectSID As String, ByVal strUserName As String, ByVal strFolderpath As String, ByVal PrincipalobjectType As String, ByVal strFoldername As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ItemObjectType As String, ByVal IsAll As Boolean) As Boolean

        Dim strThrowAway As String
        strThrowAway = String.Empty
        ' There are eight lists: present and extra, for success and failure, for inherited and
        ' not-inherited entries. They are created for each call, so nothing carries over from one
        ' principal to the next.
        Dim PresentBaseAuditSuccessInheritedPermissions As New List(Of String)
        Dim PresentBaseAuditSuccessNotInheritedPermissions As New List(Of String)
        Dim PresentBaseAuditFailureInheritedPermissions As New List(Of String)
        Dim PresentBaseAuditFailureNotInheritedPermissions As New List(Of String)
        Dim PresentBaseAuditSuccessExtraInheritedPermissions As New List(Of String)
        Dim PresentBaseAuditSuccessExtraNotInheritedPermissions As New List(Of String)
        Dim PresentBaseAuditFailureExtraInheritedPermissions As New List(Of String)
        Dim PresentBaseAuditFailureExtraNotInheritedPermissions As New List(Of String)
        Try
            ' strCurrentsid receives the raw permission string read from the basic dictionary for
            ' the current key.
            Dim strCurrentsid As String = String.Empty
            ' If the previous call to translate the trusteee failed
            'then the current SID string will be equal to the search SID string (that was passed in)
            If Not String.IsNullOrEmpty(SearchObjectSID) Then
                ' The Success block looks up SID & "$Success" for inherited entries and SID &
                ' "$SuccessNI" for explicit ones. It splits each into selected and extra
                ' permissions, then passes both to SearchForAuditAdvancedPermissions with SUCCESS.
                If IsSuccess Then
                    ' This part of the code is to perform the audit permission checks for the Success entry
                    If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$Success") = True) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + $Success
                        'to retrieve the particular object to compare with the options window permission

                        'The ExistingBasicPermDict variable contains the permission list pertaining to a particular object
                        'The strCurrentsid variable contains the existing permission pertaining to the SID passed from
                        'the function call( SearchEntriesForPrincipalPermissions(ExistingUserDirectPermDict, ExistingUserDirectPermsDict, True, False,"SearchUserSID", sdgchld.FullName, objects(1), "User", "special folder name")
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$Success", strCurrentsid)
                        ' An empty permission string under an existing key is treated like a
                        ' missing key: the lists stay empty.
                        If Not String.IsNullOrEmpty(strCurrentsid) Then
                            Dim strSuccessBasic As New List(Of String)
                            ' Extract the Basic permission from the existing permissions
                            strSuccessBasic = GetSeperatedBasicPermissions(strCurrentsid)
                            ' When the split list fails IsBasicPermission, this entry adds nothing
                            ' to either the present list or the extra list.
                            If IsBasicPermission(strSuccessBasic) Then
                                'This part of the code is to store the existing permission into an seperate list object
                                'in the collection of Present permissions of this existing object
                                'Iterate through the permission list and check for Basic permission are belongs to the existing permission
                                'If the current permission of the principal is present in the user supplied permission set
                                'then add the permission to the collection of present permissions, else, add the permission
                                'to the collection of Extra permissions.
                                For Each itemBasicPermission In strSuccessBasic
                                    ' A permission found in the user's BasicPermissions goes to
                                    ' the present list, and anything else goes to the extra list.
                                    ' The Contains checks keep each list free of duplicates. For
                                    ' example, a split of {Read, Read, Write} with only Read
                                    ' selected gives present {Read} and extra {Write}.
                                    If BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditSuccessInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditSuccessInheritedPermissions.Add(itemBasicPermission)
                                        End If

                                    ElseIf Not BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditSuccessExtraInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditSuccessExtraInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    'Clearing the not inherited permission string value
                    strCurrentsid = String.Empty
                    PresentBaseAuditSuccessNotInheritedPermissions.Clear()

                    ' The explicit entry lives under its own key with "NI" appended. Its
                    ' permissions go only to the not-inherited lists, so the two halves stay apart
                    ' in the report.
                    If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$SuccessNI") = True) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + $SuccessNI
                        'to retrieve the particular object to compare with the options window permission
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$SuccessNI", strCurrentsid)
                        If Not String.IsNullOrEmpty(strCurrentsid) Then
                            Dim strSuccessNotInheritedBasic As New List(Of String)
                            ' Extract the Basic permission from the existing permissions
                            strSuccessNotInheritedBasic = GetSeperatedBasicPermissions(strCurrentsid)
                            If IsBasicPermission(strSuccessNotInheritedBasic) Then
                                'This part of the code is to store the existing permission into an seperate list object
                                'in the collection of Present permissions of this existing object
                                'Iterate through the permission list and check for Basic permission are belongs to the existing permission
                                'If the current permission of the principal is present in the user supplied permission set
                                'then add the permission to the collection of present permissions, else, add the permission
                                'to the collection of Extra permissions.
                                For Each itemBasicPermission In strSuccessNotInheritedBasic
                                    If BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditSuccessNotInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditSuccessNotInheritedPermissions.Add(itemBasicPermission)
                                        End If

                                    ElseIf Not BasicPermissions.Contains(itemBasicPermission) Then

                                        If Not PresentBaseAuditSuccessExtraNotInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditSuccessExtraNotInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    End If

                                Next
                            End If
                        End If
                    End If
                    ' This runs even when neither key existed, in which case all four lists are
                    ' empty. The fallback inserts in SearchForAuditAdvancedPermissions need a
                    ' non-empty basic list, so an empty call can still write a row only through
                    ' the advanced path.
                    SearchForAuditAdvancedPermissions(PresentBaseAuditSuccessInheritedPermissions, PresentBaseAuditSuccessNotInheritedPermissions, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, SUCCESS, strFoldername, strShareFolderName, strServerName, ItemObjectType, PresentBaseAuditSuccessExtraInheritedPermissions, PresentBaseAuditSuccessExtraNotInheritedPermissions)

                End If
                ' The Failure block has the same structure, using "$Failure", "$FailureNI" and
                ' FAILURE. strCurrentsid is not reset before the first lookup, but TryGetValue
                ' overwrites it and is only reached after ContainsKey succeeded, so a value left
                ' from the Success block is never read.
                If IsFailure Then
                    If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$Failure") = True) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + $Failure
                        'to retrieve the particular object to compare with the options window permission
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$Failure", strCurrentsid)
                        If Not String.IsNullOrEmpty(strCurrentsid) Then
                            Dim strFailureBasic As New List(Of String)
                            ' Extract the Basic permission from the existing permissions

                            strFailureBasic = GetSeperatedBasicPermissions(strCurrentsid)
                            If IsBasicPermission(strFailureBasic) Then
                                'This part of the code is to store the existing permission into an seperate list object
                                'in the collection of Present permissions of this existing object
                                'Iterate through the permission list and check for Basic permission are belongs to the existing permission
                                'If the current permission of the principal is present in the user supplied permission set
                                'then add the permission to the collection of present permissions, else, add the permission
                                'to the collection of Extra permissions.
                                For Each itemBasicPermission In strFailureBasic
                                    If BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditFailureInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditFailureInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditFailureExtraInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditFailureExtraInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If

                    'Clearing the not inherited permission string value

                    strCurrentsid = String.Empty
                    ' This uses the same lookup and split as the inherited failure entry, applied
                    ' to the explicit "$FailureNI" entry.
                    If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$FailureNI") = True) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$FailureNI", strCurrentsid)
                        If Not String.IsNullOrEmpty(strCurrentsid) Then
                            Dim strFailureNotInheritedBasic As New List(Of String)
                            ' Extract the Basic permission from the existing permissions
                            strFailureNotInheritedBasic = GetSeperatedBasicPermissions(strCurrentsid)
                            If IsBasicPermission(strFailureNotInheritedBasic) Then
                                'This part of the code is to store the existing permission into an seperate list object
                                'in the collection of Present permissions of this existing object
                                'Iterate through the permission list and check for Basic permission are belongs to the existing permission
                                'If the current permission of the principal is present in the user supplied permission set
                                'then add the permission to the collection of present permissions, else, add the permission
                                'to the collection of Extra permissions.
                                For Each itemBasicPermission In strFailureNotInheritedBasic
                                    If BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditFailureNotInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditFailureNotInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditFailureExtraNotInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditFailureExtraNotInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    SearchForAuditAdvancedPermissions(PresentBaseAuditFailureInheritedPermissions, PresentBaseAuditFailureNotInheritedPermissions, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, FAILURE, strFoldername, strShareFolderName, strServerName, ItemObjectType, PresentBaseAuditFailureExtraInheritedPermissions, PresentBaseAuditFailureExtraNotInheritedPermissions)

                End If
                ' The All block reads "$ALL" and "$ALLNI" and passes ALL. It runs independently of
                ' IsSuccess and IsFailure, so a single call can write rows for all three kinds.
                If IsAll Then
                    PresentBaseAuditFailureInheritedPermissions.Clear()
                    PresentBaseAuditFailureNotInheritedPermissions.Clear()
                    PresentBaseAuditFailureExtraInheritedPermissions.Clear()
                    PresentBaseAuditFailureExtraNotInheritedPermissions.Clear()
                    ' This part of the code is to perform the audit permission checks for the All type of entry
                    If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$ALL") = True) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + $ALL
                        'to retrieve the particular object to compare with the options window permission
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$ALL", strCurrentsid)
                        If Not String.IsNullOrEmpty(strCurrentsid) Then
                            Dim strSuccessBasic As New List(Of String)
                            ' Extract the Basic permission from the existing permissions

                            strSuccessBasic = GetSeperatedBasicPermissions(strCurrentsid)
                            If IsBasicPermission(strSuccessBasic) Then
                                'This part of the code is to store the existing permission into an seperate list object
                                'in the collection of Present permissions of this existing object
                                'Iterate through the permission list and check for Basic permission are belongs to the existing permission
                                'If the current permission of the principal is present in the user supplied permission set
                                'then add the permission to the collection of present permissions, else, add the permission
                                'to the collection of Extra permissions.

                                For Each itemBasicPermission In strSuccessBasic
                                    If BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditFailureInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditFailureInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditFailureExtraInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditFailureExtraInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    'Clearing the not inherited permission string value
                    strCurrentsid = String.Empty


                    If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$ALLNI") = True) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$ALLNI", strCurrentsid)
                        If Not String.IsNullOrEmpty(strCurrentsid) Then
                            Dim strSuccessNotInheritedBasic As New List(Of String)
                            ' Extract the Basic permission from the existing permissions
                            strSuccessNotInheritedBasic = GetSeperatedBasicPermissions(strCurrentsid)
                            If IsBasicPermission(strSuccessNotInheritedBasic) Then
                                'This part of the code is to store the existing permission into an seperate list object
                                'in the collection of Present permissions of this existing object
                                'Iterate through the permission list and check for Basic permission are belongs to the existing permission
                                'If the current permission of the principal is present in the user supplied permission set
                                'then add the permission to the collection of present permissions, else, add the permission
                                'to the collection of Extra permissions.
                                For Each itemBasicPermission In strSuccessNotInheritedBasic
                                    If BasicPermissions.Contains(itemBasicPermission) Then
                                        If Not PresentBaseAuditFailureNotInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditFailureNotInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(itemBasicPermission) Then

                                        If Not PresentBaseAuditFailureExtraNotInheritedPermissions.Contains(itemBasicPermission) Then
                                            PresentBaseAuditFailureExtraNotInheritedPermissions.Add(itemBasicPermission)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' ALL selects the third case of SearchForAuditAdvancedPermissions, whose rows
                    ' carry the ALL_ONLY label.
                    SearchForAuditAdvancedPermissions(PresentBaseAuditFailureInheritedPermissions, PresentBaseAuditFailureNotInheritedPermissions, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALL, strFoldername, strShareFolderName, strServerName, ItemObjectType, PresentBaseAuditFailureExtraInheritedPermissions, PresentBaseAuditFailureExtraNotInheritedPermissions)

                End If

            Else
                ' The call to translate the SID failed, but, then, Sub returns the SID in
                ' string representation. Therefore, we try to check if the translate fails
                ' And returns the same string, then, we dont update the user info records
                ' as the call to translate returns the string only if it cannot translate
                ' the qualified name.
                WriteToLog(Err.Number, "Unable to translate SID", "Built-in Reports", "SearchEntriesForPrincipalPermissions")

            End If
        Catch ex As Exception
            ' Rows inserted before an exception are not undone here. The blocks that had not yet
            ' run for this principal are skipped.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAuditEntriesForPrincipalPermissions")
        Finally
        End Try

    End Function

#End Region

#Region "SearchForAuditAdvancedPermissions()"
    '     Purpose                       :   This Function Is Used To Perform Advanced Permission Match To 
    '                                       Remove All Entries With Only The Basic Permissions Matched.
    '     Function/Sub Called In        :   This Sub Is Called By The Caller SearchAuditEntriesForPrincipalPermissions()
    '                                       Sub.
    '     Arguments                     :   PresentBaseInheritedPermissions - Accepts The Collection Of 
    '                                       Basic Permissions(Originally Obtained From GetListofBasicPermissions)
    '                                       Retrived From Base Audit Collection's Inheritance Entries
    '                                       PresentBaseNotInheritedPermissions - Accepts The Collection Of 
    '                                       Basic Permissions(Originally Obtained From GetListofBasicPermissions)
    '                                       Retrived From Base Audit Collection's Not Inheritance Entries
    '                                       HoldingAdvancePerms - Accepts The Eexisting Advanced Permission 
    '                                       Dictionary (GLB_AdvPermissionsDict)
    '     Functions/Sub Called By This  :   SearchForEqualityPermissions(), StoreSearchPermissionsCompacted1().
    '     (Inner Calls)
    '     Date Created/Modified         :   11-May-2006.


    Public Function SearchForAuditAdvancedPermissions(ByVal PresentBaseInheritedPermissions As List(Of String), ByVal PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), ByVal Username As String, ByVal strFolderPath As String, ByVal strCurrentSID As String, ByVal InheritanceType As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ItemObejectType As String, ByVal PresentBaseInheritedExtraPermisions As List(Of String), ByVal PresentBaseNotInheritedExtraPermisions As List(Of String)) As Boolean

        Dim ExplicitAllowList As New List(Of String)
        Dim ExplixitDenyList As New List(Of String)
        Dim strAdvancedPermission As String = String.Empty
        ' The first two "Failure" flags and Empteylist do not describe entries found. They only
        ' hold the inheritance mode set just below. SuccessInheritedEntryFound and
        ' SuccessNotInheritedEntryFound record that the advanced path already wrote a row for a
        ' half. All five are used the same way in the FAILURE and ALL cases, not only in SUCCESS.
        Dim SuccessInheritedEntryFound, SuccessNotInheritedEntryFound, FailureInheritedEntryFound, FailureNotInheritedEntryFound, Empteylist As Boolean
        SuccessInheritedEntryFound = False
        SuccessNotInheritedEntryFound = False
        FailureInheritedEntryFound = False
        FailureNotInheritedEntryFound = False
        ' All flags start False so that an unrecognised InheritanceMode leaves both halves of
        ' every case switched off.
        Empteylist = False
        Try


            ' The mode decides which halves of every case below can run. The inherited half needs
            ' FailureInheritedEntryFound or FailureNotInheritedEntryFound. The not-inherited half
            ' needs FailureInheritedEntryFound or Empteylist. So mode 0 reports both inherited and
            ' explicit entries, mode 1 reports only inherited ones, and mode 2 reports only
            ' explicit ones. Any other mode value leaves every flag False and writes no rows.
            If AuditReportInfoSelection.InheritanceMode = 0 Then
                ' If the list box selection is "Union" then set the union value
                ' of the GLB_UnionVariable to true
                FailureInheritedEntryFound = True

            ElseIf AuditReportInfoSelection.InheritanceMode = 1 Then
                ' If the list box selection is "Override" then set the Override value
                ' of the GLB_OverrideVariable to true
                FailureNotInheritedEntryFound = True


            ElseIf AuditReportInfoSelection.InheritanceMode = 2 Then
                ' If the list box selection is "Explicit Only" then set the ExplicitDeny
                ' value of the GLB_ExplicitDenyVariable to true.
                Empteylist = True
            End If

            ' MAIN PROCESSING FLOW OF THIS FUNCTION:

            ' if current entry type is INHERITED or NOT INHERITED or ALL AND has advanced permission entry 
            ' grant Explicit ALLOW Permissions and process other InheritanceType entries

            Select Case InheritanceType

                ' Each case builds its advanced key as the SID plus the same suffix the basic
                ' dictionary uses. For example, "S-1-5-21-1-2-3-1001" becomes
                ' "S-1-5-21-1-2-3-1001$Success" for the inherited entry and
                ' "S-1-5-21-1-2-3-1001$SuccessNI" for the explicit one. An InheritanceType other
                ' than SUCCESS, FAILURE or ALL matches no case and writes nothing.
                Case SUCCESS

                    ' Retrieve the advanced permission of This Success entry.1
                    If (AdvancedPermissions.Count > 0 AndAlso HoldingAdvancePerms.ContainsKey(strCurrentSID & SUCCESS)) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + $Success
                        'to retrieve the particular object to compare with the options window permission
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & SUCCESS, strAdvancedPermission)

                        'The HoldingAdvancePerms variable contains the permission list pertaining to a particular object
                        'The strAdvancedPermission variable would contain if the Advanced list Box has some permission 
                        'pertaining to the strCurrentSID supplied
                        If Not String.IsNullOrEmpty(strAdvancedPermission) Then
                            ' The comparison of the selected advanced permissions with this
                            ' entry's advanced string fills ExplicitAllowList and
                            ' ExplixitDenyList. Both lists then go to the insert, whether or not
                            ' they ended up empty.
                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermission, ExplicitAllowList, ExplixitDenyList)
                            'If the permission is primary permission for an existing entry
                            If ((FailureInheritedEntryFound Or FailureNotInheritedEntryFound)) Then
                                ' A row is written when basic permissions matched or when the
                                ' advanced comparison produced allowed permissions. An entry that
                                ' matched only on advanced permissions is still reported.
                                If (PresentBaseInheritedPermissions.Count > 0 OrElse ExplicitAllowList.Count > 0) Then


                                    ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the inheritance access entries
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                                    ' If the matching entry has all the permissions that
                                    ' are selected by the user, ie. list box selection values,
                                    ' then mark the matching entry as processed.
                                    SuccessInheritedEntryFound = True
                                End If
                            End If
                        End If
                    End If

                    ' For Effective Permissions Report, 
                    ' If the list box selection is explicit deny, a then mark the base entry
                    ' as processed and add it to the collection of already processed entries.
                    If (FailureInheritedEntryFound Or FailureNotInheritedEntryFound) AndAlso PresentBaseInheritedPermissions.Count > 0 Then
                        ' This is the fallback for the inherited half. When the advanced path ran
                        ' under the same mode with a non-empty basic list, its insert always
                        ' happened and set the flag. So this insert runs only when the advanced
                        ' key is missing, its value is empty, or no advanced permissions are
                        ' selected. In those cases ExplicitAllowList and ExplixitDenyList are
                        ' still empty. Each half therefore writes at most one row.
                        If Not SuccessInheritedEntryFound Then
                            ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the inheritance access entries
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                        End If
                    End If

                    ' Now we first check if the current entry has not inherited permissions.
                    ' Then we check if the advanced permission dictionary is having a corresponding advanced
                    ' permission set. If so, then we check if the deny rights are subset of the advanced permissions.
                    ' Then, check if the join of both the advanced and deny rights matches with the entire access mask
                    ' If so,then this entry has all the permissions that are selected by the user
                    ' ie. if it matches with the list box selection values, then mark the matching 
                    ' entry as processed.

                    ' Also, for Effective Permissions Report, if the list box selection is explicit deny, 
                    ' then mark the base entry as processed and add it to the collection of already processed
                    ' entries.
                    ' or for scenario 2 -  Ensure that all the permissions are seen as a super set
                    ' of basic permissions for a Explicit ALLOW advanced permissions.
                    ' for scenario 3 - Only look for permission that are exactly matched

                    ExplixitDenyList.Clear()
                    ' Clearing both lists keeps the allow and deny results of the inherited lookup
                    ' out of the not-inherited lookup and out of its insert. Without this, the
                    ' explicit row could carry permissions found for the inherited entry.
                    ExplicitAllowList.Clear()
                    ' Clear the SidList object to hold the access mask of the current entry
                    strAdvancedPermission = String.Empty
                    ' Now we first check if the current entry has Not Inherited permissions.
                    ' Then we check if the advanced permission dictionary is having a corresponding advanced
                    ' permission set. If so, then we check if the deny rights are subset of the advanced permissions.
                    ' Then, check if the join of both the advanced and deny rights matches with the entire access mask
                    ' If so,then this entry has all the permissions that are selected by the user
                    ' ie. if it matches with the list box selection values, then mark the matching 
                    ' entry as processed.

                    'Retrieve the advanced permission of This Success entry.1
                    If (AdvancedPermissions.Count > 0 AndAlso HoldingAdvancePerms.ContainsKey(strCurrentSID & "$SuccessNI")) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + SuccessNI
                        'to retrieve the particular object to compare with the options window permission
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$SuccessNI", strAdvancedPermission)
                        'The HoldingAdvancePerms variable contains the permission list pertaining to a particular object
                        'The strAdvancedPermission variable would contain if the Advanced list Box has some permission 
                        'pertaining to the strCurrentSID supplied
                        If Not String.IsNullOrEmpty(strAdvancedPermission) Then
                            ' Call to SearchForequalityPermissions to check for the equality of the supplied permission if they exists for corresponding account
                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermission, ExplicitAllowList, ExplixitDenyList)

                            ' If the primary condtion is matched then proceed further otherwise just continue
                            If (FailureInheritedEntryFound Or Empteylist) Then


                                ' if either the Reported ExplicitAllow or ExplicitDeny list has some permission entry  
                                If (PresentBaseNotInheritedPermissions.Count > 0 OrElse ExplicitAllowList.Count > 0) Then
                                    ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the NotInheritance access entries
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                                    ' Setting this flag stops the fallback below from writing a
                                    ' second explicit row for the same entry.
                                    SuccessNotInheritedEntryFound = True
                                End If

                            End If
                        End If
                    End If
                    ' This is the fallback for the not-inherited half, under the same rule as the
                    ' inherited one. It runs only under mode 0 or 2, only with a non-empty
                    ' explicit basic list, and only when the advanced path wrote no row.
                    If (FailureInheritedEntryFound Or Empteylist) AndAlso PresentBaseNotInheritedPermissions.Count > 0 Then
                        If Not SuccessNotInheritedEntryFound Then
                            ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the NOTINHERITED access entries
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                        End If
                    End If

                ' The FAILURE case repeats the SUCCESS logic with the keys SID & "$Failure" and
                ' SID & "$FailureNI" and the label FAILURE_ONLY. Inherited and explicit halves
                ' follow the same mode rules.
                Case FAILURE
                    ' Retrieve the advanced permission of This Failure entry.1
                    If (AdvancedPermissions.Count > 0 AndAlso HoldingAdvancePerms.ContainsKey(strCurrentSID & FAILURE)) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + $Failure
                        'to retrieve the particular object to compare with the options window permission
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & FAILURE, strAdvancedPermission)
                        'The HoldingAdvancePerms variable contains the permission list pertaining to a particular object
                        'The strAdvancedPermission variable would contain if the Advanced list Box has some permission 
                        'pertaining to the strCurrentSID supplied
                        If Not String.IsNullOrEmpty(strAdvancedPermission) Then
                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermission, ExplicitAllowList, ExplixitDenyList)
                            'If the permission is primary permission for an existing entry
                            If ((FailureInheritedEntryFound Or FailureNotInheritedEntryFound)) Then
                                ' As in the other cases, either matched basic permissions or a
                                ' non-empty allow list is enough to write the inherited failure
                                ' row.
                                If (PresentBaseInheritedPermissions.Count > 0 OrElse ExplicitAllowList.Count > 0) Then


                                    ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the inheritance access entries
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                                    ' If the matching entry has all the permissions that
                                    ' are selected by the user, ie. list box selection values,
                                    ' then mark the matching entry as processed.
                                    SuccessInheritedEntryFound = True
                                End If
                            End If
                        End If
                    End If

                    ' For Effective Permissions Report, 
                    ' If the list box selection is explicit deny, a then mark the base entry
                    ' as processed and add it to the collection of already processed entries.
                    If (FailureInheritedEntryFound Or FailureNotInheritedEntryFound) AndAlso PresentBaseInheritedPermissions.Count > 0 Then
                        ' Fallback inherited failure row. It is written only when the advanced
                        ' path wrote none for this half.
                        If Not SuccessInheritedEntryFound Then
                            ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the inheritance access entries
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                        End If
                    End If

                    ' Now we first check if the current entry has not inherited permissions.
                    ' Then we check if the advanced permission dictionary is having a corresponding advanced
                    ' permission set. If so, then we check if the deny rights are subset of the advanced permissions.
                    ' Then, check if the join of both the advanced and deny rights matches with the entire access mask
                    ' If so,then this entry has all the permissions that are selected by the user
                    ' ie. if it matches with the list box selection values, then mark the matching 
                    ' entry as processed.

                    ' Also, for Effective Permissions Report, if the list box selection is explicit deny, 
                    ' then mark the base entry as processed and add it to the collection of already processed
                    ' entries.
                    ' or for scenario 2 -  Ensure that all the permissions are seen as a super set
                    ' of basic permissions for a Explicit ALLOW advanced permissions.
                    ' for scenario 3 - Only look for permission that are exactly matched
                    ExplixitDenyList.Clear()
                    ' This clear keeps the inherited failure allow and deny results out of the
                    ' explicit failure lookup.
                    ExplicitAllowList.Clear()
                    ' Clear the SidList object to hold the access mask of the current entry
                    strAdvancedPermission = String.Empty
                    ' Now we first check if the current entry has Not Inherited permissions.
                    ' Then we check if the advanced permission dictionary is having a corresponding advanced
                    ' permission set. If so, then we check if the deny rights are subset of the advanced permissions.
                    ' Then, check if the join of both the advanced and deny rights matches with the entire access mask
                    ' If so,then this entry has all the permissions that are selected by the user
                    ' ie. if it matches with the list box selection values, then mark the matching 
                    ' entry as processed.

                    'Retrieve the advanced permission of This Failure entry.1
                    If (AdvancedPermissions.Count > 0 AndAlso HoldingAdvancePerms.ContainsKey(strCurrentSID & "$FailureNI")) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + FailureNI
                        'to retrieve the particular object to compare with the options window permission
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$FailureNI", strAdvancedPermission)
                        'The HoldingAdvancePerms variable contains the permission list pertaining to a particular object
                        'The strAdvancedPermission variable would contain if the Advanced list Box has some permission 
                        'pertaining to the strCurrentSID supplied
                        If Not String.IsNullOrEmpty(strAdvancedPermission) Then
                            ' Call to SearchForequalityPermissions to check for the equality of the supplied permission 
                            'if they exists for corresponding account
                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermission, ExplicitAllowList, ExplixitDenyList)
                            ' If the primary condtion is matched then proceed further otherwise just continue
                            If (FailureInheritedEntryFound Or Empteylist) Then

                                ' if either the Reported ExplicitAllow or ExplicitDeny list has some permission entry  
                                If (PresentBaseNotInheritedPermissions.Count > 0 OrElse ExplicitAllowList.Count > 0) Then
                                    ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the NotInheritance access entries
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                                    ' This flag prevents the fallback below from writing a second
                                    ' explicit failure row.
                                    SuccessNotInheritedEntryFound = True
                                End If

                            End If
                        End If
                    End If
                    ' Fallback explicit failure row. It is written only under mode 0 or 2 and only
                    ' when no advanced row was written.
                    If (FailureInheritedEntryFound Or Empteylist) AndAlso PresentBaseNotInheritedPermissions.Count > 0 Then
                        If Not SuccessNotInheritedEntryFound Then
                            ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the NOTINHERITED access entries
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                        End If
                    End If

                ' The ALL case repeats the same two halves with the keys SID & "$ALL" and SID &
                ' "$ALLNI" and the label ALL_ONLY.
                Case ALL
                    ' Retrieve the advanced permission of This All entry.1
                    If (AdvancedPermissions.Count > 0 AndAlso HoldingAdvancePerms.ContainsKey(strCurrentSID & ALL)) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + $ALL
                        'to retrieve the particular object to compare with the options window permission
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & ALL, strAdvancedPermission)
                        'The HoldingAdvancePerms variable contains the permission list pertaining to a particular object
                        'The strAdvancedPermission variable would contain if the Advanced list Box has some permission 
                        'pertaining to the strCurrentSID supplied
                        If Not String.IsNullOrEmpty(strAdvancedPermission) Then
                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermission, ExplicitAllowList, ExplixitDenyList)
                            'If the permission is primary permission for an existing entry
                            If ((FailureInheritedEntryFound Or FailureNotInheritedEntryFound)) Then
                                If (PresentBaseInheritedPermissions.Count > 0 OrElse ExplicitAllowList.Count > 0) Then


                                    ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the inheritance access entries
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                                    ' If the matching entry has all the permissions that
                                    ' are selected by the user, ie. list box selection values,
                                    ' then mark the matching entry as processed.
                                    SuccessInheritedEntryFound = True
                                End If
                            End If
                        End If
                    End If

                    ' For Effective Permissions Report, 
                    ' If the list box selection is explicit deny, a then mark the base entry
                    ' as processed and add it to the collection of already processed entries.
                    If (FailureInheritedEntryFound Or FailureNotInheritedEntryFound) AndAlso PresentBaseInheritedPermissions.Count > 0 Then
                        ' Fallback inherited row for the All entry. It is written only when the
                        ' advanced path wrote none.
                        If Not SuccessInheritedEntryFound Then
                            ' Insert the acces entries into the useracessinfo and groupaccesinfo table for the inheritance access entries
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                        End If
                    End If


                    ' Now we first check if the current entry has not inherited permissions.
                    ' Then we check if the advanced permission dictionary is having a corresponding advanced
                    ' permission set. If so, then we check if the deny rights are subset of the advanced permissions.
                    ' Then, check if the join of both the advanced and deny rights matches with the entire access mask
                    ' If so,then this entry has all the permissions that are selected by the user
                    ' ie. if it matches with the list box selection values, then mark the matching 
                    ' entry as processed.

                    ' Also, for Effective Permissions Report, if the list box selection is explicit deny, 
                    ' then mark the base entry as processed and add it to the collection of already processed
                    ' entries.

                    ' or for scenario 2 -  Ensure that all the permissions are seen as a super set
                    ' of basic permissions for a Explicit ALLOW advanced permissions.
                    ' for scenario 3 - Only look for permission that are exactly matched
                    ExplixitDenyList.Clear()
                    ' This clear keeps the inherited All results out of the explicit All lookup.
                    ExplicitAllowList.Clear()
                    ' Clear the SidList object to hold the access mask of the current entry
                    strAdvancedPermission = String.Empty
                    ' Now we first check if the current entry has Not Inherited permissions.
                    ' Then we check if the advanced permission dictionary is having a corresponding advanced
                    ' permission set. If so, then we check if the deny rights are subset of the advanced permissions.
                    ' Then, check if the join of both the advanced and deny rights matches with the entire access mask
                    ' If so,then this entry has all the permissions that are selected by the user
                    ' ie. if it matches with the list box selection values, then mark the matching 
                    ' entry as processed.

                    'Retrieve the advanced permission of This All entry.1
                    If (AdvancedPermissions.Count > 0 AndAlso HoldingAdvancePerms.ContainsKey(strCurrentSID & "$ALLNI")) Then
                        ' We are searching in a dictionary with SID + SpecialFolder + ALLNI
                        'to retrieve the particular object to compare with the options window permission
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$ALLNI", strAdvancedPermission)
                        'The HoldingAdvancePerms variable contains the permission list pertaining to a particular object
                        'The strAdvancedPermission variable would contain if the Advanced list Box has some permission 
                        'pertaining to the strCurrentSID supplied
                        If Not String.IsNullOrEmpty(strAdvancedPermission) Then
                            ' Call to SearchForequalityPermissions to check for the equality of the supplied permission if they exists for corresponding account
                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermission, ExplicitAllowList, ExplixitDenyList)
                            ' If the primary condtion is matched then proceed further otherwise just continue
                            If (FailureInheritedEntryFound Or Empteylist) Then


                                ' if either the Reported ExplicitAllow or ExplixitDenyList Explicit has some permission entry  
                                If (PresentBaseNotInheritedPermissions.Count > 0 OrElse ExplicitAllowList.Count > 0) Then
                                    ' Insert the acces entries into the useracessinfo and groupaccesinfo table for inheritnot NI 
                                    ' For the objects which are non inheritance permissions 
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                                    ' This flag prevents the fallback below from writing a second
                                    ' explicit All row.
                                    SuccessNotInheritedEntryFound = True
                                End If

                            End If
                        End If
                    End If
                    ' For Effective Permissions Report, 
                    ' If the list box selection is explicit deny, 
                    ' If there's no entry in ExplicitDeny dictionary, then mark the baseEntry
                    ' as processed and add it to the collection of already processed entries.

                    If (FailureInheritedEntryFound Or Empteylist) AndAlso PresentBaseNotInheritedPermissions.Count > 0 Then
                        ' Fallback explicit All row, under the same mode and flag rules as the
                        ' other cases.
                        If Not SuccessNotInheritedEntryFound Then
                            ' Insert the acces entries into the useracessinfo and groupaccesinfo table for inheritnot NI 
                            ' For the objects which are non inheritance permissions
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExplicitAllowList, ExplixitDenyList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)

                        End If
                    End If

            End Select
        Catch ex As Exception
            ' An exception here ends processing for this InheritanceType. Rows already inserted
            ' for the inherited half stay, and the explicit half is not processed.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAuditAdvancedPermissions")
        End Try

        ' When We Exit This Function, Then Explicit Deny Advanced Permissions Corresponding To The Basic 
        ' Permissions Of The Entries With The Inheritance Types "Success,"Failure" And "All" Would Be Processed And 
        ' The Audit Entries Would  Be Stored In The Respective Audit Tables.

    End Function

#End Region

End Class
