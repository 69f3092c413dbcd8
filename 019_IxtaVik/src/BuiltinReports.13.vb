' Collects folder permission data for a built-in report and stores it in SQL tables.
' SearchSubFolderPermissions records the starting folder in mstrCurrentFolderPath and processes it
' first. It then either hands the tree to ProcessDirectory (depth 0) or processes each subfolder
' that FindSubFolderPermissions collects. For each folder, ProcessShareLevelPermissions uses
' IsEqualACE to choose between a full breakdown, a single SAME_AS_PARENT row, or nothing. For the
' full breakdown, SeperatePrincipalsFromAceListUsingDictionary re-reads the ACL, groups every ACE
' into dictionaries keyed by SID plus an access/inheritance suffix, and passes them to one of two
' writer methods. InsertBulkFileSecurity runs a caller-built SQL batch on its own connection and
' reports whether it executed.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports System.DirectoryServices
Imports System.Management
Imports Microsoft.Win32

Imports System.IO
Imports System.DirectoryServices.AccountManagement
Imports System.Data.SqlClient
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text

Partial Public Class BuiltinReports

    ' <summary>
    ' These are the key suffixes for inherited ACEs. Explicit ACEs use the same text with "NI"
    ' appended, written inline as literals. Renaming these constants means changing the "$AllowNI"
    ' and "$DenyNI" literals to match.
    ' </summary>
    ' <summary>
    ' Written in place of real inheritance data for a root directory when identical permissions
    ' are not hidden.
    ' </summary>
    ''' <summary>
    ''' Only its Count is read here, to choose between the row-by-row and bulk department inserts.
    ''' </summary>
    Private mDeletedReplacements As Dictionary(Of String, System.Collections.Generic.List(Of String))

    ''' <summary>
    ''' Runs a SQL batch built by the caller against the report database, on a connection opened
    ''' through mSQL.OpenSQLConnection. The batch text is sent exactly as given, with no parameters,
    ''' so the caller must supply complete statements. Returns True once ExecuteNonQuery has
    ''' returned. Returns False when the connection cannot be opened, because then nothing is
    ''' executed. Also returns False when execution throws; the exception is only logged, never
    ''' rethrown, so callers must test the result to notice a failed insert.
    ''' </summary>
    Private Function InsertBulkFileSecurity(ByVal tablename As String, ByVal bulkquery As String) As Boolean

        Dim lInsertCheck As Boolean = False
        Dim cnn = New System.Data.SqlClient.SqlConnection
        Dim cmd As System.Data.SqlClient.SqlCommand

        Dim sSQLUpd As String = String.Empty
        Dim sPath As String = String.Empty

        Try
            sSQLUpd = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName & "].dbo." & tablename & " Where 1=2"

            ' When the connection cannot be opened, the whole execute block is skipped,
            ' lInsertCheck keeps its initial False, and the close call below still runs.
            If mSQL.OpenSQLConnection(cnn, ADConnectionManager.GetSQLDBName) = True Then

                cmd = New System.Data.SqlClient.SqlCommand(bulkquery, cnn)
                ' All statements in the batch run in this one call, and the affected-row count it
                ' returns is discarded; success is judged only by the call returning without an
                ' exception.
                cmd.ExecuteNonQuery()

                If Err.Number Then
                    lInsertCheck = False
                    cmd.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InsertBulkFileSecurity(Storedata)")
                End If
                ' Reached only when ExecuteNonQuery returned normally, so a True result means the
                ' batch was executed on an open connection.
                lInsertCheck = True
            End If

            mSQL.CloseSQLConnection(cnn, True)
            Exit Try

        Catch ex As Exception
            ' The VB Err object is filled from the caught exception, so its number and description
            ' describe this failure; lInsertCheck is still False here, so the caller receives
            ' False.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "InsertBulkFileSecurity")

        Finally
            cnn = Nothing
            cmd = Nothing

            sSQLUpd = Nothing
            sPath = Nothing

        End Try
        Return lInsertCheck

    End Function

    ''' <summary>
    ''' Processes the root folder and its share-level data first. With level 0 the rest of the tree
    ''' goes to ProcessDirectory. Otherwise it walks the subfolders that FindSubFolderPermissions collects down
    ''' to the given depth.
    ''' </summary>
    Public Sub SearchSubFolderPermissions(ByVal strServerName As String, ByVal strFolderPath As String, ByVal bEnumSubFolder As Boolean, ByVal lSubFolderLevel As Long, ByVal bhidesameperm As Boolean, DomainName As String)

        Dim FolderCollection As New List(Of String)
        Dim enumSubFolder As Boolean = False
        Dim cmd As Object = Nothing
        Dim cnn As Object = Nothing
        Dim rs As Object = Nothing
        Dim strSQL As String = String.Empty

        Try
            ' mstrCurrentFolderPath is shared class state. ProcessShareLevelPermissions compares
            ' every folder against it to tell the starting folder from a subfolder. It also
            ' derives the report's folder name from it. It must therefore be set before the first
            ' folder is processed, and it stays fixed for the whole search.
            mstrCurrentFolderPath = strFolderPath

            ' For the starting folder the full path is shown in both status fields; inside the
            ' loop the second field gets only the subfolder's leaf name from Path.GetFileName.
            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)
            ' strServerName is passed as the first argument, which ProcessShareLevelPermissions
            ' receives as pSrcFolderName and writes into each stored row.
            ProcessShareLevelPermissions(strServerName, mstrCurrentFolderPath, bhidesameperm)

            ' A depth of 0 passes bEnumSubFolder to ProcessDirectory and returns without calling
            ' FindSubFolderPermissions, so bEnumSubFolder is only consulted on this path and
            ' lSubFolderLevel only limits depth when it is nonzero.
            If lSubFolderLevel = 0 Then
                ProcessDirectory(bEnumSubFolder, mstrCurrentFolderPath, strServerName, bhidesameperm)
                Exit Sub
            End If

            ' FolderCollection is handed to FindSubFolderPermissions to fill; if it comes back
            ' empty, the loop does nothing and only the starting folder has been reported.
            FindSubFolderPermissions(strFolderPath, lSubFolderLevel, FolderCollection)

            For Each subfolderpath As String In FolderCollection
                ShowStatus(mstrCurrentFolderPath, Path.GetFileName(subfolderpath), "", False)
                ' The root was already processed before the loop. This case-insensitive check
                ' keeps it from being written twice if FindSubFolderPermissions returns it.
                If Not String.Equals(subfolderpath, mstrCurrentFolderPath, StringComparison.InvariantCultureIgnoreCase) Then
                    ' Each subfolder gets the same server name and hide flag as the root, so the
                    ' equal-ACL and hiding rules apply identically at every depth.
                    ProcessShareLevelPermissions(strServerName, subfolderpath, bhidesameperm)
                End If
            Next

        Catch ex As Exception
            ' Error number 5 is logged with a fixed access-denied text, any other number with its
            ' own description. Because the Catch sits outside the For Each, one failing subfolder
            ' ends the loop and the remaining subfolders are not processed.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Acess is denied", "Built-in Reports", "SearchSubFolderPermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchSubFolderPermissions")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Writes the report rows for one folder. It reads the security descriptor, derives the folder
    ''' and parent names, and logs the path in non-interactive runs. It then stores either a full
    ''' per-principal breakdown or one SAME_AS_PARENT row, depending on IsEqualACE and
    ''' bhidesameperm. Despite its name, pSrcFolderName carries the server name that
    ''' SearchSubFolderPermissions passes in.
    ''' </summary>
    Private Sub ProcessShareLevelPermissions(ByVal pSrcFolderName As String, ByVal strFolderPath As String, ByVal bhidesameperm As Boolean)
        Dim FolderSecurity As DirectorySecurity = Nothing
        Dim FolderAcl As AuthorizationRuleCollection = Nothing
        Dim FileSecurity As FileSecurity = Nothing
        Dim strsharedpath As String = String.Empty
        Dim strfoldername As String = String.Empty
        Dim strParentFolderName As String = String.Empty
        Dim sDomainName As String = String.Empty
        Dim strServerName As String = String.Empty
        Dim CheckInherit As String = String.Empty
        Dim CheckAppllicableFor As String = String.Empty
        Dim strShareFolder As String = String.Empty

        Try
            ' GetAccessControl throws when the folder is missing or cannot be read; the Catch
            ' below logs it and nothing is stored for this folder.
            FolderSecurity = Directory.GetAccessControl(strFolderPath)
            ' True, True asks for both explicit and inherited rules, and SecurityIdentifier makes
            ' every identity a SID rather than an account name.
            FolderAcl = FolderSecurity.GetAccessRules(True, True, GetType(SecurityIdentifier))

            'check for share level 
            GetOwnerName(FolderSecurity, pSrcFolderName, strShareFolder)
            ' The folder name comes from the starting folder in mstrCurrentFolderPath, not from
            ' strFolderPath, so every row written during one search carries the same value.
            ' Path.GetFileName keeps only the text after the last separator of what
            ' GetShareFolderNameFromUNCPath returns; a result ending in \Data gives Data.
            strfoldername = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            strfoldername = Path.GetFileName(strfoldername)

            ' String.Equals with no comparison argument is ordinal and case-sensitive, unlike the
            ' case-insensitive root check in SearchSubFolderPermissions.
            If String.Equals(mstrCurrentFolderPath, strFolderPath) Then
                strsharedpath = mstrCurrentFolderPath
                ' Both branches set strParentFolderName the same way: the last segment of
                ' GetShareFolderNameFromUNCPath(strFolderPath). For a subfolder, this is the
                ' subfolder's own leaf name.
                strParentFolderName = GetShareFolderNameFromUNCPath(strFolderPath)
                strParentFolderName = Path.GetFileName(strParentFolderName)
            Else
                strsharedpath = GetShareFolderNameFromUNCPath(strFolderPath)
                strsharedpath = Path.GetDirectoryName(strsharedpath)
                strsharedpath = "\\" & strsharedpath
                strParentFolderName = GetShareFolderNameFromUNCPath(strFolderPath)
                strParentFolderName = Path.GetFileName(strParentFolderName)
            End If

            ' In non-interactive runs (IsInteractive = "N"), each folder path is written to
            ' ValidatorInfo's open stream and to the status file before any rows are stored. A
            ' folder therefore appears there even if storing its permissions fails afterwards.
            If IsInteractive = "N" Then

                ValidatorInfo.OpenStream.WriteLine(strFolderPath)
                WriteToStatusFile(ValidatorInfo, strFolderPath)
            End If

            ' When IsEqualACE reports False, StoreSearchProperties first writes a row into
            ' MainTable, with empty strings for its last two arguments. The per-principal
            ' permission rows are written only when that call returns True, so a failed property
            ' row suppresses the whole ACL breakdown for the folder.
            If Not (IsEqualACE(strFolderPath)) Then
                If StoreSearchProperties(MainTable, pSrcFolderName, strfoldername, strParentFolderName, strFolderPath, strShareFolder, "", "") Then
                    SeperatePrincipalsFromAceListUsingDictionary(strfoldername, strParentFolderName, strFolderPath, pSrcFolderName, strShareFolder)
                    Exit Sub
                End If
            ElseIf bhidesameperm = False Then
                CheckInherit = SAME_AS_PARENT
                CheckAppllicableFor = SAME_AS_PARENT
                sDomainName = YES
                StoreSearchProperties(MainTable, pSrcFolderName, strfoldername, strParentFolderName, strFolderPath, strShareFolder, "", CheckAppllicableFor)
                StoreSearchBasicPermission(CheckAppllicableFor, strfoldername, strParentFolderName, strFolderPath, pSrcFolderName, CheckInherit, "", "", sDomainName, TYPE_FOLDER)
            End If
        Catch ex As Exception
            ' Both messages are logged under the name GetFolderListedPermissions, so log entries
            ' from this method are found under that name.
            If Err.Number = 5 Then
                mGlob.WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "GetFolderListedPermissions")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetFolderListedPermissions")
            End If

        Finally
            FolderSecurity = Nothing
            FolderAcl = Nothing
            strsharedpath = Nothing
            strParentFolderName = Nothing
            CheckInherit = Nothing
            strServerName = Nothing
            sDomainName = Nothing
            CheckAppllicableFor = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Re-reads one folder's ACL and sorts every ACE into dictionaries before anything is written.
    ''' Three sets list the group/alias, user and well-known SIDs. Six maps hold the rights text,
    ''' chosen by principal type and by the PropSubfolders flag. The maps are keyed by SID plus a
    ''' suffix that encodes allow/deny and inherited/explicit. The five parameters are only passed
    ''' through to the writer. From ProcessShareLevelPermissions' call, strParentServerName carries
    ''' the folder name, strParentFolderPath the parent folder name, and pSubfolderAppliedOnly the
    ''' value GetOwnerName produced.
    ''' </summary>
    Private Sub SeperatePrincipalsFromAceListUsingDictionary(ByRef strParentServerName As String, ByRef strParentFolderPath As String, ByRef strFolderPath As String, ByRef pSrcFolderName As String, ByRef pSubfolderAppliedOnly As String)

        Dim FolderSecurity As DirectorySecurity = Nothing
        Dim FolderAcl As AuthorizationRuleCollection = Nothing

        Dim sWellKnownSID As String = String.Empty
        Dim strServerName As String = String.Empty
        Dim strPerms As String = String.Empty
        Dim strPrincipal As String = String.Empty
        Dim strPrincipalType As String = String.Empty
        Dim Localaphpermissions As New Dictionary(Of String, String)
        Dim Localadllpermissions As New Dictionary(Of String, String)
        Dim Allowpermissions As New Dictionary(Of String, String)
        Dim Denypermissions As New Dictionary(Of String, String)
        Dim CheckAppllicableFor As String = String.Empty
        Dim CheckInherit As String = String.Empty
        Dim aliases As New Dictionary(Of String, String)
        Dim users As New Dictionary(Of String, String)
        Dim wellknown As New Dictionary(Of String, String)
        Dim CheckAppllicablePFor As String = String.Empty
        Dim Allowpermissionsni As New Dictionary(Of String, String)
        Dim DenypermissionsNI As New Dictionary(Of String, String)

        Try

            ' AssignedServerName is class-level state overwritten here for every folder, before
            ' any SID of that folder is translated.
            strServerName = GetServerNameFromUNCPath(strFolderPath)
            AssignedServerName = strServerName

            ' The ACL is read a second time rather than taken from ProcessShareLevelPermissions.
            ' If this read fails, the Catch logs it and no permission rows are written, although
            ' the folder's property row has already been stored by then.
            FolderSecurity = Directory.GetAccessControl(strFolderPath)
            FolderAcl = FolderSecurity.GetAccessRules(True, True, GetType(SecurityIdentifier))

            ' DirectorySecurity rules are FileSystemAccessRule objects, and the rules were
            ' requested as SecurityIdentifier, which is why both DirectCast conversions hold for
            ' every ACE.
            For Each ace As System.Security.AccessControl.FileSystemAccessRule In FolderAcl

                ' TranslateAccountSid resolves the SID against the folder's server. The type
                ' string it leaves in strPrincipalType picks the branch: "Alias" or "Group",
                ' "User", or "Well Known Sid". An ACE with any other type matches no branch and is
                ' recorded nowhere.
                TranslateAccountSid(DirectCast(ace.IdentityReference, System.Security.Principal.SecurityIdentifier), strServerName, strPrincipal, strPrincipalType)
                ' CheckAppllicableFor and PropSubfolders start fresh for each ACE, so applies-to
                ' text or a flag from the previous ACE cannot end up in this ACE's entry.
                CheckAppllicableFor = String.Empty
                Dim PropSubfolders As Boolean = False
                ' The return value is the text stored when PropSubfolders comes back False;
                ' CheckAppllicableFor is stored when it comes back True. PropSubfolders therefore
                ' decides both which of a principal type's two maps receives the entry and which
                ' text goes in.
                CheckInherit = InterpretAccessMaskBasicRights(ace.FileSystemRights, PropSubfolders, CheckAppllicableFor)
                CheckAppllicablePFor = CheckInherit
                ' AccessControlType has only Allow and Deny, so the Else branch handles every Deny
                ' ACE.
                If ace.AccessControlType = System.Security.AccessControl.AccessControlType.Allow Then
                    If (strPrincipalType = "Alias") Or (strPrincipalType = "Group") Then
                        ' The sets map each SID string to itself. The ContainsKey guard keeps Add
                        ' from throwing on a second ACE for the same SID, so each SID is listed
                        ' once, however many ACEs it has.
                        If Not aliases.ContainsKey(ace.IdentityReference.Value) Then
                            aliases.Add(ace.IdentityReference.Value, ace.IdentityReference.Value)
                        End If

                        If ace.IsInherited Then
                            If PropSubfolders = False Then
                                ' An inherited Allow ACE for a group SID G with PropSubfolders
                                ' False goes under G & ALLOW. An explicit one goes under G &
                                ' "$AllowNI", so the writer can tell the two apart.
                                If Not Localaphpermissions.ContainsKey(ace.IdentityReference.Value & ALLOW) Then
                                    Localaphpermissions.Add(ace.IdentityReference.Value & ALLOW, CheckInherit)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Localaphpermissions.TryGetValue(ace.IdentityReference.Value & ALLOW, Allowvalue2)
                                    ' A repeated key prepends the new text to the stored text with
                                    ' no separator. A first ACE giving "R" and a second giving "W"
                                    ' leave "WR" under the key.
                                    Sb.Append(CheckInherit).Append(Allowvalue2)
                                    Localaphpermissions(ace.IdentityReference.Value & ALLOW) = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing

                                End If
                            Else
                                ' With PropSubfolders True, the group entry goes to
                                ' Localadllpermissions and holds CheckAppllicableFor. The same SID
                                ' and suffix can therefore have entries in both group maps.
                                If Not Localadllpermissions.ContainsKey(ace.IdentityReference.Value & ALLOW) Then
                                    Localadllpermissions.Add(ace.IdentityReference.Value & ALLOW, CheckAppllicableFor)
                                Else

                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Localadllpermissions.TryGetValue(ace.IdentityReference.Value & ALLOW, Allowvalue2)
                                    Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                    Localadllpermissions(ace.IdentityReference.Value & ALLOW) = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing

                                End If

                            End If

                        Else ' Added for ace not inhereited
                            If Not PropSubfolders Then
                                ' An explicit group Allow ACE is merged like an inherited one, but
                                ' under the "$AllowNI" suffix, so explicit and inherited rights of
                                ' one SID never mix in one value.
                                If Not Localaphpermissions.ContainsKey(ace.IdentityReference.Value & "$AllowNI") Then
                                    Localaphpermissions.Add(ace.IdentityReference.Value & "$AllowNI", CheckInherit)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Localaphpermissions.TryGetValue(ace.IdentityReference.Value & "$AllowNI", Allowvalue2)
                                    Sb.Append(CheckInherit).Append(Allowvalue2)
                                    Localaphpermissions(ace.IdentityReference.Value & "$AllowNI") = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing
                                End If
                            Else
                                ' An explicit group Allow ACE with PropSubfolders True goes to
                                ' Localadllpermissions under "$AllowNI" and carries applies-to
                                ' text rather than the return value.
                                If Not Localadllpermissions.ContainsKey(ace.IdentityReference.Value & "$AllowNI") Then
                                    Localadllpermissions.Add(ace.IdentityReference.Value & "$AllowNI", CheckAppllicableFor)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Localadllpermissions.TryGetValue(ace.IdentityReference.Value & "$AllowNI", Allowvalue2)
                                    Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                    Localadllpermissions(ace.IdentityReference.Value & "$AllowNI") = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing
                                End If
                            End If

                        End If

                        '' To check User Permissions
                    ElseIf strPrincipalType = "User" Then
                        ' User SIDs are collected separately from groups, so the writer receives
                        ' each principal type's SIDs in its own set.
                        If Not users.ContainsKey(ace.IdentityReference.Value) Then
                            users.Add(ace.IdentityReference.Value, ace.IdentityReference.Value)
                        End If

                        If ace.IsInherited Then
                            If PropSubfolders = False Then
                                ' Inherited user Allow ACEs with PropSubfolders False go to
                                ' Allowpermissions under SID & ALLOW, merged by prepending, as for
                                ' groups.
                                If Not Allowpermissions.ContainsKey(ace.IdentityReference.Value & ALLOW) Then
                                    Allowpermissions.Add(ace.IdentityReference.Value & ALLOW, CheckInherit)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Allowpermissions.TryGetValue(ace.IdentityReference.Value & ALLOW, Allowvalue2)
                                    Sb.Append(CheckInherit).Append(Allowvalue2)
                                    Allowpermissions(ace.IdentityReference.Value & ALLOW) = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing
                                End If
                            Else
                                ' Denypermissions receives user Allow ACEs here, whenever
                                ' PropSubfolders is True. Allow or deny is expressed only by the
                                ' key suffix, not by which user map an entry is in.
                                If Not Denypermissions.ContainsKey(ace.IdentityReference.Value & ALLOW) Then
                                    Denypermissions.Add(ace.IdentityReference.Value & ALLOW, CheckAppllicableFor)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Denypermissions.TryGetValue(ace.IdentityReference.Value & ALLOW, Allowvalue2)
                                    Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                    Denypermissions(ace.IdentityReference.Value & ALLOW) = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing
                                End If

                            End If

                        Else
                            If Not PropSubfolders Then
                                ' Explicit user Allow ACEs go under SID & "$AllowNI", in
                                ' Allowpermissions or Denypermissions, by the same PropSubfolders
                                ' rule.
                                If Not Allowpermissions.ContainsKey(ace.IdentityReference.Value & "$AllowNI") Then
                                    Allowpermissions.Add(ace.IdentityReference.Value & "$AllowNI", CheckInherit)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Allowpermissions.TryGetValue(ace.IdentityReference.Value & "$AllowNI", Allowvalue2)
                                    Sb.Append(CheckInherit).Append(Allowvalue2)
                                    Allowpermissions(ace.IdentityReference.Value & "$AllowNI") = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing

                                End If
                            Else
                                ' An explicit user Allow with PropSubfolders True lands in
                                ' Denypermissions under "$AllowNI" with the applies-to text.
                                If Not Denypermissions.ContainsKey(ace.IdentityReference.Value & "$AllowNI") Then
                                    Denypermissions.Add(ace.IdentityReference.Value & "$AllowNI", CheckAppllicableFor)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Denypermissions.TryGetValue(ace.IdentityReference.Value & "$AllowNI", Allowvalue2)
                                    Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                    Denypermissions(ace.IdentityReference.Value & "$AllowNI") = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing
                                End If
                            End If
                        End If

                        ' To check the well known sid
                    ElseIf strPrincipalType = "Well Known Sid" Then
                        ' The well-known SID is listed before IsPermissionAppllicable is checked,
                        ' so a SID can appear in wellknown while having no entry in either
                        ' well-known map.
                        If Not wellknown.ContainsKey(ace.IdentityReference.Value) Then
                            wellknown.Add(ace.IdentityReference.Value, ace.IdentityReference.Value)
                        End If

                        If ace.IsInherited Then
                            If Not PropSubfolders Then
                                ' IsPermissionAppllicable filters only well-known SIDs; group and
                                ' user ACEs are recorded without this check.
                                If IsPermissionAppllicable(ace) Then
                                    ' Allowpermissionsni also holds inherited well-known entries,
                                    ' under the ALLOW suffix; only the key suffix marks an entry
                                    ' as explicit.
                                    If Not Allowpermissionsni.ContainsKey(ace.IdentityReference.Value & ALLOW) Then
                                        Allowpermissionsni.Add(ace.IdentityReference.Value & ALLOW, CheckInherit)
                                    Else
                                        Dim Allowvalue2 As String = String.Empty
                                        Dim Sb As New StringBuilder
                                        Allowpermissionsni.TryGetValue(ace.IdentityReference.Value & ALLOW, Allowvalue2)
                                        Sb.Append(CheckInherit).Append(Allowvalue2)
                                        Allowpermissionsni(ace.IdentityReference.Value & ALLOW) = Sb.ToString
                                        Sb = Nothing
                                        Allowvalue2 = Nothing

                                    End If
                                End If
                            Else
                                If IsPermissionAppllicable(ace) Then
                                    ' A well-known ACE with PropSubfolders True goes to
                                    ' DenypermissionsNI with applies-to text, whether it allows or
                                    ' denies.
                                    If Not DenypermissionsNI.ContainsKey(ace.IdentityReference.Value & ALLOW) Then
                                        DenypermissionsNI.Add(ace.IdentityReference.Value & ALLOW, CheckAppllicableFor)
                                    Else
                                        Dim Allowvalue2 As String = String.Empty
                                        Dim Sb As New StringBuilder
                                        DenypermissionsNI.TryGetValue(ace.IdentityReference.Value & ALLOW, Allowvalue2)
                                        Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                        DenypermissionsNI(ace.IdentityReference.Value & ALLOW) = Sb.ToString
                                        Sb = Nothing
                                        Allowvalue2 = Nothing
                                    End If
                                End If
                            End If
                        Else

                            If Not PropSubfolders Then
                                If IsPermissionAppllicable(ace) Then
                                    ' Explicit well-known Allow ACEs that pass
                                    ' IsPermissionAppllicable go under SID & "$AllowNI" in
                                    ' Allowpermissionsni.
                                    If Not Allowpermissionsni.ContainsKey(ace.IdentityReference.Value & "$AllowNI") Then
                                        Allowpermissionsni.Add(ace.IdentityReference.Value & "$AllowNI", CheckInherit)
                                    Else
                                        Dim Allowvalue2 As String = String.Empty
                                        Dim Sb As New StringBuilder
                                        Allowpermissionsni.TryGetValue(ace.IdentityReference.Value & "$AllowNI", Allowvalue2)
                                        Sb.Append(CheckInherit).Append(Allowvalue2)
                                        Allowpermissionsni(ace.IdentityReference.Value & "$AllowNI") = Sb.ToString
                                        Sb = Nothing
                                        Allowvalue2 = Nothing
                                    End If
                                End If

                            Else
                                If IsPermissionAppllicable(ace) Then
                                    ' Explicit well-known Allow ACEs with PropSubfolders True go
                                    ' to DenypermissionsNI under "$AllowNI".
                                    If Not DenypermissionsNI.ContainsKey(ace.IdentityReference.Value & "$AllowNI") Then
                                        DenypermissionsNI.Add(ace.IdentityReference.Value & "$AllowNI", CheckAppllicableFor)
                                    Else
                                        Dim Allowvalue2 As String = String.Empty
                                        Dim Sb As New StringBuilder
                                        DenypermissionsNI.TryGetValue(ace.IdentityReference.Value & "$AllowNI", Allowvalue2)
                                        Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                        DenypermissionsNI(ace.IdentityReference.Value & "$AllowNI") = Sb.ToString
                                        Sb = Nothing
                                        Allowvalue2 = Nothing
                                    End If
                                End If
                            End If
                        End If
                    End If

                    '' logic for access type = deny
                Else
                    ' Deny ACEs use the same maps as Allow ACEs, with DENY or "$DenyNI" as the
                    ' suffix. A group G with one inherited allow and one inherited deny, both with
                    ' PropSubfolders False, therefore leaves G & ALLOW and G & DENY side by side
                    ' in Localaphpermissions.
                    If (strPrincipalType = "Alias") Or (strPrincipalType = "Group") Then
                        If Not aliases.ContainsKey(ace.IdentityReference.Value) Then
                            aliases.Add(ace.IdentityReference.Value, ace.IdentityReference.Value)
                        End If

                        If ace.IsInherited Then
                            If Not PropSubfolders Then
                                ' Repeated inherited group Deny ACEs merge by prepending, exactly
                                ' as Allow entries do, but under the DENY suffix.
                                If Not Localaphpermissions.ContainsKey(ace.IdentityReference.Value & DENY) Then
                                    Localaphpermissions.Add(ace.IdentityReference.Value & DENY, CheckInherit)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Localaphpermissions.TryGetValue(ace.IdentityReference.Value & DENY, Allowvalue2)
                                    Sb.Append(CheckInherit).Append(Allowvalue2)
                                    Localaphpermissions(ace.IdentityReference.Value & DENY) = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing

                                End If
                            Else

                                ' An inherited group Deny ACE with PropSubfolders True goes to
                                ' Localadllpermissions under the DENY suffix, holding applies-to
                                ' text.
                                If Not Localadllpermissions.ContainsKey(ace.IdentityReference.Value & DENY) Then
                                    Localadllpermissions.Add(ace.IdentityReference.Value & DENY, CheckAppllicableFor)
                                Else

                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Localadllpermissions.TryGetValue(ace.IdentityReference.Value & DENY, Allowvalue2)
                                    Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                    Localadllpermissions(ace.IdentityReference.Value & DENY) = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing

                                End If
                            End If
                        Else
                            If Not PropSubfolders Then
                                ' An explicit group Deny ACE with PropSubfolders False goes to
                                ' Localaphpermissions under "$DenyNI".
                                If Not Localaphpermissions.ContainsKey(ace.IdentityReference.Value & "$DenyNI") Then
                                    Localaphpermissions.Add(ace.IdentityReference.Value & "$DenyNI", CheckInherit)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Localaphpermissions.TryGetValue(ace.IdentityReference.Value & "$DenyNI", Allowvalue2)
                                    Sb.Append(CheckInherit).Append(Allowvalue2)
                                    Localaphpermissions(ace.IdentityReference.Value & "$DenyNI") = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing

                                End If
                            Else

                                ' An explicit group Deny ACE with PropSubfolders True goes to
                                ' Localadllpermissions under "$DenyNI".
                                If Not Localadllpermissions.ContainsKey(ace.IdentityReference.Value & "$DenyNI") Then
                                    Localadllpermissions.Add(ace.IdentityReference.Value & "$DenyNI", CheckAppllicableFor)
                                Else

                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Localadllpermissions.TryGetValue(ace.IdentityReference.Value & "$DenyNI", Allowvalue2)
                                    Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                    Localadllpermissions(ace.IdentityReference.Value & "$DenyNI") = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing

                                End If
                            End If
                        End If

                        '' To check User Permissions
                    ElseIf strPrincipalType = "User" Then
                        If Not users.ContainsKey(ace.IdentityReference.Value) Then
                            users.Add(ace.IdentityReference.Value, ace.IdentityReference.Value)
                        End If

                        If ace.IsInherited Then
                            If Not PropSubfolders Then
                                ' Allowpermissions also receives user Deny ACEs; the DENY suffix
                                ' is what marks them as denials for the writer.
                                If Not Allowpermissions.ContainsKey(ace.IdentityReference.Value & DENY) Then
                                    Allowpermissions.Add(ace.IdentityReference.Value & DENY, CheckInherit)
                                Else

                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Allowpermissions.TryGetValue(ace.IdentityReference.Value & DENY, Allowvalue2)
                                    Sb.Append(CheckInherit).Append(Allowvalue2)
                                    Allowpermissions(ace.IdentityReference.Value & DENY) = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing

                                End If

                            Else


                                ' An inherited user Deny ACE with PropSubfolders True goes to
                                ' Denypermissions under DENY with applies-to text.
                                If Not Denypermissions.ContainsKey(ace.IdentityReference.Value & DENY) Then
                                    Denypermissions.Add(ace.IdentityReference.Value & DENY, CheckAppllicableFor)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Denypermissions.TryGetValue(ace.IdentityReference.Value & DENY, Allowvalue2)
                                    Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                    Denypermissions(ace.IdentityReference.Value & DENY) = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing
                                End If
                            End If
                        Else
                            If Not PropSubfolders Then
                                ' An explicit user Deny ACE with PropSubfolders False goes to
                                ' Allowpermissions under "$DenyNI".
                                If Not Allowpermissions.ContainsKey(ace.IdentityReference.Value & "$DenyNI") Then
                                    Allowpermissions.Add(ace.IdentityReference.Value & "$DenyNI", CheckInherit)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Allowpermissions.TryGetValue(ace.IdentityReference.Value & "$DenyNI", Allowvalue2)
                                    Sb.Append(CheckInherit).Append(Allowvalue2)
                                    Allowpermissions(ace.IdentityReference.Value & "$DenyNI") = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing
                                End If
                            Else
                                ' An explicit user Deny ACE with PropSubfolders True goes to
                                ' Denypermissions under "$DenyNI".
                                If Not Denypermissions.ContainsKey(ace.IdentityReference.Value & "$DenyNI") Then
                                    Denypermissions.Add(ace.IdentityReference.Value & "$DenyNI", CheckAppllicableFor)
                                Else
                                    Dim Allowvalue2 As String = String.Empty
                                    Dim Sb As New StringBuilder
                                    Denypermissions.TryGetValue(ace.IdentityReference.Value & "$DenyNI", Allowvalue2)
                                    Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                    Denypermissions(ace.IdentityReference.Value & "$DenyNI") = Sb.ToString
                                    Sb = Nothing
                                    Allowvalue2 = Nothing
                                End If
                            End If
                        End If

                    ElseIf strPrincipalType = "Well Known Sid" Then
                        ' As on the Allow side, a well-known SID is listed even when
                        ' IsPermissionAppllicable later rejects its ACE.
                        If Not wellknown.ContainsKey(ace.IdentityReference.Value) Then
                            wellknown.Add(ace.IdentityReference.Value, ace.IdentityReference.Value)
                        End If

                        If ace.IsInherited Then
                            If Not PropSubfolders Then
                                If IsPermissionAppllicable(ace) Then
                                    ' Inherited well-known Deny ACEs that pass the filter go to
                                    ' Allowpermissionsni under the DENY suffix.
                                    If Not Allowpermissionsni.ContainsKey(ace.IdentityReference.Value & DENY) Then
                                        Allowpermissionsni.Add(ace.IdentityReference.Value & DENY, CheckInherit)
                                    Else
                                        Dim Allowvalue2 As String = String.Empty
                                        Dim Sb As New StringBuilder
                                        Allowpermissionsni.TryGetValue(ace.IdentityReference.Value & DENY, Allowvalue2)
                                        Sb.Append(CheckInherit).Append(Allowvalue2)
                                        Allowpermissionsni(ace.IdentityReference.Value & DENY) = Sb.ToString
                                        Sb = Nothing
                                        Allowvalue2 = Nothing

                                    End If
                                End If
                            Else
                                If IsPermissionAppllicable(ace) Then
                                    ' Inherited well-known Deny ACEs with PropSubfolders True go
                                    ' to DenypermissionsNI under DENY.
                                    If Not DenypermissionsNI.ContainsKey(ace.IdentityReference.Value & DENY) Then
                                        DenypermissionsNI.Add(ace.IdentityReference.Value & DENY, CheckAppllicableFor)
                                    Else
                                        Dim Allowvalue2 As String = String.Empty
                                        Dim Sb As New StringBuilder
                                        DenypermissionsNI.TryGetValue(ace.IdentityReference.Value & DENY, Allowvalue2)
                                        Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                        DenypermissionsNI(ace.IdentityReference.Value & DENY) = Sb.ToString
                                        Sb = Nothing
                                        Allowvalue2 = Nothing
                                    End If
                                End If
                            End If
                        Else
                            If PropSubfolders = False Then
                                If IsPermissionAppllicable(ace) Then
                                    ' Explicit well-known Deny ACEs with PropSubfolders False go
                                    ' to Allowpermissionsni under "$DenyNI".
                                    If Not Allowpermissionsni.ContainsKey(ace.IdentityReference.Value & "$DenyNI") Then
                                        Allowpermissionsni.Add(ace.IdentityReference.Value & "$DenyNI", CheckInherit)
                                    Else
                                        Dim Allowvalue2 As String = String.Empty
                                        Dim Sb As New StringBuilder
                                        Allowpermissionsni.TryGetValue(ace.IdentityReference.Value & "$DenyNI", Allowvalue2)
                                        Sb.Append(CheckInherit).Append(Allowvalue2)
                                        Allowpermissionsni(ace.IdentityReference.Value & "$DenyNI") = Sb.ToString
                                        Sb = Nothing
                                        Allowvalue2 = Nothing

                                    End If
                                End If
                            Else
                                If IsPermissionAppllicable(ace) Then
                                    ' Explicit well-known Deny ACEs with PropSubfolders True go to
                                    ' DenypermissionsNI under "$DenyNI", completing the set of
                                    ' suffix and map pairs.
                                    If Not DenypermissionsNI.ContainsKey(ace.IdentityReference.Value & "$DenyNI") Then
                                        DenypermissionsNI.Add(ace.IdentityReference.Value & "$DenyNI", CheckAppllicableFor)
                                    Else
                                        Dim Allowvalue2 As String = String.Empty
                                        Dim Sb As New StringBuilder
                                        DenypermissionsNI.TryGetValue(ace.IdentityReference.Value & "$DenyNI", Allowvalue2)
                                        Sb.Append(CheckAppllicableFor).Append(Allowvalue2)
                                        DenypermissionsNI(ace.IdentityReference.Value & "$DenyNI") = Sb.ToString
                                        Sb = Nothing
                                        Allowvalue2 = Nothing

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next
            ' Rows are written only after the whole ACL has been read. An exception on any ACE
            ' goes to the Catch, and nothing is written for this folder. A nonzero count in
            ' mSearchAccounts selects the row-by-row insert; otherwise all dictionaries go in
            ' one bulk call.
            If mSearchAccounts.Count > 0 Then
                ' Both writers take the same argument order: the three SID sets and six maps
                ' interleaved as listed, then the five pass-through strings and TYPE_FOLDER. The
                ' order must match the writer's parameters, since every argument is a dictionary
                ' or string and a swap would not be caught by type.
                SearchForSpecificUsersPermissionFromDictionary(users, Allowpermissions, Denypermissions, aliases, Localaphpermissions, Localadllpermissions, wellknown, Allowpermissionsni, DenypermissionsNI, strParentServerName, strParentFolderPath, strFolderPath, pSrcFolderName, pSubfolderAppliedOnly, TYPE_FOLDER)
            Else
                SearchForSpecificUsersPermissionFromDictionaryForNiAcecontrolType(users, Allowpermissions, Denypermissions, aliases, Localaphpermissions, Localadllpermissions, wellknown, Allowpermissionsni, DenypermissionsNI, strParentServerName, strParentFolderPath, strFolderPath, pSrcFolderName, pSubfolderAppliedOnly, TYPE_FOLDER)
            End If

        Catch ex As Exception
            ' Only logged: whatever the dictionaries held when the exception occurred is
            ' discarded, and the caller continues with the next folder.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SeperatePrincipalsFromAceListUsingDictionary")
        Finally
            Allowpermissionsni = Nothing
            wellknown = Nothing
            Allowpermissions = Nothing
            users = Nothing
            Localaphpermissions = Nothing
            aliases = Nothing
            FolderSecurity = Nothing
            FolderAcl = Nothing

            strPrincipalType = Nothing
            strPrincipal = Nothing
            strServerName = Nothing
            CheckInherit = Nothing
            CheckAppllicablePFor = Nothing
            sWellKnownSID = Nothing

        End Try

    End Sub

End Class
