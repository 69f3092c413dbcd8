' Builds the rows of an audit-all built-in report for one principal SID on one folder or share
' item. SearchAllItemsForAuditAllPrincipalPermissions reads the basic audit permissions for the
' SID from one dictionary and splits them into inherited and not-inherited lists for each
' requested audit type. It then passes those lists to
' SearchAllItemsForAuditAllAdvancedPermissions, which looks up the advanced entries in a second
' dictionary, expands them through SearchForAllEqualityPermissions and writes rows with
' StoreSearchPermissionsCompacted1. SearchForAuditAllAdvancedPermissions does the same advanced
' step but handles only the success and failure types. Both dictionaries are keyed by the SID
' joined to the audit-type constant, with NOTINHERITED appended for not-inherited entries, and
' Me.AuditReportInfoSelection.InheritanceMode decides which of the two row kinds may be written.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security
Imports System.Security.AccessControl
Imports System.Windows.Forms
Imports ARKWECommon.NativeMethods
Imports System.ServiceProcess
Imports ARKWECommon
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports WindowsInstaller


Partial Public Class BuiltinReports

#Region "CONSTANTS"



#End Region

    ''' <summary>
    ''' For one SID and one audit type (SUCCESS or FAILURE), this writes at most one inherited row
    ''' and at most one not-inherited row through StoreSearchPermissionsCompacted1. Each row joins
    ''' the caller's basic-permission lists with the advanced permissions found under the SID's key
    ''' in HoldingAdvancePerms. The location arguments and the two extra-permission lists are passed
    ''' unchanged into every store call.
    ''' </summary>
    Public Function SearchForAuditAllAdvancedPermissions(ByVal PresentBaseInheritedPermissions As List(Of String), ByVal PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), ByVal Username As String, ByVal strFolderPath As String, ByVal strCurrentSID As String, ByVal InheritanceType As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ItemObejectType As String, ByVal PresentBaseInheritedExtraPermisions As List(Of String), ByVal PresentBaseNotInheritedExtraPermisions As List(Of String)) As Boolean

        ' SearchForAllEqualityPermissions fills these two lists. The inherited section uses them
        ' first, and the not-inherited section reuses them after they are cleared further down.
        Dim EqualityBaseInheritedSuccessAdvancedPermissions As New List(Of String)
        Dim EqualityBaseInheritedFailureAdvancedPermissions As New List(Of String)

        Dim HoldingPerm As String = String.Empty

        ' Each flag records that a section has already stored a row from the advanced lookup, so
        ' that section's basic-only fallback does not store a second row. In the FAILURE case
        ' these same flags are used even though their names say Success.
        Dim PrintBaseInheritedSuccess As Boolean = False
        Dim PrintBaseNotInheritedSuccess As Boolean = False

        ' At most one of these flags becomes true. If InheritanceMode is none of All, Inherit or
        ' NotInherit, every flag stays false and no row is stored for any audit type.
        Dim IsAllInheritance As Boolean = False
        Dim IsInherited As Boolean = False
        Dim IsNotInherited As Boolean = False

        Try

            If Me.AuditReportInfoSelection.InheritanceMode = BuiltReportInheritanceMode.All Then
                IsAllInheritance = True
            ElseIf Me.AuditReportInfoSelection.InheritanceMode = BuiltReportInheritanceMode.Inherit Then
                IsInherited = True
            ElseIf Me.AuditReportInfoSelection.InheritanceMode = BuiltReportInheritanceMode.NotInherit Then
                IsNotInherited = True
            End If

            ' Only SUCCESS and FAILURE have a case here, so any other InheritanceType stores
            ' nothing. Each case runs the inherited section first and then the not-inherited
            ' section, and both sections follow the same lookup, store and fallback pattern.
            Select Case InheritanceType

                Case SUCCESS
                    ' The inherited advanced entry is keyed by the SID followed directly by
                    ' SUCCESS, with no separator. A missing key skips the advanced store and
                    ' leaves the decision to the fallback below.
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & SUCCESS) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & SUCCESS, HoldingPerm)

                        ' An empty stored value skips the equality search, so both equality lists
                        ' stay empty and only the fallback can still write the inherited row.
                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            ' The search receives the class-level AdvancedPermissions together
                            ' with this SID and the stored string, and it writes its results into
                            ' the two local lists. Only the first list's count is checked below.
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            If IsInherited = True Or IsAllInheritance = True Then
                                ' A row is written when either basic inherited permissions exist
                                ' or the equality search produced entries in its first list. This
                                ' means an item can get an advanced-only row even when the basic
                                ' inherited list is empty.
                                If PresentBaseInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    ' SUCCESS_ONLY, YES and "I" mark this as an inherited success
                                    ' row. The same argument pattern, with NO and NOTINHERITED,
                                    ' marks the not-inherited rows below.
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseInheritedSuccess = True
                                End If
                            End If
                        End If
                    End If

                    ' The fallback writes a basic-only inherited row. It can run only when the
                    ' advanced store above did not, which happens when the key is missing or its
                    ' value is empty, because with a non-empty value and a non-empty basic list
                    ' the store above has already run. The equality lists are therefore still
                    ' empty here. Example: mode Inherit, basic inherited list containing Read, no
                    ' SID&SUCCESS key → one row stored here with empty advanced lists.
                    If IsInherited = True Or IsAllInheritance = True Then
                        If PresentBaseInheritedPermissions.Count > 0 AndAlso PrintBaseInheritedSuccess = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If


                    ' Clearing keeps the inherited lookup's results out of the not-inherited store
                    ' calls, which receive these same two lists. Resetting HoldingPerm drops the
                    ' previous value before the next lookup.
                    EqualityBaseInheritedSuccessAdvancedPermissions.Clear()
                    EqualityBaseInheritedFailureAdvancedPermissions.Clear()
                    HoldingPerm = String.Empty
                    ' The not-inherited advanced entry uses the same key with NOTINHERITED
                    ' appended, for example SID & SUCCESS & NOTINHERITED.
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & SUCCESS & NOTINHERITED) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & SUCCESS & NOTINHERITED, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            ' Not-inherited rows are allowed only in All or NotInherit mode. In
                            ' Inherit mode this section and its fallback are both skipped, even
                            ' when the dictionary holds a value.
                            If IsAllInheritance = True Or IsNotInherited = True Then
                                ' The condition mirrors the inherited one, but it tests the
                                ' not-inherited basic list. The equality check still uses the
                                ' first output list.
                                If PresentBaseNotInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseNotInheritedSuccess = True
                                End If
                            End If
                        End If
                    End If

                    ' This is the basic-only not-inherited fallback. Like the inherited one, it
                    ' runs only when no advanced value was found, so it stores the caller's
                    ' not-inherited list with empty equality lists.
                    If IsAllInheritance = True Or IsNotInherited = True Then
                        If PresentBaseNotInheritedPermissions.Count > 0 AndAlso PrintBaseNotInheritedSuccess = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

                ' This case mirrors SUCCESS, using FAILURE keys and the FAILURE_ONLY marker. It
                ' also reuses the equality lists and flags from above, which are still in their
                ' initial state because only one case runs per call.
                Case FAILURE
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & FAILURE) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & FAILURE, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            If IsInherited = True Or IsAllInheritance = True Then
                                ' The first equality list is tested here as well, the same as in
                                ' the success branch.
                                If PresentBaseInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseInheritedSuccess = True
                                End If
                            End If
                        End If
                    End If

                    If IsInherited = True Or IsAllInheritance = True Then
                        ' This fallback writes an inherited failure row from the basic list alone
                        ' when no advanced failure value was found for the SID.
                        If PresentBaseInheritedPermissions.Count > 0 AndAlso PrintBaseInheritedSuccess = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

                    ' Clearing keeps the inherited failure lookup's results out of the
                    ' not-inherited failure row.
                    EqualityBaseInheritedSuccessAdvancedPermissions.Clear()
                    EqualityBaseInheritedFailureAdvancedPermissions.Clear()
                    HoldingPerm = String.Empty
                    ' The key is the SID, then FAILURE, then NOTINHERITED, with no separators.
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & FAILURE & NOTINHERITED) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & FAILURE & NOTINHERITED, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            If IsAllInheritance = True Or IsNotInherited = True Then
                                If PresentBaseNotInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseNotInheritedSuccess = True
                                End If
                            End If
                        End If
                    End If

                    ' This fallback writes a basic-only not-inherited failure row in All or
                    ' NotInherit mode when no advanced value was stored.
                    If IsAllInheritance = True Or IsNotInherited = True Then
                        If PresentBaseNotInheritedPermissions.Count > 0 AndAlso PrintBaseNotInheritedSuccess = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

            End Select

        Catch ex As Exception
            ' Any exception ends the method at that point. It is logged by error number and
            ' description, and rows already stored earlier in the call stay written. Nothing is
            ' rethrown, so the caller cannot tell the call failed.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAuditallAdvancedPermissions")
        End Try

    End Function

    ''' <summary>
    ''' Entry point for one principal. For each audit type whose flag is set (success, then failure,
    ''' then all), it builds deduplicated inherited and not-inherited basic-permission lists from
    ''' ExistingBasicPermDict. It then hands those lists to
    ''' SearchAllItemsForAuditAllAdvancedPermissions with the matching type constant. The flags are
    ''' independent, so one call can produce rows for up to three audit types.
    ''' </summary>
    Public Function SearchAllItemsForAuditAllPrincipalPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), ByVal IsSuccess As Boolean, ByVal IsFailure As Boolean, ByVal SearchObjectSID As String, ByVal strUserName As String, ByVal strFolderpath As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal objectType As String, ByVal IsAll As Boolean) As Boolean
        Dim HoldingPerm As String = String.Empty
        ' These lists collect basic permission names with no duplicates. The failure pair is also
        ' reused for the ALL type after being cleared.
        Dim HoldingInheritedSuccess As New List(Of String)
        Dim HoldingNotInheritedSuccess As New List(Of String)
        Dim HoldingInheritedFailure As New List(Of String)
        Dim HoldingNotInheritedFailure As New List(Of String)
        Dim SepBasicPerms As New List(Of String)
        ' These lists are passed as the extra-permission arguments to the advanced step. This
        ' method adds nothing to them.
        Dim NotPrintBaseNotInheritedSuccess As New List(Of String)
        Dim NotPrintBaseInheritedFailure As New List(Of String)
        Dim NotPrintBaseNotInheritedFailure As New List(Of String)
        Dim PrintBaseNotInheritedFailure As New List(Of String)
        Try
            'GET EXISTING PERMISSIONS
            If Not String.IsNullOrEmpty(SearchObjectSID) Then
                'SUCCESS
                If (IsSuccess) Then
                    ' Basic success entries use the key SID & SUCCESS. The value is one string
                    ' that GetSeperatedBasicPermissions splits into individual permission names.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & SUCCESS) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & SUCCESS, HoldingPerm)
                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Dim SepBasPerms As New List(Of String)
                            SepBasPerms = GetSeperatedBasicPermissions(HoldingPerm)
                            ' The IsBasicPermission check decides for the whole split list at
                            ' once. If it fails, no permission from this entry is added and the
                            ' inherited success list stays empty.
                            If IsBasicPermission(SepBasPerms) Then
                                For Each perm As String In SepBasPerms
                                    ' The Contains check keeps each permission name in the list
                                    ' only once, even if the stored string repeats it.
                                    If Not HoldingInheritedSuccess.Contains(perm) Then
                                        HoldingInheritedSuccess.Add(perm)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' HoldingPerm is reset before the not-inherited lookup so the inherited value
                    ' is not read again if the key is missing.
                    HoldingPerm = String.Empty
                    ' Not-inherited basic entries use the same key with NOTINHERITED appended.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & SUCCESS & NOTINHERITED) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & SUCCESS & NOTINHERITED, HoldingPerm)
                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Dim SepBasPerms As New List(Of String)
                            SepBasPerms = GetSeperatedBasicPermissions(HoldingPerm)
                            If IsBasicPermission(SepBasPerms) Then
                                For Each perm As String In SepBasPerms
                                    If Not HoldingNotInheritedSuccess.Contains(perm) Then
                                        HoldingNotInheritedSuccess.Add(perm)
                                    End If
                                Next
                            End If
                        End If
                    End If


                    ' The two success lists and the advanced dictionary go to the advanced step
                    ' with SUCCESS. That step decides which inherited and not-inherited rows the
                    ' report mode allows.
                    Call SearchAllItemsForAuditAllAdvancedPermissions(HoldingInheritedSuccess, HoldingNotInheritedSuccess, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, SUCCESS, strShareName, strShareFolderName, strServerName, objectType, NotPrintBaseInheritedFailure, NotPrintBaseNotInheritedSuccess)

                End If

                'FAILURE
                If (IsFailure) Then
                    ' Clearing first makes the failure lists start empty whether or not earlier
                    ' branches ran.
                    HoldingInheritedFailure.Clear()
                    HoldingNotInheritedFailure.Clear()
                    ' This reads the inherited failure entry under SID & FAILURE and splits it the
                    ' same way as the success entry.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & FAILURE) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & FAILURE, HoldingPerm)
                        Dim SepBasPerms As New List(Of String)
                        SepBasPerms = GetSeperatedBasicPermissions(HoldingPerm)
                        If IsBasicPermission(SepBasPerms) Then
                            For Each perm As String In SepBasPerms
                                If Not HoldingInheritedFailure.Contains(perm) Then
                                    HoldingInheritedFailure.Add(perm)
                                End If
                            Next
                        End If
                    End If
                    HoldingPerm = String.Empty
                    ' This reads the not-inherited failure entry under SID & FAILURE &
                    ' NOTINHERITED.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & FAILURE & NOTINHERITED) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & FAILURE & NOTINHERITED, HoldingPerm)
                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Dim SepBasPerms As New List(Of String)
                            SepBasPerms = GetSeperatedBasicPermissions(HoldingPerm)
                            If IsBasicPermission(SepBasPerms) Then
                                For Each perm As String In SepBasPerms
                                    If Not HoldingNotInheritedFailure.Contains(perm) Then
                                        HoldingNotInheritedFailure.Add(perm)
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' The failure call and the ALL call below share the same two extra-permission
                    ' lists.
                    Call SearchAllItemsForAuditAllAdvancedPermissions(HoldingInheritedFailure, HoldingNotInheritedFailure, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, FAILURE, strShareName, strShareFolderName, strServerName, objectType, NotPrintBaseNotInheritedFailure, PrintBaseNotInheritedFailure)

                End If


                'ALL 
                If (IsAll) Then
                    ' The ALL type reuses the failure lists, so they must be cleared here. Without
                    ' the clear, a principal with Write under FAILURE and Read under ALL would get
                    ' an ALL row listing both permissions.
                    HoldingInheritedFailure.Clear()
                    HoldingNotInheritedFailure.Clear()
                    ' Inherited ALL entries are keyed SID & ALL.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALL) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALL, HoldingPerm)
                        Dim SepBasPerms As New List(Of String)
                        SepBasPerms = GetSeperatedBasicPermissions(HoldingPerm)
                        If IsBasicPermission(SepBasPerms) Then
                            For Each perm As String In SepBasPerms
                                If Not HoldingInheritedFailure.Contains(perm) Then
                                    HoldingInheritedFailure.Add(perm)
                                End If
                            Next
                        End If
                    End If
                    HoldingPerm = String.Empty
                    ' Not-inherited ALL entries are keyed SID & ALL & NOTINHERITED.
                    If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALL & NOTINHERITED) Then
                        ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALL & NOTINHERITED, HoldingPerm)
                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Dim SepBasPerms As New List(Of String)
                            SepBasPerms = GetSeperatedBasicPermissions(HoldingPerm)
                            If IsBasicPermission(SepBasPerms) Then
                                For Each perm As String In SepBasPerms
                                    If Not HoldingNotInheritedFailure.Contains(perm) Then
                                        HoldingNotInheritedFailure.Add(perm)
                                    End If
                                Next
                            End If
                        End If
                    End If


                    ' The ALL constant passed here selects the ALL case in the advanced step,
                    ' which writes rows marked ALL_ONLY.
                    Call SearchAllItemsForAuditAllAdvancedPermissions(HoldingInheritedFailure, HoldingNotInheritedFailure, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALL, strShareName, strShareFolderName, strServerName, objectType, NotPrintBaseNotInheritedFailure, PrintBaseNotInheritedFailure)

                End If

            End If

        Catch ex As Exception
            ' Errors are logged under the label SearchAllItemsForPrincipalPermissions, which is
            ' the text to search for in the log. An exception in one audit type skips any types
            ' that come after it.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForPrincipalPermissions")
        End Try
    End Function

    ''' <summary>
    ''' Writes report rows for one SID and one audit type (SUCCESS, FAILURE or ALL). Each row joins
    ''' the caller's basic lists with the advanced permissions found in HoldingAdvancePerms. For
    ''' each type it writes at most one inherited row and at most one not-inherited row, choosing
    ''' between an advanced store and a basic-only fallback.
    ''' </summary>
    Public Function SearchAllItemsForAuditAllAdvancedPermissions(ByVal PresentBaseInheritedPermissions As List(Of String), ByVal PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), ByVal Username As String, ByVal strFolderPath As String, ByVal strCurrentSID As String, ByVal InheritanceType As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ObjectType As String, ByVal PresentBaseInheritedExtraPermisions As List(Of String), ByVal PresentBaseNotInheritedExtraPermisions As List(Of String)) As Boolean

        Dim EqualityBaseInheritedSuccessAdvancedPermissions As New List(Of String)
        Dim EqualityBaseInheritedFailureAdvancedPermissions As New List(Of String)

        Dim HoldingPerm As String = String.Empty

        ' Despite the Failure in their names, these flags guard the fallback rows in all three
        ' cases. Each flag is set only by the advanced store of its own section.
        Dim PrintBaseInheritedFailure As Boolean = False
        Dim PrintBaseNotInheritedFailure As Boolean = False

        ' InheritanceMode is read once per call. If it matches none of the three modes, nothing is
        ' stored.
        Dim IsAllInheritance As Boolean = False
        Dim IsInherited As Boolean = False
        Dim IsNotInherited As Boolean = False

        Try

            If Me.AuditReportInfoSelection.InheritanceMode = BuiltReportInheritanceMode.All Then
                IsAllInheritance = True
            ElseIf Me.AuditReportInfoSelection.InheritanceMode = BuiltReportInheritanceMode.Inherit Then
                IsInherited = True
            ElseIf Me.AuditReportInfoSelection.InheritanceMode = BuiltReportInheritanceMode.NotInherit Then
                IsNotInherited = True
            End If

            ' This has the same case structure as SearchForAuditAllAdvancedPermissions, plus an
            ' ALL case. Any other type string matches no case and stores nothing.
            Select Case InheritanceType
                Case SUCCESS
                    ' The inherited success entry is looked up under SID & SUCCESS. An empty or
                    ' missing value leaves the equality lists empty for the store calls that
                    ' follow.
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & SUCCESS) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & SUCCESS, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            If IsInherited = True Or IsAllInheritance = True Then
                                ' A row is written when either basic inherited permissions exist
                                ' or the equality search produced entries in its first list.
                                If PresentBaseInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseInheritedFailure = True
                                End If
                            End If
                        End If
                    End If

                    If IsInherited = True Or IsAllInheritance = True Then
                        ' This is the basic-only inherited fallback. It can run only when no
                        ' advanced value was found, because otherwise a non-empty basic list would
                        ' already have triggered the store above.
                        If PresentBaseInheritedPermissions.Count > 0 AndAlso PrintBaseInheritedFailure = False AndAlso PrintBaseInheritedFailure = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

                    ' Clearing stops the inherited lookup's results from reaching the
                    ' not-inherited store calls.
                    EqualityBaseInheritedSuccessAdvancedPermissions.Clear()
                    EqualityBaseInheritedFailureAdvancedPermissions.Clear()
                    HoldingPerm = String.Empty
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & SUCCESS & NOTINHERITED) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & SUCCESS & NOTINHERITED, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            ' Not-inherited rows are written only in All or NotInherit mode.
                            If IsAllInheritance = True Or IsNotInherited = True Then
                                If PresentBaseNotInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseNotInheritedFailure = True
                                End If
                            End If
                        End If
                    End If

                    If IsAllInheritance = True Or IsNotInherited = True Then
                        ' This fallback writes the caller's not-inherited list with empty equality
                        ' lists when no advanced not-inherited success value was stored.
                        If PresentBaseNotInheritedPermissions.Count > 0 AndAlso PrintBaseNotInheritedFailure = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, SUCCESS_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

                ' FAILURE mirrors SUCCESS, using FAILURE keys and FAILURE_ONLY rows.
                Case FAILURE
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & FAILURE) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & FAILURE, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            If IsInherited = True Or IsAllInheritance = True Then
                                If PresentBaseInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseInheritedFailure = True
                                End If
                            End If
                        End If
                    End If

                    If IsInherited = True Or IsAllInheritance = True Then
                        ' This writes an inherited failure row from basic permissions alone when
                        ' no advanced failure entry produced one.
                        If PresentBaseInheritedPermissions.Count > 0 AndAlso PrintBaseInheritedFailure = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

                    ' Clearing keeps the two failure sections separate.
                    EqualityBaseInheritedSuccessAdvancedPermissions.Clear()
                    EqualityBaseInheritedFailureAdvancedPermissions.Clear()
                    HoldingPerm = String.Empty
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & FAILURE & NOTINHERITED) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & FAILURE & NOTINHERITED, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            If IsAllInheritance = True Or IsNotInherited = True Then
                                If PresentBaseNotInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseNotInheritedFailure = True
                                End If
                            End If
                        End If
                    End If

                    If IsAllInheritance = True Or IsNotInherited = True Then
                        ' This writes a basic-only not-inherited failure row when the advanced
                        ' lookup stored nothing.
                        If PresentBaseNotInheritedPermissions.Count > 0 AndAlso PrintBaseNotInheritedFailure = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, FAILURE_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

                ' ALL uses keys built from the ALL constant and marks its rows ALL_ONLY. Otherwise
                ' it follows the same inherited-then-not-inherited pattern.
                Case ALL
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & ALL) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & ALL, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            ' In Inherit or All mode, an ALL row is written when basic inherited
                            ' permissions or equality results exist.
                            If IsInherited = True Or IsAllInheritance = True Then
                                If PresentBaseInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseInheritedFailure = True
                                End If
                            End If
                        End If
                    End If


                    If IsInherited = True Or IsAllInheritance = True Then
                        ' This fallback writes an inherited ALL row from the basic list when no
                        ' advanced ALL value was found for the SID.
                        If PresentBaseInheritedPermissions.Count > 0 AndAlso PrintBaseInheritedFailure = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

                    ' Clearing keeps the inherited ALL results out of the not-inherited ALL row.
                    EqualityBaseInheritedSuccessAdvancedPermissions.Clear()
                    EqualityBaseInheritedFailureAdvancedPermissions.Clear()
                    HoldingPerm = String.Empty
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & ALL & NOTINHERITED) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & ALL & NOTINHERITED, HoldingPerm)

                        If Not String.IsNullOrEmpty(HoldingPerm) Then
                            Me.SearchForAllEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, HoldingPerm, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions)
                            If IsAllInheritance = True Or IsNotInherited = True Then
                                ' The not-inherited basic list or the first equality list must be
                                ' non-empty for an advanced not-inherited ALL row to be written.
                                If PresentBaseNotInheritedPermissions.Count > 0 OrElse EqualityBaseInheritedSuccessAdvancedPermissions.Count > 0 Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                                    PrintBaseNotInheritedFailure = True
                                End If
                            End If
                        End If
                    End If


                    If IsAllInheritance = True Or IsNotInherited = True Then
                        ' This is the basic-only not-inherited ALL fallback, with at most one such
                        ' row per call.
                        If PresentBaseNotInheritedPermissions.Count > 0 AndAlso PrintBaseNotInheritedFailure = False Then
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, EqualityBaseInheritedSuccessAdvancedPermissions, EqualityBaseInheritedFailureAdvancedPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALL_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, True)
                        End If
                    End If

            End Select


        Catch ex As Exception
            ' Errors are logged under the label SearchAlItemsForAlAdvancedPermissions. Rows stored
            ' before the exception remain, and the caller is not told that the call failed.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAlItemsForAlAdvancedPermissions")
        End Try

    End Function

End Class
