Imports ARKWECommon.mGlob
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.AccessControl


Partial Public Class BuiltinReports



#Region "Public Function"


#End Region


#Region "Private Function"

#End Region
#Region "Friend and Public Function"


#End Region


#Region "Private or Friend and public Function"


#End Region

#Region "Private Constant, Api, enum and structures"
    ' <summary>
    ' The text TranslateAccountSid puts in strAcc when a SID resolves to an empty name. It is
    ' public so callers can test for it.
    ' </summary>

#End Region


#Region "Friend and Public Functions"
    ''' <summary>
    ''' Returns the server part of a UNC path: "\\srv\share\dir" gives "srv". A path that does not
    ''' start with "\\" gives an empty string. Nothing is caught and logged, and also returns an
    ''' empty string.
    ''' </summary>
    Public Function GetServerNameFromUNCPath(ByVal ShareFolderUNCPath As String) As String
        Dim strServerName As String
        strServerName = String.Empty
        Dim strShare() As String
        Try
            If ShareFolderUNCPath.StartsWith("\\") Then
                'Remove the slash
                strServerName = ShareFolderUNCPath.Remove(0, 2)
                strShare = Split(strServerName, "\")
                ' The first segment after the two leading backslashes is the server. "\\" alone
                ' gives an empty string.
                strServerName = strShare(0)
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetServerNameFromUNCPath")
        End Try
        Return strServerName
    End Function

    ''' <summary>
    ''' Strips only the two leading backslashes and keeps the server: "\\srv\share\dir" gives
    ''' "srv\share\dir". A path that does not start with "\\" gives an empty string.
    ''' </summary>
    Public Function GetShareFolderNameFromUNCPath(ByVal ShareFolderUNCPath As String) As String
        Dim strShareFolderName As String = String.Empty
        Dim strServerName As String
        strServerName = String.Empty

        Dim strShare() As String
        Try
            If ShareFolderUNCPath.StartsWith("\\") Then
                'Remove the slash
                strShareFolderName = ShareFolderUNCPath.Remove(0, 2)
            End If
            ' The result must be copied into the function variable here, before Finally clears the
            ' local. If an exception is caught, this line is skipped and the function returns
            ' Nothing, not an empty string.
            GetShareFolderNameFromUNCPath = strShareFolderName
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetShareFolderNameFromUNCPath")
        Finally
            strShareFolderName = Nothing
        End Try
        Return GetShareFolderNameFromUNCPath
    End Function
    ''' <summary>
    ''' Describes where an entry applies, based on its ContainerInherit and ObjectInherit flags. For
    ''' example, both flags give "This folder, subfolders and files", ContainerInherit alone gives
    ''' "This folder, subfolders", and no flags give "This folder only". An inherit-only entry
    ''' leaves out "This folder": both flags then give "subfolders and files only".
    ''' </summary>
    Public Sub GetObjectNameToWhichACLApplies(ByVal objAce As System.Security.AccessControl.FileSystemAccessRule, ByRef strAppliesTo As String)
        Dim blnThisFolderOnly As Boolean = False
        Dim blnSubfolders As Boolean = False
        Dim blnFiles As Boolean = False

        Try

            ' Cleared before objAce is read, so if objAce is Nothing the caught exception leaves
            ' strAppliesTo empty rather than holding the caller's old value.
            strAppliesTo = String.Empty

            ' NOTE: it is not possible for ThisFolderOnly and Files/SubfoldersOnly
            ' to be false and other inheritance flags to be true, because the
            ' filesystem ACL user interface enforces those bounds. However, other
            ' possible combinations also make little in the way of logical sense.

            If ((objAce.PropagationFlags And PropagationFlags.InheritOnly) <> 0) Then
                blnThisFolderOnly = True
            End If
            ' check for the "subfolders" flag
            If ((objAce.InheritanceFlags And InheritanceFlags.ContainerInherit) <> 0) Then
                blnSubfolders = True
            End If

            ' check for the "files" flag
            If ((objAce.InheritanceFlags And InheritanceFlags.ObjectInherit) <> 0) Then
                blnFiles = True
            End If

            If Not blnThisFolderOnly Then

                If blnSubfolders Or blnFiles Then
                    strAppliesTo = "This folder,"
                Else
                    strAppliesTo = "This folder only"
                End If

            End If

            If blnSubfolders Then
                ' prefix it (either by itself or with "This folder,")
                If Not blnThisFolderOnly Then

                    If blnSubfolders Then
                        strAppliesTo = strAppliesTo & Space(1) & "subfolders"
                    Else
                        strAppliesTo = strAppliesTo & Space(1) & "and subfolder"
                    End If
                Else

                    If Not blnFiles Then
                        strAppliesTo = strAppliesTo & Space(1) & "subfolders only"
                    Else
                        strAppliesTo = strAppliesTo & Space(1) & "subfolders"
                    End If
                End If
            End If

            ' prefix files
            If blnFiles Then

                If Not blnThisFolderOnly Then
                    If blnSubfolders Then
                        strAppliesTo = strAppliesTo & Space(1) & "and files"
                    Else
                        strAppliesTo = strAppliesTo & Space(1) & "and files"
                    End If
                Else
                    If blnSubfolders Then
                        strAppliesTo = strAppliesTo & Space(1) & "and files only"
                    Else
                        strAppliesTo = strAppliesTo & Space(1) & "files only"
                    End If
                End If
            End If
            ' An inherit-only entry has no "This folder" text before it, so the leading space goes.
            strAppliesTo = strAppliesTo.TrimStart()

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetObjectNameToWhichACLApplies")
        End Try
    End Sub


#End Region

#Region "Private Functions"


    ''' <summary>
    ''' Builds a short text for a rights mask: "Full Control", or "Special Access(...)" holding the
    ''' letters R, W, X, D, P, O, L, M joined by "-". For example, a ReadAndExecute mask gives
    ''' "Special Access(R-X-L)". A zero mask gives "Special Access()".
    ''' </summary>
    Private Function InterpretAccessMask(ByVal dwFileAccessMask As System.Security.AccessControl.FileSystemRights) As String

        Dim strAccess As String = String.Empty
        Dim strspecial As String = String.Empty
        Try
            ' Full access
            If (dwFileAccessMask And FileSystemRights.FullControl) = FileSystemRights.FullControl Then
                ' Every FullControl bit must be present. A mask that lacks any one of them,
                ' Synchronize for example, goes down the letter path instead.
                strAccess = strAccess & "Full Control"
            Else
                ' it's not Full Control, so figure out if it's a combination
                ' of other permissions
                ' Read-Write-Execute
                ' Note: RWX is a union of READ, WRITE, and EXECUTE perms
                '	/A : check for our RWX related permissions
                ' /B : check for the Special Access <RWXDPO>

                ' build Special Access string first
                ' check for the <R>ead flag
                If (dwFileAccessMask And FileSystemRights.ReadAttributes) = FileSystemRights.ReadAttributes And (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData And (dwFileAccessMask And FileSystemRights.ReadExtendedAttributes) = FileSystemRights.ReadExtendedAttributes And (dwFileAccessMask And FileSystemRights.ReadPermissions) = FileSystemRights.ReadPermissions Then
                    ' R needs all four read bits. One read bit alone adds no letter.
                    strspecial = strspecial & "R-"
                End If
                ' check for the <W>rite flag
                If (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData And (dwFileAccessMask And FileSystemRights.WriteAttributes) = FileSystemRights.WriteAttributes And (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData And (dwFileAccessMask And FileSystemRights.WriteExtendedAttributes) = FileSystemRights.WriteExtendedAttributes And (dwFileAccessMask And FileSystemRights.ReadPermissions) = FileSystemRights.ReadPermissions Then
                    ' W also needs ReadPermissions, so write bits without ReadPermissions give no
                    ' W.
                    strspecial = strspecial & "W-"
                End If
                ' check for the e<X>ecute flag
                If (dwFileAccessMask And FileSystemRights.ReadAndExecute) = FileSystemRights.ReadAndExecute And (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile Then
                    ' X needs every ReadAndExecute bit, so a mask with ExecuteFile alone gets no
                    ' X.
                    strspecial = strspecial & "X-"
                End If
                ' check for the <D>elete flag
                If (dwFileAccessMask And FileSystemRights.Delete) = FileSystemRights.Delete Then
                    strspecial = strspecial & "D-"
                End If
                ' check for the change <P>ermissions flag
                If (dwFileAccessMask And FileSystemRights.ChangePermissions) = FileSystemRights.ChangePermissions Then
                    strspecial = strspecial & "P-"
                End If
                ' check for the take <O>wnership flag
                If (dwFileAccessMask And FileSystemRights.TakeOwnership) = FileSystemRights.TakeOwnership Then
                    strspecial = strspecial & "O-"
                End If

                ' check for <L>ist (note: only applies to folders)

                If ((dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData) And ((dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData) And ((dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile) And ((dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile) And
                    (dwFileAccessMask And FileSystemRights.ReadAttributes) = FileSystemRights.ReadAttributes And (dwFileAccessMask And FileSystemRights.ReadExtendedAttributes) = FileSystemRights.ReadExtendedAttributes And (dwFileAccessMask And FileSystemRights.ReadPermissions) = FileSystemRights.ReadPermissions Then
                    ' L tests the same bits as X, so the two letters always appear together.
                    strspecial = strspecial & "L-"
                End If

                ' check for <M>odify (note: This requires <X> flag if applied
                ' to a file)
                If (dwFileAccessMask And FileSystemRights.Modify) = FileSystemRights.Modify Then
                    ' M needs every Modify bit, which includes the read, write, execute and Delete
                    ' bits. Any mask with M therefore also has R, W, X, D and L.
                    strspecial = strspecial & "M-"
                End If
                ' Drops the last separator: "R-X-L-" becomes "R-X-L". An empty strspecial is left
                ' as is.
                If strspecial.EndsWith("-") Then
                    Dim intlen As Integer = 0
                    intlen = strspecial.LastIndexOf("-")
                    strspecial = strspecial.Remove(intlen)
                End If

                ' This literal depends on the order of the checks above. Reordering them or adding
                ' a letter means changing this string, or masks that carry every letter will be
                ' reported as Special Access.
                If strspecial = "R-W-X-D-P-O-L-M" Then
                    strAccess = strAccess & "Full Control"
                    Return strAccess
                End If

                strAccess = strAccess & "Special Access(" & strspecial & ")"
            End If

        Catch ex As Exception
            ' On a caught exception the text built so far is returned, possibly empty.
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InterpretAccessMask")
        End Try
        Return strAccess
    End Function


    ''' <summary>
    ''' Resolves objSid on the system or domain named by strSystemOrDomain. The name comes back in
    ''' strAcc and the account type text in SidType.
    ''' </summary>
    Private Function TranslateAccountSid(ByVal objSid As SecurityIdentifier, ByVal strSystemOrDomain As String,
                                         ByRef strAcc As String, ByRef SidType As String) As Boolean

        ' define local variables
        Dim lngResult As Integer = 0
        Dim LBACC() As Byte
        Dim LSID As Long
        Dim status As Long
        Dim strRes As String = ""
        Dim lngSysOrDomain As Integer
        Dim strAccount As String = String.Empty
        Dim strDomain As String = String.Empty

        status = 0
        lngSysOrDomain = 0
        ' Allocates 101 bytes (0 to 100), more than the 68-byte maximum length of a binary SID, so
        ' GetBinaryForm has room to write at offset 0.
        ReDim LBACC(100)

        Try
            ' ADsSid is byte array
            strAcc = ""
            Call objSid.GetBinaryForm(LBACC, 0)
            ' This first call passes zero lengths and empty buffers, so LookupAccountSid only
            ' reports the sizes it needs for the account and domain names. The status it returns
            ' is not checked.
            status = LookupAccountSid(strSystemOrDomain, LBACC, strAccount, lngResult, strDomain, lngSysOrDomain, LSID)
            ' Buffers are one character longer than the reported sizes. The second call fills them
            ' and sets the lengths that the Substrings below use to cut off the padding.
            strAccount = StrDup(lngResult + 1, " ")
            strDomain = StrDup(lngSysOrDomain + 1, " ")

            status = LookupAccountSid(strSystemOrDomain, LBACC, strAccount, lngResult, strDomain, lngSysOrDomain, LSID)

            ' Produces "DOMAIN\name", for example "BUILTIN\Administrators".
            strRes = strDomain.Substring(0, lngSysOrDomain) & "\" & strAccount.Substring(0, lngResult)

            ' truncate the term AccountName for AccountDomainSid

            If strRes.StartsWith("\") Then
                ' An empty domain leaves a leading "\". Removing every backslash and trimming
                ' leaves only the account name, so an empty domain with account "Everyone" gives
                ' "Everyone".
                strRes = Trim(strRes.Replace("\", ""))
            End If

            If String.IsNullOrEmpty(strRes) Then
                ' Used when the lookup returned neither an account nor a domain name.
                strAcc = UNKNOWN_ACCOUNT
            Else
                strAcc = strRes
            End If

            ' LSID holds the account type the lookup wrote. SidType is changed only when execution
            ' gets this far; after an earlier exception it keeps the caller's value.
            Call GetSidUsage(LSID, SidType)
            TranslateAccountSid = True


        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "TranslateAccountSid")
            strRes = ""
        Finally
            strAccount = Nothing
            strDomain = Nothing

        End Try
    End Function


    ''' <summary>
    ''' Maps an account type code to display text. Any code not listed below gives an empty string.
    ''' </summary>
    Public Sub GetSidUsage(ByVal iType As Long, ByRef SidType As String)
        Try

            SidType = ""
            Select Case iType
                Case SID_NAME_USE.SidTypeUser
                    SidType = "User"
                Case SID_NAME_USE.SidTypeGroup
                    SidType = "Group"
                Case SID_NAME_USE.SidTypeDomain
                    SidType = "Domain Sid"
                Case SID_NAME_USE.SidTypeAlias
                    SidType = "Alias"
                Case SID_NAME_USE.SidTypeWellKnownGroup
                    SidType = "Well Known Sid"
                Case SID_NAME_USE.SidTypeDeletedAccount
                    SidType = "Deleted Account"
                Case SID_NAME_USE.SidTypeUnknown
                    SidType = "Unknown"
                Case SID_NAME_USE.SidTypeComputer
                    SidType = "Computer"
                Case Else
                    SidType = ""
            End Select
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSidUsage")
        End Try
    End Sub

    ''' <summary>
    ''' Lists each right in the mask as a readable name, each followed by "#", including the last
    ''' one. For example, ReadAndExecute gives "Traverse Folder / Execute File#List Folder / Read
    ''' Data#Read Attributes#Read Extended Attributes#Read Permissions#". The order of the checks
    ''' fixes the order in the output. A zero mask gives an empty string.
    ''' </summary>
    Private Function InterpretAccesMaskEffectiveRights(ByVal dwFileAccessMask As System.Security.AccessControl.FileSystemRights) As String
        Dim strTemp As String
        Dim objsb As New System.Text.StringBuilder
        Dim strCR As String
        strTemp = String.Empty
        strCR = "#"
        Try

            ' Full access
            If (dwFileAccessMask And FileSystemRights.FullControl) = FileSystemRights.FullControl Then
                ' Full Control is a single entry; the rights it contains are not listed one by
                ' one.
                objsb.Append("Full Control").Append(strCR)
            Else
                ' it's not Full Control, so figure out if it's a combination
                ' of other permissions
                ' Read-Write-Execute
                ' Note: RWX is a union of READ, WRITE, and EXECUTE perms
                '	/A : check for our RWX related permissions
                ' /B : check for the Special Access <RWXDPO>

                '	/A : check for our RWX related permissions
                ' check for list folder / execute file
                If (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile And (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile Then
                    objsb.Append("Traverse Folder / Execute File").Append(strCR)
                End If

                ' check for list folder / read data
                If (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData And (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData Then
                    objsb.Append("List Folder / Read Data").Append(strCR)
                End If

                ' check for read attributes
                If (dwFileAccessMask And FileSystemRights.ReadAttributes) = FileSystemRights.ReadAttributes Then
                    objsb.Append("Read Attributes").Append(strCR)
                End If

                ' check for read extended attributes
                If (dwFileAccessMask And FileSystemRights.ReadExtendedAttributes) = FileSystemRights.ReadExtendedAttributes Then
                    objsb.Append("Read Extended Attributes").Append(strCR)
                End If

                ' check for createfiles / writedata
                If (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData And (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData Then
                    objsb.Append("Create Files / Write Data").Append(strCR)
                End If

                ' check for createfolders / appenddata
                If (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData And (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData Then
                    objsb.Append("Create Folders / Append Data").Append(strCR)
                End If

                ' check for writeattributes
                If (dwFileAccessMask And FileSystemRights.WriteAttributes) = FileSystemRights.WriteAttributes Then
                    objsb.Append("Write Attributes").Append(strCR)
                End If

                ' check for writeextendedattributes
                If (dwFileAccessMask And FileSystemRights.WriteExtendedAttributes) = FileSystemRights.WriteExtendedAttributes Then
                    objsb.Append("Write Extended Attributes").Append(strCR)
                End If

                ' check for delete subfolders and files
                If (dwFileAccessMask And FileSystemRights.DeleteSubdirectoriesAndFiles) = FileSystemRights.DeleteSubdirectoriesAndFiles Then
                    ' Needs the whole DeleteSubdirectoriesAndFiles flag. Delete is checked on its
                    ' own below, and both can appear.
                    objsb.Append("Delete Subfolders and Files").Append(strCR)
                End If

                '	/B : check for the Special Access <RWXDPO>
                ' check for the <D>elete flag
                If (dwFileAccessMask And FileSystemRights.Delete) = FileSystemRights.Delete Then
                    objsb.Append("Delete").Append(strCR)
                End If

                ' check for the Read permissions flag
                If (dwFileAccessMask And FileSystemRights.ReadPermissions) = FileSystemRights.ReadPermissions Then
                    objsb.Append("Read Permissions").Append(strCR)
                End If

                ' check for the change permissions flag
                If (dwFileAccessMask And FileSystemRights.ChangePermissions) = FileSystemRights.ChangePermissions Then
                    objsb.Append("Change Permissions").Append(strCR)
                End If

                ' check for the take ownership flag
                If (dwFileAccessMask And FileSystemRights.TakeOwnership) = FileSystemRights.TakeOwnership Then
                    objsb.Append("Take Ownership").Append(strCR)
                End If
            End If

            ' Only reached when no exception occurs; on a caught exception the result is an empty
            ' string even if entries were appended.
            strTemp = objsb.ToString
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InterpretAccesMaskEffectiveRights")
        Finally

        End Try
        Return strTemp
    End Function


    ''' <summary>
    ''' Same list as InterpretAccesMaskEffectiveRights, followed by exact-value overrides for a few
    ''' masks that the named checks do not describe.
    ''' </summary>
    Private Function InterpretAccesMaskEffectiveRightsSearch(ByVal dwFileAccessMask As System.Security.AccessControl.FileSystemRights) As String
        Dim strTemp As String
        Dim objsb As New System.Text.StringBuilder
        Dim strCR As String
        strTemp = String.Empty
        strCR = "#"
        Try

            ' Full access
            If (dwFileAccessMask And FileSystemRights.FullControl) = FileSystemRights.FullControl Then
                objsb.Append("Full Control").Append(strCR)
            Else
                ' it's not Full Control, so figure out if it's a combination
                ' of other permissions
                ' Read-Write-Execute
                ' Note: RWX is a union of READ, WRITE, and EXECUTE perms
                '	/A : check for our RWX related permissions
                ' /B : check for the Special Access <RWXDPO>

                '	/A : check for our RWX related permissions
                ' check for list folder / execute file
                If (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile And (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile Then
                    objsb.Append("Traverse Folder / Execute File").Append(strCR)
                End If

                ' check for list folder / read data
                If (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData And (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData Then
                    objsb.Append("List Folder / Read Data").Append(strCR)
                End If

                ' check for read attributes
                If ((dwFileAccessMask And FileSystemRights.ReadAttributes) = FileSystemRights.ReadAttributes) Then
                    objsb.Append("Read Attributes").Append(strCR)
                End If

                ' check for read extended attributes
                If (dwFileAccessMask And FileSystemRights.ReadExtendedAttributes) = FileSystemRights.ReadExtendedAttributes Then
                    objsb.Append("Read Extended Attributes").Append(strCR)
                End If

                ' check for createfiles / writedata
                If (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData And (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData Then
                    objsb.Append("Create Files / Write Data").Append(strCR)
                End If

                ' check for createfolders / appenddata
                If (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData And (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData Then
                    objsb.Append("Create Folders / Append Data").Append(strCR)
                End If

                ' check for writeattributes
                If ((dwFileAccessMask And FileSystemRights.WriteAttributes) = FileSystemRights.WriteAttributes) Then
                    objsb.Append("Write Attributes").Append(strCR)
                End If

                ' check for writeextendedattributes
                If ((dwFileAccessMask And FileSystemRights.WriteExtendedAttributes) = FileSystemRights.WriteExtendedAttributes) Then
                    objsb.Append("Write Extended Attributes").Append(strCR)
                End If

                ' check for delete subfolders and files
                If (dwFileAccessMask And FileSystemRights.DeleteSubdirectoriesAndFiles) = FileSystemRights.DeleteSubdirectoriesAndFiles Then
                    objsb.Append("Delete Subfolders and Files").Append(strCR)
                End If

                '	/B : check for the Special Access <RWXDPO>
                ' check for the <D>elete flag
                If (dwFileAccessMask And FileSystemRights.Delete) = FileSystemRights.Delete Then
                    objsb.Append("Delete").Append(strCR)
                End If

                ' check for the Read permissions flag
                If (dwFileAccessMask And FileSystemRights.ReadPermissions) = FileSystemRights.ReadPermissions Then
                    objsb.Append("Read Permissions").Append(strCR)
                End If

                ' check for the change permissions flag
                If (dwFileAccessMask And FileSystemRights.ChangePermissions) = FileSystemRights.ChangePermissions Then
                    objsb.Append("Change Permissions").Append(strCR)
                End If

                ' check for the take ownership flag
                If (dwFileAccessMask And FileSystemRights.TakeOwnership) = FileSystemRights.TakeOwnership Then
                    objsb.Append("Take Ownership").Append(strCR)
                End If
            End If
            ' Only when no named right matched is the exact value 268435456 reported as Full
            ' Control. Any other unmatched mask stays empty unless the check below replaces it.
            If String.IsNullOrEmpty(objsb.ToString) = True Then
                Dim iTemp As Long
                iTemp = CLng(CInt(dwFileAccessMask))
                If iTemp = 268435456 Then
                    objsb.Append("Full Control").Append(strCR)
                End If
            End If
            ' FileSystemRights is Int32-based, so these masks, which have the high bit set,
            ' compare as negative values. A match empties the builder with Length = 0, so the
            ' result is only the single replacement label, not the list built above.
            If CLng(CInt(dwFileAccessMask)) = CLng(CInt(-1610612736)) Or CLng(CInt(dwFileAccessMask)) = CLng(CInt(-536805376)) Then
                Dim iTemp As Long
                iTemp = CLng(CInt(dwFileAccessMask))
                If iTemp = -1610612736 Then
                    objsb.Length = 0
                    objsb.Append("Read and ExecuteM").Append(strCR)
                ElseIf iTemp = -536805376 Then
                    objsb.Length = 0
                    objsb.Append("ModifyM").Append(strCR)
                End If
            End If


            strTemp = objsb.ToString
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InterpretAccesMaskEffectiveRightsSearch")
        Finally

        End Try
        Return strTemp
    End Function

    ''' <summary>
    ''' Same list as InterpretAccesMaskEffectiveRights, with a mapping fallback when the mask names
    ''' none of the checked rights.
    ''' </summary>
    Private Function InterpretAccesMaskEffectiveRightsFolder(ByVal dwFileAccessMask As System.Security.AccessControl.FileSystemRights) As String
        Dim strTemp As String
        Dim objsb As New System.Text.StringBuilder
        Dim strCR As String
        strTemp = String.Empty
        strCR = "#"

        Try

            ' Full access
            If (dwFileAccessMask And FileSystemRights.FullControl) = FileSystemRights.FullControl Then
                objsb.Append("Full Control").Append(strCR)
            Else
                ' it's not Full Control, so figure out if it's a combination
                ' of other permissions
                ' Read-Write-Execute
                ' Note: RWX is a union of READ, WRITE, and EXECUTE perms
                '	/A : check for our RWX related permissions
                ' /B : check for the Special Access <RWXDPO>

                '	/A : check for our RWX related permissions
                ' check for list folder / execute file
                If (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile And (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile Then
                    objsb.Append("Traverse Folder / Execute File").Append(strCR)
                End If

                ' check for list folder / read data
                If (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData And (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData Then
                    objsb.Append("List Folder / Read Data").Append(strCR)
                End If

                ' check for read attributes
                If ((dwFileAccessMask And FileSystemRights.ReadAttributes) = FileSystemRights.ReadAttributes) Then
                    objsb.Append("Read Attributes").Append(strCR)
                End If

                ' check for read extended attributes
                If (dwFileAccessMask And FileSystemRights.ReadExtendedAttributes) = FileSystemRights.ReadExtendedAttributes Then
                    objsb.Append("Read Extended Attributes").Append(strCR)
                End If

                ' check for createfiles / writedata
                If (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData And (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData Then
                    objsb.Append("Create Files / Write Data").Append(strCR)
                End If

                ' check for createfolders / appenddata
                If (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData And (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData Then
                    objsb.Append("Create Folders / Append Data").Append(strCR)
                End If

                ' check for writeattributes
                If ((dwFileAccessMask And FileSystemRights.WriteAttributes) = FileSystemRights.WriteAttributes) Then
                    objsb.Append("Write Attributes").Append(strCR)
                End If

                ' check for writeextendedattributes
                If ((dwFileAccessMask And FileSystemRights.WriteExtendedAttributes) = FileSystemRights.WriteExtendedAttributes) Then
                    objsb.Append("Write Extended Attributes").Append(strCR)
                End If

                ' check for delete subfolders and files
                If (dwFileAccessMask And FileSystemRights.DeleteSubdirectoriesAndFiles) = FileSystemRights.DeleteSubdirectoriesAndFiles Then
                    objsb.Append("Delete Subfolders and Files").Append(strCR)
                End If

                '	/B : check for the Special Access <RWXDPO>
                ' check for the <D>elete flag
                If (dwFileAccessMask And FileSystemRights.Delete) = FileSystemRights.Delete Then
                    objsb.Append("Delete").Append(strCR)
                End If

                ' check for the Read permissions flag
                If (dwFileAccessMask And FileSystemRights.ReadPermissions) = FileSystemRights.ReadPermissions Then
                    objsb.Append("Read Permissions").Append(strCR)
                End If

                ' check for the change permissions flag
                If (dwFileAccessMask And FileSystemRights.ChangePermissions) = FileSystemRights.ChangePermissions Then
                    objsb.Append("Change Permissions").Append(strCR)
                End If

                ' check for the take ownership flag
                If (dwFileAccessMask And FileSystemRights.TakeOwnership) = FileSystemRights.TakeOwnership Then
                    objsb.Append("Take Ownership").Append(strCR)
                End If
            End If
            ' When no named right matched, the mask goes through
            ' MapGenericRightsToFileSystemRights and is listed again by TranslateAccesmask. If the
            ' mapped mask still matches nothing, the result is an empty string.
            If String.IsNullOrEmpty(objsb.ToString) = True Then
                Dim objMapped As FileSystemRights = MapGenericRightsToFileSystemRights(dwFileAccessMask)
                objsb.Append(TranslateAccesmask(objMapped))
            End If
            strTemp = objsb.ToString
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InterpretAccesMaskEffectiveRightsSearch")
        Finally

        End Try
        Return strTemp
    End Function

    ''' <summary>
    ''' Same list as the other interpreters, without a fallback. A mask that matches no named right
    ''' gives an empty string, so the folder fallback that calls this cannot repeat.
    ''' </summary>
    Private Function TranslateAccesmask(ByVal dwFileAccessMask As System.Security.AccessControl.FileSystemRights) As String

        Dim objsb As New System.Text.StringBuilder
        Dim strCR As String
        strCR = "#"
        Try

            ' Full access
            If (dwFileAccessMask And FileSystemRights.FullControl) = FileSystemRights.FullControl Then
                objsb.Append("Full Control").Append(strCR)
            Else
                ' it's not Full Control, so figure out if it's a combination
                ' of other permissions
                ' Read-Write-Execute
                ' Note: RWX is a union of READ, WRITE, and EXECUTE perms
                '	/A : check for our RWX related permissions
                ' /B : check for the Special Access <RWXDPO>

                '	/A : check for our RWX related permissions
                ' check for list folder / execute file
                If (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile And (dwFileAccessMask And FileSystemRights.ExecuteFile) = FileSystemRights.ExecuteFile Then
                    objsb.Append("Traverse Folder / Execute File").Append(strCR)
                End If

                ' check for list folder / read data
                If (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData And (dwFileAccessMask And FileSystemRights.ReadData) = FileSystemRights.ReadData Then
                    objsb.Append("List Folder / Read Data").Append(strCR)
                End If

                ' check for read attributes
                If ((dwFileAccessMask And FileSystemRights.ReadAttributes) = FileSystemRights.ReadAttributes) Then
                    objsb.Append("Read Attributes").Append(strCR)
                End If

                ' check for read extended attributes
                If (dwFileAccessMask And FileSystemRights.ReadExtendedAttributes) = FileSystemRights.ReadExtendedAttributes Then
                    objsb.Append("Read Extended Attributes").Append(strCR)
                End If

                ' check for createfiles / writedata
                If (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData And (dwFileAccessMask And FileSystemRights.WriteData) = FileSystemRights.WriteData Then
                    objsb.Append("Create Files / Write Data").Append(strCR)
                End If

                ' check for createfolders / appenddata
                If (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData And (dwFileAccessMask And FileSystemRights.AppendData) = FileSystemRights.AppendData Then
                    objsb.Append("Create Folders / Append Data").Append(strCR)
                End If

                ' check for writeattributes
                If ((dwFileAccessMask And FileSystemRights.WriteAttributes) = FileSystemRights.WriteAttributes) Then
                    objsb.Append("Write Attributes").Append(strCR)
                End If

                ' check for writeextendedattributes
                If ((dwFileAccessMask And FileSystemRights.WriteExtendedAttributes) = FileSystemRights.WriteExtendedAttributes) Then
                    objsb.Append("Write Extended Attributes").Append(strCR)
                End If

                ' check for delete subfolders and files
                If (dwFileAccessMask And FileSystemRights.DeleteSubdirectoriesAndFiles) = FileSystemRights.DeleteSubdirectoriesAndFiles Then
                    objsb.Append("Delete Subfolders and Files").Append(strCR)
                End If

                '	/B : check for the Special Access <RWXDPO>
                ' check for the <D>elete flag
                If (dwFileAccessMask And FileSystemRights.Delete) = FileSystemRights.Delete Then
                    objsb.Append("Delete").Append(strCR)
                End If

                ' check for the Read permissions flag
                If (dwFileAccessMask And FileSystemRights.ReadPermissions) = FileSystemRights.ReadPermissions Then
                    objsb.Append("Read Permissions").Append(strCR)
                End If

                ' check for the change permissions flag
                If (dwFileAccessMask And FileSystemRights.ChangePermissions) = FileSystemRights.ChangePermissions Then
                    objsb.Append("Change Permissions").Append(strCR)
                End If

                ' check for the take ownership flag
                If (dwFileAccessMask And FileSystemRights.TakeOwnership) = FileSystemRights.TakeOwnership Then
                    objsb.Append("Take Ownership").Append(strCR)
                End If

            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Built-in Reports", "TranslateAccessmask")
        Finally

        End Try
        Return objsb.ToString
    End Function


#End Region

End Class
