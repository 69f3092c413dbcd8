' Builds permission-search report rows for one principal, identified by a SID, on a file, folder
' or share. SearchAllItemsForPrincipalPermissions reads the principal's stored basic permission
' strings from a dictionary keyed by SID plus an allow/deny and inherited/explicit suffix, and
' sorts each string's names into basic and extra lists. It passes those lists to
' SearchAllItemsForAdvancedPermissions, then calls SearchAllItemsForFullControlPermissions. The
' advanced step reads the matching advanced-permission string and uses
' SearchForEqualityPermissions and IsListMatchesExactly to test whether it holds every selected
' advanced permission. It then writes inherited and explicit rows through
' StoreSearchPermissionsCompacted1, filtered by InheritanceMode. The methods share
' Me.BasicPermissions, Me.AdvancedPermissions and Me.InheritanceMode, and every method catches its
' own exceptions and logs them through WriteToLog instead of rethrowing.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.DirectoryServices
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Text
Imports System.ServiceProcess
Imports ARKWECommon

Partial Public Class BuiltinReports


#Region "GLOBAL VARIABLES DECLARATION"


#Region "Constants Declaration"
    ' <summary>
    ' "$Allow" and "$Deny" are appended to a SID to form the inherited dictionary keys, and
    ' explicit keys add NOTINHERITED, e.g. SID &amp; "$AllowNI". ALLOW_ONLY and DENY_ONLY are the
    ' ace-type values matched in Select Case.
    ' </summary>
    ' <summary>
    ' YES is passed with inherited report rows and NO with explicit ones.
    ' </summary>
#End Region
#End Region

#Region "NTFS FILES AND FOLDERS & SHARES REPORTS CODE"


#Region "Code for Search all items"


    ''' <summary>
    ''' Entry point for one principal on one item. Each requested ace type (allow or deny) is
    ''' handled in turn. Basic permission strings are read from ExistingBasicPermDict under two
    ''' keys: the SID with the inherited suffix, and the SID with the NI (not inherited) suffix.
    ''' Their names are split into basic and extra lists, and those lists are handed to the advanced
    ''' and full-control searches for the same ace type.
    ''' </summary>
    Public Function SearchAllItemsForPrincipalPermissions(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), Acetypes As List(Of String), SearchObjectSID As String, strUserName As String, strFolderpath As String, strShareName As String, strShareFolderName As String, strServerName As String, objectType As String) As Boolean
        Dim strInheritAllowExistingPermissions As String = String.Empty
        Dim listForAllAcls As New List(Of String)()
        ' Eight lists: allow/deny × inherited/explicit × basic/extra. They are declared outside
        ' the ace-type loop, so a repeated ace type in Acetypes adds to the same lists instead of
        ' starting fresh. The Contains checks keep each list free of duplicates.
        Dim InheritAllowBasicPerms As New List(Of String)()

        Dim InheritAllowExtraPerms As New List(Of String)()

        Dim NoAllowBasicPerms_List As New List(Of String)()

        Dim NoAllowExtraPerms_List As New List(Of String)()

        Dim InheritDenyBasicPerms As New List(Of String)()

        Dim InheritDenyExtraPerms As New List(Of String)()

        Dim NoDenyBasicPerms_List As New List(Of String)()

        Dim NoDenyExtraPerms_List As New List(Of String)()

        ' One Try covers the whole loop, so an exception while handling the allow type also skips
        ' any later ace types for this principal.
        Try

            For Each cAcetype As String In Acetypes

                Dim ExistingPermssion As String = String.Empty

                ' With an empty or null SID no key can be built, so every ace type is skipped and
                ' no row is written.
                If (String.IsNullOrEmpty(SearchObjectSID) = False) Then

                    Select Case cAcetype

                        Case Me.ALLOW_ONLY

                            'Inherit allow permissions
                            If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW)) Then
                                ' ContainsKey has already confirmed the key, so TryGetValue always
                                ' fills ExistingPermssion here; the emptiness check below still
                                ' guards against an empty stored value.
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & BuiltinReports.ALLOW, ExistingPermssion)

                                If (String.IsNullOrEmpty(ExistingPermssion) = False) Then

                                    Dim listForAcls As New List(Of String)()
                                    ' GetSeperatedBasicPermissions turns the stored string into
                                    ' individual permission names. The names are only used when
                                    ' IsBasicPermission accepts the list.
                                    listForAcls = GetSeperatedBasicPermissions(ExistingPermssion)

                                    If (IsBasicPermission(listForAcls) = True) Then
                                        For Each perm As String In listForAcls
                                            ' Names found in Me.BasicPermissions go to the basic
                                            ' list and all others to the extra list. For example,
                                            ' {Read, Write, Take ownership} with BasicPermissions
                                            ' holding Read and Write gives basic {Read, Write} and
                                            ' extra {Take ownership}.
                                            If (Me.BasicPermissions.Contains(perm)) Then
                                                If (Not InheritAllowBasicPerms.Contains(perm)) Then
                                                    InheritAllowBasicPerms.Add(perm)

                                                End If
                                            Else
                                                If (Not Me.BasicPermissions.Contains(perm) AndAlso Not InheritAllowExtraPerms.Contains(perm)) Then

                                                    InheritAllowExtraPerms.Add(perm)

                                                End If

                                            End If
                                        Next

                                    End If

                                End If

                            End If

                            'No Inherit allow permission
                            ExistingPermssion = String.Empty
                            ' Explicit (not inherited) allow entries are stored under a separate
                            ' key: the SID followed by "$AllowNI". They fill their own lists, so
                            ' explicit and inherited rows stay apart.
                            If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$AllowNI")) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$AllowNI", ExistingPermssion)

                                If (String.IsNullOrEmpty(ExistingPermssion) = False) Then

                                    Dim listForAcls As New List(Of String)()
                                    listForAcls = GetSeperatedBasicPermissions(ExistingPermssion)

                                    If (IsBasicPermission(listForAcls) = True) Then
                                        For Each perm As String In listForAcls
                                            If (Me.BasicPermissions.Contains(perm)) Then
                                                If (Not NoAllowBasicPerms_List.Contains(perm)) Then
                                                    NoAllowBasicPerms_List.Add(perm)

                                                End If
                                            Else
                                                If (Not Me.BasicPermissions.Contains(perm) AndAlso Not NoAllowExtraPerms_List.Contains(perm)) Then
                                                    NoAllowExtraPerms_List.Add(perm)

                                                End If

                                            End If
                                        Next

                                    End If

                                End If
                            End If

                            'Search for Advance Allow permissions
                            SearchAllItemsForAdvancedPermissions(InheritAllowBasicPerms, NoAllowBasicPerms_List, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, Me.ALLOW_ONLY, strShareName, strShareFolderName, strServerName, objectType, InheritAllowExtraPerms, NoAllowExtraPerms_List)
                            ' The full-control search receives the raw dictionaries rather than
                            ' the split lists, and always runs after the advanced search for the
                            ' same ace type.
                            SearchAllItemsForFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, Me.ALLOW_ONLY, strShareName, strShareFolderName, strServerName, objectType)

                        Case Me.DENY_ONLY

                            'Inherit Deny permissions
                            If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY)) Then
                                ' Deny handling mirrors allow, using the DENY suffix for inherited
                                ' entries and "$DenyNI" for explicit ones.
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & DENY, ExistingPermssion)

                                Dim listForAcls As New List(Of String)()
                                listForAcls = GetSeperatedBasicPermissions(ExistingPermssion)

                                If (IsBasicPermission(listForAcls) = True) Then
                                    For Each perm As String In listForAcls
                                        If (Me.BasicPermissions.Contains(perm)) Then
                                            If (Not InheritDenyBasicPerms.Contains(perm)) Then
                                                InheritDenyBasicPerms.Add(perm)

                                            End If
                                        Else
                                            If (Not Me.BasicPermissions.Contains(perm) AndAlso Not InheritDenyExtraPerms.Contains(perm)) Then

                                                InheritDenyExtraPerms.Add(perm)

                                            End If

                                        End If
                                    Next

                                End If

                            End If


                            'No Inherit deny permission
                            ExistingPermssion = String.Empty
                            If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & "$DenyNI")) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & "$DenyNI", ExistingPermssion)

                                If (String.IsNullOrEmpty(ExistingPermssion) = False) Then

                                    Dim listForAcls As New List(Of String)()
                                    listForAcls = GetSeperatedBasicPermissions(ExistingPermssion)

                                    If (IsBasicPermission(listForAcls) = True) Then

                                        For Each perm As String In listForAcls

                                            If (Me.BasicPermissions.Contains(perm)) Then

                                                If (Not NoDenyBasicPerms_List.Contains(perm)) Then
                                                    NoDenyBasicPerms_List.Add(perm)

                                                End If

                                            Else

                                                If (Not Me.BasicPermissions.Contains(perm) AndAlso Not NoDenyExtraPerms_List.Contains(perm)) Then

                                                    NoDenyExtraPerms_List.Add(perm)

                                                End If

                                            End If

                                        Next

                                    End If

                                End If

                            End If

                            'Search for Advance Deny permissions

                            SearchAllItemsForAdvancedPermissions(InheritDenyBasicPerms, NoDenyBasicPerms_List, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, Me.DENY_ONLY, strShareName, strShareFolderName, strServerName, objectType, InheritDenyExtraPerms, NoDenyExtraPerms_List)
                            ' As with allow, the full-control search follows the advanced search
                            ' and reads the dictionaries directly.
                            SearchAllItemsForFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, Me.DENY_ONLY, strShareName, strShareFolderName, strServerName, objectType)

                    End Select

                End If

            Next

        Catch ex As Exception
            ' Err.Number and Err.Description describe the caught exception; the error is logged
            ' and not rethrown.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForPrincipalPermissions")
        End Try

    End Function

    ''' <summary>
    ''' Writes report rows for one ace type. It combines the basic lists built by
    ''' SearchAllItemsForPrincipalPermissions with any advanced permissions stored under the
    ''' matching key in HoldingAdvancePerms. An inherited row and an explicit row are each
    ''' considered, and each is written at most once. A row is written when an advanced match is
    ''' found or when basic permissions exist, and only if InheritanceMode allows that kind of row.
    ''' </summary>
    Public Function SearchAllItemsForAdvancedPermissions(ByVal PresentBaseInheritedPermissions As List(Of String), ByVal PresentBaseNotInheritedPermissions As List(Of String), ByRef HoldingAdvancePerms As Dictionary(Of String, String), Username As String, strFolderPath As String, strCurrentSID As String, InheritanceType As String, strShareName As String, strShareFolderName As String, strServerName As String, ObjectType As String, PresentBaseInheritedExtraPermisions As List(Of String), PresentBaseNotInheritedExtraPermisions As List(Of String)) As Boolean
        Dim ExistingAdvPermList As New List(Of String)()
        Dim ExistingExtrapermList As New List(Of String)()
        Dim ancestoradvpermissions As String = String.Empty
        Dim inheritanceFlag As Boolean = False
        Dim noinheritanceFlag As Boolean = False
        Dim Nocriteriaflag As Boolean = False
        Dim OnlythisObjectflag As Boolean = False
        Dim SubfolderAndFilesflag As Boolean = False

        Try

            ' InheritanceMode 0 allows both inherited and explicit rows. Mode 1 allows only the
            ' inherited rows, and mode 2 allows only the explicit rows. Any other value sets no
            ' flag, so no row is written.
            If (Me.InheritanceMode = 0) Then

                Nocriteriaflag = True

            ElseIf (Me.InheritanceMode = 1) Then

                OnlythisObjectflag = True

            ElseIf (Me.InheritanceMode = 2) Then

                SubfolderAndFilesflag = True

            End If

            Select Case InheritanceType

                Case Me.ALLOW_ONLY


                    'For Inherit Allow permissions 
                    If (Me.AdvancedPermissions.Count > 0 AndAlso HoldingAdvancePerms.ContainsKey(strCurrentSID & Me.ALLOW)) Then

                        'Get Advance Allow Permissions from Dictionary
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & Me.ALLOW, ancestoradvpermissions)

                        ' An advanced search only runs when advanced permissions were selected and
                        ' a non-empty stored string exists. Otherwise ExistingAdvPermList stays
                        ' empty and only the basic-permission fallback below can write a row.
                        If (String.IsNullOrEmpty(ancestoradvpermissions) = False) Then

                            'Search for Advance Permissions
                            SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, ancestoradvpermissions, ExistingAdvPermList, ExistingExtrapermList)

                            'Match Criteria
                            If (Nocriteriaflag = True Or OnlythisObjectflag = True) Then


                                ' An inherited row is written when inherited basic permissions
                                ' exist or the advanced search found a match. For example, basic
                                ' list empty but stored advanced permissions containing every
                                ' selected one still gives a row.
                                If (PresentBaseInheritedPermissions.Count > 0 OrElse ExistingAdvPermList.Count > 0) Then

                                    'Write Search Files and Folders Report for Permissions
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExistingAdvPermList, ExistingExtrapermList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, Me.ALLOW_ONLY, BuiltinReports.YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)

                                    ' This flag stops the fallback below from writing a second
                                    ' inherited row for the same principal and item.
                                    inheritanceFlag = True

                                End If

                            End If

                        End If

                    End If

                    'To Fill Inherit Allow Basic Permisssions 
                    If (Nocriteriaflag = True Or OnlythisObjectflag = True) AndAlso (PresentBaseInheritedPermissions.Count > 0) AndAlso (inheritanceFlag = False) Then

                        ' Fallback for inherited basic permissions that got no row above. This
                        ' happens when no advanced entry was stored or it did not contain every
                        ' selected advanced permission, so the advanced lists passed here are
                        ' usually empty.
                        If (inheritanceFlag = False) Then

                            'Write Search Files and Folders Report for Permissions
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExistingAdvPermList, ExistingExtrapermList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, Me.ALLOW_ONLY, BuiltinReports.YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)


                        End If

                    End If

                    ' The lists are cleared so advanced permissions matched for the inherited row
                    ' cannot appear in the explicit row. ancestoradvpermissions is reset before
                    ' the next lookup.
                    ExistingAdvPermList.Clear()
                    ExistingExtrapermList.Clear()
                    ancestoradvpermissions = String.Empty
                    'For No Inherit Allow permissions 
                    If (Me.AdvancedPermissions.Count > 0) AndAlso (HoldingAdvancePerms.ContainsKey(strCurrentSID & "$AllowNI") = True) Then
                        'Get Advance No Inherit Allow Permissions from Dictionary
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$AllowNI", ancestoradvpermissions)

                        ' The explicit pass repeats the inherited logic against the "$AllowNI"
                        ' key, gated by the modes that allow explicit rows (0 or 2).
                        If (String.IsNullOrEmpty(ancestoradvpermissions) = False) Then

                            'Search for Advance Permissions
                            SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, ancestoradvpermissions, ExistingAdvPermList, ExistingExtrapermList)


                            'Match Criteria
                            If (Nocriteriaflag = True Or SubfolderAndFilesflag = True) Then


                                ' Same rule as the inherited row: explicit basic permissions or an
                                ' advanced match are enough. The row is tagged NO and NOTINHERITED
                                ' rather than YES and "I".
                                If (PresentBaseNotInheritedPermissions.Count > 0 OrElse ExistingAdvPermList.Count > 0) Then

                                    'Write Search Files and Folders Report for Permissions
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExistingAdvPermList, ExistingExtrapermList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, Me.ALLOW_ONLY, BuiltinReports.NO, ObjectType, BuiltinReports.NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)

                                    ' Prevents the explicit fallback below from writing a
                                    ' duplicate row.
                                    noinheritanceFlag = True

                                End If

                            End If

                        End If

                    End If

                    'To Fill No Inherit Basic Allow Permissions 
                    If (Nocriteriaflag = True Or SubfolderAndFilesflag = True) AndAlso (PresentBaseNotInheritedPermissions.Count > 0) Then

                        ' Writes the explicit row from basic permissions alone when the advanced
                        ' pass did not write one.
                        If (noinheritanceFlag = False) Then

                            'Write Search Files and Folders Report for Permissions
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExistingAdvPermList, ExistingExtrapermList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, Me.ALLOW_ONLY, BuiltinReports.NO, ObjectType, BuiltinReports.NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)


                        End If

                    End If

                ' Deny mirrors the allow case exactly, reading the DENY and "$DenyNI" keys and
                ' tagging rows with DENY_ONLY.
                Case Me.DENY_ONLY

                    'For Inherit Deny permissions 
                    If (Me.AdvancedPermissions.Count > 0 AndAlso HoldingAdvancePerms.ContainsKey(strCurrentSID & Me.DENY)) Then


                        'Get Advance Deny Permissions from Dictionary
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & Me.DENY, ancestoradvpermissions)

                        ' An empty stored deny string skips the advanced search, leaving only the
                        ' basic-permission fallback.
                        If (String.IsNullOrEmpty(ancestoradvpermissions) = False) Then

                            'Search for Advance Permissions
                            SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, ancestoradvpermissions, ExistingAdvPermList, ExistingExtrapermList)

                            'Match Criteria
                            If (Nocriteriaflag = True Or OnlythisObjectflag = True) Then


                                ' An inherited deny row needs inherited deny basic permissions or
                                ' an advanced deny match.
                                If (PresentBaseInheritedPermissions.Count > 0 OrElse ExistingAdvPermList.Count > 0) Then

                                    'Write Search Files and Folders Report for Permissions
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExistingAdvPermList, ExistingExtrapermList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, Me.DENY_ONLY, BuiltinReports.YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)

                                    ' Set so the inherited deny fallback below does not repeat the
                                    ' row.
                                    inheritanceFlag = True


                                End If

                            End If

                        End If

                    End If

                    'To Fill Inherit Deny Basic Permisssions 
                    If (Nocriteriaflag = True Or OnlythisObjectflag = True) AndAlso (PresentBaseInheritedPermissions.Count > 0) Then

                        ' The outer condition here does not test inheritanceFlag, so this inner
                        ' check alone prevents a second inherited deny row.
                        If (inheritanceFlag = False) Then

                            ' Fallback row for inherited deny basic permissions when no advanced
                            ' deny match produced one.
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExistingAdvPermList, ExistingExtrapermList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, Me.DENY_ONLY, BuiltinReports.YES, ObjectType, "I", PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)


                        End If

                    End If

                    ' The lists are cleared so the inherited deny match does not leak into the
                    ' explicit deny row.
                    ExistingAdvPermList.Clear()
                    ExistingExtrapermList.Clear()
                    ancestoradvpermissions = String.Empty
                    'For No Inherit Deny permissions 
                    If (Me.AdvancedPermissions.Count > 0) AndAlso (HoldingAdvancePerms.ContainsKey(strCurrentSID & "$DenyNI") = True) Then

                        'Get Advance No Inherit Deny Permissions from Dictionary
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$DenyNI", ancestoradvpermissions)

                        ' Explicit deny entries read from "$DenyNI" follow the same empty-string
                        ' guard.
                        If (String.IsNullOrEmpty(ancestoradvpermissions) = False) Then

                            'Search for Advance Permissions
                            SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, ancestoradvpermissions, ExistingAdvPermList, ExistingExtrapermList)


                            'Match Criteria
                            If (Nocriteriaflag = True Or SubfolderAndFilesflag = True) Then


                                ' An explicit deny row is written when explicit deny basic
                                ' permissions or an advanced match exist, in modes 0 or 2.
                                If (PresentBaseNotInheritedPermissions.Count > 0 OrElse ExistingAdvPermList.Count > 0) Then

                                    'Write Search Files and Folders Report for Permissions
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExistingAdvPermList, ExistingExtrapermList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, Me.DENY_ONLY, BuiltinReports.NO, ObjectType, BuiltinReports.NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)

                                    ' Stops the explicit deny fallback from writing a duplicate
                                    ' row.
                                    noinheritanceFlag = True


                                End If

                            End If

                        End If

                    End If

                    'To Fill No Inherit Basic Deny Permissions 
                    If (Nocriteriaflag = True Or SubfolderAndFilesflag = True) AndAlso (PresentBaseNotInheritedPermissions.Count > 0) Then

                        ' Writes the explicit deny row from basic permissions alone when no
                        ' advanced row was written.
                        If (noinheritanceFlag = False) Then

                            'Write Search Files and Folders Report for Permissions
                            StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, ExistingAdvPermList, ExistingExtrapermList, PresentBaseInheritedPermissions, PresentBaseNotInheritedPermissions, strCurrentSID, Me.DENY_ONLY, BuiltinReports.NO, ObjectType, BuiltinReports.NOTINHERITED, PresentBaseInheritedExtraPermisions, PresentBaseNotInheritedExtraPermisions, False)


                        End If

                    End If


            End Select


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAlItemsForAdvancedPermissions")
        End Try

    End Function

    ''' <summary>
    ''' Tests a "#"-separated stored permission string against the selected permissions. On a match
    ''' PresentPermissions becomes a copy of the selection, and any stored names that were not
    ''' selected are returned through Extrapermissions. Example: stored "Read#Write#Delete" with
    ''' selected {Read, Write} gives present {Read, Write} and extra {Delete}. With selected {Read,
    ''' Modify} nothing changes.
    ''' </summary>
    Public Function SearchForEqualityPermissions(ByRef SelectedPermissions As List(Of String), ObjectSID As String, StoredPermissions As String, ByRef PresentPermissions As List(Of String), ByRef Extrapermissions As List(Of String)) As Boolean
        Dim arrStoredpermissions() As String
        Dim PermissionList As New List(Of String)()
        Dim ExtraPermList As New List(Of String)()
        Dim ExtraPermissionList As New List(Of String)()

        ' The stored format separates permission names with "#".
        Dim arrsplitOccurences() As String = {"#"}
        Dim IsExtraPermissionsPresent As Boolean = False
        Try
            ' RemoveEmptyEntries drops empty segments, so "Read##Write#" yields {Read, Write}.
            arrStoredpermissions = StoredPermissions.Split(arrsplitOccurences, StringSplitOptions.RemoveEmptyEntries)

            If (IsEmptyList(arrStoredpermissions) = False) Then

                For Each strPermission As String In arrStoredpermissions
                    If (String.IsNullOrEmpty(strPermission) = False) Then
                        ' Duplicate names in the stored string are kept only once before
                        ' comparing.
                        If (Not PermissionList.Contains(strPermission)) Then
                            PermissionList.Add(strPermission)
                        End If

                    End If
                Next

                'Check for exact match of permissions

                If (IsListMatchesExactly(PermissionList, SelectedPermissions, IsExtraPermissionsPresent, ExtraPermList) = False) Then
                    ' On a failed match both output lists are left as the caller passed them,
                    ' which callers expect to be empty.
                    Exit Function
                Else
                    ' The match is all-or-nothing: present permissions become the whole selection,
                    ' never a partial subset.
                    PresentPermissions.Clear()
                    Extrapermissions.Clear()
                    For Each perm As String In SelectedPermissions
                        PresentPermissions.Add(perm)
                    Next

                    If (IsExtraPermissionsPresent) Then

                        ' This replaces the caller's list variable with ExtraPermList rather than
                        ' copying into it, because the parameter is ByRef.
                        Extrapermissions = ExtraPermList
                    End If

                End If

                Exit Function

            Else

                ' A stored string made only of separators splits to nothing. It then counts as
                ' "Full Control", but only when that permission was selected, and
                ' PresentPermissions is appended to without being cleared.
                If (SelectedPermissions.Contains("Full Control")) Then

                    PresentPermissions.Add("Full Control")
                    Exit Function

                Else

                    Exit Function

                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForEqualityPermissions")
        End Try


    End Function

    ''' <summary>
    ''' Returns every distinct stored permission name through PresentPermissions without comparing
    ''' against the selection. A string with no names becomes {"Full Control"}.
    ''' </summary>
    Public Function SearchForAllEqualityPermissions1(ByRef SelectedPermissions As List(Of String), ObjectSID As String, StoredPermissions As String, ByRef PresentPermissions As List(Of String), ByRef Extrapermissions As List(Of String)) As Boolean
        Dim arrStoredpermissions() As String
        Dim PermissionList As New List(Of String)()
        Dim ExtraPermList As New List(Of String)()
        Dim ExtraPermissionList As New List(Of String)()

        Dim arrsplitOccurences() As String = {"#"}
        Dim IsExtraPermissionsPresent As Boolean = False
        Try
            arrStoredpermissions = StoredPermissions.Split(arrsplitOccurences, StringSplitOptions.RemoveEmptyEntries)

            If (IsEmptyList(arrStoredpermissions) = False) Then

                For Each strPermission As String In arrStoredpermissions
                    If (String.IsNullOrEmpty(strPermission) = False) Then
                        If (Not PermissionList.Contains(strPermission)) Then
                            PermissionList.Add(strPermission)
                        End If

                    End If
                Next

            Else

                ' The stored string had no non-empty segment, so "Full Control" is used as the
                ' only permission.
                If (Not PermissionList.Contains("Full Control")) Then

                    PermissionList.Add("Full Control")

                End If

            End If
            ' Clear empties the caller's existing list first. The next line then points the ByRef
            ' variable at the new PermissionList, so other references to the old list see it
            ' empty.
            PresentPermissions.Clear()
            PresentPermissions = PermissionList

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForEqualityPermissions")
        End Try


    End Function


    ''' <summary>
    ''' Despite its name, this is a containment test rather than an equality test. It returns True
    ''' when SelectedPermissionsList is non-empty and every selected name occurs in
    ''' PresentPermissionList. On True, present names that were not selected are added to
    ''' ExtraPermissionsList. Example: present {Read, Write, Delete} with selected {Read, Write}
    ''' gives True and extras {Delete}.
    ''' </summary>
    Public Function IsListMatchesExactly(PresentPermissionList As List(Of String), SelectedPermissionsList As List(Of String), ByRef IsExtraPermissionsPresent As Boolean, ByRef ExtraPermissionsList As List(Of String)) As Boolean

        Dim IsExistMatchesExactly As Boolean = False

        Try

            ' The flag is reset on every call, but ExtraPermissionsList is not cleared; new extras
            ' are added to whatever it already holds.
            IsExtraPermissionsPresent = False
            For Each selectedpermormal As String In SelectedPermissionsList

                If (PresentPermissionList.Contains(selectedpermormal)) Then
                    ' The result starts False, so an empty selection never sets it and the method
                    ' returns False.
                    IsExistMatchesExactly = True

                Else

                    IsExistMatchesExactly = False
                    ' The first selected name missing from the present list decides the result;
                    ' later names are not checked.
                    Exit For


                End If

            Next

            ' Extras are only collected after a successful match.
            If (IsExistMatchesExactly = True) Then

                For Each Presentperm As String In PresentPermissionList
                    ' Empty names, selected names and names already recorded are skipped, so each
                    ' extra appears once.
                    If (String.IsNullOrEmpty(Presentperm) = False AndAlso SelectedPermissionsList.Contains(Presentperm) = False AndAlso ExtraPermissionsList.Contains(Presentperm) = False) Then
                        ExtraPermissionsList.Add(Presentperm)
                    End If
                Next

                ' The flag reports whether the list holds any extras, including any that were
                ' already in it before the call.
                If (ExtraPermissionsList.Count > 0) Then
                    IsExtraPermissionsPresent = True
                End If


            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsListMatchesExactly")

        End Try

        ' If an exception was logged, the result reflects the matching done up to that point.
        Return IsExistMatchesExactly

    End Function

    ''' <summary>
    ''' Same containment test as IsListMatchesExactly, with ReferenceList in the role of the
    ''' selection and ToCompareList in the role of the present permissions. It returns True when
    ''' every reference name occurs in ToCompareList, and then collects ToCompareList's other names
    ''' as extras.
    ''' </summary>
    Public Function IsListMatchesExactly_BACK(ReferenceList As List(Of String), ToCompareList As List(Of String), ByRef IsExtraPermissionsPresent As Boolean, ByRef ExtraPermissionsList As List(Of String)) As Boolean
        Dim IsListIdentical As Boolean = False
        Try

            IsExtraPermissionsPresent = False
            For Each selectedpermormal As String In ReferenceList

                If (ToCompareList.Contains(selectedpermormal)) Then
                    IsListIdentical = True

                Else

                    IsListIdentical = False
                    Exit For


                End If

            Next

            If (IsListIdentical = True) Then

                For Each Presentperm As String In ToCompareList
                    If (String.IsNullOrEmpty(Presentperm) = False AndAlso ReferenceList.Contains(Presentperm) = False AndAlso ExtraPermissionsList.Contains(Presentperm) = False) Then
                        ExtraPermissionsList.Add(Presentperm)
                    End If
                Next

                If (ExtraPermissionsList.Count > 0) Then
                    IsExtraPermissionsPresent = True
                End If


            End If

        Catch ex As Exception
            ' Errors here are logged under the label "IsListMatchesExactly".
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsListMatchesExactly")

        End Try

        Return IsListIdentical

    End Function

#End Region


#End Region


End Class
