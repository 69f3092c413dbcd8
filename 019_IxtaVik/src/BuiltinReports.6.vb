' Checks whether accounts belong to local or domain groups, turns SIDs into account names, merges
' permission lists and records folder permissions for the built-in reports. Local groups are
' walked over WinNT paths, and domain groups are handed to the directory lookups; the chain of
' groups that grants membership is built up as a "->" separated path. Permission sets are passed
' around as "#"-separated strings that are split into lists, deduplicated and compared.
' ShowConnectAsDialog stores the credentials that the LDAP lookups use when IsUnderDomain is
' False, so it has to succeed before those lookups run.
Imports System.Text
Imports System.Security.Principal
Imports System.IO
Imports System.Security.AccessControl
Imports System.DirectoryServices
Imports ARKWECommon

Partial Public Class BuiltinReports
    ''' <summary>
    ''' Set only by ShowConnectAsDialog after the entered credentials bind; used with Password for
    ''' the LDAP binds whenever IsUnderDomain is False.
    ''' </summary>
    Private UserName As String
    Private Password As String
    Private strRptName As String
    ''' <summary>
    ''' When True, IsinGroup does no directory work and returns False, so a running membership walk
    ''' stops at its next group.
    ''' </summary>
    Private isCanceling As Boolean
    ''' <summary>
    ''' Target table for the same-as-parent security row written by
    ''' GetFolderObjectEffectivePermission.
    ''' </summary>
    Private ReportTable As String


    ''' <summary>
    ''' Chooses how the LDAP path lookups bind: True binds with the process identity, False binds
    ''' with the stored UserName and Password.
    ''' </summary>
    Private IsUnderDomain As Boolean

#Region "Function to check whether is in group"

    ''' <summary>
    ''' Returns True when strUser is a member of strGroup, directly or through nested groups. On a
    ''' hit, the names of the groups crossed are appended to strMemberPath as "-&gt;name". Local
    ''' nested groups are checked with WinNT "ismember" or CheckLocalMemberShip and by recursion.
    ''' Domain groups go to GetUserMembershipFromDCgroups. On Error Resume Next means a failing bind
    ''' or Invoke moves on to the next statement instead of aborting the walk.
    ''' </summary>
    Private Function IsinGroup(ByVal strGroup As String, ByVal strUser As String, ByRef strMemberPath As String) As Boolean
        Dim de As System.DirectoryServices.DirectoryEntry
        Dim result As Object
        Dim ret As Boolean = False
        Dim actUserName As String
        Dim strWinNTPrefix As String = "WinNT://"
        On Error Resume Next

        If Not (isCanceling) Then
            Dim oMembers As Object
            Dim oMember As System.DirectoryServices.DirectoryEntry
            Dim obj As Object
            Dim strLocGroup As String
            Dim strSubGroup As String

            ' When FormatGroupHolder returns False, the group is bound under AssignedServerName;
            ' otherwise strGroup alone follows the WinNT prefix.
            If Not FormatGroupHolder(strGroup, AssignedServerName) Then
                de = New System.DirectoryServices.DirectoryEntry(strWinNTPrefix & AssignedServerName & "/" & strGroup)
            Else
                de = New System.DirectoryServices.DirectoryEntry(strWinNTPrefix & strGroup)
            End If
            oMembers = de.Invoke("members")

            If Not (oMembers Is Nothing) Then
                For Each obj In oMembers
                    ' Only one member entry is kept open at a time: the previous one is disposed
                    ' before the next is created, and the last one is disposed after the loop.
                    If oMember IsNot Nothing Then oMember.Dispose()
                    oMember = New System.DirectoryServices.DirectoryEntry(obj)

                    If oMember.SchemaClassName = "Group" Then
                        strLocGroup = String.Empty
                        strLocGroup = oMember.Path
                        strLocGroup = Trim(strLocGroup.Replace(strWinNTPrefix, ""))

                        ' Only members whose SchemaClassName is "Group" are examined; user members
                        ' in the list are not compared directly.
                        If IsLocalGroup(strLocGroup) Then
                            strUser = Trim(strUser.Replace(strWinNTPrefix, ""))
                            actUserName = strWinNTPrefix & strUser
                            actUserName = actUserName.Replace("\", "/")

                            ' Users held by the local machine are checked through
                            ' CheckLocalMemberShip instead of the ismember call.
                            If Not IslocalMachineuser(strUser) Then
                                result = oMember.Invoke("ismember", actUserName)
                            Else
                                result = CheckLocalMemberShip(AssignedServerName, strUser, strLocGroup)
                            End If

                            If result = True Then
                                ret = True
                                strMemberPath = strMemberPath & "->" & oMember.Name
                                Exit For
                            End If

                            strSubGroup = String.Empty
                            strSubGroup = oMember.Path
                            strSubGroup = Trim(strSubGroup.Replace(strWinNTPrefix, ""))

                            If IsLocalGroup(strSubGroup) Then
                                If IsinGroup(strSubGroup, strUser, strMemberPath) Then
                                    ret = True
                                    Exit For
                                End If
                            Else
                                ' The directory lookups expect backslash form, so "DOM/Admins" is
                                ' turned back into "DOM\Admins". strUser is ByVal, so this change
                                ' only affects later iterations of this call.
                                strSubGroup = strSubGroup.Replace("/", "\")
                                strUser = strUser.Replace("/", "\")
                                ret = GetUserMembershipFromDCgroups(strSubGroup, strUser, strMemberPath)
                                If ret Then
                                    Exit For
                                End If
                            End If
                        Else
                            strLocGroup = strLocGroup.Replace("/", "\")
                            strUser = strUser.Replace("/", "\")
                            ' The group is appended before the domain check so a nested hit
                            ' reports the full chain.
                            strMemberPath = strMemberPath & "->" & strLocGroup
                            ret = GetUserMembershipFromDCgroups(strLocGroup, strUser, strMemberPath)
                            If ret Then
                                Exit For
                            End If
                            ' On a miss, the "->group" segment just added is cut off again, so
                            ' strMemberPath keeps only the chain that actually granted membership.
                            strMemberPath = strMemberPath.Remove(strMemberPath.LastIndexOf("->" & strLocGroup, StringComparison.Ordinal))
                        End If
                    End If
                Next
                If oMember IsNot Nothing Then oMember.Dispose()
            End If
            If de IsNot Nothing Then de.Dispose()

        End If

        Return ret

    End Function
#End Region

#Region "IslocalMachineuser"
    ''' <summary>
    ''' Returns True only when the holder part that GetGroupHolder takes from the upper-cased name
    ''' equals the upper-cased AssignedServerName. A holder equal to the domain name returns False
    ''' even if server and domain match. Errors are logged and give False. The ByRef argument is not
    ''' changed.
    ''' </summary>
    Public Function IslocalMachineuser(ByRef strUserName As String) As Boolean
        Dim islocHldr As Boolean = False
        Dim alprincName As String
        Dim alLocMac As String
        Dim allocHldr As String
        Dim tarUser As String = String.Empty
        alprincName = String.Empty
        alLocMac = String.Empty


        allocHldr = String.Empty
        Try

            tarUser = strUserName
            tarUser = tarUser.ToUpper()
            alprincName = AssignedDomainName
            alprincName = alprincName.ToUpper()
            alLocMac = AssignedServerName
            alLocMac = alLocMac.ToUpper()
            GetGroupHolder(tarUser, allocHldr)
            If (allocHldr) = (alprincName) Then
                islocHldr = False
                Exit Try
            ElseIf (allocHldr) = (alLocMac) Then
                islocHldr = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsLocalMachineUser")
        Finally
            tarUser = Nothing
            alprincName = Nothing

            alLocMac = Nothing
        End Try
        Return islocHldr
    End Function
#End Region


#Region "IsLocalGroup"
    ''' <summary>
    ''' Works like IslocalMachineuser, but a "BUILTIN" holder also counts as local. So
    ''' "BUILTIN\Administrators" is local, and a name held by AssignedDomainName is not.
    ''' </summary>
    Public Function IsLocalGroup(ByRef strGroupName As String) As Boolean
        Dim isLocGrp As Boolean = False
        Dim tarGroupname As String = String.Empty
        Dim alprincName As String = String.Empty
        Dim alLocMac As String
        Dim allocHldr As String
        alLocMac = String.Empty
        allocHldr = String.Empty
        Try

            tarGroupname = strGroupName
            tarGroupname = tarGroupname.ToUpper()
            alprincName = AssignedDomainName
            alprincName = alprincName.ToUpper()
            alLocMac = AssignedServerName
            alLocMac = alLocMac.ToUpper()
            GetGroupHolder(tarGroupname, allocHldr)
            If (allocHldr) = (alprincName) Then
                isLocGrp = False
                Exit Try
            ElseIf allocHldr = "BUILTIN" Then
                isLocGrp = True
                Exit Try
            ElseIf (allocHldr) = (alLocMac) Then

                isLocGrp = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsLocalGroup")
        Finally
            tarGroupname = Nothing
            alLocMac = Nothing
            alprincName = Nothing
        End Try
        Return isLocGrp
    End Function
#End Region

#Region "Remove repeated permissions"
    ''' <summary>
    '''  remove duplicated output permissions from file folder or registry key permission
    ''' Eg : if a user is in two groups having read access  for two groups then the
    ''' output permission string contains " read , read" with ^ separater.
    ''' We have to convert it to a single read permission for a given object
    ''' </summary>
    ''' <param name="strOutPermission">string of outputpermission seperared by #</param>
    ''' <returns>returns a string without repeated entries</returns>
    Private Function RemoveRepeatedPermissionsFromString(ByRef strOutPermission As String) As String
        ' The string is split on "#" and only the first occurrence of each entry is kept, in its
        ' original order. Example: "Read#Write#Read#" splits into Read, Write, Read and "", which
        ' gives "Read#Write#". Empty entries add nothing. If an error occurs, the empty result is
        ' returned.
        Dim listOutput As New StringBuilder
        Dim saprator As String = "^"
        Dim strSplit As String()
        Dim perSeparator As String = "#"
        Dim listFinalOutput As New List(Of String)
        Dim strFinalOutputpermission As String = String.Empty
        Try
            strSplit = Split(strOutPermission, perSeparator)

            For i As Integer = 0 To strSplit.Length - 1
                If Not listFinalOutput.Contains(strSplit(i)) Then
                    listFinalOutput.Add(strSplit(i))
                End If
            Next

            For Each strVal As String In listFinalOutput

                If strVal <> "" Then
                    listOutput.Append(strVal).Append(perSeparator)
                Else
                    listOutput.Append(strVal)
                End If
            Next
            strFinalOutputpermission = listOutput.ToString
            listFinalOutput.Clear()
            Return strFinalOutputpermission
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "RemoveRepeatedPermissionsFromString")
            Return strFinalOutputpermission

        Finally
            listFinalOutput = Nothing
            listOutput = Nothing
            strSplit = Nothing
            saprator = Nothing
            perSeparator = Nothing
        End Try
    End Function
#End Region

#Region "Find out intersect permission between two user or group permissions"
    ''' <summary>
    ''' Both inputs are "#"-separated rights. "Full Control" is expanded into the individual rights
    ''' in strUni. strResult receives each right of the first set that does not appear in the
    ''' second, each followed by "#". If the second set is empty, the whole first set is returned.
    ''' Example: "Read Attributes#Delete" against "Delete" gives "Read Attributes#".
    ''' </summary>
    Private Sub InterSectGrouprights(ByVal strgr1Permission1 As String, ByVal strGr2Permission2 As String, ByRef strResult As String)
        Dim listGr1Permission As New List(Of String)
        Dim listGr2Permission As New List(Of String)
        Dim strSplit1 As String() = Nothing
        Dim strSplit2 As String() = Nothing
        Dim strUni As String = String.Empty
        Try

            strResult = ""
            ' The full list of individual folder rights that "Full Control" stands for; the
            ' trailing "#" adds an empty final entry when it is split.
            strUni = "Traverse Folder / Execute File#List Folder / Read Data#Read Attributes#Read Extended Attributes#Create Files / Write Data" & _
                            "#Create Folders / Append Data#Write Attributes#Write Extended Attributes#Delete Subfolders and Files" & _
                            "#Delete#Read Permissions#Change Permissions#Take Ownership#"


            strSplit1 = Split(strgr1Permission1, "#")
            strSplit2 = Split(strGr2Permission2, "#")

            For Each strItem In strSplit1

                If strItem = "Full Control" Then
                    ADToList(strUni, listGr1Permission)
                    ' Clearing the item stops "Full Control" itself from being added next to its
                    ' expansion. Empty pieces are skipped as well, because in VB an empty string
                    ' compares equal to Nothing.
                    strItem = Nothing
                End If
                If Not listGr1Permission.Contains(strItem) And Not strItem = Nothing Then
                    listGr1Permission.Add(strItem)
                End If


            Next
            ' Because the list is passed ByRef, this local variable is replaced by the
            ' deduplicated copy.
            RemoveRepeatedPermissionFromList(listGr1Permission)
            For Each strItem1 In strSplit2

                If strItem1 = "Full Control" Then
                    ADToList(strUni, listGr2Permission)
                    strItem1 = Nothing
                End If
                If Not listGr2Permission.Contains(strItem1) And Not strItem1 = Nothing Then
                    listGr2Permission.Add(strItem1)


                End If

            Next
            RemoveRepeatedPermissionFromList(listGr2Permission)

            For Each strOutPerm In listGr1Permission
                If listGr2Permission.Count > 0 Then
                    If Not listGr2Permission.Contains(strOutPerm) Then

                        strResult += strOutPerm & "#"

                    End If
                Else
                    strResult += strOutPerm & "#"
                End If
            Next


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InterSectGrouprights")
        Finally
            listGr1Permission = Nothing
            listGr2Permission = Nothing

            strSplit1 = Nothing
            strSplit2 = Nothing

            strUni = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Builds a new list with only the first occurrence of each entry. Because the parameter is
    ''' ByRef, it is then pointed at that list, so the caller's variable holds the deduplicated
    ''' result and the old list is left empty.
    ''' </summary>
    Private Sub RemoveRepeatedPermissionFromList(ByRef listGrpPermission As List(Of String))
        Dim listFinalOutput As New List(Of String)
        Try
            For Each strVal As String In listGrpPermission


                If Not listFinalOutput.Contains(strVal) Then
                    listFinalOutput.Add(strVal)
                End If

            Next
            listGrpPermission.Clear()
            listGrpPermission = listFinalOutput
            listFinalOutput = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "RemoveRepeatedPermissionFromList")
        End Try
    End Sub

#End Region

#Region "TranslateAccountSid without Type"
#Region "Translate account sid without object type"

    ''' <summary>
    ''' Resolves a SID string on strServer to "DOMAIN\account", or to the bare account name when the
    ''' domain part is empty. An empty result becomes UNKNOWN_ACCOUNT. If the SID string cannot be
    ''' parsed, the constructor throws before strTranslatedName is reset, so the caller's value is
    ''' kept and the error is logged.
    ''' </summary>
    Private Function TranslateAccountSidWithoutType(ByVal sid As String, ByVal strServer As String, ByRef strTranslatedName As String) As Boolean
        Dim tokenInformation(100) As Byte 'Should be enough
        Dim lngUse As Long
        Dim strName As String = ""
        Dim lngResult As Long = 0
        Dim strAccount As String = String.Empty
        Dim strDomain As String = String.Empty
        Dim intAccountLen As Integer = 0
        Dim intDomainLen As Integer = 0
        Try
            Dim sid1 As New SecurityIdentifier(sid)
            strTranslatedName = ""
            ' The SID is written in binary form into a 101-byte buffer, which LookupAccountSid
            ' reads.
            sid1.GetBinaryForm(tokenInformation, 0)
            'Get the name lengths
            lngResult = LookupAccountSid(strServer, tokenInformation, strAccount, intAccountLen, strDomain, intDomainLen, lngUse)

            ' The first call only reports the name lengths. The buffers are then filled with
            ' spaces, one character longer than reported, so the second call can write into them.
            strAccount = StrDup(intAccountLen + 1, " ")
            strDomain = StrDup(intDomainLen + 1, " ")

            'Translate the sid
            lngResult = LookupAccountSid(strServer, tokenInformation, strAccount, intAccountLen, strDomain, intDomainLen, lngUse)

            strName = strDomain.Substring(0, intDomainLen) + "\" + strAccount.Substring(0, intAccountLen)
            ' With no domain the name is "\account". All backslashes are stripped and the rest is
            ' trimmed, leaving "account".
            If strName.StartsWith("\") Then
                strName = Trim(strName.Replace("\", ""))
            End If

            If String.IsNullOrEmpty(strName) Then
                strTranslatedName = UNKNOWN_ACCOUNT
            Else
                strTranslatedName = strName
            End If


            Exit Function

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "TranslateAccountSidwithouttype")
            strName = ""
        End Try

    End Function
#End Region
#End Region

#Region "String Splitting and adding into list"
    ''' <summary>
    ''' Splits on "#" and appends each entry not already in the list, including the empty entry
    ''' produced by a trailing "#". Existing entries are kept.
    ''' </summary>
    Private Sub ADToList(ByVal strPermissions As String, ByRef ListPermissions As List(Of String))
        Dim strSplitAccess As String()
        Dim strAppAuth As String

        Try
            strSplitAccess = Split(strPermissions, "#")

            For Each strAppAuth In strSplitAccess
                If Not ListPermissions.Contains(strAppAuth) Then
                    ListPermissions.Add(strAppAuth)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "AddSplittedEntries")
        End Try
    End Sub
#End Region

#Region "Get Group Path in DC"
    ''' <summary>
    ''' Finds the LDAP path of a group by its sAMAccountName under AssignedDomainController. Any
    ''' "BUILTIN" text and the domain prefix are removed first, so "BUILTIN\Administrators" is
    ''' searched as "Administrators". If several groups match, the last path wins. If none match,
    ''' strGroupPath is left as it was.
    ''' </summary>
    Private Sub GetGroupPathInDomainController(ByVal strGroup As String, ByRef strGroupPath As String)
        Dim de As System.DirectoryServices.DirectoryEntry
        Dim ds As System.DirectoryServices.DirectorySearcher
        Dim strLdapSearchString As String = "LDAP://"
        Dim strServerName As String = String.Empty
        Dim strFinalGroupName As String = String.Empty
        Dim tempObj As Object
        Dim searchResult As System.DirectoryServices.SearchResult
        Try
            strFinalGroupName = strGroup

            If strFinalGroupName.Contains("BUILTIN") Then
                strFinalGroupName = Trim(strFinalGroupName.Replace("BUILTIN", ""))

            End If

            If (IsUnderDomain) Then
                de = New System.DirectoryServices.DirectoryEntry(strLdapSearchString & AssignedDomainController)
            Else
                de = New System.DirectoryServices.DirectoryEntry(strLdapSearchString & AssignedDomainController, UserName, Password)
            End If

            ' msds-principalname is loaded explicitly; its last value gives the prefix to remove.
            ' When it is empty, AssignedDomainName is used instead.
            de.RefreshCache(New String() {"msds-principalname", "primarygrouptoken"})


            For Each tempObj In de.Properties("msds-principalname")
                strServerName = tempObj.ToString
            Next
            If strServerName = "" Then
                strServerName = AssignedDomainName
                If FormatGroupHolder(strFinalGroupName, strServerName) Then
                    strFinalGroupName = RemoveFirstOccurence(strFinalGroupName, strServerName, "")


                End If
            Else
                If FormatGroupHolder(strFinalGroupName, strServerName) Then
                    strFinalGroupName = RemoveFirstOccurence(strFinalGroupName, strServerName, "")
                End If
            End If
            strFinalGroupName = Trim(strFinalGroupName.Replace("\", ""))
            strFinalGroupName = Trim(strFinalGroupName.Replace("/", ""))
            ' Backslash is escaped first, so the backslashes added for "*", "(" and ")" are not
            ' escaped a second time. Every special character is written as a hex escape, so the
            ' name cannot change the filter.
            ds = New System.DirectoryServices.DirectorySearcher(de, "( & (objectclass=group)(samaccountname=" + strFinalGroupName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29") + "))")
            Using results As System.DirectoryServices.SearchResultCollection = ds.FindAll()
                For Each searchResult In results

                    strGroupPath = searchResult.Path

                Next
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetGroupPathInDomainController")
        Finally
            If ds IsNot Nothing Then ds.Dispose()
            If de IsNot Nothing Then de.Dispose()
        End Try
    End Sub
#End Region

#Region "Get User Path in DC "

    ''' <summary>
    ''' Same lookup as GetGroupPathInDomainController, but for objectclass=user and without the
    ''' BUILTIN step. Slashes and backslashes are stripped only when msds-principalname is empty. In
    ''' the other branch any remaining backslash reaches the filter escaping and is searched as a
    ''' literal character.
    ''' </summary>
    Private Sub GetUserPathInDomainController(ByVal strUser As String, ByRef strUserPath As String)
        Dim de As System.DirectoryServices.DirectoryEntry
        Dim ds As System.DirectoryServices.DirectorySearcher
        Dim strLdapSearchString As String = "LDAP://"
        Dim strServerName As String = String.Empty
        Dim strFinalUserName As String = String.Empty
        Dim tempObj As Object
        Dim searchResult As System.DirectoryServices.SearchResult
        Try
            strFinalUserName = strUser
            If (IsUnderDomain) Then
                de = New System.DirectoryServices.DirectoryEntry(strLdapSearchString & AssignedDomainController)
            Else
                de = New System.DirectoryServices.DirectoryEntry(strLdapSearchString & AssignedDomainController, UserName, Password)
            End If

            de.RefreshCache(New String() {"msds-principalname"})
            For Each tempObj In de.Properties("msds-principalname")
                strServerName = tempObj.ToString
            Next
            If strServerName = "" Then
                strServerName = AssignedDomainName
                If FormatGroupHolder(strFinalUserName, strServerName) Then
                    strFinalUserName = RemoveFirstOccurence(strFinalUserName, strServerName, "")
                End If
                strFinalUserName = Trim(strFinalUserName.Replace("\", ""))
                strFinalUserName = Trim(strFinalUserName.Replace("/", ""))
            Else
                If FormatGroupHolder(strFinalUserName, strServerName) Then
                    strFinalUserName = RemoveFirstOccurence(strFinalUserName, strServerName, "")
                End If
            End If

            ds = New System.DirectoryServices.DirectorySearcher(de, "(& (objectclass=user)(samaccountname=" + strFinalUserName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29") + "))")

            Using results As System.DirectoryServices.SearchResultCollection = ds.FindAll()
                For Each searchResult In results

                    strUserPath = searchResult.Path

                Next
            End Using
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetUserPathInDomainController")
        Finally
            If ds IsNot Nothing Then ds.Dispose()
            If de IsNot Nothing Then de.Dispose()
            strServerName = Nothing
            strFinalUserName = Nothing
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Opens a connection to the c$ share of strServerName through WNetAddConnection3, with
    ''' lngParentHandle as the parent window. Returns True only when GetErrorInfo yields no message,
    ''' which means a result of 0. For example, a result of 1223 gives the cancel message: a report
    ''' error entry is recorded and False is returned.
    ''' </summary>
    Public Function ConnectDialog(ByVal strServerName As String, ByVal lngParentHandle As Long) As Boolean
        Dim udtNetRes As Connectivity.NETRESOURCE = New Connectivity.NETRESOURCE()
        Dim lngResult As Integer = 0
        Dim strErrorMsg As String = String.Empty
        Dim blnStatus As Boolean = False

        Try
            udtNetRes.dwType = 0
            udtNetRes.dwScope = 2
            udtNetRes.dwDisplayType = 2
            udtNetRes.dwUsage = 1
            udtNetRes.lpRemoteName = "\\" + strServerName + "\c$"
            lngResult = Connectivity.WNetAddConnection3(lngParentHandle, udtNetRes, "", "", 9)
            GetErrorInfo(lngResult, strErrorMsg)
            If strErrorMsg = "The operation was cancelled by the user" Then
                SetErrorInfo(strRptName, strServerName, "Builtin-Folder Permissions", "Operation Cancelled", -1, "The operation was cancelled by the user.", "Built-in Reports", "Getenvironment Info", "", "")
            End If
            If strErrorMsg.Length = 0 Then
                blnStatus = True
            Else
                blnStatus = False
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ConnectDialog")
        End Try
        Return blnStatus
    End Function
    ''' <summary>
    ''' Turns a connection result into a message. 0 leaves it empty, the three known codes get their
    ''' own text, and any other value gives " Net Connection Failed". Callers test the message, not
    ''' the return value.
    ''' </summary>
    Private Function GetErrorInfo(ByRef lngError As Integer, ByRef strErrString As String) As Boolean


        Try
            strErrString = ""

            If lngError = 0 Then  'Success
                Exit Function
            End If

            If lngError = 1223 Then  'They canceled 
                strErrString = "The operation was cancelled by the user"
                Exit Function
            End If

            If lngError = 1203 Then  'No Network provider
                strErrString = "Network Error"
                Exit Function
            End If

            If lngError = 5 Then
                strErrString = "Access is denied"
                Exit Function
            End If

            strErrString = " Net Connection Failed"
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetErrorInfo")
        End Try
    End Function

    ''' <summary>
    ''' Shows the generic credential prompt for ServerName. The entered account is accepted only if
    ''' a WinNT bind with it succeeds. On success it is returned through the ByRef arguments and
    ''' stored in UserName and Password for the LDAP lookups. Every other prompt result returns
    ''' False and leaves the stored credentials unchanged.
    ''' </summary>
    Public Function ShowConnectAsDialog(ByVal ServerName As String, ByVal DomainName As String, ByVal lnghwnd As Long, ByRef EntredUsername As String, ByRef EnteredPassword As String) As Boolean
        Dim blnFlgShownPasServer As Boolean = False
        Dim strlngServerName As String
        Dim blnSaveCreds As Boolean
        Dim strPassword As String = String.Empty
        strlngServerName = String.Empty
        Dim strUserName As String = String.Empty

        blnSaveCreds = False
        Dim objCreds As CredentialManager.CREDUI_INFO = New CredentialManager.CREDUI_INFO
        Try

            strlngServerName = ServerName
            blnSaveCreds = True
            objCreds.hwndParent = CType(lnghwnd, IntPtr)
            objCreds.cbSize = 15
            objCreds.pszCaptionText = "Connect to" & Space(1) & ServerName.ToLower()
            objCreds.pszMessageText = "Connecting to" & Space(1) & ServerName.ToLower()
            Dim iccFlags As CredentialManager.CREDUI_FLAGS = CredentialManager.CREDUI_FLAGS.EXPECT_CONFIRMATION Or CredentialManager.CREDUI_FLAGS.VALIDATE_USERNAME Or CredentialManager.CREDUI_FLAGS.GENERIC_CREDENTIALS

            Dim credDialogReturn As CredentialManager.CredUIReturnCodes = CredentialManager.CredUI.PromptForCredentials(objCreds, _
                                                                                                      strlngServerName, _
                                                                                                       0, _
                                                                                                       strUserName, _
                                                                                                       strPassword, _
                                                                                                       blnSaveCreds, _
                                                                                                       iccFlags)

            If credDialogReturn = CredentialManager.CredUIReturnCodes.NO_ERROR Then
                objCreds.cbSize = 0
                Dim strGUID As String = String.Empty
                Dim de As DirectoryEntry = New DirectoryEntry("WinNT://" & strlngServerName, strUserName, strPassword)
                ' Reading Guid forces the DirectoryEntry to bind, so bad credentials throw here
                ' and reach the Catch before anything is stored.
                strGUID = de.Guid.ToString
                blnFlgShownPasServer = True
                EntredUsername = strUserName
                EnteredPassword = strPassword
                UserName = strUserName
                Password = strPassword
                ' Reports the credentials as valid back to the credential manager; this is needed
                ' because the prompt used the confirmation flag.
                CredentialManager.CredUI.ConfirmCredentials(strlngServerName, True)
                Exit Try
            ElseIf credDialogReturn = CredentialManager.CredUIReturnCodes.ERROR_CANCELLED Then
                Exit Try
            ElseIf credDialogReturn = CredentialManager.CredUIReturnCodes.ERROR_INVALID_ACCOUNT_NAME Then
                Exit Try
            ElseIf credDialogReturn = CredentialManager.CredUIReturnCodes.ERROR_NOT_FOUND Then
                Exit Try
            ElseIf credDialogReturn = CredentialManager.CredUIReturnCodes.ERROR_INVALID_FLAGS Then
                Exit Try
            ElseIf credDialogReturn = CredentialManager.CredUIReturnCodes.ERROR_INSUFFICIENT_BUFFER Then
                Exit Try
            Else
                Exit Try
            End If

        Catch ex As Exception
            blnFlgShownPasServer = False
        Finally
            objCreds = New CredentialManager.CREDUI_INFO
        End Try
        Return blnFlgShownPasServer
    End Function

    ''' <summary>
    ''' Reads a folder's access control and owner and works out its share and folder names relative
    ''' to mstrCurrentFolderPath. It then records the folder. A folder whose entries differ from its
    ''' parent (as judged by IsEqualACE) gets a properties row and has its entries split into users
    ''' and groups. An unchanged folder gets one SAME_AS_PARENT row, but only when islocopted is
    ''' False. Err.Number 5 is logged as access denied.
    ''' </summary>
    Private Sub GetFolderObjectEffectivePermission(ByVal strUserName As String, ByVal strFolder As String, ByVal islocopted As Boolean)
        Dim objAccessRules As AuthorizationRuleCollection = Nothing
        Dim objDirSecurity As DirectorySecurity = Nothing
        Dim strTranslatedname As String = String.Empty
        Dim strFolderOwner As String = String.Empty
        Dim strOwner As String = String.Empty
        Dim strShareFilePermission As String = String.Empty
        Dim strInheritedFrom As String = String.Empty
        Dim strInheritance As String = String.Empty
        Dim strSplitShareName As String = String.Empty
        Dim strParentFilePath As String = String.Empty
        Dim strCurFolder As String = String.Empty
        Try

            objDirSecurity = Directory.GetAccessControl(strFolder)
            objAccessRules = objDirSecurity.GetAccessRules(True, True, GetType(SecurityIdentifier))

            GetOwnerName(objDirSecurity, strUserName, strFolderOwner)
            strSplitShareName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            strSplitShareName = System.IO.Path.GetFileName(strSplitShareName)
            ' The root folder is its own parent. For a subfolder, Path.GetDirectoryName drops the
            ' last segment, and "\\" is put back in front to form a UNC parent path.
            If String.Equals(mstrCurrentFolderPath, strFolder) = True Then
                strParentFilePath = mstrCurrentFolderPath
                strCurFolder = GetShareFolderNameFromUNCPath(strFolder)
                strCurFolder = System.IO.Path.GetFileName(strCurFolder)
            Else
                strParentFilePath = GetShareFolderNameFromUNCPath(strFolder)
                strParentFilePath = Path.GetDirectoryName(strParentFilePath)

                strParentFilePath = "\\" + strParentFilePath
                strCurFolder = GetShareFolderNameFromUNCPath(strFolder)
                strCurFolder = System.IO.Path.GetFileName(strCurFolder)
            End If

            ' In non-interactive runs, each folder visited is written to the validator stream and
            ' to the status file.
            If IsInteractive = "N" Then
                ValidatorInfo.OpenStream.WriteLine(strFolder)

                WriteToStatusFile(ValidatorInfo, strFolder)

            End If
            If Not (IsEqualACE(strFolder)) Then
                If StoreFolderProperties(MainTable, strUserName, strSplitShareName, strCurFolder, strFolder, strFolderOwner, "", "") Then
                    ' The entries are only split when the properties row was stored, so no entry
                    ' rows are written for a folder whose row failed.
                    SeperateUserAndGroupsFromAceListUsingDictionary(strSplitShareName, strCurFolder, strFolder, strUserName, strFolderOwner)
                End If

            Else
                If islocopted = False Then
                    strTranslatedname = SAME_AS_PARENT
                    strInheritedFrom = SAME_AS_PARENT
                    strInheritance = YES
                    StoreFolderProperties(MainTable, strUserName, strSplitShareName, strCurFolder, strFolder, strFolderOwner, "", strInheritedFrom)

                    StoreFolderSecurity(ReportTable, strUserName, strSplitShareName, strCurFolder, strFolder, strInheritedFrom, strTranslatedname, strInheritance, strShareFilePermission, strOwner)

                End If
            End If
        Catch ex As Exception
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "GetFolderObjectEffectivePermission")
            Else

                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetFolderObjectEffectivePermission")
            End If

        Finally
            objDirSecurity = Nothing
            objAccessRules = Nothing
            strParentFilePath = Nothing
            strCurFolder = Nothing
            strTranslatedname = Nothing
            strShareFilePermission = Nothing
            strInheritance = Nothing
            strInheritedFrom = Nothing
        End Try
    End Sub
End Class
