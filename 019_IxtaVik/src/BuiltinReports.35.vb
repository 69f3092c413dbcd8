' Collects the basic and advanced allow/deny permissions stored for a SID, splits them into
' inherited and not-inherited sets, and passes them to the routines that write report rows. It
' also writes a group's combined effective permissions into the share status table, and drives the
' folder scan for each share of a server. The permission dictionaries are keyed by SID plus a
' suffix, for example SID & ALLOW, SID & "$AllowNI", SID & DENY and SID & "$DenyNI".
' GetFolderDetails sets the table-name fields and the session that the other routines rely on, so
' it has to run before rows are stored. A shared cancel flag stops the share loop between shares.
Imports System.Security.AccessControl
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports ARKWECommon

Partial Public Class BuiltinReports
#Region " Variables / Properties "
    ''' <summary>
    ''' Credentials for the remote session that GetFolderDetails opens; a session is opened only
    ''' when both this and strSessionPassword are non-empty.
    ''' </summary>
    Private strSessionUser As String
    Private strSessionPassword As String
    ''' <summary>
    ''' Checked before each share in GetFolderDetails and copied to the dialog's cancel flag, so a
    ''' cancel takes effect between shares rather than in the middle of one.
    ''' </summary>
    Private blnCancelled As Boolean
    ''' <summary>
    ''' Set from strTableName1 in GetFolderDetails each time a collection starts.
    ''' </summary>
    Private ShareFoldersTable As String
    ''' <summary>
    ''' Set from strTableName2 in GetFolderDetails; StoreSpecificEffectivePermissionForGroup_File
    ''' writes every row to the table named here, so it holds whatever the last GetFolderDetails
    ''' call assigned.
    ''' </summary>
    Private ShareStatusPermTable As String

    ' <summary>
    ' ALLOW and DENY are dictionary key suffixes that follow the SID. ALLOW_ONLY and DENY_ONLY are
    ' the ACE type names matched against Acetypes.
    ' </summary>
    ' <summary>
    ' NOTINHERITED is the inheritance marker for not-inherited rows. Inherited rows use "I".
    ' </summary>
#End Region

#Region " Collect Permisions and Perform Report Functions "

    ''' <summary>
    ''' For each ACE type in Acetypes, reads the SID's inherited and not-inherited basic permissions
    ''' from ExistingBasicPermDict into de-duplicated lists. It then hands them to
    ''' SearchForAllAdvancedPermissions, which decides which rows to store. In basic mode it also
    ''' runs the full-control search for the same SID and type. Errors are logged and end the whole
    ''' loop; the Boolean result is never assigned, so callers get False.
    ''' </summary>
    Public Function SearchEntriesForAllPrincipalPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), Acetypes As List(Of String), SearchObjectSID As String, strUserName As String, strFolderpath As String, PrincipalobjectType As String, strFoldername As String, _
                                            strShareFolderName As String, strServerName As String, ItemObjectType As String, IsBasic As Boolean) As Boolean
        Dim strCurrentPermission As String = String.Empty

        ' The lists are created once, outside the ACE-type loop. An entry added while handling one
        ' ACE type therefore stays for later iterations unless it is cleared. Allow and deny have
        ' separate lists, so for Acetypes = {ALLOW_ONLY, DENY_ONLY} the two sets never mix.
        Dim PresentInheritedAllowPermissions As New List(Of String)
        Dim PresentBaseInheritedAllowPermissions As New List(Of String)
        Dim PresentBaseInheritedDenyPermissions As New List(Of String)
        Dim PresentBaseNotInheritedAllowPermissions As New List(Of String)
        Dim PresentBaseNotInheritedDenyPermissions As New List(Of String)
        ' The "Extra" lists start empty here and are passed through to the store routines
        ' untouched by this method.
        Dim PresentBaseInheritedExtraAllowPermissions As New List(Of String)
        Dim PresentBaseInheritedExtraDenyPermissions As New List(Of String)
        Dim PresentBaseNotInheritedExtraAllowPermissions As New List(Of String)
        Dim PresentBaseNotInheritedExtraDenyPermissions As New List(Of String)
        Try
            For Each AceType In Acetypes
                Dim strexistingEntry As String = String.Empty
                ' An empty SID skips every lookup for this ACE type and only writes a log line, so
                ' nothing is stored for it.
                If Not String.IsNullOrEmpty(SearchObjectSID) Then
                    Select Case AceType
                        Case ALLOW_ONLY 'for Reporting "Allow" is used for Display only
                            ' TryGetValue runs only after ContainsKey. An entry that is present
                            ' but empty is skipped by the following IsNullOrEmpty test.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALLOW, strexistingEntry)
                                If Not String.IsNullOrEmpty(strexistingEntry) Then
                                    Dim PresentPermLists As New List(Of String)
                                    PresentPermLists = GetSeperatedBasicPermissions(strexistingEntry)
                                    ' IsBasicPermission judges the split list as a whole. If it
                                    ' returns False, none of the entries from this key are kept,
                                    ' not even the ones that would pass alone.
                                    If IsBasicPermission(PresentPermLists) Then
                                        For Each Perm In PresentPermLists
                                            ' Duplicates are dropped. If the split gives "Read",
                                            ' "Read", "Write", the list gets "Read" and "Write",
                                            ' and names already gathered earlier in the loop are
                                            ' not added again.
                                            If Not PresentBaseInheritedAllowPermissions.Contains(Perm) Then
                                                PresentBaseInheritedAllowPermissions.Add(Perm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            strexistingEntry = String.Empty
                            ' Only the not-inherited allow list is emptied before it is refilled,
                            ' so each allow pass sends just this pass's "$AllowNI" entries. The
                            ' inherited allow list keeps what earlier passes added.
                            PresentBaseNotInheritedAllowPermissions.Clear()
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$AllowNI") Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$AllowNI", strexistingEntry)
                                If Not String.IsNullOrEmpty(strexistingEntry) Then
                                    Dim PresentPermLists As New List(Of String)
                                    PresentPermLists = GetSeperatedBasicPermissions(strexistingEntry)
                                    If IsBasicPermission(PresentPermLists) Then
                                        For Each Perm In PresentPermLists
                                            If Not PresentBaseNotInheritedAllowPermissions.Contains(Perm) Then
                                                PresentBaseNotInheritedAllowPermissions.Add(Perm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
#Region "Collectallentriesfromdatabase"
                            ' The ALLOW_ONLY argument tells the callee which dictionary suffixes
                            ' to read and which ACE type to write on the stored rows.
                            SearchForAllAdvancedPermissions(PresentBaseInheritedAllowPermissions, PresentBaseNotInheritedAllowPermissions, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID,
                ALLOW_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, PresentBaseInheritedExtraAllowPermissions, PresentBaseNotInheritedExtraAllowPermissions, IsBasic)

                            ' The full-control search runs only in basic mode and reads both
                            ' permission dictionaries for the same SID and ACE type.
                            If IsBasic Then
                                SearchAllItemsForAllFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, _
                strFoldername, strShareFolderName, _
                strServerName, ItemObjectType, IsBasic)
                            End If
#End Region
                        Case DENY_ONLY
                            ' Mirrors the allow branch using the DENY and "$DenyNI" suffixes.
                            ' Neither deny list is cleared here, so a second DENY_ONLY entry in
                            ' Acetypes adds to what the first one gathered.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & DENY, strexistingEntry)
                                If Not String.IsNullOrEmpty(strexistingEntry) Then
                                    Dim PresentPermLists As New List(Of String)
                                    PresentPermLists = GetSeperatedBasicPermissions(strexistingEntry)
                                    If IsBasicPermission(PresentPermLists) Then
                                        For Each Perm In PresentPermLists
                                            If Not PresentBaseInheritedDenyPermissions.Contains(Perm) Then
                                                PresentBaseInheritedDenyPermissions.Add(Perm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            strexistingEntry = String.Empty
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$DenyNI") Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$DenyNI", strexistingEntry)
                                If Not String.IsNullOrEmpty(strexistingEntry) Then
                                    Dim PresentPermLists As New List(Of String)
                                    PresentPermLists = GetSeperatedBasicPermissions(strexistingEntry)
                                    If IsBasicPermission(PresentPermLists) Then
                                        For Each Perm In PresentPermLists
                                            If Not PresentBaseNotInheritedDenyPermissions.Contains(Perm) Then
                                                PresentBaseNotInheritedDenyPermissions.Add(Perm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
#Region "Collectallentriesfromdatabase"
                            SearchForAllAdvancedPermissions(PresentBaseInheritedDenyPermissions, PresentBaseNotInheritedDenyPermissions, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID,
                DENY_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, PresentBaseInheritedExtraDenyPermissions, PresentBaseNotInheritedExtraDenyPermissions, IsBasic)

                            If IsBasic Then
                                SearchAllItemsForAllFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, _
                strFoldername, strShareFolderName, _
                strServerName, ItemObjectType, IsBasic)
                            End If
#End Region
                    End Select
                Else
                    ' The message is written each time an ACE type is met with an empty SID, so
                    ' two ACE types give two log lines.
                    WriteToLog(Err.Number, "Unable to translate SID", "Built-in Reports", "SearchEntriesForPrincipalPermissions")
                End If
            Next
        Catch ex As Exception
            ' Err.Number and Err.Description still describe the caught exception at this point, so
            ' the log records the failure that stopped the loop.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchEntriesForAllPrincipalPermissions")
        End Try
    End Function
    ''' <summary>
    ''' Stores report rows for one SID and one ACE type (InheritanceType), writing an inherited row
    ''' (marked "I") and a not-inherited row as InheritanceMode allows. In advanced mode it first
    ''' matches the SID's advanced permission string from HoldingAdvancePerms against
    ''' AdvancedPermissions. In basic mode it stores only the base lists, with empty advanced lists.
    ''' The Boolean result is never assigned.
    ''' </summary>
    Public Function SearchForAllAdvancedPermissions(PresentBaseInheritedPermissions As List(Of String), PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), _
                                             strUsername As String, _
                                             strFolderPath As String, _
                                             strCurrentSID As String, _
                                             InheritanceType As String, _
                                             strShareName As String, strShareFolderName As String, strServerName As String, ItemObejectType As String, PresentBaseInheritedExtraPermisions As List(Of String), PresentBaseNotInheritedExtraPermisions As List(Of String), IsBasic As Boolean) As Boolean
        Dim strAdvancePerms As String = String.Empty
        ' These two lists are shared by the inherited and not-inherited passes. They are cleared
        ' between the passes so that advanced names found for the inherited row are not carried
        ' into the not-inherited row.
        Dim PresentAdvancedPerms As New List(Of String)
        Dim PresentExtraAdvancedPerms As New List(Of String)
        ' Records whether the advanced-mode pass already stored a row. The basic-mode pass checks
        ' it before storing, so it does not add a second row of the same kind.
        Dim blnCurrentSIDsubFolderPermisionWrote As Boolean = False
        Dim blnCurrentSIDsubFolderNIPermisionWrote As Boolean = False
        Dim blnCurrentSubFolderPermisionWrote As Boolean = False
        Dim blnCurrentFilePermisionWrote As Boolean = False
        Dim blnCurrentFolderPermisionWrote As Boolean = False
        Try
            ' InheritanceMode is read from outside this method and turns on exactly one scope
            ' flag. Inherited rows need mode 0 or 1, and not-inherited rows need mode 0 or 2. So
            ' mode 0 allows both kinds, mode 1 only inherited, mode 2 only not-inherited, and any
            ' other value stores nothing.
            If InheritanceMode = 0 Then 'folder only
                blnCurrentFolderPermisionWrote = True
            ElseIf InheritanceMode = 1 Then 'subfolders and files
                blnCurrentFilePermisionWrote = True
            ElseIf InheritanceMode = 2 Then
                blnCurrentSubFolderPermisionWrote = True
            End If
            Select Case InheritanceType
                Case ALLOW_ONLY
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & ALLOW) Then
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & ALLOW, strAdvancePerms)
                            If Not String.IsNullOrEmpty(strAdvancePerms) Then
                                ' SearchForAllEqualityPermissions receives the SID's advanced
                                ' permission string and the two empty lists. Afterwards only the
                                ' Count of PresentExtraAdvancedPerms is tested here, while both
                                ' lists are passed on to the store call.
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancePerms, PresentExtraAdvancedPerms, PresentAdvancedPerms)

                                If blnCurrentFolderPermisionWrote = True Or blnCurrentFilePermisionWrote = True Then
                                    ' In advanced mode a row is stored if either base permissions
                                    ' or extra advanced permissions exist. With no base entries
                                    ' but one extra advanced permission, the row is still written.
                                    If PresentBaseInheritedPermissions.Count > 0 Or PresentExtraAdvancedPerms.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, PresentExtraAdvancedPerms, PresentAdvancedPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        blnCurrentSIDsubFolderPermisionWrote = True
                                    End If

                                End If
                            End If
                        End If
                    End If
                    ' In basic mode the advanced lookup above is skipped, so
                    ' PresentExtraAdvancedPerms and PresentAdvancedPerms are still empty. The row
                    ' is driven only by the base inherited list and needs at least one entry.
                    If IsBasic Then
                        If blnCurrentFolderPermisionWrote = True Or blnCurrentFilePermisionWrote = True Then
                            If PresentBaseInheritedPermissions.Count > 0 Then
                                If Not blnCurrentSIDsubFolderPermisionWrote Then
                                    StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, PresentExtraAdvancedPerms, PresentAdvancedPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                End If
                            End If
                        End If
                    End If
                    ' Resets the lists and the string before the not-inherited lookup reuses them.
                    ' Without this, inherited advanced names would appear on the not-inherited
                    ' row.
                    PresentExtraAdvancedPerms.Clear()
                    PresentAdvancedPerms.Clear()
                    strAdvancePerms = String.Empty
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$AllowNI") Then
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & "$AllowNI", strAdvancePerms)
                            If Not String.IsNullOrEmpty(strAdvancePerms) Then
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancePerms, PresentExtraAdvancedPerms, PresentAdvancedPerms)
                                ' Not-inherited rows use the subfolder flag instead of the file
                                ' flag, so in mode 1 this block never stores anything.
                                If blnCurrentFolderPermisionWrote = True Or blnCurrentSubFolderPermisionWrote = True Then
                                    If PresentBaseNotInheritedPermissions.Count > 0 Or PresentExtraAdvancedPerms.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, PresentExtraAdvancedPerms, PresentAdvancedPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        blnCurrentSIDsubFolderNIPermisionWrote = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' In basic mode the lists were cleared above and stay empty, so this row
                    ' carries only the base not-inherited permissions.
                    If IsBasic Then
                        If blnCurrentFolderPermisionWrote = True Or blnCurrentSubFolderPermisionWrote = True Then
                            If PresentBaseNotInheritedPermissions.Count > 0 Then
                                If Not blnCurrentSIDsubFolderNIPermisionWrote Then
                                    StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, PresentExtraAdvancedPerms, PresentAdvancedPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, ALLOW_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                End If
                            End If
                        End If
                    End If

                Case DENY_ONLY
                    ' The deny branch follows the same order as the allow branch, using the DENY
                    ' and "$DenyNI" keys and writing DENY_ONLY on each row.
                    If Not IsBasic Then 'for Reporting "Deny" will be used for Display only
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & DENY) Then
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & DENY, strAdvancePerms)
                            If Not String.IsNullOrEmpty(strAdvancePerms) Then
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancePerms, PresentExtraAdvancedPerms, PresentAdvancedPerms)

                                If blnCurrentFolderPermisionWrote = True Or blnCurrentFilePermisionWrote = True Then
                                    If PresentBaseInheritedPermissions.Count > 0 Or PresentExtraAdvancedPerms.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, PresentExtraAdvancedPerms, PresentAdvancedPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        blnCurrentSIDsubFolderPermisionWrote = True
                                    End If

                                End If
                            End If
                        End If
                    End If
                    If IsBasic Then
                        If blnCurrentFolderPermisionWrote = True Or blnCurrentFilePermisionWrote = True Then
                            If PresentBaseInheritedPermissions.Count > 0 Then
                                If Not blnCurrentSIDsubFolderPermisionWrote Then
                                    StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, PresentExtraAdvancedPerms, PresentAdvancedPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, YES, ItemObejectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                End If
                            End If
                        End If
                    End If
                    ' The same reset as in the allow branch, needed for the same reason before the
                    ' "$DenyNI" lookup.
                    PresentExtraAdvancedPerms.Clear()
                    PresentAdvancedPerms.Clear()
                    strAdvancePerms = String.Empty
                    If Not IsBasic Then
                        If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$DenyNI") Then
                            HoldingAdvancePerms.TryGetValue(strCurrentSID & "$DenyNI", strAdvancePerms)

                            If Not String.IsNullOrEmpty(strAdvancePerms) Then
                                SearchForAllEqualityPermissions(AdvancedPermissions, strCurrentSID, strAdvancePerms, PresentExtraAdvancedPerms, PresentAdvancedPerms)

                                If blnCurrentFolderPermisionWrote = True Or blnCurrentSubFolderPermisionWrote = True Then
                                    If PresentBaseNotInheritedPermissions.Count > 0 Or PresentExtraAdvancedPerms.Count > 0 Then
                                        StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, PresentExtraAdvancedPerms, PresentAdvancedPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                        blnCurrentSIDsubFolderNIPermisionWrote = True
                                    End If

                                End If
                            End If
                        End If
                    End If
                    If IsBasic Then
                        If blnCurrentFolderPermisionWrote = True Or blnCurrentSubFolderPermisionWrote = True Then
                            If PresentBaseNotInheritedPermissions.Count > 0 Then
                                If Not blnCurrentSIDsubFolderPermisionWrote Then
                                    StoreSearchPermissionsCompacted1(strUsername, strShareName, strShareFolderName, strFolderPath, strServerName, PresentExtraAdvancedPerms, PresentAdvancedPerms, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, DENY_ONLY, NO, ItemObejectType, NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForEmptyAdvancedPermissions")
        End Try
    End Function
    ''' <summary>
    ''' Follows the same sequence as SearchEntriesForAllPrincipalPermissions but sends the lists to
    ''' SearchAllItemsForAllAdvancedPermissions instead. It takes separate share-name arguments in
    ''' place of the principal and folder names. Unlike that method, it writes no log line for an
    ''' empty SID, and it does not clear the not-inherited allow list between passes.
    ''' </summary>
    Public Function SearchAllItemsForAllPrincipalPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), Acetypes As List(Of String), SearchObjectSID As String, strUserName As String, strFolderpath As String, strShareName As String, strShareFolderName As String, strServerName As String, objectType As String, IsBasic As Boolean) As Boolean
        Dim strCurrentPermission As String = String.Empty

        Dim PresentInheritedAllowPermissions As New List(Of String)
        Dim PresentBaseInheritedAllowPermissions As New List(Of String)
        Dim PresentBaseInheritedDenyPermissions As New List(Of String)
        Dim PresentBaseNotInheritedAllowPermissions As New List(Of String)
        Dim PresentBaseNotInheritedDenyPermissions As New List(Of String)
        Dim PresentBaseInheritedExtraAllowPermissions As New List(Of String)
        Dim PresentBaseInheritedExtraDenyPermissions As New List(Of String)
        Dim PresentBaseNotInheritedExtraAllowPermissions As New List(Of String)
        Dim PresentBaseNotInheritedExtraDenyPermissions As New List(Of String)
        Try
            For Each AceType In Acetypes
                Dim strexistingEntry As String = String.Empty
                ' An empty SID skips the ACE type silently.
                If Not String.IsNullOrEmpty(SearchObjectSID) Then
                    Select Case AceType
                        Case ALLOW_ONLY 'for Reporting "Allow" is used for Display only
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALLOW, strexistingEntry)
                                If Not String.IsNullOrEmpty(strexistingEntry) Then
                                    Dim PresentPermLists As New List(Of String)
                                    PresentPermLists = GetSeperatedBasicPermissions(strexistingEntry)
                                    If IsBasicPermission(PresentPermLists) Then
                                        For Each Perm In PresentPermLists
                                            If Not PresentBaseInheritedAllowPermissions.Contains(Perm) Then
                                                PresentBaseInheritedAllowPermissions.Add(Perm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            strexistingEntry = String.Empty
                            ' The not-inherited allow list is not cleared before this lookup, so
                            ' with ALLOW_ONLY twice in Acetypes it holds the union of both passes,
                            ' with duplicates removed.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$AllowNI") Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$AllowNI", strexistingEntry)
                                If Not String.IsNullOrEmpty(strexistingEntry) Then
                                    Dim PresentPermLists As New List(Of String)
                                    PresentPermLists = GetSeperatedBasicPermissions(strexistingEntry)
                                    If IsBasicPermission(PresentPermLists) Then
                                        For Each Perm In PresentPermLists
                                            If Not PresentBaseNotInheritedAllowPermissions.Contains(Perm) Then
                                                PresentBaseNotInheritedAllowPermissions.Add(Perm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            ' The inherited and not-inherited allow lists go to the all-items
                            ' advanced search, together with the "Extra" lists, which are still
                            ' empty at this point.
                            SearchAllItemsForAllAdvancedPermissions(PresentBaseInheritedAllowPermissions, PresentBaseNotInheritedAllowPermissions, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID,
                ALLOW_ONLY, strShareName, strShareFolderName, strServerName, objectType, PresentBaseInheritedExtraAllowPermissions, PresentBaseNotInheritedExtraAllowPermissions, IsBasic)

                            If IsBasic Then
                                SearchAllItemsForAllFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, _
                strShareName, strShareFolderName, _
                strServerName, objectType, IsBasic)
                            End If

                        Case DENY_ONLY
                            ' In this deny branch the inherited entry is split without first
                            ' testing it for empty; the not-inherited entry below is tested as in
                            ' the allow branch.
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & DENY, strexistingEntry)
                                Dim PresentPermLists As New List(Of String)
                                PresentPermLists = GetSeperatedBasicPermissions(strexistingEntry)
                                If IsBasicPermission(PresentPermLists) Then
                                    For Each Perm In PresentPermLists
                                        If Not PresentBaseInheritedDenyPermissions.Contains(Perm) Then
                                            PresentBaseInheritedDenyPermissions.Add(Perm)
                                        End If
                                    Next
                                End If
                            End If
                            strexistingEntry = String.Empty
                            If ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$DenyNI") Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$DenyNI", strexistingEntry)
                                If Not String.IsNullOrEmpty(strexistingEntry) Then
                                    Dim PresentPermLists As New List(Of String)
                                    PresentPermLists = GetSeperatedBasicPermissions(strexistingEntry)
                                    If IsBasicPermission(PresentPermLists) Then
                                        For Each Perm In PresentPermLists
                                            If Not PresentBaseNotInheritedDenyPermissions.Contains(Perm) Then
                                                PresentBaseNotInheritedDenyPermissions.Add(Perm)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            SearchAllItemsForAllAdvancedPermissions(PresentBaseInheritedDenyPermissions, PresentBaseNotInheritedDenyPermissions, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID,
                DENY_ONLY, strShareName, strShareFolderName, strServerName, objectType, PresentBaseInheritedExtraDenyPermissions, PresentBaseNotInheritedExtraDenyPermissions, IsBasic)
                            If IsBasic Then
                                SearchAllItemsForAllFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, _
                strShareName, strShareFolderName, _
                strServerName, objectType, IsBasic)
                            End If
                    End Select
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForAllPrincipalPermissions")
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Overwrites TaskStatus.txt in AppPath with the task start time, a blank line and the folder
    ''' just processed, so the file only ever shows the latest progress. Any exception is swallowed,
    ''' and the Boolean result is never assigned.
    ''' </summary>
    Public Function WriteToStatusFile(ByRef objValidatorinfo As SELLETOCommon.ValidatorStreamInfo, FolderPath As String) As Boolean
        Try
            ' Passing False for append truncates the file on every call instead of adding to it.
            objValidatorinfo.OpenTaskUpdaterStream = New StreamWriter(IO.Path.Combine(AppPath, "TaskStatus.txt"), False)
            objValidatorinfo.OpenTaskUpdaterStream.WriteLine("Task started at: " & objValidatorinfo.TaskStartTime)
            objValidatorinfo.OpenTaskUpdaterStream.WriteLine()
            objValidatorinfo.OpenTaskUpdaterStream.WriteLine("Last processed: " & FolderPath)
            ValidatorInfo.OpenTaskUpdaterStream.Close()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' For each SID key in AllExistingAdvancedAllowPerms that also appears in
    ''' DictForAdvancedPermsforBasicAllowDeny, merges its allow, deny, not-inherited allow and
    ''' not-inherited deny strings into one '#'-separated list. It stores that list as "Explicitly
    ''' assigned group" rows in ShareStatusPermTable. With BackEndDatabase 0 each row is written at
    ''' once. With 1 the rows are collected and sent in one bulk insert at the end.
    ''' </summary>
    Private Sub StoreSpecificEffectivePermissionForGroup_File(ByVal DictPermforOnlyAllow As Dictionary(Of String, String), ByRef AllExistingAdvancedAllowPerms As Dictionary(Of String, String), ByRef Ar As String, ByRef Af As String, ByRef desc As String, ByRef DictForAdvancedPermsforBasicAllowDeny As Dictionary(Of String, String))
        Dim Splitstring() As String
        Dim strBasicAllowPerms As String = String.Empty
        Dim strBasicDenyPerm As String = String.Empty
        Dim strNICurrentFolderAllowPerms As String = String.Empty
        Dim strNICurrentFolderDenyPerm As String = String.Empty
        Dim strCurrentSIDPermcombined As String = String.Empty
        Dim advpermbuilder As New StringBuilder
        Dim CurrentSIDAllAdvPerms As String = String.Empty
        ' Despite the name, a list of per-row insert fragments that is filled only when
        ' BackEndDatabase is 1.
        Dim strDaclStringBuilder As New List(Of String)
        Dim UserSIDPairname As String
        Try
            For Each key As String In AllExistingAdvancedAllowPerms.Keys                 'keys contains sid and the list contains all the advanced permissions
                strBasicAllowPerms = String.Empty
                strBasicDenyPerm = String.Empty
                strCurrentSIDPermcombined = String.Empty
                ' Keys missing from DictForAdvancedPermsforBasicAllowDeny are skipped entirely, so
                ' no row, not even an empty one, is written for that SID.
                If DictForAdvancedPermsforBasicAllowDeny.ContainsKey(key) Then

                    ' Any of the four suffixed keys may be missing. TryGetValue then sets the
                    ' variable to Nothing, and that Nothing is what
                    ' RemoveRepeatedPermissionsFromString receives.
                    DictPermforOnlyAllow.TryGetValue(key & "$Allow", strBasicAllowPerms) 'Allow Permission
                    DictPermforOnlyAllow.TryGetValue(key & "$Deny", strBasicDenyPerm) 'Deny Permission

                    DictPermforOnlyAllow.TryGetValue(key & "$AllowNI", strNICurrentFolderAllowPerms) ' NI
                    DictPermforOnlyAllow.TryGetValue(key & "$DenyNI", strNICurrentFolderDenyPerm) ' NI
                    strBasicAllowPerms = RemoveRepeatedPermissionsFromString(strBasicAllowPerms)
                    strBasicDenyPerm = RemoveRepeatedPermissionsFromString(strBasicDenyPerm)
                    strNICurrentFolderAllowPerms = RemoveRepeatedPermissionsFromString(strNICurrentFolderAllowPerms)
                    strNICurrentFolderDenyPerm = RemoveRepeatedPermissionsFromString(strNICurrentFolderDenyPerm)
                    'Create seperate string of current SID Allow permisison and Deny Permission
                    InterSectGrouprights(strBasicAllowPerms, strBasicDenyPerm, strCurrentSIDPermcombined)
                    strNICurrentFolderAllowPerms = strNICurrentFolderAllowPerms & strCurrentSIDPermcombined
                    InterSectGrouprights(strNICurrentFolderAllowPerms, strNICurrentFolderDenyPerm, CurrentSIDAllAdvPerms)
                    ' CurrentSIDAllAdvPerms is declared outside the loop and is not reset for each
                    ' key. Its value therefore comes from whatever InterSectGrouprights writes
                    ' into it for the current key.
                    CurrentSIDAllAdvPerms = RemoveRepeatedPermissionsFromString(CurrentSIDAllAdvPerms)
                    strCurrentSIDPermcombined = String.Empty
                    ' After the reset, strCurrentSIDPermcombined simply holds the de-duplicated
                    ' result of the second combination. That is the string split into rows below.
                    strCurrentSIDPermcombined = strCurrentSIDPermcombined & CurrentSIDAllAdvPerms
                    strCurrentSIDPermcombined = RemoveRepeatedPermissionsFromString(strCurrentSIDPermcombined)

                    ' The SecurityIdentifier constructor throws on a key that is not a SID string.
                    ' The Catch then ends the whole loop, and the bulk insert after the loop is
                    ' skipped.
                    Dim sidNT As New SecurityIdentifier(key)

                    UserSIDPairname = String.Empty
                    ' Resolves the SID on AssignedServerName to the display name stored on each
                    ' row; the name is reset first so the previous key's name is never reused.
                    TranslateAccountSidWithoutType(sidNT.Value, AssignedServerName, UserSIDPairname)

                    ' Permissions are '#'-separated. For example, "Read#Write#" splits into
                    ' "Read", "Write" and "", and the empty piece is skipped by the loop.
                    Splitstring = Split(strCurrentSIDPermcombined, "#")

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' An empty list still produces one row with a blank permission, so the
                        ' group appears in the report. The full-control test below runs
                        ' regardless.
                        If IsEmptyList(Splitstring) = True Then
                            StoreFileSecuirty(ShareStatusPermTable, AssignedServerName, Ar, Af, desc, UserSIDPairname, "", "", "", "Explicitly assigned group")
                        End If

                        ' When IsFullControl returns True, one "Full control" row replaces the
                        ' individual permission rows for this SID.
                        If IsFullControl(Splitstring) = True Then
                            StoreFileSecuirty(ShareStatusPermTable, AssignedServerName, Ar, Af, desc, UserSIDPairname, "Full control", "", "", "Explicitly assigned group")
                        Else
                            ' Writes one row per non-empty permission name, all with the same
                            ' server, Ar, Af, desc and group name.
                            For k As Integer = 0 To Splitstring.Length - 1
                                If Not Splitstring(k) = "" Then
                                    StoreFileSecuirty(ShareStatusPermTable, AssignedServerName, Ar, Af, desc, UserSIDPairname, Splitstring(k), "", "", "Explicitly assigned group")
                                End If
                            Next
                        End If
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        If IsEmptyList(Splitstring) = True Then
                            ' Same choices as the database-0 branch, but each row is appended to
                            ' strDaclStringBuilder instead of being written at once.
                            CreateFileSecBulkInsertQuery(ShareStatusPermTable, AssignedServerName, Ar, Af, desc, UserSIDPairname, "", "", "", "Explicitly assigned group", strDaclStringBuilder)
                        End If

                        If IsFullControl(Splitstring) = True Then
                            CreateFileSecBulkInsertQuery(ShareStatusPermTable, AssignedServerName, Ar, Af, desc, UserSIDPairname, "Full control", "", "", "Explicitly assigned group", strDaclStringBuilder)
                        Else
                            For k As Integer = 0 To Splitstring.Length - 1
                                If Not Splitstring(k) = "" Then
                                    CreateFileSecBulkInsertQuery(ShareStatusPermTable, AssignedServerName, Ar, Af, desc, UserSIDPairname, Splitstring(k), "", "", "Explicitly assigned group", strDaclStringBuilder)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            ' The collected fragments are joined with ";" and sent in one InsertBulkFileSecurity
            ' call. When no fragments were collected, the call is skipped.
            If ADConnectionManager.BackEndDatabase = 1 Then
                Dim strDaclString As String = String.Empty
                If strDaclStringBuilder.Count > 0 Then
                    strDaclString = String.Join(";", strDaclStringBuilder.ToArray())
                    InsertBulkFileSecurity(ShareStatusPermTable, strDaclString)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSpecificEffectivePermissionForGroup_File")
        End Try
    End Sub

    ''' <summary>
    ''' Splits the '|'-separated share list, opens a session to the server when credentials are set,
    ''' and calls FindSubFolderDetails for each share under "\\" &amp; StrServerName. It stops early
    ''' when blnCancelled is set. The table-name fields and the dialog's text controls are assigned
    ''' first, so the store routines have targets before any folder is processed.
    ''' </summary>
    Public Sub GetFolderDetails(StrServerName As String, CollectionKey As String, varShareFoldersList As String, EnumerateSubFolders As Boolean, varEnumShareFolderslevel As Short, blnHideIdenticalPermissons As Boolean, DatabaseName As String, strTableName1 As String, strTableName2 As String)
        Dim Splitter(0) As String
        Dim strvalueretrivedArray() As String
        Splitter(0) = "|"
        ' The string array is needed because String.Split takes an array of separator strings when
        ' StringSplitOptions is given.
        strvalueretrivedArray = Splitter

        Dim i As Integer = 0
        Dim RecCnt As Long = 0
        Dim DictUsers As New Dictionary(Of String, String)
        Dim ResultString() As String
        Try
            objProcessingDlg.SetTitle("Collecting data...")
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            'For Existing Shares
            ShareFoldersTable = strTableName1
            ShareStatusPermTable = strTableName2
            ' Keeps references to the dialog's report-name and current-item text controls.
            PermissionReportFolderTexboxORG = objProcessingDlg.GetReportNameIndicatorTextControl()
            PermissionReportFolderProcessingTexboxORG = objProcessingDlg.GetReportItemIndicatorTextControl()
            ' RemoveEmptyEntries drops empty segments, so "A||B" gives {"A", "B"}, which changes
            ' which element counts as the second of a pair.
            ResultString = varShareFoldersList.Split(strvalueretrivedArray, StringSplitOptions.RemoveEmptyEntries)
            ' Because the operator is And, both IsNullOrEmpty calls run; a session is opened only
            ' when the user name and password are both present. RecCnt is passed to
            ' EstablishSession and later to RemoveSession.
            If Not String.IsNullOrEmpty(strSessionUser) And Not String.IsNullOrEmpty(strSessionPassword) Then Utilities.EstablishSession(StrServerName, strSessionUser, strSessionPassword, RecCnt, 0)
            ' Progress reporting and cancellation on the shared background worker are turned on
            ' only for interactive runs; in schedule mode they are left as they are.
            If objProcessingDlg.IsScheduleMode = False Then
                ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
                ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            End If
            ' The list is read in pairs. For "A|B|C|D", i takes 0 and 2, and the folders passed
            ' are "B" and "D"; the first item of each pair is not used here.
            For i = 0 To ResultString.Length - 1 Step 2
                If i <= ResultString.Length Then
                    ' The dialog's cancel flag is copied from the field before the check, so the
                    ' dialog sees the same cancelled state that ends the loop.
                    objProcessingDlg.mblnCollectionCanceled = blnCancelled
                    If blnCancelled Then Exit For
                    ' Each share is scanned from its UNC root with an empty starting value for the
                    ' last argument, using the subfolder, depth and identical-permission options
                    ' the caller gave.
                    FindSubFolderDetails("\\" & StrServerName, ResultString(i + 1), EnumerateSubFolders, varEnumShareFolderslevel, blnHideIdenticalPermissons, String.Empty)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetFolderDetails")
        Finally
            ' Runs after success, failure or cancellation alike, even when no session was opened,
            ' using whatever value RecCnt holds at that point.
            Utilities.RemoveSession(StrServerName, RecCnt)
        End Try
    End Sub

End Class
