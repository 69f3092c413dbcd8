Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager
Imports IxtaVik.mInfo
Imports System.IO
Imports System.Management
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.Text.RegularExpressions

Partial Public Class BuiltinReports

    ''' <summary>
    ''' Scan support for the built-in reports: status display, ACL inheritance checks, owner and DC
    ''' lookup, and storage of report rows. Paths equal to mstrCurrentFolderPath are never read by the ACE
    ''' checks.
    ''' </summary>

    ' <summary>
    ' Stored as the owner when the owner SID resolves to no name.
    ' </summary>

    ''' <summary>
    ''' "N" selects the second text box pair in ShowStatus.
    ''' </summary>


    '=======================================================================================================
    '    Subroutine :  ShowStatus
    '    Argument   :  Folder name, Account name and status text.
    '    Purpose    :  This subroutine is used to print the status while proceeding the scanning.
    '                  This Routine uses global variables to display the status.
    ' ======================================================================================================
    Private Function ShowStatus(cFolderName As String, cAccountName As String, cStatusText As String, Optional ByVal getParentMembers As Boolean = False) As Boolean

        ' "N" routes status to the second pair of text boxes; every other value uses the rich text
        ' boxes. Nothing is shown unless both boxes of the chosen pair exist.
        If g_blnIsInteractive <> "N" Then
            If g_rtbFolderTextbox IsNot Nothing Then
                If g_rtbFolderProcessingTextbox IsNot Nothing Then
                    ' Non-empty status text replaces only the first box and leaves the account
                    ' line as it was. Empty text rewrites both boxes with the folder and the
                    ' account.
                    If cStatusText <> "" Then
                        ' Controls may only be touched on their UI thread, so calls from the scan
                        ' thread go through Invoke, which waits until the update is done.
                        If g_rtbFolderTextbox.InvokeRequired Then
                            g_rtbFolderTextbox.Invoke(New MethodInvoker(Sub() g_rtbFolderTextbox.Text = cStatusText))
                        Else
                            Me.g_rtbFolderTextbox.Text = cStatusText    ' To display the status label
                        End If
                    Else
                        If g_rtbFolderTextbox.InvokeRequired Then
                            g_rtbFolderTextbox.Invoke(New MethodInvoker(Sub() g_rtbFolderTextbox.Text = ""))
                        Else
                            Me.g_rtbFolderTextbox.Text = ""
                        End If
                        If g_rtbFolderTextbox.InvokeRequired Then
                            g_rtbFolderTextbox.Invoke(New MethodInvoker(Sub() g_rtbFolderTextbox.Text = "Current Folder: " + cFolderName))
                        Else
                            Me.g_rtbFolderTextbox.Text = "Current Folder: " + cFolderName    ' To display the status label
                        End If
                        If g_rtbFolderProcessingTextbox.InvokeRequired Then
                            g_rtbFolderProcessingTextbox.Invoke(New MethodInvoker(Sub() g_rtbFolderProcessingTextbox.Text = ""))
                        Else
                            Me.g_rtbFolderProcessingTextbox.Text = ""
                        End If
                        ' getParentMembers only changes the wording of the second line, to show
                        ' that a group is being expanded rather than an account processed.
                        If getParentMembers Then
                            If g_rtbFolderProcessingTextbox.InvokeRequired Then
                                g_rtbFolderProcessingTextbox.Invoke(New MethodInvoker(Sub() g_rtbFolderProcessingTextbox.Text = "Expanding Group " + cAccountName))
                            Else
                                Me.g_rtbFolderProcessingTextbox.Text = "Expanding Group " + cAccountName
                            End If
                        Else
                            If g_rtbFolderProcessingTextbox.InvokeRequired Then
                                g_rtbFolderProcessingTextbox.Invoke(New MethodInvoker(Sub() g_rtbFolderProcessingTextbox.Text = "Currently processing: " + cAccountName))
                            Else
                                Me.g_rtbFolderProcessingTextbox.Text = "Currently processing: " + cAccountName
                            End If
                        End If     ' To display the label
                    End If
                End If
            End If
        Else
            If g_txtFolderPowerExport IsNot Nothing Then
                If g_txtFolderProcessingPowerExport IsNot Nothing Then
                    If cStatusText <> "" Then
                        If g_txtFolderPowerExport.InvokeRequired Then
                            g_txtFolderPowerExport.Invoke(New MethodInvoker(Sub() g_txtFolderPowerExport.Text = cStatusText))
                        Else
                            Me.g_txtFolderPowerExport.Text = cStatusText    ' To display the status label
                        End If
                    Else
                        If g_txtFolderPowerExport.InvokeRequired Then
                            g_txtFolderPowerExport.Invoke(New MethodInvoker(Sub() g_txtFolderPowerExport.Text = ""))
                        Else
                            Me.g_txtFolderPowerExport.Text = ""
                        End If
                        If g_txtFolderPowerExport.InvokeRequired Then
                            g_txtFolderPowerExport.Invoke(New MethodInvoker(Sub() g_txtFolderPowerExport.Text = "Current folder: " + cFolderName))
                        Else
                            Me.g_txtFolderPowerExport.Text = "Current folder: " + cFolderName    ' To display the status label
                        End If
                        If g_txtFolderProcessingPowerExport.InvokeRequired Then
                            g_txtFolderProcessingPowerExport.Invoke(New MethodInvoker(Sub() g_txtFolderProcessingPowerExport.Text = ""))
                        Else
                            Me.g_txtFolderProcessingPowerExport.Text = ""
                        End If
                        If getParentMembers Then
                            If g_txtFolderProcessingPowerExport.InvokeRequired Then
                                g_txtFolderProcessingPowerExport.Invoke(New MethodInvoker(Sub() g_txtFolderProcessingPowerExport.Text = "Expanding group " + cAccountName))
                            Else
                                Me.g_txtFolderProcessingPowerExport.Text = "Expanding group " + cAccountName
                            End If
                        Else
                            If g_txtFolderProcessingPowerExport.InvokeRequired Then
                                g_txtFolderProcessingPowerExport.Invoke(New MethodInvoker(Sub() g_txtFolderProcessingPowerExport.Text = "Currently processing: " + cAccountName))
                            Else
                                Me.g_txtFolderProcessingPowerExport.Text = "Currently processing: " + cAccountName
                            End If
                        End If     ' To display the label
                    End If
                End If

            End If
        End If

    End Function


    'Update information for frmProcessing
    Private Function UpdateLabels(function_currentPath As String, _
                                                 function_currentGroup As String) _
                                                 As Boolean

        'Update current path
        objProcessingDlg.SetReportDescription("Current folder:" + function_currentPath)
        ' Returns False in every case, so callers cannot use the result.
        objProcessingDlg.SetReportItemDescription("Currently processing: " + function_currentGroup)
    End Function

    'Check if the folder has inherited access
    ''<summary>
    ''This routine is used to check the inheritance of a particular Folder
    ''Purpose: The function gets the Access Control list of the folder using path as one of the arguments
    ''and checks whether the access rules are Inherited
    '''</summary>
    Private Function CheckISEqualACl(ByVal ParentFolder As String, _
                                  ByVal ChildFolder As String) As Boolean

        'Purpose: The function gets the Access Control list of the folder using path as one of the arguments
        'and checks whether the access rules are Inherited
        Dim securityinfo As DirectorySecurity = Nothing
        Dim authorizationrulecollection As AuthorizationRuleCollection = Nothing

        Try
            ' Identical paths, compared without regard to case, skip the read and return False.
            If String.Equals(ParentFolder, ChildFolder, StringComparison.InvariantCultureIgnoreCase) = False Then
                securityinfo = Directory.GetAccessControl(ChildFolder)
                authorizationrulecollection = securityinfo.GetAccessRules(True, True, _
                     GetType(System.Security.Principal.SecurityIdentifier))

                Dim ac As FileSystemAccessRule
                For Each ac In authorizationrulecollection
                    ' True needs every rule to be inherited and at least one rule to be present.
                    ' The first explicit rule returns False, and an empty list leaves the result
                    ' False.
                    If ac.IsInherited = True Then
                        CheckISEqualACl = True
                    Else
                        Return False
                    End If
                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CheckISEqualACl")
            Exit Function
        Finally
            securityinfo = Nothing 'Remove variable content to garbage
            authorizationrulecollection = Nothing 'Remove variable content to garbage
        End Try
    End Function


    ''<summary>
    ''This routine is used to check the explicit ACE information for a particular Folder
    ''Purpose: The function gets the Access Control list of the folder using path as one of the arguments
    '''</summary>
    Private Function IsEqualACE(ByVal strChildpath As String) As Boolean

        'Purpose: The function gets the Access Control list of the folder using path as one of the arguments
        Dim securityinfo As DirectorySecurity = Nothing
        Dim authorizationrulecollection As AuthorizationRuleCollection = Nothing

        Try
            ' A path equal to mstrCurrentFolderPath is not read and returns False, as does any error.
            ' False therefore means either explicit entries were found or no check was made.
            If String.Equals(strChildpath, mstrCurrentFolderPath, StringComparison.InvariantCultureIgnoreCase) = False Then
                ' Gets the access control information for a specific file or directory
                securityinfo = Directory.GetAccessControl(strChildpath)

                ' Gets the collection of access rules that match 
                authorizationrulecollection = securityinfo.GetAccessRules(True, False, GetType(SecurityIdentifier))

                If Not authorizationrulecollection Is Nothing Then
                    If authorizationrulecollection.Count > 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsEqualACE")
            Exit Function
        Finally
            authorizationrulecollection = Nothing  'Remove variable content to garbage
            securityinfo = Nothing 'Remove variable content to garbage
        End Try

    End Function

    ''<summary>
    ''This routine is used to check the explicit ACE information for a Specific File
    ''Purpose: The function gets the Access Control list of the file using path as one
    '''of the arguments
    '''</summary>
    Private Function IsEqualACE_File(ByVal strChildpath As String) As Boolean

        'Purpose: The function gets the Access Control list of the file using path as one of the arguments
        Dim securityinfo As FileSecurity = Nothing
        Dim authorizationrulecollection As AuthorizationRuleCollection = Nothing

        Try
            If String.Equals(strChildpath, mstrCurrentFolderPath, StringComparison.InvariantCultureIgnoreCase) = False Then
                ' Gets the access control information for a specific file or directory
                securityinfo = System.IO.File.GetAccessControl(strChildpath)

                ' Gets the collection of access rules that match 
                authorizationrulecollection = securityinfo.GetAccessRules(True, False, GetType(SecurityIdentifier))

                If Not authorizationrulecollection Is Nothing Then
                    If authorizationrulecollection.Count > 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsEqualACE_File")
            Exit Function
        Finally
            authorizationrulecollection = Nothing  'Remove variable content to garbage
            securityinfo = Nothing 'Remove variable content to garbage
        End Try

    End Function

    ''<summary>
    ''This routine is used to Check the Audit ACE's for a particular File
    ''Purpose: The function gets the Access Control List for the File using
    '''Path as the argument
    '''</summary>
    Private Function IsEqualACEForFileAudit(ByVal strChildpath As String) As Boolean
        'Purpose: The function gets the Access Control List for the File using
        'Path as the argument    
        Dim securityinfo As FileSecurity = Nothing
        Dim authorizationrulecollection As AuthorizationRuleCollection = Nothing

        Try
            If String.Equals(strChildpath, mstrCurrentFolderPath, StringComparison.InvariantCultureIgnoreCase) = False Then
                ' Gets the access control information for a specific file or directory
                securityinfo = System.IO.File.GetAccessControl(strChildpath,
                                                AccessControlSections.Audit Or
                                               AccessControlSections.Owner)

                ' Gets the collection of Audit rules that match 
                authorizationrulecollection = securityinfo.GetAuditRules(True, False, GetType(SecurityIdentifier))

                If Not authorizationrulecollection Is Nothing Then
                    If authorizationrulecollection.Count > 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsEqualACEForFileAudit")
            Exit Function
        Finally
            authorizationrulecollection = Nothing  'Remove variable content to garbage
            securityinfo = Nothing 'Remove variable content to garbage
        End Try

    End Function
    ''<summary>
    ''This routine is used to check the Audit ACE's for a directories
    ''Purpose: The function gets the Access Control list of the folder using path as one of the arguments
    '''</summary>
    Private Function IsEqualACEForAudit(ByVal strChildpath As String) As Boolean
        'Purpose: The function gets the Access Control list of the folder using path as one of the arguments
        Dim securityinfo As DirectorySecurity = Nothing
        Dim authorizationrulecollection As AuthorizationRuleCollection = Nothing

        Try
            If String.Equals(strChildpath, mstrCurrentFolderPath, StringComparison.InvariantCultureIgnoreCase) = False Then
                ' Gets the access control information for a specific file or directory
                securityinfo = Directory.GetAccessControl(strChildpath,
                                                    AccessControlSections.Audit)

                ' Gets the collection of Audit rules that match 
                authorizationrulecollection = securityinfo.GetAuditRules(True, False, GetType(SecurityIdentifier))

                If Not authorizationrulecollection Is Nothing Then
                    If authorizationrulecollection.Count > 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "IsEqualACEForAudit")
            Exit Function
        Finally
            authorizationrulecollection = Nothing  'Remove variable content to garbage
            securityinfo = Nothing 'Remove variable content to garbage
        End Try

    End Function

    ''<summary>
    ''This routine is used to check the Inheritance of a file
    '''</summary>
    Private Function CheckISEqualAClFile(ByVal ParentFolder As String, _
                                  ByVal ChildFolder As String) As Boolean
        Dim objFileSecurity As FileSecurity = Nothing
        Dim authorizationrulecollection As AuthorizationRuleCollection = Nothing
        Dim CrntPathName As String = String.Empty
        Try
            If CrntPathName = TYPE_FOLDER Then
                CheckISEqualAClFile = IsEqualACE(ChildFolder)
                Exit Function
            End If

            ' This comparison is ordinal and case-sensitive, unlike the folder check, so paths
            ' that differ only in case are still read.
            If String.Equals(ParentFolder, ChildFolder) = False Then
                objFileSecurity = File.GetAccessControl(ChildFolder)
                authorizationrulecollection = objFileSecurity.GetAccessRules(True, True, GetType(SecurityIdentifier))

                Dim ac As FileSystemAccessRule
                For Each ac In authorizationrulecollection
                    If ac.IsInherited = True Then
                        CheckISEqualAClFile = True
                    Else
                        Return False
                    End If
                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CheckISEqualAClFile")
            Exit Function
        Finally
            objFileSecurity = Nothing 'Remove variable content to garbage
            authorizationrulecollection = Nothing 'Remove variable content to garbage
            CrntPathName = Nothing
        End Try
    End Function

    ''<summary>
    ''This routine is used to Get the Owner of Directory using DirectorySecurity
    ''returns the owner of the directory
    '''</summary>
    Private Sub GetOwnerName(ByVal objDirectorySecurity As DirectorySecurity, _
                             ByVal ADSIObject As String, ByRef OwnerUserGroupName As String)

        Dim OwnerSID As SecurityIdentifier
        Dim OwnerDomainName As String = String.Empty

        Try
            ' The owner is read as a SID and resolved separately; the domain part is discarded. An
            ' empty name becomes UNKNOWN_ACCOUNT, but after an exception OwnerUserGroupName keeps
            ' whatever the caller passed in.
            OwnerSID = objDirectorySecurity.GetOwner(GetType(System.Security.Principal.SecurityIdentifier))
            TranslateAccountSid(OwnerSID, ADSIObject, OwnerUserGroupName, OwnerDomainName)
            If String.IsNullOrEmpty(OwnerUserGroupName) Then
                OwnerUserGroupName = UNKNOWN_ACCOUNT
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetOwnerName")
        Finally
            OwnerDomainName = Nothing
            OwnerSID = Nothing  'Remove variable content to garbage
        End Try

    End Sub

    ''<summary>
    ''This routine is used to Get the Owner of File using FileSecurity
    ''returns the owner of the File
    '''</summary>
    Private Sub GetFileOwnerName(ByVal securityinfo As FileSecurity, ByVal ADSIObject As String, _
                                ByRef OwnerUserGroupName As String)

        Dim OwnerSID As SecurityIdentifier
        Dim OwnerDomainName As String = String.Empty

        Try

            ' Same rule as for folders: an empty result becomes UNKNOWN_ACCOUNT, while an
            ' exception leaves the caller's value untouched.
            OwnerSID = securityinfo.GetOwner(GetType(System.Security.Principal.SecurityIdentifier))
            TranslateAccountSid(OwnerSID, ADSIObject, OwnerUserGroupName, OwnerDomainName)
            If String.IsNullOrEmpty(OwnerUserGroupName) Then
                OwnerUserGroupName = UNKNOWN_ACCOUNT
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetFileOwnerName")
        Finally
            OwnerDomainName = Nothing
            OwnerSID = Nothing  'Remove variable content to garbage
        End Try

    End Sub

    ''<summary>
    ''This routine is used to get the DC name of the domain using GetComputersInDomainx
    ''returns the DCName
    '''</summary>
    Private Function GetDCName(ByRef domain As String) As String
        Dim DCName As String = ""
        Dim objARKInfo As New Object
        Dim RSTemp As New Object
        Dim ConTemp As New Object

        ' The server table works as a cache: the support component is asked for the domain's
        ' computers only when no row exists for this domain. Single quotes are doubled so that a'b
        ' becomes a''b and stays one SQL literal.
        If Not HasData("Select * from tblServers1 where DomainName='" & Replace(domain, "'", "''") & "'", CurrentPath("ARKBR.ark")) Then
            objARKInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
            objARKInfo.ErrorLogFileName = CurrentPath("SELLETOErrorLog.Log")
            objARKInfo.GetComputersInDomainx(domain, CurrentPath("ARKBR.ark"))
            objARKInfo = Nothing
        End If


        ConTemp = CreateObject("ADODB.Connection")
        RSTemp = CreateObject("ADODB.Recordset")

        If OpenConnection(ConTemp, CurrentPath("ARKBR.ark")) Then

            ' 3 is the ADO value for a client-side cursor, matching the adUseClient passed below.
            RSTemp.CursorLocation = 3
            If OpenRecordSet(RSTemp, "Select * from tblServers1 where DomainName='" & Replace(domain, "'", "''") & "' and [Server Type] = 'DC'", _
                                ConTemp, CursorTypeEnum.adOpenDynamic, _
                                LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient) Then

                If Not RSTemp.EOF Then
                    ' Only the first DC row is used when the domain has several.
                    DCName = RSTemp("Host Name").Value
                Else
                    ' When no DC row exists, DCName stays empty and the caller receives an empty
                    ' string.
                    WriteToLog(995, domain & " : Could not find domain controller for this domain.", "frmARKBuiltinReport", "GetDCName")
                End If

                Call CloseRecordset(RSTemp, True)
            End If
            CloseConnection(ConTemp)
        End If

        RSTemp = Nothing
        ConTemp = Nothing

        GetDCName = DCName
    End Function

    ''<summary>
    ''This routine is used to connect to a server through the support component
    '''</summary>
    Private Function ConnectServer(ByRef ServerName As String) As Boolean
        Dim objARKInfo As Object

        ' Errors from creating or calling the component are not caught here and reach the caller.
        ' The function returns False in every case.
        objARKInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
        objARKInfo.ErrorLogFileName = CurrentPath("SELLETOErrorLog.Log")
        objARKInfo.Conn(ServerName)
        objARKInfo = Nothing
    End Function

    ''<summary>
    ''This routine is used to look up the domain name of a server
    ''Returns the Domain Name
    '''</summary>
    Private Sub GetDomainNameFromServerName(ByVal ServerName As String, _
                                      ByRef OutputDomainName As String)


        Dim cn As Object = Nothing
        Dim rs As Object = Nothing

        Try

            If OpenConnection(cn, CurrentPath("ARKBR.ark")) Then
                If (OpenRecordSet(rs, _
                        "Select DomainName from [tblservers1] where [Host Name]=" & Quotes(ServerName.ToUpper), _
                        cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, _
                        CursorLocationEnum.adUseClient)) Then

                    ' OutputDomainName is left unchanged when no row matches or the connection
                    ' cannot be opened.
                    If rs.Eof <> True Then
                        OutputDomainName = rs("DomainName").value
                    End If
                End If

                Call CloseRecordset(rs, True)
            End If
            CloseConnection(cn)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetDomainNameFromServerName")
        Finally
            cn = Nothing
            rs = Nothing
        End Try

    End Sub

    ''<summary>
    ''This routine is used to store the effective permissions of a folder
    '''</summary>
    Private Function StoreFolderSecurity(ByVal TableName As String, ByVal HostName As String, _
                                         ByVal ShareName As String, ByVal FolderName As String, _
                                         ByVal FolderPath As String, ByVal UserGroupName As String, _
                                         ByVal EffectivePermissions As String, ByVal AccountDomain As String, _
                                         ByVal AccountSID As String, ByVal PermissionType As String) As Boolean
        Dim cn As Object
        Dim rs As Object
        Dim bSuccess As Boolean = False
        cn = Nothing
        rs = Nothing
        Dim strSQL As String = String.Empty
        Dim strFolderPath As String = String.Empty

        Try
            ' Any non-zero BackEndDatabase sends the row to the server store instead. Only that
            ' path receives AccountDomain and AccountSID; the local table row never stores them.
            If BackEndDatabase = 0 Then
                GetSharePathFromUNCPathForStoring(FolderPath, strFolderPath)
                If OpenConnection(cn, CurrentPath(DatabaseName)) Then
                    ' The condition 1=2 matches no row, so the recordset opens empty but with the
                    ' table's columns, and serves only to append one new record.
                    strSQL = "SELECT * FROM " & TableName & " Where 1=2"
                    If OpenRecordSet(rs, strSQL, cn, CursorTypeEnum.adOpenForwardOnly, _
                                     LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                        Err.Clear()
                        rs.AddNew()
                        rs("Host Name") = HostName
                        rs("SecShareName") = ShareName
                        rs("SecFolderName") = FolderName
                        rs("SecFolderPath") = strFolderPath
                        rs("User/Group Name") = UserGroupName
                        rs("Effective Permissions") = EffectivePermissions
                        rs("Type (Inherited & Explicit)") = PermissionType
                        If Err.Number <> 0 Then
                            bSuccess = False
                            rs.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderSecuirty-Storedata")
                        Else
                            rs.Update()
                            bSuccess = True
                        End If
                    End If
                    Call CloseRecordset(rs, True)
                End If
                CloseConnection(cn)
            Else
                bSuccess = StoreFolderSecuritySQL(TableName, HostName, ShareName, FolderName, FolderPath, _
                                                       UserGroupName, EffectivePermissions, AccountDomain, AccountSID, PermissionType)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderSecuirty")
            If rs IsNot Nothing Then Call CloseRecordset(rs, True)
            If cn IsNot Nothing Then CloseConnection(cn)
        Finally
            cn = Nothing
            rs = Nothing
            strFolderPath = Nothing
        End Try

        ' bSuccess stays False unless the connection and recordset open and Update returns. The
        ' server path returns its own result.
        Return bSuccess
    End Function

    ''<summary>
    ''This routine is used to store the properties of a folder
    '''</summary>
    Private Function StoreFolderProperties(ByVal TableName As String, ByVal HostName As String, _
                                           ByVal ShareName As String, ByVal SubFolders As String, _
                                           ByVal FolderPath As String, ByVal Owner As String, _
                                           ByVal FolderAttributes As String, ByVal LastModified As String) As Boolean
        Dim bSuccess As Boolean
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim strSQL As String = String.Empty
        Dim strFolderPath As String = String.Empty

        Try
            ' FolderAttributes and LastModified reach only the server store. The local row carries
            ' host, share, sub-folders, formatted path and owner.
            If BackEndDatabase = 0 Then
                GetSharePathFromUNCPathForStoring(FolderPath, strFolderPath)
                ' When the size check fails, DatabaseName is replaced before the connection opens.
                ' The new name stays in effect for every later write that reads it.
                If Not IsValidFileSize(CurrentPath(DatabaseName)) Then
                    DatabaseName = SwapDatabase(DatabaseName)
                End If
                If OpenConnection(cn, CurrentPath(DatabaseName)) Then
                    strSQL = "SELECT * FROM " & TableName & " Where 1=2"
                    If OpenRecordSet(rs, strSQL, cn, CursorTypeEnum.adOpenForwardOnly, _
                                     LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                        Err.Clear()
                        rs.AddNew()
                        rs("Host Name") = HostName
                        rs("Share Name") = ShareName
                        rs("Sub-Folders") = SubFolders
                        rs("Folder Path") = strFolderPath
                        rs("Owner") = Owner
                        If Err.Number <> 0 Then
                            rs.CancelUpdate()
                            bSuccess = False
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderProperties-RecordSetStore")
                        Else
                            rs.Update()
                            bSuccess = True
                        End If
                    End If
                    Call CloseRecordset(rs, True)
                End If
                CloseConnection(cn)
            Else
                bSuccess = StoreFolderPropertiesInSQL(TableName, HostName, ShareName, SubFolders, FolderPath, _
                                                         Owner, FolderAttributes, LastModified)
            End If
        Catch ex As Exception
            ' Any exception, including one raised by Update, reports False to the caller.
            bSuccess = False
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderProperties")
            If rs IsNot Nothing Then Call CloseRecordset(rs, True)
            If cn IsNot Nothing Then CloseConnection(cn)
        Finally
            cn = Nothing
            rs = Nothing
            strFolderPath = Nothing
        End Try

        Return bSuccess
    End Function


End Class
