Imports System.Data.SqlClient
Imports ARKWECommon.mGlob
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.ServiceProcess
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.IO


Partial Public Class BuiltinReports

    ''' <summary>
    ''' Expands the four Windows generic access bits (execute, read, write, all) into the specific
    ''' file-system rights each one grants, so an ACE written with generic bits can be compared
    ''' against concrete FileSystemRights.
    ''' </summary>
    Public Shared Function MapGenericRightsToFileSystemRights(ByVal OriginalRights As FileSystemRights) As FileSystemRights
        ' Only mapped bits end up in the result, because it starts at zero and the specific bits
        ' of OriginalRights are never copied. For example, an input of just &H80000000 returns
        ' ReadData, ReadExtendedAttributes, ReadAttributes, ReadPermissions and Synchronize. An
        ' input holding only specific rights returns 0.
        Dim MappedRights As FileSystemRights = 0

        'generic execute
        If (OriginalRights And CType(&H20000000, FileSystemRights)) <> 0 Then
            ' The checks are independent and OR together, so an input with both generic read and
            ' generic write gets the union of both sets, with the shared bits set once.
            MappedRights = MappedRights Or FileSystemRights.ExecuteFile Or FileSystemRights.ReadAttributes Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
        End If
        'generic read
        If (OriginalRights And CType(&H80000000, FileSystemRights)) <> 0 Then
            MappedRights = MappedRights Or FileSystemRights.ReadData Or FileSystemRights.ReadExtendedAttributes Or FileSystemRights.ReadAttributes Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
        End If
        'generic write
        If (OriginalRights And CType(&H40000000, FileSystemRights)) <> 0 Then
            MappedRights = MappedRights Or FileSystemRights.WriteData Or FileSystemRights.AppendData Or FileSystemRights.WriteExtendedAttributes Or FileSystemRights.WriteAttributes Or FileSystemRights.ReadPermissions Or FileSystemRights.Synchronize
        End If
        'generic all
        If (OriginalRights And CType(&H10000000, FileSystemRights)) <> 0 Then
            ' FullControl already covers every bit the earlier branches add, so generic all makes
            ' the order of the checks irrelevant.
            MappedRights = MappedRights Or FileSystemRights.FullControl
        End If

        Return MappedRights
    End Function

    ''' <summary>
    ''' Decides whether one account is reachable from the other through group membership and appends
    ''' the formatted user account to strtraversed along the way. On a cancelled run, on an
    ''' unhandled case (for example a guest group on the domain controller) or on an error, it
    ''' returns False.
    ''' </summary>
    Private Function CheckNestedGroupMemberShip(ByVal strgroup As String, ByVal struser As String, ByRef strtraversed As String) As Boolean

        Dim IsNestedMember As Boolean = False
        Dim strGroupAccount As String
        Dim struseraccount As String
        strGroupAccount = String.Empty
        struseraccount = String.Empty
        Try
            ' Both names go through FormatGroupandUserForNestedMembership against
            ' AssignedServerName first, and every later test and lookup uses these formatted
            ' values rather than the raw arguments.
            FormatGroupandUserForNestedMembership(strgroup, AssignedServerName, strGroupAccount)

            FormatGroupandUserForNestedMembership(struser, AssignedServerName, struseraccount)

            strtraversed = strtraversed + struseraccount
            ' When g_blnCancel is set, no lookup is done and False is returned.
            If Not g_blnCancel Then

                'checking the local guest account membership
                If Not IsGuestAccount(strgroup) Then ' IsGuestAccount function checks for a guest account and returns true if it's a guest account

                    'if not the guest account then checks whether the user is local machine user
                    If AssignedServerName <> AssignedDomainController Then

                        ' The formatted user account is tested with IsLocalGroup and is then
                        ' passed as the first (group path) argument, with the group as the second.
                        ' Because that parameter is ByRef, the call may rewrite struseraccount.
                        If IsLocalGroup(struseraccount) Then

                            'the path separators are changed to the machine format for the local accounts
                            struseraccount = struseraccount.Replace("\", "/")
                            strGroupAccount = strGroupAccount.Replace("\", "/")
                            IsNestedMember = GetMembershipForLocalGroups(struseraccount, strGroupAccount, strtraversed)
                        ElseIf Not IslocalMachineuser(strGroupAccount) Then
                            IsNestedMember = GetUserMembershipFromDCgroups(struseraccount, strGroupAccount, strtraversed)
                        End If

                    Else
                        IsNestedMember = GetUserMembershipFromDCgroups(struseraccount, strGroupAccount, strtraversed)
                    End If

                Else

                    'if the account is a guest account and the machine is a joined to the domain there will not be any chance of domain account having guest account as member
                    If AssignedServerName <> AssignedDomainController Then
                        ' For a guest group, only a local machine account on a non-DC server is
                        ' looked up, using the same slash conversion and argument order as the
                        ' non-guest local branch.
                        If IslocalMachineuser(struseraccount) Then
                            struseraccount = struseraccount.Replace("\", "/")
                            strGroupAccount = strGroupAccount.Replace("\", "/")
                            IsNestedMember = GetMembershipForLocalGroups(struseraccount, strGroupAccount, strtraversed)
                        End If

                    End If

                End If

            End If
        Catch ex As Exception
            ' Errors are logged, not rethrown, so the caller sees False for any failure during
            ' formatting or lookup.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CheckNestedGroupMemberShip")
        Finally
        End Try
        Return IsNestedMember
    End Function
    ''' <summary>
    ''' Returns True when every element is "" or Nothing (VB string comparison treats Nothing as
    ''' ""), including a zero-length array. A Nothing array raises an error that is logged, after
    ''' which the function falls off its end and returns False.
    ''' </summary>
    Private Function IsEmptyList(ByVal strarray() As String) As Boolean
        Dim strList As New List(Of String)
        Try
            For count = 0 To strarray.Length - 1
                If strarray(count) <> "" Then
                    strList.Add(strarray(count))
                End If
            Next
            If strList.Count > 0 Then
                'List is not empty and returns false.
                Return False
            Else
                'List is Empty and returns true.
                Return True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsEmptyList")
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when PermissionList contains all thirteen display names below. Order and
    ''' extra entries do not matter, and matching is exact and case-sensitive through List.Contains.
    ''' PermissionList is declared ByRef but is not modified.
    ''' </summary>
    Private Function IsFullControl(ByRef PermissionList() As String) As Boolean
        Dim blnIsFull As Boolean
        Dim DefaultPermission As New List(Of String)
        Dim objPermissionList As New List(Of String)
        Try
            'Full Control
            DefaultPermission.Add("Traverse Folder / Execute File")
            DefaultPermission.Add("List Folder / Read Data")
            DefaultPermission.Add("Read Attributes")
            DefaultPermission.Add("Read Extended Attributes")
            DefaultPermission.Add("Create Files / Write Data")
            DefaultPermission.Add("Create Folders / Append Data")
            DefaultPermission.Add("Write Attributes")
            DefaultPermission.Add("Write Extended Attributes")
            DefaultPermission.Add("Delete Subfolders and Files")
            DefaultPermission.Add("Delete")
            DefaultPermission.Add("Read Permissions")
            DefaultPermission.Add("Change Permissions")
            DefaultPermission.Add("Take Ownership")

            ' Blank entries are dropped before matching. They cannot affect the result anyway,
            ' because no required name is blank.
            For Each item In PermissionList
                If item <> "" Then
                    objPermissionList.Add(item)
                End If
            Next
            ' The loop stops at the first missing name with False. An empty PermissionList
            ' therefore fails on the first required item and returns False.
            For Each item In DefaultPermission
                If objPermissionList.Contains(item) Then
                    blnIsFull = True
                Else
                    blnIsFull = False
                    Exit For
                End If

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ISFULLCONTROL")
        Finally
            DefaultPermission = Nothing
        End Try

        Return blnIsFull
    End Function
    ''' <summary>
    ''' Checks whether the account at userpath is in BUILTIN/ADMINISTRATORS. It only does anything
    ''' when the assigned server is the domain controller; on any other machine it returns False
    ''' without a lookup.
    ''' </summary>
    Public Function IsMemberOfAdminstrator(ByVal userpath As String) As Boolean
        Dim objUser As Object
        Dim strUserAccount As String = String.Empty
        Dim strGroupAccount As String = String.Empty
        Dim strAdminGroup As String = String.Empty
        Dim IsMember As Boolean = False
        Dim lngAdminGroupToken As Integer = 0
        Dim lngUserToken As Integer = 0
        Dim lngGroupType As Integer
        Dim objDirectory As DirectoryEntry

        Try

            If AssignedServerName = AssignedDomainController Then
                GetGroupPathInDomainController("BUILTIN/ADMINISTRATORS", strAdminGroup)
                ' An empty group path means the group could not be resolved, and the function
                ' returns False.
                If strAdminGroup <> "" Then
                    'added validation as userpath is null return null user account
                    GetUserPathInDomainController(userpath, strUserAccount)
                    If strUserAccount <> "" Then
                        ' A group's primarygrouptoken equals a user's primaryGroupID when that
                        ' group is the user's primary group. Such membership is not listed in the
                        ' group's members, so it is tested separately before IsMember.
                        GetGroupTokenFrompath(strAdminGroup, lngAdminGroupToken)
                        GetUserTokenFormPath(strUserAccount, lngUserToken)

                        ' Two zero tokens mean neither value could be read, and equal zeros must
                        ' not count as a match. If only one token is zero, the equality test below
                        ' fails anyway.
                        If Not (lngAdminGroupToken = 0 And lngUserToken = 0) Then
                            If lngAdminGroupToken = lngUserToken Then
                                IsMember = True
                                Exit Try
                            End If
                        End If

                        GetGroupTypeFromPath(strAdminGroup, lngGroupType)

                        ' A grouptype read as exactly 2 skips the IsMember call, and the function
                        ' returns False. If grouptype could not be read, GetGroupTypeFromPath
                        ' leaves it 0, so the check still runs.
                        If lngGroupType <> 2 Then

                            ' With mblnHasAccessRights set by a successful HasRights, the bind
                            ' uses the process identity. Otherwise it uses the stored user name
                            ' and password.
                            If mblnHasAccessRights = True Then
                                objDirectory = New DirectoryEntry(strAdminGroup)
                            Else
                                objDirectory = New DirectoryEntry(strAdminGroup, mstrCurrentUserName, mstrCurrentUsersPassword)
                            End If

                            ' The ADSI IsMember method is called late-bound and its result is
                            ' compared with True under late binding.
                            objUser = objDirectory.Invoke("ismember", New Object() {strUserAccount})
                            If objUser = True Then

                                IsMember = True
                                Exit Try
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsMemberofAdministratorsGroup")
        Finally
            objUser = Nothing
            strUserAccount = Nothing
            strAdminGroup = Nothing
            strGroupAccount = Nothing
            objDirectory = Nothing
        End Try

        Return IsMember

    End Function
    ''' <summary>
    ''' Same WinNT lookup as GetMembershipForLocalGroups, without the cancel check, BUILTIN
    ''' stripping or local-user handling. A negative answer falls back to
    ''' GetMembershipForLocalGroups, and errors are logged under that function's name.
    ''' </summary>
    Public Function GetMembershipForLocalGroupstestcode(ByRef GroupPath As String, ByVal userpath As String, ByRef strtraversedpath As String) As Boolean

        Dim strdomaincontroller As String = "WinNT://"
        Dim DirectoryObject As DirectoryEntry
        Dim objUser As Object
        Dim isMember As Boolean = False
        Dim strGroupName As String = String.Empty
        Dim strgroupoUserPath As String
        Try

            If FormatGroupHolder(GroupPath, AssignedServerName) = False Then
                GetGroupName(GroupPath, strGroupName)
                DirectoryObject = New DirectoryEntry(strdomaincontroller & AssignedServerName & "/" & strGroupName)
            Else
                DirectoryObject = New DirectoryEntry(strdomaincontroller & GroupPath)
            End If


            If DirectoryObject.SchemaClassName = "Group" Then
                strgroupoUserPath = strdomaincontroller & userpath
                objUser = DirectoryObject.Invoke("ismember", New Object() {strgroupoUserPath})

                If objUser = True Then
                    isMember = True

                    Return isMember

                ElseIf GetMembershipForLocalGroups(GroupPath, userpath, strtraversedpath) Then
                    isMember = True
                    Exit Try
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetMembershipForLocalGroups")
        End Try
        Return isMember
    End Function
    ''' <summary>
    ''' Checks membership in a machine-local group through the WinNT provider and returns False when
    ''' cancelled, when the path is not a Group, or on error. Because GroupPath is ByRef, the
    ''' caller's variable loses any "BUILTIN/" prefix.
    ''' </summary>
    Public Function GetMembershipForLocalGroups(ByRef GroupPath As String, ByVal userpath As String, ByRef strtraversedpath As String) As Boolean

        Dim strdomaincontroller As String = "WinNT://"
        Dim DirectoryObject As DirectoryEntry
        Dim objUser As Object
        Dim isMember As Boolean = False
        Dim strgroupoUserPath As String
        Dim strgrouppathwithmachinename As String
        Dim strUserAccount As String
        Try
            Dim strBuiltInGroupVal As String = String.Empty
            If Not g_blnCancel Then
                strBuiltInGroupVal = GroupPath
                GroupPath = GroupPath.Replace("BUILTIN/", "")
                If FormatGroupHolder(GroupPath, AssignedServerName) = False Then
                    DirectoryObject = New DirectoryEntry(strdomaincontroller & AssignedServerName & "/" & GroupPath)
                    strgrouppathwithmachinename = AssignedServerName & "/" & GroupPath
                Else
                    DirectoryObject = New DirectoryEntry(strdomaincontroller & GroupPath)

                    strgrouppathwithmachinename = GroupPath
                End If

                ' Only objects the provider reports as a Group are queried. Any other class leaves
                ' isMember False.
                If DirectoryObject.SchemaClassName = "Group" Then
                    strgroupoUserPath = strdomaincontroller & userpath
                    ' A local machine user is reduced to a bare account name by removing the
                    ' server name with RemoveFirstOccurence and then every slash and backslash.
                    ' CheckLocalMemberShip is then used instead of ADSI IsMember.
                    If IslocalMachineuser(userpath) Then
                        strUserAccount = userpath
                        strUserAccount = RemoveFirstOccurence(strUserAccount, AssignedServerName, "")
                        strUserAccount = strUserAccount.Replace("/", "")
                        strUserAccount = strUserAccount.Replace("\", "")
                        objUser = CheckLocalMemberShip(AssignedServerName, strUserAccount, GroupPath)
                    Else
                        objUser = DirectoryObject.Invoke("ismember", New Object() {strgroupoUserPath})
                    End If

                    If objUser = True Then
                        isMember = True

                        Return isMember

                    ElseIf GetMembershipForLocalGroups(strgrouppathwithmachinename, userpath, strtraversedpath) Then
                        isMember = True
                        Exit Try
                    End If

                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetMembershipForLocalGroups")
        End Try
        Return isMember
    End Function


    ''' <summary>
    ''' Domain-side membership test. It resolves both accounts to domain-controller paths, then
    ''' tries the primary group token match, then ADSI IsMember, then FilterOnlyGroupsFromGivenGroup
    ''' for nested groups. GroupPath1 is ByRef but is only read here.
    ''' </summary>
    Public Function GetUserMembershipFromDCgroups(ByRef GroupPath1 As String, ByVal userpath As String, ByRef dctraversedpath As String) As Boolean

        Dim strgroupPathTraversed As String = String.Empty
        Dim IsMember As Boolean = False
        Dim strGroupAccount As String = String.Empty
        Dim strUserAccount As String = String.Empty
        Dim lngGroupToken As Integer = 0
        Dim lnguserToken As Integer = 0
        Dim lngGroupType As Integer
        Dim LSTgrptraversed As List(Of String) = New List(Of String)

        Try
            'condition to test DC authentication
            If g_ConnectionManager IsNot Nothing OrElse IsInteractive <> "N" OrElse mblnHasAccessRights Then

                GetGroupPathInDomainController(GroupPath1, strGroupAccount)

                ' The cancel flag is checked only after the group path is resolved, so a cancelled
                ' run still performs that one lookup.
                If Not g_blnCancel Then

                    If Not String.IsNullOrEmpty(strGroupAccount) Then

                        GetUserPathInDomainController(userpath, strUserAccount)

                        If Not String.IsNullOrEmpty(strUserAccount) Then

                            GetGroupTokenFrompath(strGroupAccount, lngGroupToken)
                            GetUserTokenFormPath(strUserAccount, lnguserToken)

                            ' This is the same primary group shortcut as in
                            ' IsMemberOfAdminstrator. Equal non-zero tokens return True without a
                            ' membership query.
                            If Not (lngGroupToken = 0 And lnguserToken = 0) Then
                                If lngGroupToken = lnguserToken Then
                                    IsMember = True
                                    Exit Try
                                End If
                            End If

                            GetGroupTypeFromPath(strGroupAccount, lngGroupType)

                            If lngGroupType <> 2 Then
                                Dim objUser As Object
                                Dim objDirectory As DirectoryEntry
                                If mblnHasAccessRights = True Then
                                    objDirectory = New DirectoryEntry(strGroupAccount)
                                Else
                                    objDirectory = New DirectoryEntry(strGroupAccount, mstrCurrentUserName, mstrCurrentUsersPassword)
                                End If

                                objUser = objDirectory.Invoke("ismember", New Object() {strUserAccount})
                                If objUser = True Then
                                    IsMember = True
                                    Exit Try
                                Else
                                    ' LSTgrptraversed is created fresh for each call of this
                                    ' function and handed to FilterOnlyGroupsFromGivenGroup for
                                    ' the nested walk, together with the caller's traversal
                                    ' string.
                                    IsMember = FilterOnlyGroupsFromGivenGroup(strGroupAccount, strUserAccount, dctraversedpath, LSTgrptraversed)
                                    If IsMember Then
                                        Exit Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                WriteToLog(5, "Unable to access domain controller with current credentials", "Built-in Reports", "GetUsersMemberShipFromDcgroups")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetUserMembershipFromDCgroups")
        Finally

        End Try

        Return IsMember
    End Function

    Public Function HasRights() As Boolean

        Dim objDirectory As DirectoryEntry
        Dim blnHasRights As Boolean = False
        Dim parentName As String = String.Empty

        Try
            objDirectory = New DirectoryEntry("LDAP://" & AssignedDomainController)
            ' DirectoryEntry binds lazily, so reading Guid forces the actual bind. A failure lands
            ' in the Catch block and clears both flags.
            parentName = objDirectory.Guid.ToString()
            blnHasRights = True
            ' Later binds use the current process credentials while mblnHasAccessRights is True. Otherwise they
            ' pass mstrCurrentUserName and mstrCurrentUsersPassword as the bind user and password.
            mblnHasAccessRights = True
        Catch ex As Exception
            blnHasRights = False
            mblnHasAccessRights = False
        Finally
            objDirectory = Nothing
        End Try

        Return blnHasRights

    End Function
    ''' <summary>
    ''' Reads the constructed AD attribute primarygrouptoken for the object at path into
    ''' lngGroupToken. It leaves 0 when the attribute is absent, and when the read fails after the
    ''' reset below.
    ''' </summary>
    Public Sub GetGroupTokenFrompath(ByVal path As String, ByRef lngGroupToken As Integer)

        Try
            Dim myGroup As DirectoryEntry

            If mblnHasAccessRights = True Then
                myGroup = New DirectoryEntry(path)
            Else
                myGroup = New DirectoryEntry(path, mstrCurrentUserName, mstrCurrentUsersPassword)
            End If

            lngGroupToken = 0
            If (Not myGroup Is Nothing) Then

                ' Constructed attributes are not loaded by default, so the property has to be
                ' requested explicitly before Properties can return it.
                myGroup.RefreshCache(New String() {"primarygrouptoken"})
                Dim intGroupToken As Integer = 0

                ' If several values come back, the last one wins. If none come back, the token
                ' stays 0.
                For Each item In myGroup.Properties("primarygrouptoken")
                    intGroupToken = item
                    lngGroupToken = intGroupToken
                Next

            End If

            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetGroupTokenFromPath")
        Finally
        End Try


    End Sub
    ''' <summary>
    ''' Reads primarygroupid for the account at userpath into lngGroupToken. An empty path returns 0
    ''' without any bind, and so does a missing attribute. The parameter name is shared with the
    ''' group version, but here it receives a user's primary group id.
    ''' </summary>
    Public Sub GetUserTokenFormPath(ByVal userpath As String, ByRef lngGroupToken As Integer)

        Try
            Dim myGroup As DirectoryEntry
            lngGroupToken = 0
            If userpath <> "" Then

                If mblnHasAccessRights = True Then
                    myGroup = New DirectoryEntry(userpath)
                Else
                    myGroup = New DirectoryEntry(userpath, mstrCurrentUserName, mstrCurrentUsersPassword)
                End If

                If (Not myGroup Is Nothing) Then

                    myGroup.RefreshCache(New String() {"primarygroupid"})
                    Dim intPrimaryGroupID As Integer

                    For Each item In myGroup.Properties("primarygroupid")
                        intPrimaryGroupID = item

                        lngGroupToken = intPrimaryGroupID

                    Next

                End If
            End If
            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetUserTokenFromPath")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Tests whether stuserpath is in the group at parentpath and writes the group's Name to
    ''' parentname in both the matched and the checked-but-not-member cases. On error it returns
    ''' False, and parentname may stay unset.
    ''' </summary>
    Private Function BindToDomainControllerPath(ByRef parentpath As String, ByVal stuserpath As String, ByRef parentname As String) As Boolean

        Dim lngGroupToken As Integer = 0
        Dim lngUserToken As Integer = 0
        Dim Isfound As Boolean = False


        Dim objGroup As DirectoryEntry
        Dim strGroupAccount As String = String.Empty
        Dim struseraccount As String = String.Empty
        Dim objUser As Object

        Try
            strGroupAccount = parentpath
            struseraccount = stuserpath
            GetGroupTokenFrompath(strGroupAccount, lngGroupToken)
            GetUserTokenFormPath(struseraccount, lngUserToken)

            ' A primary group match returns True after binding only to read the group name. The
            ' LDAP path is not normalised in this branch.
            If Not (lngGroupToken = 0 And lngUserToken = 0) Then
                If lngGroupToken = lngUserToken Then
                    Isfound = True
                    If mblnHasAccessRights = True Then
                        objGroup = New DirectoryEntry(strGroupAccount)
                    Else

                        objGroup = New DirectoryEntry(strGroupAccount, mstrCurrentUserName, mstrCurrentUsersPassword)
                    End If

                    parentname = objGroup.Name


                    Exit Try
                End If
            End If

            If FormatGroupHolder(strGroupAccount, AssignedDomainController) = False Then
                strGroupAccount = AssignedDomainController & "/" & strGroupAccount

            End If
            If IsFormattedPathForLDAP(strGroupAccount, "LDAP://") = False Then
                strGroupAccount = "LDAP://" & strGroupAccount
            End If

            If mblnHasAccessRights = True Then
                objGroup = New DirectoryEntry(strGroupAccount)
            Else
                objGroup = New DirectoryEntry(strGroupAccount, mstrCurrentUserName, mstrCurrentUsersPassword)
            End If

            ' parentname is filled before the membership query, so it is set even when the user
            ' turns out not to be a member.
            parentname = objGroup.Name

            If mblnHasAccessRights = True Then
                objGroup = New DirectoryEntry(strGroupAccount)
            Else

                objGroup = New DirectoryEntry(strGroupAccount, mstrCurrentUserName, mstrCurrentUsersPassword)
            End If
            objUser = objGroup.Invoke("ismember", New Object() {struseraccount})

            If objUser = True Then
                Isfound = True

                Exit Try
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "BindToDomainControllerPath")
        Finally
            strGroupAccount = Nothing
            struseraccount = Nothing
            objUser = Nothing
        End Try
        Return Isfound
    End Function

    ''' <summary>
    ''' Returns True when GetGroupHolder's result for GroupAccount equals Servername, ignoring case
    ''' because both are upper-cased first. The ByRef arguments are copied into locals and never
    ''' changed. On error it logs and returns False.
    ''' </summary>
    Private Function FormatGroupHolder(ByRef GroupAccount As String, ByRef Servername As String) As Boolean

        Dim strGrpHolder As String
        Dim Isformatted As Boolean = False
        Dim strMachineName As String = String.Empty
        strGrpHolder = String.Empty
        Dim strMachineAccount As String
        strMachineAccount = String.Empty

        Try
            strMachineAccount = GroupAccount
            strMachineName = Servername

            strMachineAccount = strMachineAccount.ToUpper
            strMachineName = strMachineName.ToUpper
            GetGroupHolder(strMachineAccount, strGrpHolder)
            If strGrpHolder = strMachineName Then Isformatted = True

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsFormattedPath")
        Finally
            strMachineName = Nothing
            strMachineAccount = Nothing
        End Try
        Return Isformatted
    End Function

    ''' <summary>
    ''' Reads the grouptype attribute of the object at path into lngGroupToken, which carries the
    ''' group type despite its name. The value is 0 when the attribute is missing, and when the read
    ''' fails after the reset below. Callers compare it with 2.
    ''' </summary>
    Public Sub GetGroupTypeFromPath(ByVal path As String, ByRef lngGroupToken As Integer)

        Try
            Dim myGroup As DirectoryEntry

            If mblnHasAccessRights = True Then
                myGroup = New DirectoryEntry(path)
            Else

                myGroup = New DirectoryEntry(path, mstrCurrentUserName, mstrCurrentUsersPassword)
            End If

            lngGroupToken = 0
            If (Not myGroup Is Nothing) Then

                myGroup.RefreshCache(New String() {"grouptype"})
                Dim intGroupToken As Integer = 0

                For Each item In myGroup.Properties("grouptype")
                    intGroupToken = item
                    lngGroupToken = intGroupToken
                Next

            End If

            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetGroupTypeFromPath")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Walks the direct members of a machine-local group and, for each member that is itself a
    ''' Group, checks the user against that child group, locally or on the domain controller. It
    ''' stops at the first hit. Each visited child's name is appended to strtravspath after "-&gt;".
    ''' </summary>
    Private Function GetNestedMembers(ByVal parentAccount As String, ByVal struseraccount As String, ByRef strtravspath As String) As Boolean

        Dim strmachinename As String = "WinNT://"
        Dim IsMember As Boolean = False
        Dim _GroupMembers As [Object]
        Dim objparentgroup As DirectoryEntry

        Dim strChildAccountName As String = String.Empty
        Dim strParentAccountName As String = String.Empty

        ' Under On Error Resume Next a failing statement is skipped and execution goes on with the
        ' next one. Nothing is logged, and the function returns whatever IsMember holds at that
        ' point.
        On Error Resume Next
        If FormatGroupHolder(parentAccount, AssignedServerName) = False Then
            GetGroupName(parentAccount, strParentAccountName)
            objparentgroup = New DirectoryEntry(strmachinename & AssignedServerName & "/" & strParentAccountName)
        Else
            objparentgroup = New DirectoryEntry(strmachinename & parentAccount)
        End If


        ' The ADSI members method returns a collection of native objects. Each one is wrapped in a
        ' DirectoryEntry so that its class, path and name can be read.
        _GroupMembers = objparentgroup.Invoke("members")
        If Not (_GroupMembers Is Nothing) Then
            For Each member As Object In DirectCast(_GroupMembers, IEnumerable)
                Dim objChildmember As DirectoryEntry
                objChildmember = New DirectoryEntry(member)
                If objChildmember.SchemaClassName = "Group" Then
                    Dim strcmpgrpvalue As String = String.Empty
                    strcmpgrpvalue = objChildmember.Path
                    ' The provider prefix is stripped so that IsLocalGroup sees the same
                    ' server/name form used elsewhere in this class.
                    strcmpgrpvalue = Trim(strcmpgrpvalue.Replace(strmachinename, ""))
                    strtravspath = strtravspath & "->" & objChildmember.Name
                    If IsLocalGroup(strcmpgrpvalue) Then

                        ' struseraccount is rewritten in place, so later loop iterations see the
                        ' prefix and slash style left by earlier ones. The query below rebuilds a
                        ' forward-slash WinNT path from it.
                        struseraccount = Trim(struseraccount.Replace(strmachinename, ""))
                        strChildAccountName = strmachinename & struseraccount
                        strChildAccountName = strChildAccountName.Replace("\", "/")
                        Dim objisMember = objChildmember.Invoke("ismember", New Object() {strChildAccountName})
                        If objisMember = True Then
                            IsMember = True
                            Exit For
                        Else
                            Dim strchldgrppath As String = String.Empty
                            strchldgrppath = objChildmember.Path
                            strchldgrppath = Trim(strchldgrppath.Replace(strmachinename, ""))


                            If IsLocalGroup(strchldgrppath) Then
                                If GetMembershipForLocalGroups(strchldgrppath, struseraccount, strtravspath) = True Then
                                    IsMember = True
                                    Exit For
                                Else
                                    ' When the recursive local lookup fails, the jump to the label
                                    ' skips the domain-controller lookup for this child.
                                    GoTo getdomainGroupMember
                                End If

                            End If

                            ' The domain lookup expects backslash-separated names, so both the
                            ' child group path and the user are converted before the call.
                            strchldgrppath = strchldgrppath.Replace("/", "\")
                            struseraccount = struseraccount.Replace("/", "\")
                            IsMember = GetUserMembershipFromDCgroups(strchldgrppath, struseraccount, strtravspath)
                            If IsMember Then
                                Exit For
                            End If
getdomainGroupMember:
                        End If


                    Else
                        'this code is to happen when a local machine user is not found in a domain groups
                        strcmpgrpvalue = strcmpgrpvalue.Replace("/", "\")
                        ' A child group that IsLocalGroup does not report as local is treated as a
                        ' domain group and checked through GetUserMembershipFromDCgroups with
                        ' backslash-separated names.
                        struseraccount = struseraccount.Replace("/", "\")
                        IsMember = GetUserMembershipFromDCgroups(strcmpgrpvalue, struseraccount, strtravspath)
                        If IsMember Then
                            Exit For
                        End If
                    End If

                End If
            Next
        End If

        Return IsMember

    End Function


End Class
