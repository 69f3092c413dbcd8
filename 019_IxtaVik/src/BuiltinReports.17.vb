' Saves folder and file permission findings to a database and searches the permission dictionaries
' for chosen accounts. The two dictionary walks take each account in mSearchAccounts and look up
' its SID with GetAccountSid. They translate the SID back with TranslateAccountSid, and when the
' name matches and the SID appears in the dictionary for its type, they pass that type's advanced
' and NI dictionaries to one of two search routines. Which routine runs depends on whether the
' permission filter lists have entries. SearchEntriesForPrincipalPermissions1 reads the Allow and
' Deny entries for one SID, sorts them into basic and advanced lists, and hands them to
' SearchForAdvancedPermissions and SearchAllItemsForFullControlPermissions.
' StoreSearchBasicPermission writes one result row to the folder security table, using the back
' end that ADConnectionManager.BackEndDatabase selects.
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports ARKWECommon.mGlob
Imports ARKWECommon.mReg
Imports System.IO
Imports System.DirectoryServices.AccountManagement
Imports ARKWECommon

Partial Public Class BuiltinReports
    ' <summary>
    ' These are suffixes appended to a SID to form keys in the basic permission dictionary. Adding
    ' "NI" gives the second key read for the same SID, for example "&lt;SID&gt;$DenyNI".
    ' </summary>
    ' <summary>
    ' A translated name equal to this, ignoring case, is logged as an account that could not be
    ' translated.
    ' </summary>
    ' <summary>
    ' These are the ACE type names expected in Acetypes. Any other name is ignored by the Select
    ' Case in SearchEntriesForPrincipalPermissions1.
    ' </summary>

    Private Sub StoreSearchBasicPermission(ByVal PrincipalAccount As String, ByRef FolderSecurityShareName As String, ByRef FolderSecurityFolderName As String, ByRef FolderSecurityPath As String, ByVal strServerName As String, ByVal Permissions As String, ByVal SIDvalue As String, ByVal AccessControlType As String, ByVal IsInherited As String, ByVal ItemObjectType As String)
        Dim blnval As Boolean = False
        Dim BIE As Object = Nothing
        Dim searchrst As Object = Nothing
        Dim strQuery As String = String.Empty
        Dim strFolderPathValue As String = String.Empty
        ' These two flags control the later steps: no recordset is opened without a connection,
        ' and no row is added without a recordset.
        Dim blnOpenSearchConnection As Boolean = False
        Dim blnSearchrecordsetOpen As Boolean = False
        Try

            'Open the database connnection
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' BackEndDatabase 0 uses the local PowerSearch.dat file through OpenConnection,
                ' OpenRecordSet and CloseRecordset. Any other value uses the SQL database named by
                ' GetSQLDBName through the Ex helpers. The same test picks the matching open and
                ' close calls further down, so a change to one branch must be made in all of them.
                blnOpenSearchConnection = OpenConnection(BIE, CurrentPath("PowerSearch.dat"))
            Else
                blnOpenSearchConnection = OpenDBConnectionEx(BIE, ADConnectionManager.GetSQLDBName)
            End If

            'Convert the long path to UNC path if the path if long
            Call GetSharePathFromUNCPathForStoring(FolderSecurityPath, strFolderPathValue)
            ' The path is converted before this check, so the conversion runs even when no
            ' connection opened. Its result is only used once a recordset is open.
            If blnOpenSearchConnection = True Then

                'Open the recordset
                Dim strSecTableName As String = FolderSecurityTable
                ' Brackets are stripped here and added back once in the query. So a table name
                ' given as [Name] or as Name both give SELECT * FROM [Name].
                strSecTableName = strSecTableName.Replace("[", "").Trim
                strSecTableName = strSecTableName.Replace("]", "").Trim
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' The clause 1=2 matches no rows. The recordset is opened only for its
                    ' columns, so AddNew can append a row without reading the existing table.
                    strQuery = "SELECT * FROM  [" & strSecTableName & "] Where 1=2"
                    ' A keyset cursor with optimistic locking gives an updatable recordset, which
                    ' the AddNew and Update calls below need.
                    blnSearchrecordsetOpen = OpenRecordSet(searchrst, strQuery, BIE, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseServer)
                Else
                    strQuery = "SELECT * FROM  [" & strSecTableName & "] Where 1=2"
                    blnSearchrecordsetOpen = OpenRecordsetEx(BIE, searchrst, strQuery)
                End If

                If blnSearchrecordsetOpen = True Then
                    ' Err is cleared so that the check after the field assignments sees only
                    ' errors raised while filling this row.
                    Err.Clear()
                    ' The column names below must match the folder security table exactly,
                    ' including the spaces and slashes in names such as Host Name and
                    ' SecFolder/FileName.
                    searchrst.AddNew()
                    searchrst("TaskName") = ReportName
                    searchrst("Host Name") = strServerName
                    searchrst("SecShareName") = FolderSecurityShareName
                    searchrst("SecFolder/FileName") = FolderSecurityFolderName
                    ' The stored path is the form produced by GetSharePathFromUNCPathForStoring, not
                    ' FolderSecurityPath as passed in.
                    searchrst("SecFolder/FilePath") = strFolderPathValue
                    ' The account is stored under the name the caller passes, and its SID goes to
                    ' a separate column.
                    searchrst("User/Group Name") = PrincipalAccount
                    'DE18170
                    If Permissions.EndsWith("#") Then
                        ' Only a # that is the very last character is removed, and the rest is
                        ' then trimmed. For example "Read, Write #" becomes "Read, Write", while
                        ' "Read# " is left as it is because it ends in a space.
                        Permissions = Permissions.Remove(Permissions.Length - 1, 1).Trim()
                    End If
                    searchrst("Permissions") = Permissions
                    searchrst("SID") = SIDvalue
                    searchrst("Access Control Type") = AccessControlType
                    searchrst("Inherited") = IsInherited
                    searchrst("Object Type") = ItemObjectType

                    ' A nonzero error cancels the pending row so that no partly filled row is
                    ' saved, and it is logged under the Storedata tag. Otherwise Update commits
                    ' the row.
                    If Err.Number <> 0 Then
                        blnval = False
                        searchrst.CancelUpdate()
                        Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchbasicpermissions-Storedata")
                    Else
                        searchrst.Update()
                        blnval = True
                    End If
                End If

                ' The recordset is closed whether or not the row was saved, but only when a
                ' connection was opened.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call CloseRecordset(searchrst)
                Else
                    Call CloseRecordsetEx(searchrst)
                End If

            End If

            ' The connection is closed whether or not it opened.
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseConnection(BIE)
            Else
                Call CloseDBConnectionEx(BIE)
            End If

        Catch ex As Exception
            ' On an exception the recordset and the connection are both closed even if either was
            ' never opened, so the close helpers may receive Nothing here.
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchBasicPermission")
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseRecordset(searchrst)
                Call CloseConnection(BIE)
            Else
                Call CloseRecordsetEx(searchrst)
                Call CloseDBConnectionEx(BIE)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Walks every account in mSearchAccounts and resolves it to a SID and back. For users, groups, aliases and
    ''' well-known SIDs that have entries on this item, it runs the permission search for that SID.
    ''' </summary>
    Private Sub SearchForSpecificUsersPermissionFromDictionary(ByRef userSidPermissionDict As Dictionary(Of String, String), ByRef userSidPermissionAdvancedDict As Dictionary(Of String, String), ByRef userSidPermissionAdvancedNIDict As Dictionary(Of String, String), ByRef grpSidPermissionDict As Dictionary(Of String, String), ByRef grpSidPermissionAdvancedDict As Dictionary(Of String, String), ByRef groupSidPermissionAdvancedNIDict As Dictionary(Of String, String), ByRef WellKnownSidPermissionDict As Dictionary(Of String, String), ByRef WellKnownSidPermissionAdvancedDict As Dictionary(Of String, String), ByRef WellKnownSidPermissionAdvancedNIDict As Dictionary(Of String, String), ByRef strFoldername As String, ByRef strShareFolderName As String, ByVal strFolderPath As String, ByVal strServerName As String, ByVal strParentPath As String, ByVal ItemObjectType As String)
        Dim strFolderPathVal As String = String.Empty
        Dim strFolderPathValue As String = String.Empty
        Dim strAcetypesSQLName As String = String.Empty
        Dim strAcetypesSQLValue As String = String.Empty
        Dim strItemObjectType As String = String.Empty
        Dim AdvancedDenyPermissions As New List(Of String)
        Dim AdvancedAllowPermissions As New List(Of String)
        Dim AdvancedAllowtempPermissions As New StringBuilder
        Dim strKeyPrincipal As String
        Dim PrincipalobjectName As String
        Dim PrincipalobjectType As String
        Dim FinalSIDPrincipal As String
        Dim PrincipalobjectSID As String
        Dim lstValue As List(Of String)
        Dim strAccount As String
        Dim Identity As SecurityIdentifier
        Try
            ' Every key of mSearchAccounts is visited. The per-account values are reset at the top
            ' of each pass so that nothing carries over from the previous account.
            For Each strKeyPrincipal In mSearchAccounts.Keys ' Dictionary.Keys
                'Get the dictionary values
                FinalSIDPrincipal = String.Empty
                PrincipalobjectName = String.Empty
                PrincipalobjectType = String.Empty
                PrincipalobjectSID = String.Empty
                lstValue = New List(Of String)
                strAccount = String.Empty
                strAccount = strKeyPrincipal

                ' The key comes from the dictionary itself, so this lookup finds it and replaces
                ' the empty list with the stored one. The stored first element is passed to
                ' GetAccountSid in the same position where the fallback passes strServerName.
                mSearchAccounts.TryGetValue(strKeyPrincipal, lstValue)

                ' Whatever IsInteractive holds, the lookup order is the same: the stored first
                ' value is tried first, then strServerName when that gives no SID. An account with
                ' an empty list gets no lookup at all and is logged as untranslated.
                If IsInteractive <> "Y" Then
                    If lstValue.Count > 0 Then
                        If Not String.IsNullOrEmpty(lstValue.Item(0).ToString) Then
                            FinalSIDPrincipal = GetAccountSid(strKeyPrincipal, lstValue.Item(0).ToString())
                        End If
                        If String.IsNullOrEmpty(FinalSIDPrincipal) Then
                            FinalSIDPrincipal = GetAccountSid(strKeyPrincipal, strServerName)
                        End If
                    End If
                Else
                    If lstValue.Count > 0 Then
                        If Not String.IsNullOrEmpty(lstValue.Item(0).ToString) Then
                            FinalSIDPrincipal = GetAccountSid(strKeyPrincipal, lstValue.Item(0).ToString())
                        End If
                        If String.IsNullOrEmpty(FinalSIDPrincipal) Then
                            FinalSIDPrincipal = GetAccountSid(strKeyPrincipal, strServerName)
                        End If
                    End If
                End If

                ' Example: for a key whose two lookups both return empty, translation is skipped
                ' and the failure is logged. PrincipalobjectName then stays empty, so the name
                ' check below fails and the account is not searched.
                If Not String.IsNullOrEmpty(FinalSIDPrincipal) Then
                    ' The SecurityIdentifier constructor throws on a string that is not in SID
                    ' form. The Catch below then ends the loop, so the remaining accounts in mSearchAccounts
                    ' are not searched.
                    Identity = New SecurityIdentifier(FinalSIDPrincipal)
                    ' TranslateAccountSid resolves the SID against strServerName and fills
                    ' PrincipalobjectName and PrincipalobjectType. The name match and the type
                    ' dispatch below depend on these two values.
                    Call TranslateAccountSid(Identity, strServerName, PrincipalobjectName, PrincipalobjectType)
                    ' An untranslatable SID is logged but the loop goes on. The name check below
                    ' then decides whether the account is searched.
                    If String.Equals(PrincipalobjectName, UNKNOWN_ACCOUNT, StringComparison.InvariantCultureIgnoreCase) Then
                        Call WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & strAccount & Space(1) & "on" & Space(1) & strServerName, "Built-in Reports", "SearchForSpecificUsersPermissionFromDictionary")
                    End If
                Else
                    Call WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & strAccount & Space(1) & "on" & Space(1) & strServerName, "Built-in Reports", "SearchForSpecificUsersPermissionFromDictionary")
                End If

                ' Only an account whose key equals the name returned for its own SID, ignoring
                ' case, is searched. A key written in a different form from the one
                ' TranslateAccountSid returns is skipped with no further log entry. So is a
                ' key whose SID came back as Unknown Account.
                If String.Equals(strAccount, PrincipalobjectName, StringComparison.InvariantCultureIgnoreCase) Then
                    ' Each principal type has its own set of three dictionaries. The first one
                    ' only controls whether a search runs, by holding the bare SID as a key. The
                    ' advanced and NI dictionaries are the ones passed on to the search.
                    Dim objectTypeClass As String = PrincipalobjectType
                    ' The type strings compared here are those TranslateAccountSid writes. Any
                    ' other type reaches none of the branches and is skipped.
                    If objectTypeClass = "User" Then
                        If userSidPermissionDict.ContainsKey(FinalSIDPrincipal) Then
                            ' Or evaluates all three counts. If any filter list has entries, the
                            ' search is limited to the selected permissions. If all three are
                            ' empty, every permission for the SID is reported, and IsBasic is
                            ' passed along.
                            If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Or CommonPermissions.Count > 0 Then
                                Call SearchEntriesForPrincipalPermissions(userSidPermissionAdvancedDict, userSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType)
                            Else
                                Call SearchEntriesForAllPrincipalPermissions(userSidPermissionAdvancedDict, userSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType, IsBasic)
                            End If

                        End If
                    ElseIf objectTypeClass = "Group" OrElse objectTypeClass = "Alias" Then  'for Group account
                        ' Group and Alias share the group dictionaries, so an Alias account is
                        ' searched exactly like a Group.
                        If grpSidPermissionDict.ContainsKey(FinalSIDPrincipal) Then
                            If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Or CommonPermissions.Count > 0 Then
                                Call SearchEntriesForPrincipalPermissions(grpSidPermissionAdvancedDict, groupSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType)
                            Else
                                Call SearchEntriesForAllPrincipalPermissions(grpSidPermissionAdvancedDict, groupSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType, IsBasic)
                            End If
                        End If
                    ElseIf objectTypeClass = "Well Known Sid" Then
                        ' Well-known SIDs are gated and searched only through their own
                        ' dictionaries, never through the user or group ones.
                        If WellKnownSidPermissionDict.ContainsKey(FinalSIDPrincipal) Then
                            If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Or CommonPermissions.Count > 0 Then
                                Call SearchEntriesForPrincipalPermissions(WellKnownSidPermissionAdvancedDict, WellKnownSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType)
                            Else
                                Call SearchEntriesForAllPrincipalPermissions(WellKnownSidPermissionAdvancedDict, WellKnownSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType, IsBasic)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Only the exception is logged here, with no account name, so the log alone does not
            ' show which account stopped the loop.
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForSpecificUsersPermissionFromDictionary")
        Finally
            strFolderPathValue = Nothing
            strFolderPathVal = Nothing
            strAcetypesSQLName = Nothing
            strAcetypesSQLValue = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Walks the accounts the same way as SearchForSpecificUsersPermissionFromDictionary: the same
    ''' SID lookup order, name check and type dispatch. The difference is the choice between the
    ''' filtered and the all-permissions search, which here ignores CommonPermissions. When
    ''' BasicPermissions and AdvancedPermissions are both empty, the account goes to
    ''' SearchEntriesForAllPrincipalPermissions even if CommonPermissions has entries. This walk's
    ''' log entries use the other method's name as their source.
    ''' </summary>
    Private Sub SearchForSpecificUsersPermissionFromDictionaryForNiAcecontrolType(ByRef userSidPermissionDict As Dictionary(Of String, String), ByRef userSidPermissionAdvancedDict As Dictionary(Of String, String), ByRef userSidPermissionAdvancedNIDict As Dictionary(Of String, String), ByRef grpSidPermissionDict As Dictionary(Of String, String), ByRef grpSidPermissionAdvancedDict As Dictionary(Of String, String), ByRef groupSidPermissionAdvancedNIDict As Dictionary(Of String, String), ByRef WellKnownSidPermissionDict As Dictionary(Of String, String), ByRef WellKnownSidPermissionAdvancedDict As Dictionary(Of String, String), ByRef WellKnownSidPermissionAdvancedNIDict As Dictionary(Of String, String), ByRef strFoldername As String, ByRef strShareFolderName As String, ByVal strFolderPath As String, ByVal strServerName As String, ByVal strParentPath As String, ByVal ItemObjectType As String)
        Dim strFolderPathVal As String = String.Empty
        Dim strFolderPathValue As String = String.Empty
        Dim strAcetypesSQLName As String = String.Empty
        Dim strAcetypesSQLValue As String = String.Empty
        Dim strItemObjectType As String = String.Empty
        Dim AdvancedDenyPermissions As New List(Of String)
        Dim AdvancedAllowPermissions As New List(Of String)
        Dim AdvancedAllowtempPermissions As New StringBuilder
        Dim strKeyPrincipal As String
        Dim PrincipalobjectName As String
        Dim PrincipalobjectType As String
        Dim FinalSIDPrincipal As String
        Dim PrincipalobjectSID As String
        Dim lstValue As List(Of String)
        Dim strAccount As String
        Dim Identity As SecurityIdentifier
        Try
            For Each strKeyPrincipal In mSearchAccounts.Keys ' Dictionary.Keys
                'Get the dictionary values
                FinalSIDPrincipal = String.Empty
                PrincipalobjectName = String.Empty
                PrincipalobjectType = String.Empty
                PrincipalobjectSID = String.Empty
                lstValue = New List(Of String)
                strAccount = String.Empty
                strAccount = strKeyPrincipal

                ' As in the other walk, the stored first value is tried before strServerName, and
                ' an empty list means no lookup.
                mSearchAccounts.TryGetValue(strKeyPrincipal, lstValue)

                If IsInteractive <> "Y" Then
                    If lstValue.Count > 0 Then
                        If Not String.IsNullOrEmpty(lstValue.Item(0).ToString) Then
                            FinalSIDPrincipal = GetAccountSid(strKeyPrincipal, lstValue.Item(0).ToString())
                        End If
                        If String.IsNullOrEmpty(FinalSIDPrincipal) Then
                            FinalSIDPrincipal = GetAccountSid(strKeyPrincipal, strServerName)
                        End If
                    End If
                Else
                    If lstValue.Count > 0 Then
                        If Not String.IsNullOrEmpty(lstValue.Item(0).ToString) Then
                            FinalSIDPrincipal = GetAccountSid(strKeyPrincipal, lstValue.Item(0).ToString())
                        End If
                        If String.IsNullOrEmpty(FinalSIDPrincipal) Then
                            FinalSIDPrincipal = GetAccountSid(strKeyPrincipal, strServerName)
                        End If
                    End If
                End If

                ' A non-empty string that is not a valid SID makes the constructor throw. The
                ' Catch then ends the loop for all remaining accounts.
                If Not String.IsNullOrEmpty(FinalSIDPrincipal) Then
                    Identity = New SecurityIdentifier(FinalSIDPrincipal)
                    Call TranslateAccountSid(Identity, strServerName, PrincipalobjectName, PrincipalobjectType)
                    If String.Equals(PrincipalobjectName, UNKNOWN_ACCOUNT, StringComparison.InvariantCultureIgnoreCase) Then
                        ' The source name logged here is that of the other walk, so entries from
                        ' both methods look alike in the log.
                        Call WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & strAccount & Space(1) & "on" & Space(1) & strServerName, "Built-in Reports", "SearchForSpecificUsersPermissionFromDictionary")
                    End If
                Else
                    Call WriteToLog(Err.Number, "Unable to translate the account" & Space(1) & strAccount & Space(1) & "on" & Space(1) & strServerName, "Built-in Reports", "SearchForSpecificUsersPermissionFromDictionary")
                End If
                ' Only a key equal to the translated name, ignoring case, goes on. A key written
                ' in another name form, or one whose SID translated to Unknown Account, is skipped
                ' with no further log entry.
                If String.Equals(strAccount, PrincipalobjectName, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim objectTypeClass As String = PrincipalobjectType
                    If objectTypeClass = "User" Then
                        If userSidPermissionDict.ContainsKey(FinalSIDPrincipal) Then
                            '**** INC0011436-No common permissions are there
                            If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Then
                                ' This branch is reached when the Basic or Advanced filter list
                                ' has entries. CommonPermissions alone does not select it.
                                Call SearchEntriesForPrincipalPermissions(userSidPermissionAdvancedDict, userSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType)
                            Else
                                ' Example: with Basic and Advanced empty and one entry in
                                ' CommonPermissions, this walk takes the all-permissions search,
                                ' whereas the other walk would take the filtered one.
                                Call SearchEntriesForAllPrincipalPermissions(userSidPermissionAdvancedDict, userSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType, IsBasic)
                            End If
                        End If
                    ElseIf objectTypeClass = "Group" OrElse objectTypeClass = "Alias" Then  'for Group account
                        If grpSidPermissionDict.ContainsKey(FinalSIDPrincipal) Then
                            ' Groups and Aliases follow the same two-list test as users.
                            If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Then
                                Call SearchEntriesForPrincipalPermissions(grpSidPermissionAdvancedDict, groupSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType)
                            Else
                                Call SearchEntriesForAllPrincipalPermissions(grpSidPermissionAdvancedDict, groupSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType, IsBasic)
                            End If
                        End If
                    ElseIf objectTypeClass = "Well Known Sid" Then
                        If WellKnownSidPermissionDict.ContainsKey(FinalSIDPrincipal) Then
                            ' Well-known SIDs also use the two-list test, so CommonPermissions
                            ' does not affect them in this walk.
                            If BasicPermissions.Count > 0 Or AdvancedPermissions.Count > 0 Then
                                Call SearchEntriesForPrincipalPermissions(WellKnownSidPermissionAdvancedDict, WellKnownSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType)
                            Else
                                Call SearchEntriesForAllPrincipalPermissions(WellKnownSidPermissionAdvancedDict, WellKnownSidPermissionAdvancedNIDict, SelectedAceTypes, FinalSIDPrincipal, PrincipalobjectName, strFolderPath, PrincipalobjectType, strFoldername, strShareFolderName, strServerName, ItemObjectType, IsBasic)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' As in the other walk, one exception stops the remaining accounts, and only its
            ' message is logged.
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForSpecificUsersPermissionFromDictionary")
        Finally
            strFolderPathValue = Nothing
            strFolderPathVal = Nothing
            strAcetypesSQLName = Nothing
            strAcetypesSQLValue = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Searches the security descriptor and ACE permissions for a given user & processes both Allow & Deny folder permissions
    ''' </summary>
    ''' <param name="ExistingBasicPermDict">The basic permission dictionary containing all folder level basic permissions</param>
    ''' <param name="ExistingAdvancedPermsDict">The advanced permissions dictionary containing all folder & subfolder level advanced permissions</param>
    ''' <param name="Acetypes">List containing the acecontroltypes for the search</param>
    ''' <param name="strUserName">Contains the PrincipalName value for searching permission entries</param>
    ''' <param name="SearchObjectSID">Contains the SID value for searching permission entries</param>
    ''' <param name="PrincipalobjectType">Name of the object type ie., User or Group</param>
    ''' <param name="strFoldername">Name of the folder</param>
    ''' <param name="strShareFolderName">Share Name of the folder</param>
    ''' <param name="strServerName">Name of the server</param>
    ''' <param name="strFolderpath">FolderPath value from table</param>
    ''' <param name="ItemObjectType">ObjectType of the item (container, leaf)</param>
    Public Function SearchEntriesForPrincipalPermissions1(ByRef ExistingBasicPermDict As Dictionary(Of String, String), ByRef ExistingAdvancedPermsDict As Dictionary(Of String, String), ByVal Acetypes As List(Of String), ByVal SearchObjectSID As String, ByVal strUserName As String, ByVal strFolderpath As String, ByVal PrincipalobjectType As String, ByVal strFoldername As String, ByVal strShareFolderName As String, ByVal strServerName As String, ByVal ItemObjectType As String) As Boolean
        ' The result lists are created once, outside the loop over Acetypes. If an ace type
        ' appears twice, the second pass adds to what the first collected, except in
        ' AllowAccesscontrolNIPermission, which is cleared before each Allow NI read.
        Dim ExistingPermissions As String = String.Empty
        Dim DenyPrinAdvancedPermissions As New List(Of String)
        Dim AllowAccesscontrolPermission As New List(Of String)
        Dim AllowAccesscontrolNIPermission As New List(Of String)
        Dim DenyAccesscontrolPermission As New List(Of String)
        Dim DenyAccesscontrolNIPermission As New List(Of String)
        Dim AdvancedAllowPermissions As New List(Of String)
        Dim AdvancedAllowNIPermissions As New List(Of String)
        Dim AdvancedDenyPermissions As New List(Of String)
        Dim AdvancedDenyNIPermissions As New List(Of String)
        Try
            ' Each ace type name is handled on its own. Their order in Acetypes sets the order in
            ' which the Allow and Deny searches run, and so the order of the calls to the two
            ' search helpers.
            For Each strName As String In Acetypes
                ExistingPermissions = String.Empty
                ' An empty SID is logged once for each ace type, and nothing is searched for it.
                If (Not String.IsNullOrEmpty(SearchObjectSID)) Then
                    Select Case strName
                        Case ALLOW_ONLY
                            ' Basic entries are keyed by SID plus a suffix. After this entry, the
                            ' NI entry for the same SID is read under the same key with NI
                            ' appended.
                            If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW)) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALLOW, ExistingPermissions)
                                If Not String.IsNullOrEmpty(ExistingPermissions) Then

                                    Dim AllowAccessControlPermissions As List(Of String) = New List(Of String)
                                    ' GetSeperatedBasicPermissions splits the stored string into
                                    ' permission names. IsBasicPermission then decides whether the
                                    ' entry is used at all: when it returns False, neither list
                                    ' gets anything from this entry.
                                    AllowAccessControlPermissions = GetSeperatedBasicPermissions(ExistingPermissions)
                                    If IsBasicPermission(AllowAccessControlPermissions) = True Then
                                        For Each strPermission As String In AllowAccessControlPermissions
                                            ' Names found in BasicPermissions go to the basic
                                            ' allow list and the rest go to the advanced allow
                                            ' list, each without duplicates. Example: if
                                            ' BasicPermissions holds Read and the entry splits
                                            ' into Read and Write, Read goes to
                                            ' AllowAccesscontrolPermission and Write to
                                            ' AdvancedAllowPermissions.
                                            If BasicPermissions.Contains(strPermission) Then
                                                If (Not AllowAccesscontrolPermission.Contains(strPermission)) Then
                                                    AllowAccesscontrolPermission.Add(strPermission)
                                                End If
                                            ElseIf (Not BasicPermissions.Contains(strPermission) AndAlso Not AdvancedAllowPermissions.Contains(strPermission)) Then
                                                AdvancedAllowPermissions.Add(strPermission)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ExistingPermissions = String.Empty
                            ' Only this list is cleared before its read. The other result lists
                            ' keep whatever earlier passes added.
                            AllowAccesscontrolNIPermission.Clear()
                            ' The NI entry is sorted the same way into its own pair of lists, so
                            ' the NI and plain results stay apart when they are passed on.
                            If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & ALLOW & "NI")) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & ALLOW & "NI", ExistingPermissions)
                                If Not String.IsNullOrEmpty(ExistingPermissions) Then
                                    Dim AllowAccessControlNIPermissions As List(Of String) = New List(Of String)
                                    AllowAccessControlNIPermissions = GetSeperatedBasicPermissions(ExistingPermissions)
                                    If IsBasicPermission(AllowAccessControlNIPermissions) = True Then
                                        For Each strPermission As String In AllowAccessControlNIPermissions
                                            If BasicPermissions.Contains(strPermission) Then
                                                If (Not AllowAccesscontrolNIPermission.Contains(strPermission)) Then
                                                    AllowAccesscontrolNIPermission.Add(strPermission)
                                                End If
                                            ElseIf (Not BasicPermissions.Contains(strPermission) AndAlso Not AdvancedAllowNIPermissions.Contains(strPermission)) Then
                                                AdvancedAllowNIPermissions.Add(strPermission)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' This runs after both reads. SearchForAdvancedPermissions gets the
                            ' plain and NI basic lists together with their advanced counterparts
                            ' and ExistingAdvancedPermsDict, so both entries for the SID are
                            ' handled in one call.
                            Call SearchForAdvancedPermissions(AllowAccesscontrolPermission, AllowAccesscontrolNIPermission, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, ALLOW_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, AdvancedAllowPermissions, AdvancedAllowNIPermissions)
                            ' The full control search then covers both dictionaries for this SID.
                            ' This call passes the literal Allow, while the Deny branch passes
                            ' DENY_ONLY.
                            Call SearchAllItemsForFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, "Allow", strFoldername, strShareFolderName, strServerName, ItemObjectType)

                        Case DENY_ONLY
                            ' The Deny branch mirrors the Allow branch, using the DENY suffix and
                            ' the Deny lists. Here neither Deny basic list is cleared before its
                            ' read.
                            If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY)) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & DENY, ExistingPermissions)
                                If Not String.IsNullOrEmpty(ExistingPermissions) Then
                                    Dim DenyAccessControlPermissions As List(Of String) = New List(Of String)
                                    DenyAccessControlPermissions = GetSeperatedBasicPermissions(ExistingPermissions)
                                    ' An entry that IsBasicPermission rejects adds nothing to
                                    ' either Deny list, just as in the Allow branch.
                                    If IsBasicPermission(DenyAccessControlPermissions) = True Then
                                        For Each strPermission As String In DenyAccessControlPermissions
                                            If BasicPermissions.Contains(strPermission) Then
                                                If (Not DenyAccesscontrolPermission.Contains(strPermission)) Then
                                                    DenyAccesscontrolPermission.Add(strPermission)
                                                End If
                                            ElseIf (Not BasicPermissions.Contains(strPermission) AndAlso Not AdvancedDenyPermissions.Contains(strPermission)) Then
                                                AdvancedDenyPermissions.Add(strPermission)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ExistingPermissions = String.Empty
                            ' The Deny NI entry is read under the SID plus DENY plus NI and sorted
                            ' into its own pair of lists.
                            If (ExistingBasicPermDict.ContainsKey(SearchObjectSID & DENY & "NI")) Then
                                ExistingBasicPermDict.TryGetValue(SearchObjectSID & DENY & "NI", ExistingPermissions)
                                If Not String.IsNullOrEmpty(ExistingPermissions) Then
                                    Dim DenyAccessControlNIPermissions As List(Of String) = New List(Of String)
                                    DenyAccessControlNIPermissions = GetSeperatedBasicPermissions(ExistingPermissions)
                                    If IsBasicPermission(DenyAccessControlNIPermissions) = True Then
                                        For Each strPermission As String In DenyAccessControlNIPermissions
                                            If BasicPermissions.Contains(strPermission) Then
                                                If (Not DenyAccesscontrolNIPermission.Contains(strPermission)) Then
                                                    DenyAccesscontrolNIPermission.Add(strPermission)
                                                End If
                                            ElseIf (Not BasicPermissions.Contains(strPermission) AndAlso Not AdvancedDenyNIPermissions.Contains(strPermission)) Then
                                                AdvancedDenyNIPermissions.Add(strPermission)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ' This is the same hand-off as for Allow, with DENY_ONLY as the access
                            ' type and the four Deny lists.
                            Call SearchForAdvancedPermissions(DenyAccesscontrolPermission, DenyAccesscontrolNIPermission, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType, AdvancedDenyPermissions, AdvancedDenyNIPermissions)
                            ' The full control search for Deny runs after the advanced search, in
                            ' the same order as the Allow branch.
                            Call SearchAllItemsForFullControlPermissions(ExistingBasicPermDict, ExistingAdvancedPermsDict, strUserName, strFolderpath, SearchObjectSID, DENY_ONLY, strFoldername, strShareFolderName, strServerName, ItemObjectType)
                    End Select
                Else
                    Call WriteToLog(Err.Number, "Unable to translate SID", "Built-in Reports", "SearchEntriesForPrincipalPermissions")
                End If
            Next
        Catch ex As Exception
            ' An exception in any helper stops the remaining ace types after it is logged.
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchEntriesForPrincipalPermissions")
        End Try
    End Function

End Class
