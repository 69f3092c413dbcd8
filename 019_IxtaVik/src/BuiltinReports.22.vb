' Builds the rows of built-in folder permission reports for shared folders.
' GetSharesPermissionsForFolders walks a list of UNC share paths, opens one session per server,
' and hands each share to FindSubFolderPermissions. That method records the root folder and domain
' in fields, may resolve a domain controller and connect for membership lookups, and reports the
' root. It then reports either the whole subtree through TraverseDirectory or a returned list of
' subfolders, each through GetFolderObjectPermissions, which reads the folder ACL and writes rows
' to the table fields. Other helpers match advanced permissions held per SID against
' AdvancedPermissions, filter extra basic permissions, and turn inheritance and propagation flag
' numbers into "apply to" text.
Imports ARKWECommon.mGlob
Imports System.IO
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.ListViewColumnSorter
Imports ARKWECommon.Utilities
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Management
Imports System.Security.Principal


Partial Public Class BuiltinReports









#Region "Advanced permissions codes"
    ''' <summary>
    ''' Stores matched advanced permissions for one SID, one at a time. HoldingAdvancePerms is read
    ''' twice: once under strCurrentSID plus ALLOW (or DENY), whose matches are stored with YES, and
    ''' once under strCurrentSID plus "$AllowNI" (or "$DenyNI"), whose matches are stored with NO.
    ''' Any InheritanceType other than ALLOW_ONLY or DENY_ONLY stores nothing.
    ''' </summary>
    Public Function SearchForAdvancedPermissions_backup(ByVal PresentBaseInheritedPermissions As List(Of String), _
                                                 ByVal PresentBaseNotInheritedPermissions As List(Of String), _
                                                 ByRef HoldingAdvancePerms As Dictionary(Of String, String), _
                                                ByVal Username As String, _
                                                ByVal strFolderPath As String, _
                                                ByVal strCurrentSID As String, _
                                                ByVal InheritanceType As String, _
                                                ByVal strShareName As String, _
                                                ByVal strShareFolderName As String, _
                                                ByVal strServerName As String, _
                                                ByVal ItemObejectType As String) _
                                                As Boolean
        ' Both lists are filled by SearchForEqualityPermissions and emptied between the two key
        ' lookups, so each pass only sees its own matches.
        Dim lstextandnotinherit As New List(Of String)
        Dim lstextandinherit As New List(Of String)
        Dim ADVPermsToBeSeparatelyCollected As String = String.Empty

        Try
            Select Case InheritanceType

                Case ALLOW_ONLY

                    ' A missing key or an empty held value skips this pass entirely, and nothing
                    ' is stored for it.
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & ALLOW) Then

                        HoldingAdvancePerms.TryGetValue(strCurrentSID & ALLOW, ADVPermsToBeSeparatelyCollected)

                        'If not found then NI advanced permission is not found and entering advanced perm first time
                        If Not String.IsNullOrEmpty(ADVPermsToBeSeparatelyCollected) Then

                            ' Compares the held string for this SID with the AdvancedPermissions
                            ' field and splits the matches into the two lists passed in.
                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, ADVPermsToBeSeparatelyCollected, lstextandnotinherit, lstextandinherit)

                            If lstextandnotinherit.Count > 0 Then
                                For Each AProp As String In lstextandnotinherit

                                    ' Each entry of the first list is stored as its own row
                                    ' through StoreSearchBasicPermission, using the same share,
                                    ' folder and server values for every row.
                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, AProp, _
                                                                   strCurrentSID, ALLOW_ONLY, YES, ItemObejectType)

                                Next
                            End If

                            'Added For Allow 
                            If lstextandinherit.Count > 0 And ExactPermissions = False Then
                                ' The second list is stored only when ExactPermissions is False;
                                ' with ExactPermissions True, those matches are dropped from the
                                ' report.
                                For Each AProp As String In lstextandinherit

                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, AProp, _
                                                                   strCurrentSID, ALLOW_ONLY, YES, ItemObejectType)

                                Next
                            End If
                        End If
                    End If

                    ' Clearing here keeps the first pass's matches from being stored a second time
                    ' with NO, should SearchForEqualityPermissions add to the lists it is given.
                    lstextandnotinherit.Clear()
                    lstextandinherit.Clear()
                    ADVPermsToBeSeparatelyCollected = String.Empty

                    ' Advanced permission will be collected only if that matches with already collected Advanced (this avoids inherited advanced permissions of 
                    ' that item (which will not be shown in properties->security->advanced(show inherited only caused by deny explicit))

                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$AllowNI") Then

                        ' The "$AllowNI" key is built from a literal string rather than a
                        ' constant, so its spelling must match the one the writer of
                        ' HoldingAdvancePerms uses.
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$AllowNI", ADVPermsToBeSeparatelyCollected)


                        'If not found then NI advanced permission is not found and entering advanced perm first time
                        If Not String.IsNullOrEmpty(ADVPermsToBeSeparatelyCollected) Then

                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, ADVPermsToBeSeparatelyCollected, lstextandnotinherit, lstextandinherit)

                            If lstextandnotinherit.Count > 0 Then
                                For Each AProp As String In lstextandnotinherit

                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, AProp, _
                                                                   strCurrentSID, ALLOW_ONLY, NO, ItemObejectType)

                                Next
                            End If
                            'Added For Allow 
                            If lstextandinherit.Count > 0 And ExactPermissions = False Then
                                For Each AProp As String In lstextandinherit

                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, AProp, _
                                                                   strCurrentSID, ALLOW_ONLY, NO, ItemObejectType)

                                Next
                            End If

                        End If
                    End If

                ' The deny branch mirrors the allow branch step for step, but uses the DENY and
                ' "$DenyNI" keys and passes DENY_ONLY to the store routine.
                Case DENY_ONLY

                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & DENY) Then

                        HoldingAdvancePerms.TryGetValue(strCurrentSID & DENY, ADVPermsToBeSeparatelyCollected)

                        'If not found then NI advanced permission is not found and entering advanced perm first time
                        If Not String.IsNullOrEmpty(ADVPermsToBeSeparatelyCollected) Then

                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, ADVPermsToBeSeparatelyCollected, lstextandnotinherit, lstextandinherit)

                            If lstextandnotinherit.Count > 0 Then
                                For Each AProp As String In lstextandnotinherit

                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, AProp, _
                                                               strCurrentSID, DENY_ONLY, YES, ItemObejectType)

                                Next
                            End If
                            'Added For Deny 
                            If lstextandinherit.Count > 0 And ExactPermissions = False Then
                                For Each AProp As String In lstextandinherit

                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, AProp, _
                                                                  strCurrentSID, DENY_ONLY, YES, ItemObejectType)

                                Next
                            End If
                        End If
                    End If

                    ' Same reset as in the allow branch, needed for the same reason before the
                    ' "$DenyNI" lookup.
                    lstextandnotinherit.Clear()
                    lstextandinherit.Clear()
                    ADVPermsToBeSeparatelyCollected = String.Empty

                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$DenyNI") Then
                        ' As with "$AllowNI", this literal key must match the one used by whatever
                        ' fills HoldingAdvancePerms.
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$DenyNI", ADVPermsToBeSeparatelyCollected)

                        'If not found then NI advanced permission is not found and entering advanced perm first time
                        If Not String.IsNullOrEmpty(ADVPermsToBeSeparatelyCollected) Then

                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, ADVPermsToBeSeparatelyCollected, lstextandnotinherit, lstextandinherit)


                            If lstextandnotinherit.Count > 0 Then
                                For Each AProp As String In lstextandnotinherit

                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, AProp, _
                                                                   strCurrentSID, DENY_ONLY, NO, ItemObejectType)

                                Next
                            End If
                            'Added For Deny 
                            If lstextandinherit.Count > 0 And ExactPermissions = False Then
                                For Each AProp As String In lstextandinherit

                                    StoreSearchBasicPermission(Username, strShareName, strShareFolderName, strFolderPath, strServerName, AProp, _
                                                                   strCurrentSID, DENY_ONLY, NO, ItemObejectType)

                                Next
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' The log tag leaves out the _backup suffix, so log entries from this method appear
            ' under the name SearchForAdvancedPermissions.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForAdvancedPermissions")
        End Try
    End Function

    ''' <summary>
    ''' Follows the same two-key lookup per SID as SearchForAdvancedPermissions_backup. The
    ''' difference is that both match lists go together to StoreSearchAdvancedPermissions in one
    ''' call per pass, instead of one stored row per entry.
    ''' </summary>
    Public Function SearchAllItemsForAdvancedPermissions_BACK(ByRef HoldingAdvancePerms As Dictionary(Of String, String), _
                                               ByVal Username As String, _
                                               ByVal strFolderPath As String, _
                                               ByVal strCurrentSID As String, _
                                               ByVal InheritanceType As String, _
                                               ByVal strShareName As String, _
                                               ByVal strShareFolderName As String, _
                                               ByVal strServerName As String, _
                                               ByVal ObjectType As String) _
                                               As Boolean
        Dim lstextandnotinherit As New List(Of String)
        Dim lstextandinherit As New List(Of String)

        Dim ADVPermsToBeSeparatelyCollected As String = String.Empty

        Try
            ' Only ALLOW_ONLY and DENY_ONLY do anything; any other value falls through the Select
            ' and stores nothing.
            Select Case InheritanceType

                Case ALLOW_ONLY


                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & ALLOW) Then

                        HoldingAdvancePerms.TryGetValue(strCurrentSID & ALLOW, ADVPermsToBeSeparatelyCollected)

                        'If not found then NI advanced permission is not found and entering advanced perm first time
                        If Not String.IsNullOrEmpty(ADVPermsToBeSeparatelyCollected) Then

                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, ADVPermsToBeSeparatelyCollected, lstextandnotinherit, lstextandinherit)

                            ' Both lists are passed whole, so any ExactPermissions filtering of
                            ' the second list is left to StoreSearchAdvancedPermissions.
                            StoreSearchAdvancedPermissions(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstextandnotinherit, _
                                            lstextandinherit, strCurrentSID, ALLOW_ONLY, YES, ObjectType)
                        End If
                    End If

                    ' Reset before the "$AllowNI" lookup so that the second call receives only
                    ' that key's matches.
                    lstextandnotinherit.Clear()
                    lstextandinherit.Clear()
                    ADVPermsToBeSeparatelyCollected = String.Empty

                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$AllowNI") Then

                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$AllowNI", ADVPermsToBeSeparatelyCollected)

                        'If not found then NI advanced permission is not found and entering advanced perm first time
                        If Not String.IsNullOrEmpty(ADVPermsToBeSeparatelyCollected) Then

                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, ADVPermsToBeSeparatelyCollected, lstextandnotinherit, lstextandinherit)

                            StoreSearchAdvancedPermissions(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstextandnotinherit, _
                                            lstextandinherit, strCurrentSID, ALLOW_ONLY, NO, ObjectType)
                        End If
                    End If

                ' Deny branch: the same sequence as allow, using the DENY and "$DenyNI" keys and
                ' DENY_ONLY.
                Case DENY_ONLY



                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & DENY) Then

                        HoldingAdvancePerms.TryGetValue(strCurrentSID & DENY, ADVPermsToBeSeparatelyCollected)

                        'If not found then NI advanced permission is not found and entering advanced perm first time
                        If Not String.IsNullOrEmpty(ADVPermsToBeSeparatelyCollected) Then

                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, ADVPermsToBeSeparatelyCollected, lstextandnotinherit, lstextandinherit)

                            StoreSearchAdvancedPermissions(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstextandnotinherit, _
                                            lstextandinherit, strCurrentSID, DENY_ONLY, YES, ObjectType)
                        End If
                    End If

                    ' Reset before the "$DenyNI" lookup, for the same reason as in the allow
                    ' branch.
                    lstextandnotinherit.Clear()
                    lstextandinherit.Clear()
                    ADVPermsToBeSeparatelyCollected = String.Empty

                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$DenyNI") Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$DenyNI", ADVPermsToBeSeparatelyCollected)

                        'If not found then NI advanced permission is not found and entering advanced perm first time
                        If Not String.IsNullOrEmpty(ADVPermsToBeSeparatelyCollected) Then

                            SearchForEqualityPermissions(AdvancedPermissions, strCurrentSID, ADVPermsToBeSeparatelyCollected, lstextandnotinherit, lstextandinherit)

                            ' Both lists go to StoreSearchAdvancedPermissions in one call, so no
                            ' ExactPermissions check is made here.
                            StoreSearchAdvancedPermissions(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lstextandnotinherit, _
                                            lstextandinherit, strCurrentSID, DENY_ONLY, NO, ObjectType)
                        End If
                    End If
            End Select
        Catch ex As Exception
            ' This log tag is spelled differently from the method name, so search the log for
            ' "SearchAlItemsForAdvancedPermissions" to find its entries.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAlItemsForAdvancedPermissions")
        End Try
    End Function


    ''' <summary>
    ''' Returns, through the ByRef list, each permission from HoldingPermisisonsFromACE that is not
    ''' in SelectedBasicPermissions, in first-seen order and without duplicates. Example: holding
    ''' {Read, Write, Read, Modify} with selected {Write} gives {Read, Modify}.
    ''' </summary>
    Public Sub GetExtraBasicPermissions(ByVal HoldingPermisisonsFromACE As List(Of String), _
                                          ByVal SelectedBasicPermissions As List(Of String), _
                                          ByRef BasicExtraPermissions As List(Of String))
        Dim lstOfPermissions As New List(Of String)
        Dim aholdingPerm As String
        Try

            For Each aholdingPerm In HoldingPermisisonsFromACE
                If Not SelectedBasicPermissions.Contains(aholdingPerm) Then
                    ' Duplicates within the holding list are dropped here. Both checks use
                    ' List.Contains, which is a linear scan, so cost grows with the product of the
                    ' list sizes.
                    If Not lstOfPermissions.Contains(aholdingPerm) Then
                        lstOfPermissions.Add(aholdingPerm)
                    End If
                End If
            Next
            ' The ByRef list is replaced only after the loop finishes. If an exception occurs, for
            ' example on a Nothing input, the caller's list keeps its old contents and the error
            ' is only logged.
            BasicExtraPermissions = lstOfPermissions
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetExtraBasicPermissions")
        End Try
    End Sub
#End Region

#Region "`ListSubFolders"
    ''' <summary>
    ''' Maps an inheritance flag number (iFlag) and a propagation flag number (PFlag) to the "apply
    ''' to" wording. No return type is declared, so callers receive the string typed as Object.
    ''' Example: iFlag 3 with PFlag 2 gives "Subfolders and files only".
    ''' </summary>
    Public Function GetApplyTo(ByVal iFlag As Short, ByVal PFlag As Short, ByVal path As String)
        Dim strApplyTo As String = String.Empty

        '  iFlag is aList(3)  and pflag is aList(0)
        'Container Inherit Flag, Object Inherit Flag and
        'PropagationFlags: None. to apply specified inheritance only to the direct children of the object.
        'InheritOnly flag
        Select Case True
            ' Only this pair looks at the disk. Every other pair is decided by the numbers alone.
            Case iFlag = 0 And PFlag = 0
                ' Directory.Exists is False both for files and for paths that are missing or
                ' cannot be reached, so those paths are all reported as "This file only".
                If Directory.Exists(path) Then
                    strApplyTo = "This folder only"

                Else
                    strApplyTo = "This file only"
                End If

            ' PFlag 1 gives the same text as PFlag 0 for each iFlag, so only whether PFlag is
            ' below 2 changes the wording.
            Case iFlag = 3 And PFlag = 0
                strApplyTo = "This folder, subfolders and files"

            Case iFlag = 3 And PFlag = 1
                strApplyTo = "This folder, subfolders and files"

            Case iFlag = 1 And PFlag = 0
                strApplyTo = "This folder and subfolders"

            Case iFlag = 1 And PFlag = 1
                strApplyTo = "This folder and subfolders"

            Case iFlag = 2 And PFlag = 0
                strApplyTo = "This folder and files"

            Case iFlag = 2 And PFlag = 1
                strApplyTo = "This folder and files"

            ' PFlag 2 or 3 removes "This folder" from the text. For iFlag 3 the result is the
            ' subfolders-and-files wording, for 1 subfolders only, and for 2 files only.
            Case iFlag = 3 And PFlag = 2
                strApplyTo = "Subfolders and files only"

            Case iFlag = 3 And PFlag = 3
                strApplyTo = "Subfolders and files only"

            Case iFlag = 1 And PFlag = 2
                strApplyTo = "Subfolders only"

            Case iFlag = 1 And PFlag = 3
                strApplyTo = "Subfolders only"

            Case iFlag = 2 And PFlag = 2
                strApplyTo = "Files only"

            Case iFlag = 2 And PFlag = 3
                strApplyTo = "Files only"

        End Select

        ' A pair not listed above, such as iFlag 0 with PFlag 1 or any iFlag above 3, returns an
        ' empty string.
        Return strApplyTo
    End Function


    ''' <summary>
    ''' Reports permissions for one share root and then its subfolders. Before reporting, it
    ''' prepares domain state: it looks up the domain controller when the domain changed since the
    ''' last call, and connects or checks rights when IncludeMembership is set.
    ''' </summary>
    Private Sub FindSubFolderPermissions(ByVal strComputerName As String, _
                                         ByVal strPath As String, _
                                         ByVal blnSubfolder As Boolean, _
                                         ByVal lFolderLevel As Long, _
                                         ByVal lbhidesamperm As Boolean, ByVal strDomainName As String)

        Dim blnShowLoginDialog As Boolean
        Dim blnNewCredentials As Boolean
        Dim blnSameDomain As Boolean
        Dim lConnectionStatus As ConMGRConnectionStatus
        Dim objNewConnectAsInfo As Object
        Dim objService As Object
        Dim lstCompletedSubfolders As New List(Of String)
        Dim varConnectionStatus As Object
        Dim objError As Object = Nothing
        Dim objConnectAsInfo As Object
        Dim strDirectory As String

        blnShowLoginDialog = False
        objService = Nothing
        objNewConnectAsInfo = Nothing
        blnSameDomain = False

        Try
            ' The root path is kept in a field because GetFolderObjectPermissions compares each
            ' folder with it to decide share and resource names.
            mstrCurrentFolderPath = strPath

            ' True only when a previous call already set AssignedDomainName to this domain,
            ' compared without regard to case. In that case the domain controller found earlier is
            ' reused.
            If Not String.IsNullOrEmpty(AssignedDomainName) AndAlso String.Equals(strDomainName, AssignedDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                blnSameDomain = True
            End If

            ' The domain is recorded and the credential fields are emptied on every call, whatever
            ' the outcome of the comparison above.
            AssignedDomainName = strDomainName
            mstrCurrentUserName = String.Empty
            mstrCurrentUsersPassword = String.Empty

            ' The domain controller lookup runs only for a non-empty domain that differs from the
            ' previous one, so consecutive shares in the same domain share one lookup.
            If IncludeMembership AndAlso Not String.IsNullOrEmpty(strDomainName) AndAlso Not blnSameDomain Then
                AssignedDomainName = strDomainName
                mstrCurrentUserName = String.Empty
                mstrCurrentUsersPassword = String.Empty
                ' Credentials are fetched only to pass to GetPDCName and are emptied again right
                ' after the lookup.
                GetUserNamePasswordForDomain(strDomainName, mstrCurrentUserName, mstrCurrentUsersPassword)
                AssignedDomainController = mGlob.GetPDCName(strDomainName, mstrCurrentUserName, mstrCurrentUsersPassword, Nothing)
                mstrCurrentUserName = String.Empty
                mstrCurrentUsersPassword = String.Empty

                ' An empty domain controller name is only logged as a warning. Processing
                ' continues, so the report is still produced.
                If AssignedDomainController = "" Then
                    WriteToLog(0, "Unable to find domain controller.The reported information may be incorrect", "Built-in Reports", "FindSubFolderPermissions")
                End If
            End If

            If IncludeMembership Then
                ' The status starts as not connected and a login dialog is allowed, so
                ' ConnectToComputer may prompt the user.
                lConnectionStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
                blnShowLoginDialog = True

                If IsInteractive = "Y" Then
                    If Not String.IsNullOrEmpty(AssignedDomainName) Then
                        ' Stored credentials for the domain, when present, skip the connection
                        ' attempt below.
                        GetUserNamePasswordForDomain(AssignedDomainName, mstrCurrentUserName, mstrCurrentUsersPassword)
                    End If

                    ' A connection is attempted only when the caller lacks rights and no stored
                    ' credentials exist for the domain. Otherwise mblnIsConnected is simply set to True.
                    If Not HasRights() And String.IsNullOrEmpty(mstrCurrentUserName) And String.IsNullOrEmpty(mstrCurrentUsersPassword) Then
                        ' The status is read before the connection object so that a login the user
                        ' canceled earlier is not prompted again.
                        varConnectionStatus = g_ConnectionManager.GetConnectionStatus(AssignedDomainName)
                        objConnectAsInfo = Nothing

                        ' Credentials already held by the connection manager for this domain are
                        ' used for the connect attempt.
                        If g_ConnectionManager.GetConnectionObject(AssignedDomainName, objConnectAsInfo) Then
                            mstrCurrentUserName = CStr(objConnectAsInfo.GetInfo(ConMGRProperty.ConMGRPropertyUserName))
                            mstrCurrentUsersPassword = CStr(objConnectAsInfo.GetInfo(ConMGRProperty.ConMGRPropertyPassword))
                            objConnectAsInfo = Nothing
                        End If

                        ' When the stored status equals ConMGRPropertyLoginCanceled, no connection
                        ' is tried and mblnIsConnected keeps the value it had before this call.
                        If Not varConnectionStatus = ConMGRProperty.ConMGRPropertyLoginCanceled Then
                            ' Connects to the domain controller's root\cimv2 WMI namespace. The
                            ' result becomes mblnIsConnected, and the credentials in use may
                            ' change if the user enters new ones.
                            mblnIsConnected = ConnectToComputer(g_ConnectionManager, AssignedDomainName, AssignedDomainController, "root\cimv2", mstrCurrentUserName, mstrCurrentUsersPassword, _
                                                      objService, blnShowLoginDialog, MainWindowHandle, lConnectionStatus, blnNewCredentials, objError)

                            ' When new credentials were entered in the dialog, they are read back
                            ' from the connection manager so that later calls use them.
                            If blnNewCredentials Then
                                If g_ConnectionManager.GetConnectionObject(AssignedDomainName, objNewConnectAsInfo) Then
                                    mstrCurrentUserName = CStr(objNewConnectAsInfo.GetInfo(ConMGRProperty.ConMGRPropertyUserName))
                                    mstrCurrentUsersPassword = CStr(objNewConnectAsInfo.GetInfo(ConMGRProperty.ConMGRPropertyPassword))
                                    objNewConnectAsInfo = Nothing
                                End If
                            End If
                        End If
                    Else
                        mblnIsConnected = True
                    End If
                Else
                    ' In non-interactive mode no connection is attempted; only whether the current
                    ' account has rights is recorded.
                    mblnHasAccessRights = HasRights()
                End If
            End If

            UpdateLabels(mstrCurrentFolderPath, mstrCurrentFolderPath)
            ' The root folder is always reported first, before any subfolder, whatever the folder
            ' level.
            GetFolderObjectPermissions(strComputerName, mstrCurrentFolderPath, lbhidesamperm, strDomainName)

            ' A level of 0 means the whole tree is walked, going deeper only when blnSubfolder is
            ' True. Any other level reports only the folders that FindSubFolderPermissions returns.
            If lFolderLevel = 0 Then
                TraverseDirectory(blnSubfolder, mstrCurrentFolderPath, strComputerName, lbhidesamperm)
                Exit Sub
            End If

            ' This three-argument overload fills lstCompletedSubfolders with the folders to report
            ' for the given level.
            FindSubFolderPermissions(strPath, lFolderLevel, lstCompletedSubfolders)

            For Each strDirectory In lstCompletedSubfolders
                'Check whether the user wants to cancel the process
                g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                If g_blnCancel Then
                    Exit For
                End If

                UpdateLabels(mstrCurrentFolderPath, Path.GetFileName(strDirectory))
                ' Skips the root because it was already reported above. The comparison is ordinal
                ' and case-sensitive, so the same path in different casing would be reported
                ' twice.
                If Not String.Equals(strDirectory, mstrCurrentFolderPath) Then
                    GetFolderObjectPermissions(strComputerName, strDirectory, lbhidesamperm, strDomainName)
                End If
            Next
            Exit Sub

        Catch ex As Exception

            ' Error number 5 gets a fixed access-denied message. All other errors are logged with
            ' their own description under the same tag.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Acess is denied", "Built-in Reports", "GetListedSubFolderPermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetListedSubFolderPermissions")
            End If
            Exit Sub

        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Entry point for share reports. The four arrays are parallel: one index gives a share path,
    ''' whether to go deeper, its folder level and its domain. The two table names are stored in
    ''' fields for the per-folder writers.
    ''' </summary>
    Public Sub GetSharesPermissionsForFolders(ByVal varShareFoldersList() As Object, _
                                               ByVal varEnumShareFolderslevel() As Object, _
                                               ByVal varSubFolderlevelList() As Object, _
                                               ByVal strTableName1 As String, _
                                               ByVal strTableName2 As String, _
                                               ByVal blnHideIdenticalPermissons As Boolean, _
                                               ByVal varShareDomainList() As Object)
        Dim intShareCount As Integer
        Dim lngCount As Integer
        Dim intTotalShares As Integer
        Dim strServerName As String = String.Empty
        Dim globalConnectionList As List(Of String) = Nothing
        Dim strGlbUsername As String = Nothing
        Dim strGlbPassword As String = Nothing
        Dim lgbErrCode As Integer
        Dim strConnectedServer As String

        Try

            ' The cursor is set to the arrow before the long collection begins.
            Cursor.Current = Cursors.Arrow

            ' Table names are kept in fields so that the per-folder methods can write to them.
            ' g_strFolderSecurityTable is the one used for compare rows.
            g_strMainTable = strTableName1
            g_strFolderSecurityTable = strTableName2

            ' Progress reporting and cancellation are turned on for the dialog's background worker
            ' only when not in schedule mode.
            If Not objProcessingDlg.IsScheduleMode Then
                ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
                ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            ' mstrDBServer is set from CurrentPath for the file name given here, before any folder
            ' is processed.
            mstrDBServer = CurrentPath("ARKBR.ark")

            globalConnectionList = New List(Of String)

            ' enumerates shares list
            intTotalShares = CInt(varShareFoldersList.Count)

            ' The cancel button is enabled before the loop because the loop checks
            ' mblnCollectionCanceled at every share.
            objProcessingDlg.EnableCancelButton(True)
            For lngCount = 0 To (varShareFoldersList.GetUpperBound(0) - 1) Step 1

                'Check whether the user wants to cancel the process
                g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                If g_blnCancel Then
                    Exit For
                End If

                ' The server name comes from the UNC path and serves as the key for sessions
                ' opened once per server.
                strServerName = GetServerNameFromUNCPath(CStr(varShareFoldersList(lngCount)))
                intShareCount = intShareCount + 1

                If IsInteractive = "Y" Then
                    'Before calling GetFolderSharePermissions check if connection has already been established. If yes then escape 
                    If Not globalConnectionList.Contains(strServerName) Then

                        GetUserNamePasswordForDomain(CStr(varShareDomainList(lngCount)), strGlbUsername, strGlbPassword)
                        ' lgbErrCode receives the result of the session attempt, but it is not
                        ' checked before the folders are read.
                        EstablishSession(strServerName, strGlbUsername, strGlbPassword, lgbErrCode, 0)

                        globalConnectionList.Add(strServerName)
                    End If
                End If

                ' The array items are Objects and are converted here; an item that cannot be
                ' converted throws and ends the whole loop through the Catch.
                FindSubFolderPermissions(strServerName, CStr(varShareFoldersList(lngCount)), CBool(varEnumShareFolderslevel(lngCount)), _
                                             CLng(varSubFolderlevelList(lngCount)), blnHideIdenticalPermissons, _
                                             CStr(varShareDomainList(lngCount)))

                ' Progress is counted in shares processed against the total number of entries in
                ' the share list.
                objProcessingDlg.SetProgress(intShareCount, intTotalShares)

            Next
            Exit Sub

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSharePermissionsForFolders")
            Exit Sub

        Finally
            'release session
            If Not globalConnectionList Is Nothing Then
                For Each strConnectedServer In globalConnectionList
                    RemoveSession(strConnectedServer, lgbErrCode)
                Next
            End If
            globalConnectionList = Nothing

        End Try
    End Sub

#End Region

#Region "File/Folder: Including ObjectTypes codes"

    ''' <summary>
    ''' Reads one folder's ACL and writes its report rows. A folder for which IsEqualACE is False
    ''' gets a basic row, and then per-user rows if that row was stored. Otherwise the folder gets
    ''' one SAME_AS_PARENT row, or nothing when lbhidesamperm is True.
    ''' </summary>
    Private Sub GetFolderObjectPermissions(ByVal StrServerName As String, _
                                       ByVal strFolderPath As String, _
                                       ByVal lbhidesamperm As Boolean, _
                                       ByVal strDomainName As String)

        Dim varFrdInfo As System.Security.AccessControl.DirectorySecurity = Nothing
        Dim varAuthCol As System.Security.AccessControl.AuthorizationRuleCollection = Nothing
        Dim strInheritedStatus As String
        Dim strFullPath As String
        Dim strInhertitedFrom As String
        Dim strType As String
        Dim strResourceName As String
        Dim strShareName As String = String.Empty
        Dim strShareFolderName As String = String.Empty
        strResourceName = String.Empty
        Dim strFullComPath As String
        Dim strApplyTo As String = String.Empty
        strType = String.Empty
        strFullPath = String.Empty
        strInheritedStatus = String.Empty
        strFullComPath = String.Empty
        strInhertitedFrom = String.Empty

        Try
            ' An exception while reading the ACL, such as an access error, jumps to the Catch
            ' before any row is written for this folder.
            varFrdInfo = System.IO.Directory.GetAccessControl(strFolderPath)
            ' Both explicit and inherited rules are requested, with identities given as
            ' SecurityIdentifier values rather than account names.
            varAuthCol = varFrdInfo.GetAccessRules(True, True, GetType(Security.Principal.SecurityIdentifier))

            GetOwnerName(varFrdInfo, StrServerName, strInhertitedFrom)
            ' The share folder name is taken from the root path, not from strFolderPath, so every
            ' folder in one walk carries the same share folder name.
            strShareFolderName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            strShareFolderName = Path.GetFileName(strShareFolderName)

            ' Exact string equality identifies the root. For the root, the share name is the root
            ' path itself; for other folders, the share name is built from the folder's path.
            If String.Equals(mstrCurrentFolderPath, strFolderPath) Then
                strShareName = mstrCurrentFolderPath
                strResourceName = GetShareFolderNameFromUNCPath(strFolderPath)
                strResourceName = Path.GetFileName(strResourceName)
            Else
                ' For a subfolder, the share name is the parent part of the share-folder name with
                ' two leading backslashes added, and the resource name is the last path segment.
                strShareName = GetShareFolderNameFromUNCPath(strFolderPath)
                strShareName = Path.GetDirectoryName(strShareName)
                strShareName = "\\" & strShareName
                strResourceName = GetShareFolderNameFromUNCPath(strFolderPath)
                strResourceName = Path.GetFileName(strResourceName) 'get the box object file name 
            End If


            ' In non-interactive mode, each folder path is written both to the validator's open
            ' stream and to the status file before the folder's rows.
            If IsInteractive = "N" Then
                'Write to status file in non-interactive mode
                ValidatorInfo.OpenStream.WriteLine(strFolderPath)
                WriteToStatusFile(ValidatorInfo, strFolderPath)
            End If

            ' When IsEqualACE is False, the folder gets its full rows written to MainTable.
            If Not IsEqualACE(strFolderPath) Then
                ' Users and groups from the ACE list are processed only when the basic folder row
                ' was stored successfully.
                If StoreBasicFolderProperties(MainTable, StrServerName, strShareFolderName, strResourceName, strFolderPath, strInhertitedFrom, "", "") Then
                    ProcessUserAndGroupsFromAceList(strShareFolderName, strResourceName, strFolderPath, StrServerName, strInhertitedFrom)
                End If

            Else

                ' When lbhidesamperm is True, a folder for which IsEqualACE is True produces no
                ' row at all.
                If Not lbhidesamperm Then

                    ' The SAME_AS_PARENT row uses SAME_AS_PARENT for both the inherited status and
                    ' the apply-to text, type YES, and empty path columns.
                    strInheritedStatus = SAME_AS_PARENT
                    strApplyTo = SAME_AS_PARENT
                    strType = YES

                    StoreBasicFolderProperties(MainTable, StrServerName, strShareFolderName, strResourceName, strFolderPath, strInhertitedFrom, "", strApplyTo)

                    ' IsResourceReport decides which compare table writer gets the row. Both write
                    ' to the table name kept in g_strFolderSecurityTable.
                    If Not IsResourceReport Then ' if false is passed then it is shareFolderSubFolderFilePermission
                        StoreFolderSecurityProperties(g_strFolderSecurityTable, StrServerName, strShareFolderName, strResourceName, strFolderPath, strApplyTo, strInheritedStatus, strType, strFullPath, strFullComPath, "", "", "")
                    Else
                        StoreBasicFolderSecurity(g_strFolderSecurityTable, StrServerName, strShareFolderName, strResourceName, strFolderPath, strApplyTo, strInheritedStatus, strType, strFullPath, strFullComPath, "", "", "")
                    End If

                End If

            End If

        Catch ex As Exception
            ' Error 5 is logged with the folder path so that the denied folder can be found. The
            ' walk continues with the next folder.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Path: " & strFolderPath & "    Access is denied", "Built-in Reports", "GetFolderObjectPermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetFolderObjectPermissions")
            End If
        Finally
            ' The local references are released whether or not the folder was processed
            ' successfully.
            varFrdInfo = Nothing
            varAuthCol = Nothing
            strShareName = Nothing
            strResourceName = Nothing
            strInheritedStatus = Nothing
            strFullPath = Nothing
            strType = Nothing
            strApplyTo = Nothing

        End Try

    End Sub


    ''' <summary>
    ''' Reports every subfolder of targetDirectory depth-first, each folder before its own children,
    ''' going deeper only when blnEnumSubFolder is True. targetDirectory itself is not reported
    ''' here; the caller has already reported it.
    ''' </summary>
    Public Sub TraverseDirectory(ByVal blnEnumSubFolder As Boolean, ByVal targetDirectory As String, ByVal StrServerName As String, ByVal lbhidesamperm As Boolean)
        ' Errors do not stop the walk. A failing folder is logged inside the loop, and the walk
        ' goes on with the next folder.
        On Error Resume Next

        Dim theDirectory As String 'hold one directory at a time
        ' If GetDirectories fails, On Error Resume Next leaves idirectories as Nothing, and this
        ' level returns without visiting or logging anything.
        Dim idirectories() As String = System.IO.Directory.GetDirectories(targetDirectory)
        If Not idirectories Is Nothing Then

            For Each theDirectory In idirectories  'iterate through the sub directories

                If Not String.IsNullOrEmpty(theDirectory) Then
                    'Check whether the user wants to cancel the process
                    g_blnCancel = objProcessingDlg.mblnCollectionCanceled
                    ' Exit For leaves only this level's loop, but each outer level re-reads the
                    ' flag at its next folder, so a cancel unwinds the whole recursion.
                    If Not g_blnCancel Then
                        UpdateLabels(mstrCurrentFolderPath, Path.GetFileName(theDirectory))
                        ' The domain passed is the one recorded by FindSubFolderPermissions for
                        ' the current share.
                        GetFolderObjectPermissions(StrServerName, theDirectory, lbhidesamperm, AssignedDomainName)
                        If blnEnumSubFolder = True Then
                            'Recurive call for further calls
                            TraverseDirectory(blnEnumSubFolder, theDirectory, StrServerName, lbhidesamperm)
                        End If
                    Else
                        Exit For
                    End If
                End If

                ' Errors are checked and cleared per folder, so a failure is logged once and does
                ' not carry over to the next folder's check.
                If Err.Number <> 0 Then
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "TraverseDirectory")
                    Err.Clear()

                End If
            Next
        End If


    End Sub

#End Region

End Class
