Imports System.DirectoryServices.AccountManagement
Imports System.Security.AccessControl
Imports System.Windows
Imports ARKWECommon
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Management
Imports System.Text


Partial Public Class BuiltinReports

    'Constants of User-rights reports
    ' <summary>
    ' The $-prefixed constants are key suffixes. A dictionary key is the SID followed by one of
    ' them, so "S-1-1-0" with ALLOW gives "S-1-1-0$Allow".
    ' </summary>

    'Constants of Auditing-reports
    ' <summary>
    ' The $-prefixed SUCCESS, ALL and FAILURE are dictionary key suffixes. The plain ALL_ONLY,
    ' SUCCESS_ONLY and FAILURE_ONLY are the outcome labels handed to the row writer. Keep each
    ' pair distinct, because the suffix and the label are never swapped in the calls below.
    ' </summary>
    ' <summary>
    ' Appended after an outcome suffix to form the key of the not-inherited entry, e.g. "S-1-1-0"
    ' + "$Failure" + "NI" gives "S-1-1-0$FailureNI". The same text is also passed to the row
    ' writer as the origin marker, opposite "I" for inherited rows.
    ' </summary>
    ' <summary>
    ' YES goes with the inherited rows and NO with the not-inherited rows in every call to
    ' StoreSearchPermissionsCompacted1.
    ' </summary>

#Region " NTFS, Printer, Registry Audit Reports"

    ''' <summary>
    ''' Runs three passes, over the success, failure and all key dictionaries in that order, and
    ''' treats every key as a bare SID. Each pass hands the search its own value dictionary and Ini
    ''' dictionary as the first two arguments. The IsSuccess, IsFailure and IsAll flags of
    ''' AuditReportInfoSelection are passed unchanged every time. So on the failure pass with
    ''' IsSuccess set, the search still looks for SID+SUCCESS, but inside ExistingFailureDict.
    ''' Nothing is returned; rows leave only through the searches.
    ''' </summary>
    Private Sub GetAllItemsPermissionFromDictionary(ByRef ExistingSuccessKeyDict As Dictionary(Of String, String),
                                                    ByRef ExistingSuccessDict As Dictionary(Of String, String),
                                                    ByRef ExistingSuccessIniDict As Dictionary(Of String, String),
                                                    ByRef ExistingFailureKeyDict As Dictionary(Of String, String),
                                                    ByRef ExistingFailureDict As Dictionary(Of String, String),
                                                    ByRef ExistingFailureIniDict As Dictionary(Of String, String),
                                                    ByRef ExistingAllKeyDict As Dictionary(Of String, String),
                                                    ByRef ExistingAllDict As Dictionary(Of String, String),
                                                    ByRef ExistingAllIniDict As Dictionary(Of String, String),
                                                    ByRef strShareName As String,
                                                    ByRef strShareFolderName As String,
                                                    strFullPath As String,
                                                    MachineName As String,
                                                    strSearchObjectSID As String,
                                                    ObjectType As String)
        Dim UserType As String = String.Empty
        Dim Domain As String = String.Empty

        Dim Username As String = String.Empty
        Dim objdomain As String = String.Empty
        Dim SIDString As String = String.Empty
        Dim UserList As New List(Of String)
        Dim GroupList As New List(Of String)
        Dim sbPermissions As New StringBuilder
        Dim UserSID As SecurityIdentifier
        ' One Try covers all three loops. An exception that reaches this level stops every
        ' remaining key in this loop and in the later loops, and it is logged only once.
        Try

            For Each Key As String In ExistingSuccessKeyDict.Keys
                ' Empty keys are skipped before translation; the principal search would ignore an
                ' empty SID anyway.
                If Not String.IsNullOrEmpty(Key) Then
                    ' Declared inside the loop so that every key starts with an empty name. If
                    ' translation produces nothing, the previous key's name cannot leak in, and
                    ' the key is dropped.
                    Dim Username1 As String = String.Empty
                    ' The account name is read back from Username1 after this call. The later
                    ' dictionary lookups still use the SID itself, so the name only serves as the
                    ' user label passed on to the report rows.
                    TranslateAccountSidWithoutType(Key, MachineName, Username1)
                    ' A SID with no resolvable name produces no rows at all for this pass, even
                    ' when its dictionaries hold entries for it.
                    If Not String.IsNullOrEmpty(Username1) Then
                        'search based on permission entries holds in dictionary for each object 
                        If AdvancedPermissions.Count > 0 Then
                            ' With advanced permissions selected, the principal search is used: it
                            ' splits basic rights from extras and matches advanced entries. With
                            ' none selected, the all-permissions variant receives the same
                            ' arguments in the same order. The choice is made again for every key
                            ' in each of the three loops.
                            SearchAllItemsForAuditPrincipalPermissions(ExistingSuccessDict, ExistingSuccessIniDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, Key, Username1, strFullPath, strShareName, strShareFolderName, MachineName, ObjectType, AuditReportInfoSelection.IsAll)
                        Else
                            SearchAllItemsForAuditAllPrincipalPermissions(ExistingSuccessDict, ExistingSuccessIniDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, Key, Username1, strFullPath, strShareName, strShareFolderName, MachineName, ObjectType, AuditReportInfoSelection.IsAll)
                        End If

                    End If
                End If
            Next

            ' Same steps for the failure keys, paired with ExistingFailureDict and
            ' ExistingFailureIniDict. Here Username1 is declared before the empty-key test, which
            ' has the same effect as in the first loop.
            For Each Key As String In ExistingFailureKeyDict.Keys
                Dim Username1 As String = String.Empty

                If Not String.IsNullOrEmpty(Key) Then
                    TranslateAccountSidWithoutType(Key, MachineName, Username1)
                    If Not String.IsNullOrEmpty(Username1) Then

                        If AdvancedPermissions.Count > 0 Then
                            SearchAllItemsForAuditPrincipalPermissions(ExistingFailureDict, ExistingFailureIniDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, Key, Username1, strFullPath, strShareName, strShareFolderName, MachineName, ObjectType, AuditReportInfoSelection.IsAll)
                        Else
                            SearchAllItemsForAuditAllPrincipalPermissions(ExistingFailureDict, ExistingFailureIniDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, Key, Username1, strFullPath, strShareName, strShareFolderName, MachineName, ObjectType, AuditReportInfoSelection.IsAll)
                        End If
                    End If
                End If
            Next

            ' Last pass: the all keys, paired with ExistingAllDict and ExistingAllIniDict. A SID
            ' that appears in more than one key dictionary is searched once per pass, each time
            ' against a different dictionary pair.
            For Each Key As String In ExistingAllKeyDict.Keys
                Dim Username1 As String = String.Empty
                If Not String.IsNullOrEmpty(Key) Then
                    TranslateAccountSidWithoutType(Key, MachineName, Username1)
                    If Not String.IsNullOrEmpty(Username1) Then

                        If AdvancedPermissions.Count > 0 Then
                            SearchAllItemsForAuditPrincipalPermissions(ExistingAllDict, ExistingAllIniDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, Key, Username1, strFullPath, strShareName, strShareFolderName, MachineName, ObjectType, AuditReportInfoSelection.IsAll)
                        Else
                            SearchAllItemsForAuditAllPrincipalPermissions(ExistingAllDict, ExistingAllIniDict, AuditReportInfoSelection.IsSuccess, AuditReportInfoSelection.IsFailure, Key, Username1, strFullPath, strShareName, strShareFolderName, MachineName, ObjectType, AuditReportInfoSelection.IsAll)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Logs from the VB Err object rather than ex. The routine name written to the log is
            ' SearchAllItemsPermissionFromDictionary, which is the text to look for when tracing
            ' failures of this method.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsPermissionFromDictionary")
        Finally
            UserType = Nothing
            Domain = Nothing
            objdomain = Nothing
            Username = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' For one SID, gathers the basic audit rights stored under each selected outcome and hands
    ''' them, split by origin, to SearchAllItemsForAuditAdvancedPermissions. Outcomes run in the
    ''' order success, failure, all, each gated by its flag. Each selected outcome makes exactly one
    ''' call to the advanced search, even when no stored entry was found, because that call can
    ''' still report advanced matches on their own. No statement assigns the return value, so the
    ''' Boolean result is always False.
    ''' </summary>
    Public Function SearchAllItemsForAuditPrincipalPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String),
                                         ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String),
                                         IsSuccess As Boolean,
                                         IsFailure As Boolean,
                                         SearchObjectSID As String,
                                         strUserName As String,
                                         strFolderpath As String,
                                         strShareName As String,
                                         strShareFolderName As String,
                                         strServerName As String,
                                         objectType As String,
                                         IsAll As Boolean) As Boolean
        Dim returnvalue As String = String.Empty
        Dim DenyPerms As New List(Of String)
        ' Each outcome fills four lists: basic and extra rights from the plain key, and basic and
        ' extra rights from the NOTINHERITED key. The plain-key lists go to the inherited
        ' parameters and the Ini lists to the not-inherited ones.
        Dim SuccessPerms As New List(Of String)
        Dim _sucessIniPerms As New List(Of String)
        Dim FailPerms As New List(Of String)
        Dim FailIniPerms As New List(Of String)
        Dim ExtraSuccessperms As New List(Of String)
        Dim ExtraSuccessINIperms As New List(Of String)
        Dim ExtraFailPerms As New List(Of String)
        Dim ExtraFailIniPerms As New List(Of String)
        Try
            'get permissions list for each object based on its SID from already stored values from dictionary and then seperate advanced permissions
            Dim _tempallowPerms As String = String.Empty
            ' An empty SID skips every outcome silently: no lookup, no call and no log entry.
            If Not String.IsNullOrEmpty(SearchObjectSID) Then
                If IsSuccess Then
                    ' The inherited entry for the success outcome is stored under the SID followed
                    ' by the SUCCESS suffix.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + SUCCESS) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + SUCCESS, _tempallowPerms)
                        ' An empty stored string adds nothing to the lists, but the advanced
                        ' search below is still called for this outcome.
                        If Not String.IsNullOrEmpty(_tempallowPerms) Then
                            Dim _files As New List(Of String)
                            'get seperated permissions, then retrieve advanced permissions from recconstructed ACL permissions
                            _files = GetSeperatedBasicPermissions(_tempallowPerms)
                            ' IsBasicPermission decides for the whole split list; when it rejects
                            ' the list, neither SuccessPerms nor ExtraSuccessperms gets anything
                            ' from this key. Otherwise each item is routed by membership in
                            ' BasicPermissions. For example, a split of three items with two of
                            ' them in BasicPermissions gives two basic rights and one extra.
                            If IsBasicPermission(_files) Then
                                For Each ss As String In _files
                                    If BasicPermissions.Contains(ss) Then
                                        ' The Contains checks keep each right only once per list,
                                        ' even if the stored string repeats it.
                                        If Not SuccessPerms.Contains(ss) Then
                                            SuccessPerms.Add(ss)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(ss) Then
                                        If Not ExtraSuccessperms.Contains(ss) Then
                                            ExtraSuccessperms.Add(ss)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    _tempallowPerms = String.Empty
                    ' The NOTINHERITED key feeds the Ini lists. Despite its name, _sucessIniPerms
                    ' holds not-inherited rights and is passed as the not-inherited argument
                    ' below.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + SUCCESS & NOTINHERITED) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + SUCCESS & NOTINHERITED, _tempallowPerms)
                        If Not String.IsNullOrEmpty(_tempallowPerms) Then
                            Dim _newFiles As New List(Of String)
                            ' Split and routed the same way as the plain key. A right stored under
                            ' both keys therefore appears in both SuccessPerms and
                            ' _sucessIniPerms, because de-duplication works only within a single
                            ' list.
                            _newFiles = GetSeperatedBasicPermissions(_tempallowPerms)
                            If IsBasicPermission(_newFiles) Then
                                For Each ss As String In _newFiles
                                    If BasicPermissions.Contains(ss) Then
                                        If Not _sucessIniPerms.Contains(ss) Then
                                            _sucessIniPerms.Add(ss)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(ss) Then
                                        If Not ExtraSuccessINIperms.Contains(ss) Then
                                            ExtraSuccessINIperms.Add(ss)
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    End If

                    ' Inherited list first and not-inherited list second, matching the callee's
                    ' parameter order. SUCCESS both selects the callee's Case branch and forms its
                    ' advanced lookup keys, and the two extra lists go last.
                    SearchAllItemsForAuditAdvancedPermissions(SuccessPerms,
                                                              _sucessIniPerms,
                                                              ExistingAdvancedPermsDict,
                                                              strUserName,
                                                              strFolderpath,
                                                              SearchObjectSID,
                                                              SUCCESS,
                                                              strShareName,
                                                              strShareFolderName,
                                                              strServerName,
                                                              objectType,
                                                              ExtraSuccessperms,
                                                              ExtraSuccessINIperms)
                End If
                ' The failure half repeats the success steps with the FAILURE suffix, filling
                ' FailPerms, FailIniPerms and their two extra lists.
                If IsFailure Then
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + FAILURE) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + FAILURE, _tempallowPerms)
                        Dim _files As New List(Of String)
                        _files = GetSeperatedBasicPermissions(_tempallowPerms)
                        ' Same acceptance test and routing as for success: items listed in
                        ' BasicPermissions become failure rights, and the others become failure
                        ' extras.
                        If IsBasicPermission(_files) Then
                            For Each ss As String In _files
                                If BasicPermissions.Contains(ss) Then
                                    If Not FailPerms.Contains(ss) Then
                                        FailPerms.Add(ss)
                                    End If
                                ElseIf Not BasicPermissions.Contains(ss) Then
                                    If Not ExtraFailPerms.Contains(ss) Then
                                        ExtraFailPerms.Add(ss)
                                    End If
                                End If
                            Next
                        End If
                    End If

                    _tempallowPerms = String.Empty
                    ' Not-inherited failure entry; its rights go to FailIniPerms and
                    ' ExtraFailIniPerms.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + FAILURE & NOTINHERITED) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + FAILURE & NOTINHERITED, _tempallowPerms)
                        If Not String.IsNullOrEmpty(_tempallowPerms) Then
                            Dim _newFiles As New List(Of String)
                            _newFiles = GetSeperatedBasicPermissions(_tempallowPerms)
                            If IsBasicPermission(_newFiles) Then
                                For Each ss As String In _newFiles
                                    If BasicPermissions.Contains(ss) Then
                                        If Not FailIniPerms.Contains(ss) Then
                                            FailIniPerms.Add(ss)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(ss) Then
                                        If Not ExtraFailIniPerms.Contains(ss) Then
                                            ExtraFailIniPerms.Add(ss)
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    End If

                    ' FAILURE picks the failure branch of the advanced search, which labels its
                    ' rows FAILURE_ONLY.
                    SearchAllItemsForAuditAdvancedPermissions(FailPerms,
                                                              FailIniPerms,
                                                              ExistingAdvancedPermsDict,
                                                              strUserName,
                                                              strFolderpath,
                                                              SearchObjectSID,
                                                              FAILURE,
                                                              strShareName,
                                                              strShareFolderName,
                                                              strServerName,
                                                              objectType,
                                                              ExtraFailPerms,
                                                              ExtraFailIniPerms)
                End If
                ' Key suffix is "$ALL", and the collected rights are handed on tagged ALL. The
                ' failure lists are reused, so they are emptied first: the failure rights are not
                ' reported again under the All label.
                If IsAll Then
                    FailPerms.Clear()
                    FailIniPerms.Clear()
                    ExtraFailPerms.Clear()
                    ExtraFailIniPerms.Clear()
                    ' The plain ALL key feeds the emptied failure lists, which from here on stand
                    ' for the inherited rights of the all outcome.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + ALL) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + ALL, _tempallowPerms)
                        Dim _files As New List(Of String)
                        _files = GetSeperatedBasicPermissions(_tempallowPerms)
                        If IsBasicPermission(_files) Then
                            For Each ss As String In _files
                                If BasicPermissions.Contains(ss) Then
                                    If Not FailPerms.Contains(ss) Then
                                        FailPerms.Add(ss)
                                    End If
                                ElseIf Not BasicPermissions.Contains(ss) Then
                                    If Not ExtraFailPerms.Contains(ss) Then
                                        ExtraFailPerms.Add(ss)
                                    End If
                                End If
                            Next
                        End If
                    End If
                    _tempallowPerms = String.Empty
                    ' The ALL plus NOTINHERITED entry fills FailIniPerms and ExtraFailIniPerms,
                    ' the not-inherited side of this outcome.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + ALL & NOTINHERITED) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + ALL & NOTINHERITED, _tempallowPerms)
                        If Not String.IsNullOrEmpty(_tempallowPerms) Then
                            Dim _newFiles As New List(Of String)
                            _newFiles = GetSeperatedBasicPermissions(_tempallowPerms)
                            If IsBasicPermission(_newFiles) Then
                                For Each ss As String In _newFiles
                                    If BasicPermissions.Contains(ss) Then
                                        If Not FailIniPerms.Contains(ss) Then
                                            FailIniPerms.Add(ss)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(ss) Then
                                        If Not ExtraFailIniPerms.Contains(ss) Then
                                            ExtraFailIniPerms.Add(ss)
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    End If


                    ' ALL selects the callee's all branch, whose rows carry the ALL_ONLY label.
                    ' Because of the clearing above, the failure-named lists here hold only rights
                    ' stored under the ALL keys.
                    SearchAllItemsForAuditAdvancedPermissions(FailPerms,
                                                              FailIniPerms,
                                                              ExistingAdvancedPermsDict,
                                                              strUserName,
                                                              strFolderpath,
                                                              SearchObjectSID,
                                                              ALL,
                                                              strShareName,
                                                              strShareFolderName,
                                                              strServerName,
                                                              objectType,
                                                              ExtraFailPerms,
                                                              ExtraFailIniPerms)
                End If
            End If
        Catch ex As Exception
            ' Any exception in the three outcomes ends the method and is logged under the name
            ' SearchAllItemsForPrincipalPermissions. Outcomes already handed on are not undone.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForPrincipalPermissions")
        End Try
    End Function

    ''' <summary>
    ''' Turns the basic rights collected for one SID and one outcome into report rows, adding
    ''' advanced entries matched from HoldingAdvancePerms. The suffix in InheritanceType selects one
    ''' Case, and any other value writes nothing. Each Case has an inherited half (plain key, YES,
    ''' origin "I") and a not-inherited half (NOTINHERITED key, NO, NOTINHERITED origin). Each half
    ''' writes at most one row, through the advanced path first or else a basic-only fallback. The
    ''' Boolean result is never assigned, so it is always False.
    ''' </summary>
    Public Function SearchAllItemsForAuditAdvancedPermissions(PresentBaseInheritedPermissions As List(Of String),
                                                     PresentBaseNotInheritedPermissions As List(Of String),
                                                     ByRef HoldingAdvancePerms As Dictionary(Of String, String),
                                                     Username As String,
                                                     strFolderPath As String,
                                                     strCurrentSID As String,
                                                     InheritanceType As String,
                                                     strShareName As String,
                                                     strShareFolderName As String,
                                                     strServerName As String,
                                                     ObjectType As String,
                                                     PresentBaseInheritedExtraPermisions As List(Of String),
                                                     PresentBaseNotInheritedExtraPermisions As List(Of String)) As Boolean


        ' Filled by SearchForEqualityPermissions for the current half. Its count decides, together
        ' with the basic list, whether a row is written, and both lists are passed to the row
        ' writer as the advanced part of the row.
        Dim newadvancepresent As New List(Of String)
        Dim tempnewperms As New List(Of String)
        Dim advancedperms As String = String.Empty
        ' Set when the advanced path has written the inherited row (SuccessInheritance) or the
        ' not-inherited row (SuccessNotInheritance). The fallback then skips that half, so no half
        ' gets a second row. The Failure and All cases reuse these same flags despite their names.
        Dim SuccessInheritance As Boolean = False
        Dim SuccessNotInheritance As Boolean = False
        Dim AllInheritance As Boolean = False
        Dim AllowInheritance As Boolean = False
        Dim DenyInheritance As Boolean = False

        Try
            ' InheritanceMode 0 enables both halves, 1 only the inherited half (AllowInheritance)
            ' and 2 only the not-inherited half (DenyInheritance). Any other value leaves all
            ' three flags False, so no row is written for any outcome. For example, mode 2 with
            ' the FAILURE suffix writes at most the not-inherited failure row.
            If AuditReportInfoSelection.InheritanceMode = 0 Then
                AllInheritance = True
            ElseIf AuditReportInfoSelection.InheritanceMode = 1 Then
                AllowInheritance = True
            ElseIf AuditReportInfoSelection.InheritanceMode = 2 Then
                DenyInheritance = True
            End If
            ' The Case labels are the same suffix constants the caller appends to the SID, so the
            ' caller must pass SUCCESS, FAILURE or ALL exactly for any row to be written.
            Select Case InheritanceType
                Case SUCCESS
                    ' The advanced lookup runs only when advanced permissions are selected. With
                    ' none selected, each half falls straight to its fallback.
                    If AdvancedPermissions.Count > 0 Then
                        ' Advanced entries use the same key form as the basic ones, SID plus
                        ' outcome suffix, but they live in HoldingAdvancePerms.
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID + SUCCESS) Then

                            HoldingAdvancePerms.TryGetValue(strCurrentSID + SUCCESS, advancedperms)

                            If Not String.IsNullOrEmpty(advancedperms) Then

                                ' Compares the selected AdvancedPermissions with the stored
                                ' advanced string for this SID. The results are read from
                                ' newadvancepresent and tempnewperms, which stay empty whenever
                                ' this call is skipped.
                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, advancedperms, newadvancepresent, tempnewperms)

                                ' Only modes 0 and 1 report inherited rows. A match found under
                                ' mode 2 is dropped, because the lists are cleared before the
                                ' not-inherited half.
                                If AllInheritance Or AllowInheritance Then

                                    ' Either side is enough: a SID whose only success entries are
                                    ' advanced matches still gets an inherited row, with an empty
                                    ' basic list.
                                    If PresentBaseInheritedPermissions.Count > 0 Or newadvancepresent.Count > 0 Then

                                        ' SUCCESS_ONLY labels the outcome, and YES with "I" marks
                                        ' the row as inherited. Both basic lists and both extra
                                        ' lists are passed whichever half is being written.
                                        StoreSearchPermissionsCompacted1(Username,
                                                                                strShareName,
                                                                                strShareFolderName,
                                                                                strFolderPath,
                                                                                strServerName,
                                                                                newadvancepresent,
                                                                                tempnewperms,
                                                                                PresentBaseInheritedPermissions,
                                                                                PresentBaseNotInheritedPermissions,
                                                                                strCurrentSID,
                                                                                SUCCESS_ONLY, YES,
                                                                                ObjectType,
                                                                                "I",
                                                                                PresentBaseInheritedExtraPermisions,
                                                                                PresentBaseNotInheritedExtraPermisions,
                                                                                True)
                                        ' Marks the inherited success row as written, so the
                                        ' fallback below skips it.
                                        SuccessInheritance = True
                                    End If

                                End If
                            End If
                        End If
                    End If
                    ' Fallback for the inherited half: writes a basic-only row when the advanced
                    ' path did not. It can run only when SearchForEqualityPermissions was not
                    ' called, since a call under the same mode with a non-empty basic list already
                    ' wrote the row above. So newadvancepresent and tempnewperms are still empty
                    ' here. Example: with AdvancedPermissions empty, mode 0 and two inherited
                    ' basic rights, the one inherited row comes from here.
                    If (AllInheritance Or AllowInheritance) Then
                        If PresentBaseInheritedPermissions.Count > 0 Then
                            If Not SuccessInheritance Then
                                If Not SuccessInheritance Then
                                    StoreSearchPermissionsCompacted1(Username,
                                                                          strShareName,
                                                                          strShareFolderName,
                                                                          strFolderPath,
                                                                          strServerName,
                                                                          newadvancepresent,
                                                                          tempnewperms,
                                                                          PresentBaseInheritedPermissions,
                                                                          PresentBaseNotInheritedPermissions,
                                                                          strCurrentSID,
                                                                          SUCCESS_ONLY, YES,
                                                                          ObjectType,
                                                                          "I",
                                                                          PresentBaseInheritedExtraPermisions,
                                                                          PresentBaseNotInheritedExtraPermisions,
                                                                          True)
                                End If
                            End If
                        End If
                    End If
                    ' Cleared before the not-inherited half, so inherited matches are neither
                    ' counted in its condition nor passed into its row. advancedperms is reset
                    ' too, though it is only read inside the lookup guard.
                    newadvancepresent.Clear()
                    tempnewperms.Clear()
                    advancedperms = String.Empty
                    If AdvancedPermissions.Count > 0 Then
                        ' The not-inherited advanced entry sits under the SID, the SUCCESS suffix
                        ' and NOTINHERITED.
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID + SUCCESS & NOTINHERITED) Then

                            HoldingAdvancePerms.TryGetValue(strCurrentSID + SUCCESS & NOTINHERITED, advancedperms)

                            If Not String.IsNullOrEmpty(advancedperms) Then

                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, advancedperms, newadvancepresent, tempnewperms)

                                ' Only modes 0 and 2 report not-inherited rows.
                                If AllInheritance Or DenyInheritance Then

                                    ' As in the inherited half, advanced matches alone are enough
                                    ' for a row.
                                    If PresentBaseNotInheritedPermissions.Count > 0 Or newadvancepresent.Count > 0 Then
                                        ' NO and the NOTINHERITED marker tag this as the
                                        ' not-inherited success row. The same four basic and extra
                                        ' lists are passed as in the inherited call.
                                        StoreSearchPermissionsCompacted1(Username,
                                                                               strShareName,
                                                                               strShareFolderName,
                                                                               strFolderPath,
                                                                               strServerName,
                                                                               newadvancepresent,
                                                                               tempnewperms,
                                                                              PresentBaseInheritedPermissions,
                                                                              PresentBaseNotInheritedPermissions,
                                                                               strCurrentSID,
                                                                               SUCCESS_ONLY, NO,
                                                                               ObjectType,
                                                                               NOTINHERITED,
                                                                               PresentBaseInheritedExtraPermisions,
                                                                               PresentBaseNotInheritedExtraPermisions,
                                                                               True)
                                        ' Stops the not-inherited fallback from writing a second
                                        ' success row.
                                        SuccessNotInheritance = True
                                    End If
                                End If

                            End If
                        End If
                    End If
                    ' Not-inherited fallback. By the same reasoning as the inherited one, it runs
                    ' only when no advanced match was attempted for this half, so the advanced
                    ' lists are empty here.
                    If (AllInheritance Or DenyInheritance) Then
                        If PresentBaseNotInheritedPermissions.Count > 0 Then
                            If Not SuccessNotInheritance Then
                                StoreSearchPermissionsCompacted1(Username,
                                                                       strShareName,
                                                                       strShareFolderName,
                                                                       strFolderPath,
                                                                       strServerName,
                                                                       newadvancepresent,
                                                                       tempnewperms,
                                                                       PresentBaseInheritedPermissions,
                                                                       PresentBaseNotInheritedPermissions,
                                                                       strCurrentSID,
                                                                       SUCCESS_ONLY, NO,
                                                                       ObjectType,
                                                                       NOTINHERITED,
                                                                       PresentBaseInheritedExtraPermisions,
                                                                       PresentBaseNotInheritedExtraPermisions,
                                                                       True)
                            End If
                        End If
                    End If
                ' Failure outcome: the same two halves, using the FAILURE suffix and the
                ' FAILURE_ONLY label. The flags named SuccessInheritance and SuccessNotInheritance
                ' are reused here; they are locals, so they start False on every call.
                Case FAILURE
                    If AdvancedPermissions.Count > 0 Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID + FAILURE) Then

                            HoldingAdvancePerms.TryGetValue(strCurrentSID + FAILURE, advancedperms)

                            If Not String.IsNullOrEmpty(advancedperms) Then

                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, advancedperms, newadvancepresent, tempnewperms)

                                If AllInheritance Or AllowInheritance Then

                                    If PresentBaseInheritedPermissions.Count > 0 Or newadvancepresent.Count > 0 Then

                                        ' Inherited failure row, built from advanced matches and
                                        ' any inherited basic failure rights.
                                        StoreSearchPermissionsCompacted1(Username,
                                                                                strShareName,
                                                                                strShareFolderName,
                                                                                strFolderPath,
                                                                                strServerName,
                                                                                newadvancepresent,
                                                                                tempnewperms,
                                                                                PresentBaseInheritedPermissions,
                                                                                PresentBaseNotInheritedPermissions,
                                                                                strCurrentSID,
                                                                                FAILURE_ONLY, YES,
                                                                                ObjectType,
                                                                                "I",
                                                                                PresentBaseInheritedExtraPermisions,
                                                                                PresentBaseNotInheritedExtraPermisions,
                                                                                True)
                                        SuccessInheritance = True
                                    End If

                                End If
                            End If
                        End If
                    End If
                    ' Basic-only inherited failure row, written when the advanced path wrote
                    ' nothing under modes 0 or 1.
                    If (AllInheritance Or AllowInheritance) Then
                        If PresentBaseInheritedPermissions.Count > 0 Then
                            If Not SuccessInheritance Then
                                StoreSearchPermissionsCompacted1(Username,
                                                                       strShareName,
                                                                       strShareFolderName,
                                                                       strFolderPath,
                                                                       strServerName,
                                                                       newadvancepresent,
                                                                       tempnewperms,
                                                                       PresentBaseInheritedPermissions,
                                                                       PresentBaseNotInheritedPermissions,
                                                                       strCurrentSID,
                                                                       FAILURE_ONLY, YES,
                                                                       ObjectType,
                                                                       "I",
                                                                       PresentBaseInheritedExtraPermisions,
                                                                       PresentBaseNotInheritedExtraPermisions,
                                                                       True)
                            End If
                        End If
                    End If
                    ' Reset before the not-inherited failure half, for the same reason as in the
                    ' success case.
                    newadvancepresent.Clear()
                    tempnewperms.Clear()
                    advancedperms = String.Empty

                    If AdvancedPermissions.Count > 0 Then
                        ' Advanced not-inherited failure entry: the SID, FAILURE and NOTINHERITED
                        ' joined.
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID + FAILURE & NOTINHERITED) Then

                            HoldingAdvancePerms.TryGetValue(strCurrentSID + FAILURE & NOTINHERITED, advancedperms)

                            If Not String.IsNullOrEmpty(advancedperms) Then

                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, advancedperms, newadvancepresent, tempnewperms)

                                If AllInheritance Or DenyInheritance Then

                                    If PresentBaseNotInheritedPermissions.Count > 0 Or newadvancepresent.Count > 0 Then
                                        ' Not-inherited failure row, tagged NO with the
                                        ' NOTINHERITED origin marker.
                                        StoreSearchPermissionsCompacted1(Username,
                                                                               strShareName,
                                                                               strShareFolderName,
                                                                               strFolderPath,
                                                                               strServerName,
                                                                               newadvancepresent,
                                                                               tempnewperms,
                                                                              PresentBaseInheritedPermissions,
                                                                              PresentBaseNotInheritedPermissions,
                                                                               strCurrentSID,
                                                                               FAILURE_ONLY, NO,
                                                                               ObjectType,
                                                                               NOTINHERITED,
                                                                               PresentBaseInheritedExtraPermisions,
                                                                               PresentBaseNotInheritedExtraPermisions,
                                                                               True)
                                        SuccessNotInheritance = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Basic-only not-inherited failure row, written when the advanced path wrote
                    ' nothing under modes 0 or 2.
                    If (AllInheritance Or DenyInheritance) Then
                        If PresentBaseNotInheritedPermissions.Count > 0 Then

                            If Not SuccessNotInheritance Then
                                StoreSearchPermissionsCompacted1(Username,
                                                                       strShareName,
                                                                       strShareFolderName,
                                                                       strFolderPath,
                                                                       strServerName,
                                                                       newadvancepresent,
                                                                       tempnewperms,
                                                                       PresentBaseInheritedPermissions,
                                                                       PresentBaseNotInheritedPermissions,
                                                                       strCurrentSID,
                                                                       FAILURE_ONLY, NO,
                                                                       ObjectType,
                                                                       NOTINHERITED,
                                                                       PresentBaseInheritedExtraPermisions,
                                                                       PresentBaseNotInheritedExtraPermisions,
                                                                       True)

                            End If
                        End If
                    End If
                ' All outcome: the same pattern with the ALL suffix and the ALL_ONLY label. When
                ' called from SearchAllItemsForAuditPrincipalPermissions, the basic lists hold
                ' only rights stored under the ALL keys.
                Case ALL
                    If AdvancedPermissions.Count > 0 Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID + ALL) Then

                            HoldingAdvancePerms.TryGetValue(strCurrentSID + ALL, advancedperms)

                            If Not String.IsNullOrEmpty(advancedperms) Then

                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, advancedperms, newadvancepresent, tempnewperms)

                                ' Inherited all-outcome row, reported only under modes 0 or 1.
                                If AllInheritance Or AllowInheritance Then

                                    If PresentBaseInheritedPermissions.Count > 0 Or newadvancepresent.Count > 0 Then

                                        StoreSearchPermissionsCompacted1(Username,
                                                                                strShareName,
                                                                                strShareFolderName,
                                                                                strFolderPath,
                                                                                strServerName,
                                                                                newadvancepresent,
                                                                                tempnewperms,
                                                                                PresentBaseInheritedPermissions,
                                                                                PresentBaseNotInheritedPermissions,
                                                                                strCurrentSID,
                                                                                ALL_ONLY, YES,
                                                                                ObjectType,
                                                                                "I",
                                                                                PresentBaseInheritedExtraPermisions,
                                                                                PresentBaseNotInheritedExtraPermisions,
                                                                                True)
                                        SuccessInheritance = True
                                    End If

                                End If
                            End If
                        End If
                    End If
                    ' Fallback inherited all-outcome row, built from basic rights alone.
                    If (AllInheritance Or AllowInheritance) Then
                        If PresentBaseInheritedPermissions.Count > 0 Then
                            If Not SuccessInheritance Then
                                StoreSearchPermissionsCompacted1(Username,
                                                                      strShareName,
                                                                      strShareFolderName,
                                                                      strFolderPath,
                                                                      strServerName,
                                                                      newadvancepresent,
                                                                      tempnewperms,
                                                                      PresentBaseInheritedPermissions,
                                                                      PresentBaseNotInheritedPermissions,
                                                                      strCurrentSID,
                                                                      ALL_ONLY, YES,
                                                                      ObjectType,
                                                                      "I",
                                                                      PresentBaseInheritedExtraPermisions,
                                                                      PresentBaseNotInheritedExtraPermisions,
                                                                      True)
                            End If
                        End If
                    End If
                    ' Cleared so that the all-outcome inherited matches stay out of the
                    ' not-inherited row.
                    newadvancepresent.Clear()
                    tempnewperms.Clear()
                    advancedperms = String.Empty

                    If AdvancedPermissions.Count > 0 Then
                        ' Not-inherited advanced entry for the all outcome.
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID + ALL & NOTINHERITED) Then

                            HoldingAdvancePerms.TryGetValue(strCurrentSID + ALL & NOTINHERITED, advancedperms)

                            If Not String.IsNullOrEmpty(advancedperms) Then

                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, advancedperms, newadvancepresent, tempnewperms)

                                If AllInheritance Or DenyInheritance Then

                                    If PresentBaseNotInheritedPermissions.Count > 0 Or newadvancepresent.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(Username,
                                                                               strShareName,
                                                                               strShareFolderName,
                                                                               strFolderPath,
                                                                               strServerName,
                                                                               newadvancepresent,
                                                                               tempnewperms,
                                                                              PresentBaseInheritedPermissions,
                                                                              PresentBaseNotInheritedPermissions,
                                                                               strCurrentSID,
                                                                               ALL_ONLY, NO,
                                                                               ObjectType,
                                                                               NOTINHERITED,
                                                                               PresentBaseInheritedExtraPermisions,
                                                                               PresentBaseNotInheritedExtraPermisions,
                                                                               True)
                                        SuccessNotInheritance = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Fallback not-inherited all-outcome row, under modes 0 or 2.
                    If (AllInheritance Or DenyInheritance) Then
                        If PresentBaseNotInheritedPermissions.Count > 0 Then
                            If Not SuccessNotInheritance Then
                                StoreSearchPermissionsCompacted1(Username,
                                                                       strShareName,
                                                                       strShareFolderName,
                                                                       strFolderPath,
                                                                       strServerName,
                                                                       newadvancepresent,
                                                                       tempnewperms,
                                                                       PresentBaseInheritedPermissions,
                                                                       PresentBaseNotInheritedPermissions,
                                                                       strCurrentSID,
                                                                       ALL_ONLY, NO,
                                                                       ObjectType,
                                                                       NOTINHERITED,
                                                                       PresentBaseInheritedExtraPermisions,
                                                                       PresentBaseNotInheritedExtraPermisions,
                                                                       True)
                            End If
                        End If
                    End If
            End Select


        Catch ex As Exception
            ' An exception anywhere ends the method, and row writes already made are not undone
            ' here. The logged routine name is SearchAlItemsForAdvancedPermissions.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAlItemsForAdvancedPermissions")
        End Try
    End Function

    ''' <summary>
    ''' Collects one SID's audit rights from the entries keyed with the ALLOW and DENY suffixes and
    ''' passes them to SearchForAuditAllAdvancedPermissions. Unlike
    ''' SearchAllItemsForAuditPrincipalPermissions, it does not split basic from extra rights and
    ''' has no all outcome. It also logs when the SID is empty. The Boolean result is never
    ''' assigned, so it is always False.
    ''' </summary>
    Public Function SearchAuditEntriesForAllPrincipalPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String),
                                           ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String),
                                           IsSuccess As Boolean,
                                           IsFailure As Boolean,
                                           SearchObjectSID As String,
                                           strUserName As String,
                                           strFolderpath As String,
                                           PrincipalobjectType As String,
                                           strFoldername As String,
                                           strShareFolderName As String,
                                           strServerName As String,
                                           ItemObjectType As String) As Boolean

        Dim returnvalue As String = String.Empty
        Dim SuccessPerms As New List(Of String)
        Dim DenyPerms As New List(Of String)
        Dim FailPerms As New List(Of String)
        Dim FailIniPerms As New List(Of String)
        Dim FilteredSuccessPerms As New List(Of String)
        Dim ExtraSuccessperms As New List(Of String)
        Dim ExtraSuccessNIperms As New List(Of String)
        Dim ExtraFailPerms As New List(Of String)
        Dim Extradenyniperms As New List(Of String)

        Try
            Dim _tempallowPerms As String = String.Empty
            ' All collection depends on a non-empty SID; otherwise only the log entry below is
            ' written.
            If Not String.IsNullOrEmpty(SearchObjectSID) Then
                If IsSuccess Then
                    ' The success outcome reads the ALLOW-suffixed entry, the user-rights key
                    ' form, rather than SUCCESS. Every split item goes into SuccessPerms without
                    ' BasicPermissions routing, provided IsBasicPermission accepts the list.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + ALLOW) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + ALLOW, _tempallowPerms)
                        If Not String.IsNullOrEmpty(_tempallowPerms) Then
                            Dim _files As New List(Of String)
                            'get seperated permissions, then retrieve advanced permissions from recconstructed ACL permissions
                            _files = GetSeperatedBasicPermissions(_tempallowPerms)
                            If IsBasicPermission(_files) Then
                                For Each ss As String In _files
                                    If Not SuccessPerms.Contains(ss) Then
                                        SuccessPerms.Add(ss)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    _tempallowPerms = String.Empty
                    ExtraSuccessNIperms.Clear()
                    ' Rights under ALLOW plus NOTINHERITED go into ExtraSuccessNIperms, which
                    ' carries the not-inherited rights as the second argument below.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + ALLOW & NOTINHERITED) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + ALLOW & NOTINHERITED, _tempallowPerms)
                        If Not String.IsNullOrEmpty(_tempallowPerms) Then
                            Dim Tempfiles As New List(Of String)
                            'get seperated permissions, then retrieve advanced permissions from recconstructed ACL permissions
                            Tempfiles = GetSeperatedBasicPermissions(_tempallowPerms)
                            ' Only lists accepted by IsBasicPermission are kept; a rejected
                            ' not-inherited list leaves ExtraSuccessNIperms empty.
                            If IsBasicPermission(Tempfiles) Then
                                For Each ss As String In Tempfiles
                                    If Not ExtraSuccessNIperms.Contains(ss) Then
                                        ExtraSuccessNIperms.Add(ss)
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' SUCCESS tells the callee which outcome this is. ExtraSuccessperms and
                    ' FilteredSuccessPerms are passed empty, because nothing in this method adds
                    ' to them.
                    SearchForAuditAllAdvancedPermissions(SuccessPerms, ExtraSuccessNIperms, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, SUCCESS, strFoldername, strShareFolderName, strServerName, ItemObjectType, ExtraSuccessperms, FilteredSuccessPerms)
                End If


                If IsFailure Then
                    ' The failure outcome reads the DENY-suffixed entry into FailPerms, with the
                    ' same acceptance test and de-duplication as the success outcome.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + DENY) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + DENY, _tempallowPerms)
                        If Not String.IsNullOrEmpty(_tempallowPerms) Then
                            Dim _files As New List(Of String)
                            'get seperated permissions, then retrieve advanced permissions from recconstructed ACL permissions
                            _files = GetSeperatedBasicPermissions(_tempallowPerms)
                            If IsBasicPermission(_files) Then
                                For Each ss As String In _files
                                    If Not FailPerms.Contains(ss) Then
                                        FailPerms.Add(ss)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    _tempallowPerms = String.Empty
                    ' DENY plus NOTINHERITED fills Extradenyniperms, which is passed second below.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID + DENY & NOTINHERITED) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID + DENY & NOTINHERITED, _tempallowPerms)
                        If Not String.IsNullOrEmpty(_tempallowPerms) Then
                            Dim Tempfiles As New List(Of String)
                            'get seperated permissions, then retrieve advanced permissions from recconstructed ACL permissions
                            Tempfiles = GetSeperatedBasicPermissions(_tempallowPerms)
                            If IsBasicPermission(Tempfiles) Then
                                For Each ss As String In Tempfiles
                                    If Not Extradenyniperms.Contains(ss) Then
                                        Extradenyniperms.Add(ss)
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' FAILURE marks the outcome; ExtraFailPerms and FailIniPerms go in empty.
                    SearchForAuditAllAdvancedPermissions(FailPerms, Extradenyniperms, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, FAILURE, strFoldername, strShareFolderName, strServerName, ItemObjectType, ExtraFailPerms, FailIniPerms)
                End If
            Else
                ' An empty SID is logged as an untranslated SID and nothing else runs. Err.Number
                ' is logged as it stands, since no exception has been caught at this point.
                SELLETOCommon.mGlob.WriteToLog(Err.Number, "Unable to translate SID", "Built-in Reports", "SearchEntriesForPrincipalPermissions")
            End If
        Catch ex As Exception
            ' Exceptions from either outcome end the method and are logged under this method's own
            ' name.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAuditEntriesForAllPrincipalPermissions")
        End Try
    End Function

#End Region

End Class
