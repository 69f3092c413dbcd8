' Builds audit-report rows for one principal and checks that share folders can be read before a
' report runs. The audit half reads the basic-permission strings stored under the principal's SID
' plus a suffix. It splits them into standard and extra permissions and hands each group to
' SearchForAuditAdvancedAllPermissions. That method pairs them with the advanced-permission string
' under the same key and writes rows through StoreSearchPermissionsCompacted1, filtered by the
' inheritance mode in AuditReportInfoSelection. The validation half walks each share's folders,
' either recursively or breadth-first to a fixed depth, and tries to read each folder's access
' control list. Every failure is written to the validator stream and sets the caller's
' ValidationStatus to True, while the stored table names and the cancel flag are the state shared
' across calls.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Security
Imports System.Security.Principal
Imports System.Windows.Forms
Imports Microsoft.Win32

Partial Public Class BuiltinReports
    ''' <summary>
    ''' Set to True by ProcessDirectoryForValidation when the cancel text box holds non-blank text.
    ''' ValidateShareFolderPermissions and the recursive walk both check it before starting the next
    ''' folder. Nothing shown here resets it to False.
    ''' </summary>
    Private blnReportCancelled As Boolean
    ''' <summary>
    ''' Holds the first table name passed to the validation entry points, so later calls made during
    ''' the same run can read it.
    ''' </summary>
    Private m_TableName1 As String
    ''' <summary>
    ''' Holds the second table name passed to the validation entry points, kept alongside
    ''' m_TableName1.
    ''' </summary>
    Private m_TableName2 As String
#Region "Public Members"
    ' <summary>
    ' Suffixes appended to a SID to form the keys of the permission dictionaries. Adding
    ' NOTINHERITED gives the not-inherited key, for example SUCCESS &amp; NOTINHERITED =
    ' "$SuccessNI".
    ' </summary>
    ' <summary>
    ' ALL_ONLY, SUCCESS_ONLY and FAILURE_ONLY are the audit-type labels written into report
    ' rows. YES and NO fill the inherited column.
    ' </summary>

#End Region

    ''' <summary>
    ''' Looks up, for one SID, the basic audit permissions stored under each requested audit type
    ''' (success, failure and combined), each in inherited and not-inherited form. Standard
    ''' permissions go into one list and anything outside BasicPermissions goes into an "extra"
    ''' list. SearchForAuditAdvancedAllPermissions is called once per requested type to turn the
    ''' lists into report rows. The dictionaries are only read here, not changed.
    ''' </summary>
    Public Function SearchAuditEntriesForPrincipalAllPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), ByVal IsSuccess As Boolean, ByVal IsFailure As Boolean, ByVal SearchObjectSID As String, ByVal strUserName As String, ByVal strFolderpath As String, ByVal PrincipalobjectType As String, ByVal strFoldername As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ItemObjectType As String, ByVal IsAll As Boolean) As Boolean
        Dim blnResult As Boolean
        Dim lstSuccessInherited As New List(Of String)
        Dim lstSuccessNotInherited As New List(Of String)
        Dim lstFailureInherited As New List(Of String)
        Dim lstFailureNotInherited As New List(Of String)
        Dim lstSuccessInheritedExtra As New List(Of String)
        Dim lstSuccessNotInheritedExtra As New List(Of String)
        Dim lstFailureInheritedExtra As New List(Of String)
        Dim lstFailureNotInheritedExtra As New List(Of String)
        Try
            Dim strPermissions As String = String.Empty
            ' An empty SID means the principal could not be resolved, so no lookups are made and
            ' only a log entry is written.
            If Not String.IsNullOrEmpty(SearchObjectSID) Then
                If IsSuccess Then
                    ' The inherited success entry is keyed by the SID followed by the SUCCESS
                    ' suffix; the not-inherited one below uses the "$SuccessNI" suffix.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & SUCCESS) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & SUCCESS, strPermissions)
                        If Not String.IsNullOrEmpty(strPermissions) Then
                            Dim lstSeparated As New List(Of String)
                            ' The stored string is split into single permissions, and
                            ' IsBasicPermission decides whether the whole set is processed at all.
                            ' If it returns False, both lists stay empty for this key.
                            lstSeparated = GetSeperatedBasicPermissions(strPermissions)
                            If IsBasicPermission(lstSeparated) Then
                                For Each strPermission As String In lstSeparated
                                    ' Sorting rule: a name found in BasicPermissions joins the
                                    ' main list, any other name joins the extra list, and Contains
                                    ' checks keep each name only once. For example, splitting
                                    ' "Read, Read, X" with X not in BasicPermissions gives main =
                                    ' {Read} and extra = {X}.
                                    If BasicPermissions.Contains(strPermission) Then
                                        If Not lstSuccessInherited.Contains(strPermission) Then
                                            lstSuccessInherited.Add(strPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(strPermission) AndAlso Not lstSuccessInheritedExtra.Contains(strPermission) Then
                                        lstSuccessInheritedExtra.Add(strPermission)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Cleared so that a value left from the inherited lookup cannot be mistaken
                    ' for the not-inherited entry.
                    strPermissions = String.Empty
                    lstSuccessNotInherited.Clear()
                    ' Same split as above, but the results go into the not-inherited success
                    ' lists.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$SuccessNI") Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$SuccessNI", strPermissions)
                        If Not String.IsNullOrEmpty(strPermissions) Then
                            Dim lstSeparated As New List(Of String)
                            lstSeparated = GetSeperatedBasicPermissions(strPermissions)
                            If IsBasicPermission(lstSeparated) Then
                                For Each strPermission As String In lstSeparated
                                    If BasicPermissions.Contains(strPermission) Then
                                        If Not lstSuccessNotInherited.Contains(strPermission) Then
                                            lstSuccessNotInherited.Add(strPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(strPermission) AndAlso Not lstSuccessNotInheritedExtra.Contains(strPermission) Then
                                        lstSuccessNotInheritedExtra.Add(strPermission)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Runs even when no basic entry was found, with empty lists. That lets the
                    ' advanced-permission lookup alone still produce rows.
                    SearchForAuditAdvancedAllPermissions(lstSuccessInherited, lstSuccessNotInherited, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, SUCCESS, strFoldername, strShareFolderName, strServerName, ItemObjectType, lstSuccessInheritedExtra, lstSuccessNotInheritedExtra)
                End If
                If IsFailure Then
                    ' Failure handling mirrors the success block, using the FAILURE suffix for
                    ' inherited entries and "$FailureNI" for not-inherited ones.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & FAILURE) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & FAILURE, strPermissions)
                        If Not String.IsNullOrEmpty(strPermissions) Then
                            Dim lstSeparated As New List(Of String)
                            lstSeparated = GetSeperatedBasicPermissions(strPermissions)
                            If IsBasicPermission(lstSeparated) Then
                                For Each strPermission As String In lstSeparated
                                    If BasicPermissions.Contains(strPermission) Then
                                        If Not lstFailureInherited.Contains(strPermission) Then
                                            lstFailureInherited.Add(strPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(strPermission) AndAlso Not lstFailureInheritedExtra.Contains(strPermission) Then
                                        lstFailureInheritedExtra.Add(strPermission)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Reset so the not-inherited failure lookup starts without the inherited
                    ' value.
                    strPermissions = String.Empty
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$FailureNI") Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$FailureNI", strPermissions)
                        If Not String.IsNullOrEmpty(strPermissions) Then
                            Dim lstSeparated As New List(Of String)
                            lstSeparated = GetSeperatedBasicPermissions(strPermissions)
                            If IsBasicPermission(lstSeparated) Then
                                For Each strPermission As String In lstSeparated
                                    If BasicPermissions.Contains(strPermission) Then
                                        If Not lstFailureNotInherited.Contains(strPermission) Then
                                            lstFailureNotInherited.Add(strPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(strPermission) AndAlso Not lstFailureNotInheritedExtra.Contains(strPermission) Then
                                        lstFailureNotInheritedExtra.Add(strPermission)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' The failure lists are passed with FAILURE as the type, so rows are labelled
                    ' FAILURE_ONLY.
                    SearchForAuditAdvancedAllPermissions(lstFailureInherited, lstFailureNotInherited, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, FAILURE, strFoldername, strShareFolderName, strServerName, ItemObjectType, lstFailureInheritedExtra, lstFailureNotInheritedExtra)
                End If
                ' The combined entries are gathered into the same list variables as the failure
                ' block. Each gets a fresh list first, so the combined rows carry only the
                ' combined permissions.
                If IsAll Then
                    lstFailureInherited = New List(Of String)
                    lstFailureNotInherited = New List(Of String)
                    lstFailureInheritedExtra = New List(Of String)
                    lstFailureNotInheritedExtra = New List(Of String)
                    ' Combined entries use the ALL suffix for inherited permissions and "$ALLNI"
                    ' for not-inherited ones, and are split by the same rule as the other audit
                    ' types.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALL) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALL, strPermissions)
                        If Not String.IsNullOrEmpty(strPermissions) Then
                            Dim lstSeparated As New List(Of String)
                            lstSeparated = GetSeperatedBasicPermissions(strPermissions)
                            If IsBasicPermission(lstSeparated) Then
                                For Each strPermission As String In lstSeparated
                                    If BasicPermissions.Contains(strPermission) Then
                                        If Not lstFailureInherited.Contains(strPermission) Then
                                            lstFailureInherited.Add(strPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(strPermission) AndAlso Not lstFailureInheritedExtra.Contains(strPermission) Then
                                        lstFailureInheritedExtra.Add(strPermission)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    strPermissions = String.Empty
                    ' The empty reset above keeps the inherited ALL value from being reused when
                    ' this key is missing.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$ALLNI") Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$ALLNI", strPermissions)
                        If Not String.IsNullOrEmpty(strPermissions) Then
                            Dim lstSeparated As New List(Of String)
                            lstSeparated = GetSeperatedBasicPermissions(strPermissions)
                            If IsBasicPermission(lstSeparated) Then
                                For Each strPermission As String In lstSeparated
                                    If BasicPermissions.Contains(strPermission) Then
                                        If Not lstFailureNotInherited.Contains(strPermission) Then
                                            lstFailureNotInherited.Add(strPermission)
                                        End If
                                    ElseIf Not BasicPermissions.Contains(strPermission) AndAlso Not lstFailureNotInheritedExtra.Contains(strPermission) Then
                                        lstFailureNotInheritedExtra.Add(strPermission)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Passing ALL selects the ALL branch of the Select Case, so rows are labelled
                    ' ALL_ONLY.
                    SearchForAuditAdvancedAllPermissions(lstFailureInherited, lstFailureNotInherited, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALL, strFoldername, strShareFolderName, strServerName, ItemObjectType, lstFailureInheritedExtra, lstFailureNotInheritedExtra)
                End If
            Else
                ' The log entry names SearchEntriesForPrincipalPermissions, so search the log for
                ' that name rather than this method's.
                SELLETOCommon.mGlob.WriteToLog(Err.Number, "Unable to translate SID", "Built-in Reports", "SearchEntriesForPrincipalPermissions")
            End If
        Catch ex As Exception
            ' Any exception stops processing for this SID. The remaining audit types are skipped,
            ' and only the error number and description are logged.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAuditEntriesForPrincipalPermissions")
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Turns the basic permission lists for one audit type into report rows. For the inherited and
    ''' then the not-inherited half it reads the advanced string under SID plus suffix and has
    ''' SearchForAllEqualityPermissions fill the equal and other lists. It then calls
    ''' StoreSearchPermissionsCompacted1 at most once per half, passing YES with "I" for inherited
    ''' rows and NO with NOTINHERITED for not-inherited ones.
    ''' </summary>
    Public Function SearchForAuditAdvancedAllPermissions(ByVal PresentBaseInheritedPermissions As List(Of String), ByVal PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), ByVal Username As String, ByVal strFolderPath As String, ByVal strCurrentSID As String, ByVal InheritanceType As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ItemObejectType As String, ByVal PresentBaseInheritedExtraPermisions As List(Of String), ByVal PresentBaseNotInheritedExtraPermisions As List(Of String)) As Boolean
        Dim blnResult As Boolean
        ' The two Added flags record whether a half already wrote a row, so its fallback call
        ' below does not write a second one. The mode flags come from the report's inheritance
        ' setting.
        Dim blnInheritedAdded, blnNotInheritedAdded, blnBothModes, blnNotInheritedMode, blnInheritedMode As Boolean
        Dim lstOtherPermissions As List(Of String)
        Dim lstEqualPermissions As New List(Of String)
        lstOtherPermissions = New List(Of String)
        Dim strAdvancedPermissions As String = String.Empty
        blnInheritedAdded = False
        blnNotInheritedAdded = False
        blnBothModes = False
        blnInheritedMode = False
        blnNotInheritedMode = False
        Try
            ' InheritanceMode 0 allows both halves, 1 allows only inherited rows and 2 allows only
            ' not-inherited rows. Any other value leaves all three flags False, so no row is
            ' written.
            If AuditReportInfoSelection.InheritanceMode = 0 Then
                blnBothModes = True
            ElseIf AuditReportInfoSelection.InheritanceMode = 1 Then
                blnInheritedMode = True
            ElseIf AuditReportInfoSelection.InheritanceMode = 2 Then
                blnNotInheritedMode = True
            End If
            ' Only SUCCESS, FAILURE and ALL are handled; any other InheritanceType value does
            ' nothing and returns.
            Select Case InheritanceType
                Case SUCCESS
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & SUCCESS) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & SUCCESS, strAdvancedPermissions)
                        If Not String.IsNullOrEmpty(strAdvancedPermissions) Then
                            ' Fills lstEqualPermissions and lstOtherPermissions from the stored
                            ' advanced string. A row is written when either the base list or the
                            ' equal list has entries.
                            SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermissions, lstEqualPermissions, lstOtherPermissions)
                            If blnBothModes Or blnInheritedMode Then
                                ' A row is still written with an empty base list if the advanced
                                ' string produced equal permissions. An empty base list with no
                                ' equal permissions writes nothing.
                                If PresentBaseInheritedPermissions.Count > 0 OrElse lstEqualPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    blnInheritedAdded = True
                                End If
                            End If
                        End If
                    End If
                    ' Fallback for when no advanced string exists under this key. The row is
                    ' written from the base permissions alone, with empty equal and other lists.
                    ' For example, base inherited = {Read} and no advanced key gives one YES row
                    ' with no advanced matches.
                    If (blnBothModes Or blnInheritedMode) AndAlso PresentBaseInheritedPermissions.Count > 0 AndAlso Not blnInheritedAdded Then
                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                    End If
                    ' Both lists and the string are cleared before the not-inherited half, so that
                    ' half's row cannot carry the inherited half's advanced matches.
                    lstEqualPermissions.Clear()
                    lstOtherPermissions.Clear()
                    strAdvancedPermissions = String.Empty
                    ' The not-inherited half keys on the literal "$SuccessNI" and is gated on the
                    ' not-inherited base list instead of the inherited one.
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$SuccessNI") Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$SuccessNI", strAdvancedPermissions)
                        If Not String.IsNullOrEmpty(strAdvancedPermissions) Then
                            SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermissions, lstEqualPermissions, lstOtherPermissions)
                            If blnBothModes Or blnNotInheritedMode Then
                                If PresentBaseNotInheritedPermissions.Count > 0 OrElse lstEqualPermissions.Count > 0 Then
                                    ' Both base lists are always passed to the store call; the NO
                                    ' value and NOTINHERITED argument are what mark this as the
                                    ' not-inherited row.
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    blnNotInheritedAdded = True
                                End If
                            End If
                        End If
                    End If
                    ' Fallback for the not-inherited half, which writes from the base list alone
                    ' when no "$SuccessNI" advanced string was found.
                    If (blnBothModes Or blnNotInheritedMode) AndAlso PresentBaseNotInheritedPermissions.Count > 0 AndAlso Not blnNotInheritedAdded Then
                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                    End If
                ' Same two-half logic as SUCCESS, using the FAILURE and "$FailureNI" keys and the
                ' FAILURE_ONLY label.
                Case FAILURE
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & FAILURE) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & FAILURE, strAdvancedPermissions)
                        If Not String.IsNullOrEmpty(strAdvancedPermissions) Then
                            SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermissions, lstEqualPermissions, lstOtherPermissions)
                            If blnBothModes Or blnInheritedMode Then
                                If PresentBaseInheritedPermissions.Count > 0 OrElse lstEqualPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    blnInheritedAdded = True
                                End If
                            End If
                        End If
                    End If
                    ' Fallback for inherited failure rows, which runs only when a base permission
                    ' exists and no row was written above.
                    If (blnBothModes Or blnInheritedMode) AndAlso PresentBaseInheritedPermissions.Count > 0 AndAlso Not blnInheritedAdded Then
                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                    End If
                    lstEqualPermissions.Clear()
                    lstOtherPermissions.Clear()
                    strAdvancedPermissions = String.Empty
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$FailureNI") Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$FailureNI", strAdvancedPermissions)
                        If Not String.IsNullOrEmpty(strAdvancedPermissions) Then
                            SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermissions, lstEqualPermissions, lstOtherPermissions)
                            If blnBothModes Or blnNotInheritedMode Then
                                If PresentBaseNotInheritedPermissions.Count > 0 OrElse lstEqualPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    blnNotInheritedAdded = True
                                End If
                            End If
                        End If
                    End If
                    If (blnBothModes Or blnNotInheritedMode) AndAlso PresentBaseNotInheritedPermissions.Count > 0 AndAlso Not blnNotInheritedAdded Then
                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                    End If
                ' Same two-half logic again, using the ALL and "$ALLNI" keys and the ALL_ONLY
                ' label.
                Case ALL
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & ALL) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & ALL, strAdvancedPermissions)
                        If Not String.IsNullOrEmpty(strAdvancedPermissions) Then
                            SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermissions, lstEqualPermissions, lstOtherPermissions)
                            If blnBothModes Or blnInheritedMode Then
                                If PresentBaseInheritedPermissions.Count > 0 OrElse lstEqualPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    blnInheritedAdded = True
                                End If
                            End If
                        End If
                    End If
                    If (blnBothModes Or blnInheritedMode) AndAlso PresentBaseInheritedPermissions.Count > 0 AndAlso Not blnInheritedAdded Then
                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                    End If
                    lstEqualPermissions.Clear()
                    lstOtherPermissions.Clear()
                    strAdvancedPermissions = String.Empty
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$ALLNI") Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$ALLNI", strAdvancedPermissions)
                        If Not String.IsNullOrEmpty(strAdvancedPermissions) Then
                            SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancedPermissions, lstEqualPermissions, lstOtherPermissions)
                            If blnBothModes Or blnNotInheritedMode Then
                                If PresentBaseNotInheritedPermissions.Count > 0 OrElse lstEqualPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    blnNotInheritedAdded = True
                                End If
                            End If
                        End If
                    End If
                    ' Fallback for not-inherited combined rows, which uses the base list alone.
                    If (blnBothModes Or blnNotInheritedMode) AndAlso PresentBaseNotInheritedPermissions.Count > 0 AndAlso Not blnNotInheritedAdded Then
                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstEqualPermissions, lstOtherPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                    End If
            End Select
        Catch ex As Exception
            ' Exceptions are only logged. Any rows written before the failure stay written.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAuditAllAdvancedallPermissions")
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Checks that every listed share can have its permissions read. The arrays are parallel: entry
    ''' i of each holds one share's path, enumerate-subfolders flag, folder depth and domain. The
    ''' table names are saved in the fields first, and each share is then handed to
    ''' ValidateSubFolders.
    ''' </summary>
    Public Sub ValidateShareFolderPermissions(ByVal varShareFoldersList As Object(), ByVal varEnumShareFolderslevel As Object(), ByVal varSubFolderlevelList As Object(), ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList As Object(), ByRef ValidationStatus As Boolean)
        Dim strServerName As String = String.Empty
        Dim intIndex As Integer
        Try
            ' Sets the arrow cursor before the loop, which may take a long time.
            Cursor.Current = Cursors.Arrow
            m_TableName1 = strTableName1
            m_TableName2 = strTableName2
            ' Each element is read by the same index from all four arrays, so they must be at
            ' least as long as the range walked here.
            For intIndex = 0 To varShareFoldersList.GetUpperBound(0) - 1
                ' Checked before each share so a cancel requested during the previous share's walk
                ' stops the remaining ones.
                If blnReportCancelled Then
                    Exit For
                End If
                ' The server name is taken from the UNC path of the share and passed along with
                ' it.
                strServerName = GetServerNameFromUNCPath(CStr(varShareFoldersList(intIndex)))
                ' Each value is converted with CStr, CBool or CLng. An element that cannot be
                ' converted throws, which is caught below and ends the loop for the remaining
                ' shares.
                ValidateSubFolders(strServerName, CStr(varShareFoldersList(intIndex)), CBool(varEnumShareFolderslevel(intIndex)), CLng(varSubFolderlevelList(intIndex)), blnHideIdenticalPermissons, CStr(varShareDomainList(intIndex)), ValidationStatus)
            Next
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ValidateShareFoldersPermissions")
        End Try
    End Sub

    ''' <summary>
    ''' Chooses how deep to validate one share. A level of 0 means a depth-first walk, where the
    ''' enumerate flag decides whether to go below the first level of child folders. A positive
    ''' level gathers folders breadth-first to that depth and validates them one by one.
    ''' </summary>
    Public Function ValidateSubFolders(ByVal strServerName As String, ByVal strFolderPath As String, ByVal bEnumSubFolder As Boolean, ByVal lSubFolderLevel As Long, ByVal bhidesameperm As Boolean, ByVal DomainName As String, ByRef ValidationStatus As Boolean) As Boolean
        Dim lstSubFolders As New List(Of String)
        Dim blnResult As Boolean
        Dim strSubFolder As String
        ' With level 0 the root's child folders are always checked; with bEnumSubFolder True every
        ' deeper folder is checked as well.
        If lSubFolderLevel = 0 Then
            ProcessDirectoryForValidation(bEnumSubFolder, strFolderPath, strServerName, bhidesameperm, ValidationStatus)
        Else
            ' Folder-reading errors during gathering are logged and flagged by
            ' GetSubFoldersToLevel; whatever folders were listed are still validated below.
            GetSubFoldersToLevel(strFolderPath, lSubFolderLevel, lstSubFolders, ValidationStatus)
            For Each strSubFolder In lstSubFolders
                ' The status display is updated with each folder's last path component before that
                ' folder is checked.
                ShowStatus(mstrCurrentFolderPath, Path.GetFileName(strSubFolder), "", False)
                ' The list starts with the root folder, so any entry equal to mstrCurrentFolderPath
                ' is skipped here.
                If Not String.Equals(strSubFolder, mstrCurrentFolderPath) Then
                    ValidateFolderPathPermissions(strSubFolder, ValidationStatus, True)
                End If
            Next
        End If
        Return blnResult
    End Function

    ''' <summary>
    ''' Depth-first walk of one directory. Each child folder has its ACL read before its own
    ''' children are visited, and the walk recurses only when blnEnumSubFolder is True. Because each
    ''' recursive call has its own Try, an unreadable subtree is logged and its siblings are still
    ''' processed.
    ''' </summary>
    Public Sub ProcessDirectoryForValidation(ByVal blnEnumSubFolder As Boolean, ByVal targetDirectory As String, ByVal StrServerName As String, ByVal lbhidesamperm As Boolean, ByRef ValidationStatus As Boolean)
        Dim strDirectory As String
        Dim arrDirectories As String()
        Try
            ' The child list is read before the cancel check, so a folder whose children cannot be
            ' listed is reported even on the call that notices the cancel.
            arrDirectories = Directory.GetDirectories(targetDirectory)
            ' Any non-blank text in the cancel box counts as a cancel request. The flag is set for
            ' every level of the walk and for the callers' loops.
            If g_txtCancel IsNot Nothing AndAlso Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                blnReportCancelled = True
                Return
            End If
            ' Empty entries are skipped, and the cancel flag is checked again before each child
            ' folder.
            If arrDirectories IsNot Nothing Then
                For Each strDirectory In arrDirectories
                    If Not String.IsNullOrEmpty(strDirectory) Then
                        If blnReportCancelled Then
                            Exit For
                        End If
                        ShowStatus(mstrCurrentFolderPath, Path.GetFileName(strDirectory), String.Empty, False)
                        ' Errors here are handled inside ValidateFolderPathPermissions, so a
                        ' folder with an unreadable ACL does not stop the loop.
                        ValidateFolderPathPermissions(strDirectory, ValidationStatus, True)
                        ' Recursing with the same flag makes the walk cover the whole tree below
                        ' targetDirectory.
                        If blnEnumSubFolder Then
                            ProcessDirectoryForValidation(blnEnumSubFolder, strDirectory, StrServerName, lbhidesamperm, ValidationStatus)
                        End If
                    End If
                    If Err.Number <> 0 Then
                        ValidatorInfo.OpenValidatorStream.WriteLine("Processing folder path: " & strDirectory & " resulted in error " & Err.Description)
                        ValidationStatus = True
                    End If
                Next
            End If
        Catch ex As Exception
            ' A failure to list this directory's children is written to the validator stream and
            ' marks the validation as failed.
            If Err.Number <> 0 Then
                ValidatorInfo.OpenValidatorStream.WriteLine("Processing folder path: " & targetDirectory & " resulted in error " & Err.Description)
                ValidationStatus = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Tests one path by reading its access control list; the security object is dropped at once
    ''' because only success matters. Returns True when the read succeeds. On any exception it
    ''' returns False, logs the path and error to the validator stream and sets the status flag to
    ''' True.
    ''' </summary>
    Public Function ValidateFolderPathPermissions(ByVal SharepathToValidate As String, ByRef ValidatioStatus As Boolean, ByVal IsFolder As Boolean) As Boolean
        Dim dirSecurity As DirectorySecurity
        Dim fileSecurity As FileSecurity
        Dim blnResult As Boolean = False
        Try
            If IsFolder Then
                ' IsFolder selects between the directory and file ACL readers, so a wrong flag for
                ' the path type ends in the error branch.
                dirSecurity = Directory.GetAccessControl(SharepathToValidate)
                blnResult = True
                dirSecurity = Nothing
            Else
                fileSecurity = File.GetAccessControl(SharepathToValidate)
                blnResult = True
                fileSecurity = Nothing
            End If
        Catch ex As Exception
            ' The status flag is only ever set to True here, so one failing path is enough to mark
            ' the whole run.
            ValidatioStatus = True
            ValidatorInfo.OpenValidatorStream.WriteLine("Accessing path " & SharepathToValidate & " resulted in error :" & Err.Description)
            blnResult = False
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Lists folders breadth-first down to lLevel levels below strRootFolder, starting from a list
    ''' that holds only the root. Each pass reads the subdirectories of every folder found on the
    ''' previous pass. For example, with lLevel 2 the first pass reads the root's children and the
    ''' second reads their children.
    ''' </summary>
    Private Sub GetSubFoldersToLevel(ByVal strRootFolder As String, ByVal lLevel As Long, ByRef lstAllFolders As List(Of String), ByRef blnValidationStatus As Boolean)
        Dim lstFolders As New List(Of String)
        Dim lstCurrentLevel As New List(Of String)
        Dim lstNextLevel As List(Of String)
        Dim intLevel As Integer
        Dim strFolder As String
        Try
            ' The root is the first entry of the result list and also the whole first level to
            ' expand.
            lstFolders.Add(strRootFolder)
            lstCurrentLevel = lstFolders
            ' The loop runs lLevel times, each pass going one level deeper.
            For intLevel = 0 To CInt(lLevel - 1)
                ' A new list is made each pass, so each level is expanded from only the folders
                ' found on the pass before.
                lstNextLevel = New List(Of String)
                For Each strFolder In lstCurrentLevel
                    AddSubDirectories(strFolder, lstNextLevel, blnValidationStatus)
                Next
                ' The new level is given to CopyItems with the result list before it becomes the
                ' level to expand next.
                CopyItems(lstNextLevel, lstFolders)
                lstCurrentLevel = lstNextLevel
            Next
            ' The caller's list is replaced only when the walk finishes without an exception;
            ' otherwise the caller keeps the list it passed in.
            lstAllFolders = lstFolders
        Catch ex As Exception
            ' An exception here ends the gathering, is logged with the root path and marks
            ' validation as failed.
            blnValidationStatus = True
            ValidatorInfo.OpenValidatorStream.WriteLine("Accessing path " & strRootFolder & " resulted in error :" & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Adds every direct subdirectory of strFolder to the list. If the folder cannot be listed,
    ''' nothing is added, the error is logged and the status flag is set. The caller's loop then
    ''' continues with the other folders on that level.
    ''' </summary>
    Private Sub AddSubDirectories(ByVal strFolder As String, ByRef lstSubFolders As List(Of String), ByRef blnValidationStatus As Boolean)
        Dim strSubFolder As String
        Try
            ' Subdirectories read before an exception are added, but none after it.
            For Each strSubFolder In Directory.GetDirectories(strFolder)
                lstSubFolders.Add(strSubFolder)
            Next
        Catch ex As Exception
            ' Marks the run as failed without rethrowing, so one unreadable folder does not stop
            ' the breadth-first walk.
            blnValidationStatus = True
            ValidatorInfo.OpenValidatorStream.WriteLine("Accessing path " & strFolder & " resulted in error :" & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' File-level counterpart of ValidateShareFolderPermissions. It saves the table names, reads
    ''' the same four parallel arrays by index and hands each share to ValidateSubFilePermissions.
    ''' It neither checks the cancel flag nor changes the cursor.
    ''' </summary>
    Public Sub ValidateShareFilePermissions(ByVal varShareFoldersList As Object(), ByVal varEnumShareFolderslevel As Object(), ByVal varSubFolderlevelList As Object(), ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList As Object(), ByRef ValidiationStatus As Boolean)
        Dim strServerName As String = String.Empty
        Dim intIndex As Integer
        Try
            m_TableName1 = strTableName1
            m_TableName2 = strTableName2
            ' As in the folder version, each index is read from all four arrays, which must line
            ' up.
            For intIndex = 0 To varShareFoldersList.GetUpperBound(0) - 1
                strServerName = GetServerNameFromUNCPath(CStr(varShareFoldersList(intIndex)))
                ' A conversion failure on any element throws, is logged below and ends the loop
                ' for the remaining shares.
                ValidateSubFilePermissions(strServerName, CStr(varShareFoldersList(intIndex)), CBool(varEnumShareFolderslevel(intIndex)), CLng(varSubFolderlevelList(intIndex)), blnHideIdenticalPermissons, CStr(varShareDomainList(intIndex)), ValidiationStatus)
            Next
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ValidateShareFilePermissions")
        End Try
    End Sub
End Class
