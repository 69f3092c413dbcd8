' Turns the permission strings stored per SID in a basic dictionary and an advanced dictionary
' into report rows for one principal, in two parallel sets of functions. A principal-level
' function walks the requested ACE types, gathers the basic rights under the inherited and
' explicit keys into distinct lists, and hands them to an advanced pass, then to
' SearchAllItemsForAllFullControlPermissions. The advanced pass reads the class-level
' InheritanceMode to decide which rows may be written. It matches the advanced entry against
' AdvancedPermissions and writes through StoreSearchPermissionsCompacted1, or falls back to a row
' with only the basic rights. Each function catches its own exceptions and sends them to
' mGlob.WriteToLog, and none of the four assigns its Boolean result.
Imports System.Management
Imports System.Security.Principal
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports Microsoft.VisualBasic.FileIO
Imports System.DirectoryServices
Imports ARKWECommon

Partial Public Class BuiltinReports

    ' <summary>
    ' Dictionary keys are a SID followed by one of these suffixes. For a SID S, S$Allow and S$Deny
    ' hold the inherited entries, and S$AllowNI and S$DenyNI (the suffix followed by NOTINHERITED)
    ' hold the explicit ones. The basic and the advanced dictionaries use the same keys.
    ' </summary>
    ' <summary>
    ' The "$AllowNI" and "$DenyNI" keys are written as literals below rather than built from
    ' ALLOW, DENY and this constant, so changing any of the three does not change them.
    ' </summary>
    ' <summary>
    ' These fill the inherited column of a written row: YES always goes with the literal "I", and
    ' NO always goes with NOTINHERITED.
    ' </summary>
    ' <summary>
    ' These are the values expected in Acetypes and InheritanceType. Any other string matches no
    ' Case and is skipped without a log entry.
    ' </summary>
    ''' <summary>
    ''' For each ACE type in Acetypes, this collects the basic rights SearchObjectSID holds under
    ''' the inherited and explicit keys. It then hands them to the advanced pass and, after it, to
    ''' the full-control pass. The result is never assigned, so callers always receive False.
    ''' </summary>
    Public Function SearchEntriesForAllPrincipalPermissions1(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), Acetypes As List(Of String), SearchObjectSID As String, strUserName As String, strFolderpath As String, PrincipalobjectType As String, strFoldername As String, strShareFolderName As String, strServerName As String, ItemObjectType As String, IsBasic As Boolean) As Boolean
        Dim strvalue As String = String.Empty
        ' These four advanced lists go to the advanced pass as its extra-permission arguments.
        ' Nothing in this function adds to them, so they arrive empty unless the callee fills
        ' them.
        Dim lstAllowAdvancedPermissionsInherited As New List(Of String)
        Dim lstAllowAdvancedPermissionsNotInherited As New List(Of String)
        Dim lstDenyAdvancedPermissionsInherited As New List(Of String)
        Dim lstDenyAdvancedPermissionsNotInherited As New List(Of String)
        ' The basic lists are declared outside the ACE-type loop, so they keep their contents from
        ' one Acetypes entry to the next. Contains keeps each list distinct when an ACE type
        ' appears twice.
        Dim lstAllowBasicPermissionsInherited As New List(Of String)
        Dim lstAllowBasicPermissionsNotInherited As New List(Of String)
        Dim lstDenyBasicPermissionsInherited As New List(Of String)
        Dim lstDenyBasicPermissionsNotInherited As New List(Of String)
        Dim lstBasicPermissions As New List(Of String)
        Try
            ' Each entry is handled on its own and in list order. For example, {ALLOW_ONLY,
            ' DENY_ONLY} makes the allow advanced and full-control passes run before the deny
            ' ones.
            For Each strAcetype As String In Acetypes
                Dim Existingvalue1 As String = String.Empty
                ' The SID is checked once per ACE-type entry. An empty SID skips every lookup for
                ' that entry but does not leave the loop.
                If Not String.IsNullOrEmpty(SearchObjectSID) Then
                    Select Case strAcetype
                        Case ALLOW_ONLY
                            ' When the key is missing, the inherited list is left as it was. The
                            ' advanced and full-control passes below still run, so they see an
                            ' empty list rather than being skipped.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALLOW, Existingvalue1)
                                If Not String.IsNullOrEmpty(Existingvalue1) Then
                                    Dim lstForBasicPermsInheritedAllow As New List(Of String)
                                    ' GetSeperatedBasicPermissions splits the stored string into
                                    ' single rights. IsBasicPermission then accepts or rejects the
                                    ' list as a whole, so either every right is added or none is.
                                    lstForBasicPermsInheritedAllow = GetSeperatedBasicPermissions(Existingvalue1)
                                    If IsBasicPermission(lstForBasicPermsInheritedAllow) Then
                                        For Each strBasicInheritedAcePerm In lstForBasicPermsInheritedAllow
                                            ' Contains guards the add so a right stored twice
                                            ' under the key appears once in the list handed on.
                                            If Not lstAllowBasicPermissionsInherited.Contains(strBasicInheritedAcePerm) Then
                                                lstAllowBasicPermissionsInherited.Add(strBasicInheritedAcePerm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            'Allow Special not inherited
                            Existingvalue1 = String.Empty
                            ' Only the explicit allow list is cleared before refilling. The
                            ' inherited allow list and both deny lists keep entries from any
                            ' earlier iteration with the same ACE type.
                            lstAllowBasicPermissionsNotInherited.Clear()
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$AllowNI") Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$AllowNI", Existingvalue1)
                                If Not String.IsNullOrEmpty(Existingvalue1) Then
                                    Dim lstForBasicPermsNotInheritedAllow As New List(Of String)
                                    lstForBasicPermsNotInheritedAllow = GetSeperatedBasicPermissions(Existingvalue1)
                                    If IsBasicPermission(lstForBasicPermsNotInheritedAllow) Then
                                        For Each strBasicNotInheritedAcePerm In lstForBasicPermsNotInheritedAllow
                                            If Not lstAllowBasicPermissionsNotInherited.Contains(strBasicNotInheritedAcePerm) Then
                                                lstAllowBasicPermissionsNotInherited.Add(strBasicNotInheritedAcePerm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' The advanced pass runs before the full-control pass. It gets the two
                            ' allow lists just built, along with the advanced dictionary it
                            ' searches under the same SID.
                            SearchForAllAdvancedPermissions(lstAllowBasicPermissionsInherited, lstAllowBasicPermissionsNotInherited, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, lstAllowAdvancedPermissionsInherited, lstAllowAdvancedPermissionsNotInherited, IsBasic)
                            ' The full-control pass gets both dictionaries rather than the lists
                            ' built above, so it reads the stored values itself.
                            SearchAllItemsForAllFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, IsBasic)
                        Case DENY_ONLY
                            'Deny Special Inherited
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & DENY, Existingvalue1)
                                If Not String.IsNullOrEmpty(Existingvalue1) Then
                                    Dim lstForBasicPermsInheritedDeny As New List(Of String)
                                    lstForBasicPermsInheritedDeny = GetSeperatedBasicPermissions(Existingvalue1)
                                    If IsBasicPermission(lstForBasicPermsInheritedDeny) Then
                                        For Each strBasicInheritedDenyAce In lstForBasicPermsInheritedDeny
                                            If Not lstDenyBasicPermissionsInherited.Contains(strBasicInheritedDenyAce) Then
                                                lstDenyBasicPermissionsInherited.Add(strBasicInheritedDenyAce)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            'Deny Special Not Inherited
                            Existingvalue1 = String.Empty
                            ' Unlike the explicit allow list, the explicit deny list is not
                            ' cleared first, so a repeated DENY_ONLY entry adds only rights not
                            ' already present.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$DenyNI") Then 'Deny Permissions Special Folder ONLY
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$DenyNI", Existingvalue1)
                                If Not String.IsNullOrEmpty(Existingvalue1) Then
                                    Dim lstForBasicPermsNotInheritedDeny As New List(Of String)
                                    lstForBasicPermsNotInheritedDeny = GetSeperatedBasicPermissions(Existingvalue1)
                                    If IsBasicPermission(lstForBasicPermsNotInheritedDeny) Then
                                        For Each strBasicNotInheritedDenyAce In lstForBasicPermsNotInheritedDeny
                                            If Not lstDenyBasicPermissionsNotInherited.Contains(strBasicNotInheritedDenyAce) Then
                                                lstDenyBasicPermissionsNotInherited.Add(strBasicNotInheritedDenyAce)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' The deny lists go to the advanced pass with DENY_ONLY, which selects
                            ' its deny branch and the deny keys of the advanced dictionary.
                            SearchForAllAdvancedPermissions(lstDenyBasicPermissionsInherited, lstDenyBasicPermissionsNotInherited, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, lstDenyAdvancedPermissionsInherited, lstDenyAdvancedPermissionsNotInherited, IsBasic)
                            SearchAllItemsForAllFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, IsBasic)
                    End Select
                Else
                    ' One log line is written per ACE-type entry when the SID is empty. For
                    ' example, two entries in Acetypes give two identical log lines and no rows.
                    mGlob.WriteToLog(Err.Number, "Unable to translate SID", "Built-in Reports", "SearchEntriesForPrincipalPermissions")
                End If
            Next
        Catch EX As Exception
            ' An exception ends the loop, so any ACE types after the failing one are not
            ' processed. The log entry names the method without its numeric suffix.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchEntriesForAllPrincipalPermissions")
        End Try
    End Function
    ''' <summary>
    ''' Writes at most one inherited row and one explicit row for the given ACE type. Each row is
    ''' written either by the advanced path or by a basic-only fallback, and the choice is governed
    ''' by InheritanceMode, IsBasic and whether anything was found. The result is never assigned, so
    ''' callers always receive False.
    ''' </summary>
    Public Function SearchForAllAdvancedPermissions1(ByVal PresentBaseInheritedPermissions As List(Of String), ByVal PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), ByVal strUsername As String, ByVal strFolderPath As String, ByVal strCurrentSID As String, ByVal InheritanceType As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ItemObejectType As String, ByVal PresentBaseInheritedExtraPermisions As List(Of String), ByVal PresentBaseNotInheritedExtraPermisions As List(Of String), ByVal IsBasic As Boolean) As Boolean
        ' This list and the next are handed to SearchForAllEqualityPermissions and then to every
        ' store call. The Count of this one decides whether an advanced row is written even when
        ' the basic list is empty.
        Dim lstAdanvancedFSPermissions As List(Of String) = New List(Of String)
        Dim lstAvailableAdvancedFSPermissions As New List(Of String)
        Dim strvalue As String = String.Empty
        ' These flags record that the advanced path already wrote a row, so the fallback below
        ' does not write a second row for the same inheritance column.
        Dim AllowedInheritedFlag As Boolean = False
        Dim AllowedNonInheritedFlag As Boolean = False

        Dim blnInheritedFlag As Boolean = False
        Dim blnNotInheritedFlag As Boolean = False
        Dim blnMorePresentPerms As Boolean = False
        Try

            ' InheritanceMode 0 allows both rows, 1 allows only the inherited row and 2 allows
            ' only the explicit row. Any other value sets no flag, so lookups still run but
            ' nothing is written.
            If InheritanceMode = 0 Then
                blnMorePresentPerms = True
            ElseIf InheritanceMode = 1 Then
                blnInheritedFlag = True
            ElseIf InheritanceMode = 2 Then
                blnNotInheritedFlag = True
            End If

            ' Only ALLOW_ONLY and DENY_ONLY are handled here. Any other InheritanceType writes
            ' nothing and logs nothing.
            Select Case InheritanceType
                Case ALLOW_ONLY
                    ' When IsBasic is True, the advanced dictionary is never read. Only the
                    ' fallback rows, built from the basic lists, can then be written.
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & ALLOW) Then 'Allow Advanced Folder
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & ALLOW, strvalue)
                            If Not String.IsNullOrEmpty(strvalue) Then
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strvalue, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions)
                                If blnInheritedFlag Or blnMorePresentPerms Then
                                    ' The row is written if either side has something. For
                                    ' example, basic inherited {Read} with no advanced match still
                                    ' writes one row, and so does an empty basic list with two
                                    ' advanced matches.
                                    If PresentBaseInheritedPermissions.Count > 0 OrElse lstAdanvancedFSPermissions.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AllowedInheritedFlag = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The fallback writes only when the advanced path did not. That happens when
                    ' IsBasic is set, the key is absent or its value is empty. In each of those
                    ' cases the advanced lists are still empty, so the row carries only the basic
                    ' rights.
                    If blnInheritedFlag Or blnMorePresentPerms Then
                        If PresentBaseInheritedPermissions.Count > 0 Then
                            If Not AllowedInheritedFlag Then
                                StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                            End If
                        End If
                    End If
                    ' The lists and strvalue are reset so advanced matches found for the inherited
                    ' entry are not carried into the explicit row.
                    lstAdanvancedFSPermissions.Clear()
                    lstAvailableAdvancedFSPermissions.Clear()
                    strvalue = String.Empty
                    If Not IsBasic Then
                        ' The explicit entry uses the literal "$AllowNI" key. The two store calls
                        ' that follow differ from the inherited ones only in passing NO and
                        ' NOTINHERITED.
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$AllowNI") Then 'Allow Advanced Folder
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & "$AllowNI", strvalue)
                            If Not String.IsNullOrEmpty(strvalue) Then
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strvalue, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions)
                                If blnNotInheritedFlag Or blnMorePresentPerms Then
                                    If PresentBaseNotInheritedPermissions.Count > 0 OrElse lstAdanvancedFSPermissions.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AllowedNonInheritedFlag = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' This is the same fallback for the explicit row. It writes only when the
                    ' basic explicit list is non-empty and no explicit advanced row was written.
                    If blnNotInheritedFlag Or blnMorePresentPerms Then
                        If PresentBaseNotInheritedPermissions.Count > 0 Then
                            If Not AllowedNonInheritedFlag Then
                                StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                            End If
                        End If
                    End If
                ' The deny branch repeats the allow branch step for step, passing DENY_ONLY to
                ' every store call and reading the DENY and "$DenyNI" keys.
                Case DENY_ONLY
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & DENY) Then  'Deny Advanced Folder
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & DENY, strvalue)
                            If Not String.IsNullOrEmpty(strvalue) Then
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strvalue, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions)
                                If blnInheritedFlag Or blnMorePresentPerms Then
                                    If PresentBaseInheritedPermissions.Count > 0 OrElse lstAdanvancedFSPermissions.Count > 0 Then
                                        ' Both basic lists go to every store call. The YES/"I" or
                                        ' NO/NOTINHERITED arguments are what mark this row as the
                                        ' inherited one.
                                        StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AllowedInheritedFlag = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' As in the allow branch, the deny fallbacks run whatever the value of IsBasic
                    ' and write the basic deny rights when no advanced row was written.
                    If blnInheritedFlag Or blnMorePresentPerms Then
                        If PresentBaseInheritedPermissions.Count > 0 Then
                            If Not AllowedInheritedFlag Then
                                StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                            End If
                        End If
                    End If
                    ' The reset is repeated here so deny matches from the inherited key do not
                    ' reach the explicit deny row.
                    lstAdanvancedFSPermissions.Clear()
                    lstAvailableAdvancedFSPermissions.Clear()
                    strvalue = String.Empty
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$DenyNI") Then 'Deny Advanced Folder
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & "$DenyNI", strvalue)
                            If Not String.IsNullOrEmpty(strvalue) Then
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strvalue, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions)
                                If blnNotInheritedFlag Or blnMorePresentPerms Then
                                    If PresentBaseNotInheritedPermissions.Count > 0 OrElse lstAdanvancedFSPermissions.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AllowedNonInheritedFlag = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The explicit deny fallback is the last possible write. After it the function
                    ' has written at most two rows for this call.
                    If blnNotInheritedFlag Or blnMorePresentPerms Then
                        If PresentBaseNotInheritedPermissions.Count > 0 Then
                            If Not AllowedNonInheritedFlag Then
                                StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                            End If
                        End If
                    End If

            End Select
        Catch EX As Exception
            ' The log entry names a method other than this one, so log lines from here are filed
            ' under that name.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForEmptyAdvancedPermissions")
        End Try
    End Function
    ''' <summary>
    ''' Item counterpart of the folder-level collector. It walks Acetypes in the same way and
    ''' gathers distinct basic rights under the inherited and explicit keys. It then calls
    ''' SearchAllItemsForAllAdvancedPermissions and SearchAllItemsForAllFullControlPermissions for
    ''' each ACE type. The result is never assigned, so callers always receive False.
    ''' </summary>
    Public Function SearchAllItemsForAllPrincipalPermissions1(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), Acetypes As List(Of String), SearchObjectSID As String, strUserName As String, strFolderpath As String, strShareName As String, strShareFolderName As String, strServerName As String, objectType As String, IsBasic As Boolean) As Boolean
        Dim strvalue As String = String.Empty
        Dim lstAllowAdvancedPermissionsInherited As New List(Of String)
        Dim lstAllowAdvancedPermissionsNotInherited As New List(Of String)
        Dim lstDenyAdvancedPermissionsInherited As New List(Of String)
        Dim lstDenyAdvancedPermissionsNotInherited As New List(Of String)
        Dim lstAllowBasicPermissionsInherited As New List(Of String)
        Dim lstAllowBasicPermissionsNotInherited As New List(Of String)
        Dim lstDenyBasicPermissionsInherited As New List(Of String)
        Dim lstDenyBasicPermissionsNotInherited As New List(Of String)
        Dim lstBasicPermissions As New List(Of String)
        Try
            ' As in the folder version, the basic lists are declared before the loop and carry
            ' over between Acetypes entries. Contains keeps their entries distinct.
            For Each strAcetype As String In Acetypes
                Dim Existingvalue1 As String = String.Empty
                ' An empty SID skips the entry silently here, because there is no Else branch and
                ' so no log line.
                If Not String.IsNullOrEmpty(SearchObjectSID) Then
                    Select Case strAcetype
                        Case ALLOW_ONLY
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALLOW, Existingvalue1)
                                If Not String.IsNullOrEmpty(Existingvalue1) Then
                                    Dim lstForBasicPermsInheritedAllow As New List(Of String)
                                    lstForBasicPermsInheritedAllow = GetSeperatedBasicPermissions(Existingvalue1)
                                    If IsBasicPermission(lstForBasicPermsInheritedAllow) Then
                                        For Each strBasicInheritedAcePerm In lstForBasicPermsInheritedAllow
                                            If Not lstAllowBasicPermissionsInherited.Contains(strBasicInheritedAcePerm) Then
                                                lstAllowBasicPermissionsInherited.Add(strBasicInheritedAcePerm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            'Allow Special not inherited
                            Existingvalue1 = String.Empty
                            ' No list is cleared before this lookup, so a repeated ALLOW_ONLY
                            ' entry adds only rights not yet in the explicit allow list.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$AllowNI") Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$AllowNI", Existingvalue1)
                                If Not String.IsNullOrEmpty(Existingvalue1) Then
                                    Dim lstForBasicPermsNotInheritedAllow As New List(Of String)
                                    lstForBasicPermsNotInheritedAllow = GetSeperatedBasicPermissions(Existingvalue1)
                                    If IsBasicPermission(lstForBasicPermsNotInheritedAllow) Then
                                        For Each strBasicNotInheritedAcePerm In lstForBasicPermsNotInheritedAllow
                                            If Not lstAllowBasicPermissionsNotInherited.Contains(strBasicNotInheritedAcePerm) Then
                                                lstAllowBasicPermissionsNotInherited.Add(strBasicNotInheritedAcePerm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' The advanced pass gets objectType as its object type and
                            ' strShareName as its share name, in the same argument positions the
                            ' folder version uses for ItemObjectType and strFoldername.
                            SearchAllItemsForAllAdvancedPermissions(lstAllowBasicPermissionsInherited, lstAllowBasicPermissionsNotInherited, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strShareName, strShareFolderName, strServerName, objectType, lstAllowAdvancedPermissionsInherited, lstAllowAdvancedPermissionsNotInherited, IsBasic)
                            ' The full-control pass runs after the advanced pass for the same SID
                            ' and ACE type and reads both dictionaries directly.
                            SearchAllItemsForAllFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strShareName, strShareFolderName, strServerName, objectType, IsBasic)
                        Case DENY_ONLY
                            'Deny Special Inherited
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY) Then
                                ' Here the fetched value goes to GetSeperatedBasicPermissions
                                ' without the empty-string check the other three lookups make.
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & DENY, Existingvalue1)
                                Dim lstForBasicPermsInheritedDeny As New List(Of String)
                                lstForBasicPermsInheritedDeny = GetSeperatedBasicPermissions(Existingvalue1)
                                If IsBasicPermission(lstForBasicPermsInheritedDeny) Then
                                    For Each strBasicInheritedDenyAce In lstForBasicPermsInheritedDeny
                                        If Not lstDenyBasicPermissionsInherited.Contains(strBasicInheritedDenyAce) Then
                                            lstDenyBasicPermissionsInherited.Add(strBasicInheritedDenyAce)
                                        End If
                                    Next
                                End If
                            End If
                            'Deny Special Not Inherited
                            Existingvalue1 = String.Empty
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$DenyNI") Then 'Deny Permissions Special Folder ONLY
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$DenyNI", Existingvalue1)
                                If Not String.IsNullOrEmpty(Existingvalue1) Then
                                    Dim lstForBasicPermsNotInheritedDeny As New List(Of String)
                                    lstForBasicPermsNotInheritedDeny = GetSeperatedBasicPermissions(Existingvalue1)
                                    If IsBasicPermission(lstForBasicPermsNotInheritedDeny) Then
                                        For Each strBasicNotInheritedDenyAce In lstForBasicPermsNotInheritedDeny
                                            If Not lstDenyBasicPermissionsNotInherited.Contains(strBasicNotInheritedDenyAce) Then
                                                lstDenyBasicPermissionsNotInherited.Add(strBasicNotInheritedDenyAce)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' The deny lists go to the item advanced pass with DENY_ONLY. The
                            ' empty deny advanced lists go in as its extra-permission arguments.
                            SearchAllItemsForAllAdvancedPermissions(lstDenyBasicPermissionsInherited, lstDenyBasicPermissionsNotInherited, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strShareName, strShareFolderName, strServerName, objectType, lstDenyAdvancedPermissionsInherited, lstDenyAdvancedPermissionsNotInherited, IsBasic)
                            SearchAllItemsForAllFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strShareName, strShareFolderName, strServerName, objectType, IsBasic)
                    End Select
                End If
            Next
        Catch EX As Exception
            ' An exception ends the loop, so any later ACE types are not processed.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForAllPrincipalPermissions")
        End Try
    End Function
    ''' <summary>
    ''' Item version of the advanced pass, with the same rule: at most one inherited row and one
    ''' explicit row per call. As in SearchForAllAdvancedPermissions1, both deny fallbacks run
    ''' whatever the value of IsBasic.
    ''' </summary>
    Public Function SearchAllItemsForAllAdvancedPermissions(ByVal PresentBaseInheritedPermissions As List(Of String), ByVal PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), ByVal Username As String, ByVal strFolderPath As String, ByVal strCurrentSID As String, ByVal InheritanceType As String, ByVal strShareName As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ObjectType As String, ByVal PresentBaseInheritedExtraPermisions As List(Of String), ByVal PresentBaseNotInheritedExtraPermisions As List(Of String), ByVal IsBasic As Boolean) As Boolean
        ' These lists are shared by the inherited and explicit lookups of one branch and are
        ' cleared between them, so each row sees only its own matches.
        Dim lstAdanvancedFSPermissions As List(Of String) = New List(Of String)

        Dim lstAvailableAdvancedFSPermissions As New List(Of String)
        Dim strvalue As String = String.Empty
        ' In this function the flag named AllowedNonInheritedFlag guards the inherited row and
        ' AllowedInheritedFlag guards the explicit row. Each still pairs one advanced write with
        ' its fallback.
        Dim AllowedInheritedFlag As Boolean = False
        Dim AllowedNonInheritedFlag As Boolean = False
        Dim blnInheritedFlag As Boolean = False
        Dim blnNotInheritedFlag As Boolean = False
        Dim blnMorePresentPerms As Boolean = False

        Try

            ' The mapping is the same as in the folder pass: 0 allows both rows, 1 allows
            ' inherited only, 2 allows explicit only, and any other value writes nothing.
            If InheritanceMode = 0 Then
                blnMorePresentPerms = True
            ElseIf InheritanceMode = 1 Then
                blnInheritedFlag = True
            ElseIf InheritanceMode = 2 Then
                blnNotInheritedFlag = True
            End If
            Select Case InheritanceType
                Case ALLOW_ONLY
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & ALLOW) Then 'Allow Advanced Folder
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & ALLOW, strvalue)
                            If Not String.IsNullOrEmpty(strvalue) Then
                                ' Only this lookup calls SearchForAllEqualityPermissions. The
                                ' other three lookups in this function call
                                ' SearchForEqualityPermissions.
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strvalue, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions)
                                If blnInheritedFlag Or blnMorePresentPerms Then
                                    If PresentBaseInheritedPermissions.Count > 0 OrElse lstAdanvancedFSPermissions.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        ' Setting this flag stops the inherited fallback below, so
                                        ' one advanced inherited row is the only inherited row.
                                        AllowedNonInheritedFlag = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The fallback fires only when the advanced inherited row was not written, and
                    ' then it passes empty advanced lists.
                    If blnInheritedFlag Or blnMorePresentPerms Then
                        If PresentBaseInheritedPermissions.Count > 0 Then
                            If Not AllowedNonInheritedFlag Then
                                If Not AllowedNonInheritedFlag Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                End If
                            End If
                        End If
                    End If
                    ' Matches from the inherited lookup are cleared here so they are not counted
                    ' toward the explicit row.
                    lstAdanvancedFSPermissions.Clear()
                    lstAvailableAdvancedFSPermissions.Clear()
                    strvalue = String.Empty
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$AllowNI") Then
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & "$AllowNI", strvalue)
                            If Not String.IsNullOrEmpty(strvalue) Then
                                ' The explicit allow entry is matched with
                                ' SearchForEqualityPermissions, whose result lists feed the Count
                                ' check and the store call just as in the inherited case.
                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strvalue, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions)
                                If blnNotInheritedFlag Or blnMorePresentPerms Then
                                    If PresentBaseNotInheritedPermissions.Count > 0 OrElse lstAdanvancedFSPermissions.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        ' The explicit row's flag is set here, which suppresses
                                        ' the explicit fallback that follows.
                                        AllowedInheritedFlag = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' For example, with InheritanceMode 2 and IsBasic True, only this fallback can
                    ' write, and only if the basic explicit list is non-empty.
                    If blnNotInheritedFlag Or blnMorePresentPerms Then
                        If PresentBaseNotInheritedPermissions.Count > 0 Then
                            If Not AllowedInheritedFlag Then
                                StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                            End If
                        End If
                    End If
                ' The deny branch follows the allow branch, reading the DENY and "$DenyNI" keys
                ' and passing DENY_ONLY to every store call.
                Case DENY_ONLY
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & DENY) Then
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & DENY, strvalue)
                            If Not String.IsNullOrEmpty(strvalue) Then
                                ' SearchForEqualityPermissions fills the two lists that decide
                                ' whether an advanced inherited deny row is written.
                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strvalue, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions)
                                If blnInheritedFlag Or blnMorePresentPerms Then
                                    If PresentBaseInheritedPermissions.Count > 0 OrElse lstAdanvancedFSPermissions.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AllowedNonInheritedFlag = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' This inherited deny fallback is gated by the same flag the advanced deny
                    ' path sets just above.
                    If blnInheritedFlag Or blnMorePresentPerms Then
                        If PresentBaseInheritedPermissions.Count > 0 Then
                            If Not AllowedNonInheritedFlag Then
                                StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                            End If
                        End If
                    End If
                    ' The reset keeps inherited deny matches out of the explicit deny row.
                    lstAdanvancedFSPermissions.Clear()
                    lstAvailableAdvancedFSPermissions.Clear()
                    strvalue = String.Empty
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$DenyNI") Then
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & "$DenyNI", strvalue)
                            If Not String.IsNullOrEmpty(strvalue) Then
                                SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, strvalue, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions)
                                If blnNotInheritedFlag Or blnMorePresentPerms Then
                                    If PresentBaseNotInheritedPermissions.Count > 0 OrElse lstAdanvancedFSPermissions.Count > 0 Then
                                        ' The explicit deny row is marked by NO and NOTINHERITED,
                                        ' and its flag stops the fallback below.
                                        StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        AllowedInheritedFlag = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' This is the last possible write, so one call produces at most two deny rows.
                    If blnNotInheritedFlag Or blnMorePresentPerms Then
                        If PresentBaseNotInheritedPermissions.Count > 0 Then
                            If Not AllowedInheritedFlag Then
                                StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstAdanvancedFSPermissions, lstAvailableAdvancedFSPermissions, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, NO, ObjectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                            End If
                        End If
                    End If

            End Select
        Catch EX As Exception
            ' The log entry uses a name that differs from this method's, so failures here are
            ' filed under that name.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAlItemsForAdvancedPermissions")
        End Try
    End Function
End Class
