Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms
Partial Public Class BuiltinReports
    ''' <summary>
    ''' Credentials for the domain being processed. They are cleared at the start of each share root
    ''' and then filled from stored domain credentials or from the connection manager.
    ''' </summary>
    Private mstrCurrentUserName As String
    Private mstrCurrentUsersPassword As String
    Private mstrInternalServerName As String
    ''' <summary>
    ''' Set only in schedule mode, and only when the run was not cancelled. It decides whether the
    ''' status is "D" or "C".
    ''' </summary>
    Private mblnReportCompleted As Boolean

    ''' <summary>
    ''' Filled from HasRights only in non-interactive runs.
    ''' </summary>
    Private mblnHasAccessRights As Boolean
    ''' <summary>
    ''' Holds the result of ConnectToComputer, or True when the current account already has rights
    ''' and no extra credentials are needed.
    ''' </summary>
    Private mblnIsConnected As Boolean

    ''' <summary>
    ''' Runs or starts the report named by mstrTabName. Exceptions are logged and are not rethrown,
    ''' so callers cannot see a failure here.
    ''' </summary>
    Public Sub PrepareReport()
        Dim strActualCompletionDate As String
        Dim strCompletionStatus As String
        Try
            '' Initialize Variables 
            strActualCompletionDate = String.Empty
            'Show Cancel Button on Processing Dialog.
            If Not objProcessingDlg.IsScheduleMode Then
                objProcessingDlg.ShowCancelButton(True)
            End If
            'Hide Progress Bar.
            objProcessingDlg.ShowProgressBar(False)
            'Set report description.
            objProcessingDlg.SetReportDescription("Preparing to collect data...")
            'Set title.
            objProcessingDlg.SetTitle("Collecting data...")
            'Set cursor to wait.
            Cursor.Current = Cursors.WaitCursor

            ' In an interactive run the collection runs in Worker_DoWork. A new worker is stored
            ' in the shared ProcessingDialog.mBackGroundWorker each time, so the handlers are
            ' attached to a fresh instance, and cleanup happens in
            ' objProcessingDlg_RunWorkerCompleted.
            If Not objProcessingDlg.IsScheduleMode Then
                Dim objBackgroundWorker As New mThread
                ProcessingDialog.mBackGroundWorker = New BackgroundWorker
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf Worker_DoWork
                ' Function call to perform cleanup after thread has completed 
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf objProcessingDlg_RunWorkerCompleted
                ' A new worker is never busy at this point. If IsBusy does report True, the run is
                ' only logged and no work starts.
                If Not ProcessingDialog.mBackGroundWorker.IsBusy Then
                    ProcessingDialog.mBackGroundWorker.RunWorkerAsync()
                Else
                    SELLETOCommon.mGlob.WriteToLog(Err.Number, "BackgroundWorker is Busy", "Built-in Reports", "PrepareReport")
                End If
                ' Run is marshalled through Invoke only when the ProgressForm reports
                ' InvokeRequired. Otherwise the form reference is replaced by another new
                ' ProgressForm.
                objBackgroundWorker.span = New ProgressForm
                If objBackgroundWorker.span.InvokeRequired Then
                    objBackgroundWorker.span.Invoke(New MethodInvoker(AddressOf objBackgroundWorker.run))
                Else
                    objBackgroundWorker.span = New ProgressForm
                End If
            Else
                ' Schedule mode dispatches on the tab name and waits for the collector to finish
                ' before any status is written.
                Select Case mstrTabName

                    Case "Folders"
                        GetFolderDetails(mstrServerName, mstrTabName, ShareFolderPath, EnumerateSubFolder, mlngEnumFolderDepth, HideIdenticalPermissions, mstrDBServer, MainTable, FolderSecurityTable)
                    Case "Files"
                        GetFileDetails(mstrServerName, mstrTabName, ShareFolderPath, EnumerateSubFolder, mlngEnumFolderDepth, HideIdenticalPermissions, mstrDBServer, MainTable, FolderSecurityTable)
                    ' Report16 and Report17 make the same calls and differ only in the fourth
                    ' argument, False or True. Servers are processed first and then domains.
                    Case "Report16"
                        If Not IsNothing(mvarServerNames) Then
                            ProcessShareInfoInputs(mvarServerNames, mvarUserNames, mvarPasswords, False, False, mstrDBServer, mstrTabName)
                        End If
                        ' If the server pass was cancelled, the domain pass is skipped. Both
                        ' operands of And are always evaluated, which is harmless here.
                        If Not IsNothing(mvarDomainNames) And (g_blnCancel = False) Then
                            ProcessShareInfoInputs(mvarDomainNames, mvarDomUserNames, mvarDomPasswords, False, True, mstrDBServer, mstrTabName)
                        End If
                    Case "Report17"
                        If Not IsNothing(mvarServerNames) Then
                            ProcessShareInfoInputs(mvarServerNames, mvarUserNames, mvarPasswords, True, False, mstrDBServer, mstrTabName)
                        End If
                        If Not IsNothing(mvarDomainNames) And (g_blnCancel = False) Then
                            ProcessShareInfoInputs(mvarDomainNames, mvarDomUserNames, mvarDomPasswords, True, True, mstrDBServer, mstrTabName)
                        End If

                    ' These share-permission reports read their inputs from the g_ globals rather
                    ' than from the report's own fields.
                    Case "Report211", "Report222"
                        GetSharesPermissionsForFolders(g_varShareFoldersList, g_varEnumShareFoldersLevel, g_varSubFolderLevelList, g_strMainTable, g_strFolderSecurityTable, g_blnHideIdenticalPermissions, g_varDomainList)
                    Case "Report212", "Report223"
                        GetSharePermisisonsForFiles(g_varShareFoldersList, g_varEnumShareFoldersLevel, g_varSubFolderLevelList, g_strMainTable, g_strFolderSecurityTable, g_blnHideIdenticalPermissions, g_varDomainList)
                    ' Report301 runs no collector here, but it still goes through the status
                    ' handling below.
                    Case "Report301"
                End Select
                objProcessingDlg.CloseDialog()
                If Not g_blnCancel Then
                    mblnReportCompleted = True
                End If
                ' The status is "D" when mblnReportCompleted is set and "C" otherwise.
                strCompletionStatus = "D"
                If Not mblnReportCompleted Then
                    strCompletionStatus = "C"
                End If

                ' Day, abbreviated month, four-digit year, then a 12-hour time with an AM/PM
                ' marker.
                strActualCompletionDate = Format(DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")
                ' Where the status goes depends on the tab. Share reports update the status for
                ' each server and domain, share-permission reports set ReportStatus, and every
                ' other tab writes it through SetReportCollectionStatus.
                If mstrTabName = "Report16" Or mstrTabName = "Report17" Then
                    UpdateSharesReportStatus(mvarServerNames, mvarDomainNames, mstrDBServer, strCompletionStatus, strActualCompletionDate)

                ElseIf mstrTabName = "Report211" Or mstrTabName = "Report222" Or mstrTabName = "Report212" Or mstrTabName = "Report223" Then
                    ReportStatus = strCompletionStatus
                Else
                    Dim strUpdateID As String = ""
                    ' The server name is given a "\\" prefix, and the resource type is "Resources"
                    ' only when IsResourceReport is set.
                    Dim strServerName As String = "\\" & mstrServerName
                    mFunctions.SetReportCollectionStatus(strUpdateID, strServerName, mstrInternalServerName, mstrTabName, mstrDBServer, strCompletionStatus, IIf(IsResourceReport, "Resources", ""), SQLResName, strActualCompletionDate)

                End If


            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, ex.Message, "Built-in Reports", "PrepareReport")
        End Try
        Cursor.Current = Cursors.WaitCursor
    End Sub
    ''' <summary>
    ''' Reads the folder's ACL and handles each access rule in turn. Group accounts are expanded
    ''' into their members, and any other account is written as one or more security rows.
    ''' </summary>
    Private Sub ProcessUserAndGroupsFromAceListWithNestedGroupMembers(ByRef strShareName As String, ByRef strFolderName As String, ByRef strFolderPath As String, _
    ByRef strCurrentServerName As String, ByRef strFolderOwner As String)

        Dim blnIsMultiPermissions As Boolean
        Dim mcolMemberShipInfo As List(Of String)
        Dim objAuthRules As AuthorizationRuleCollection
        Dim objAcl As DirectorySecurity = Nothing
        objAuthRules = Nothing
        Dim strStatus As String
        Dim strType As String
        Dim strObjectType As String
        Dim strApplyTo As String
        Dim m_SessionSb As StringBuilder
        Dim objObjectType As SELLETOCommon.mGlob.ObjectType
        Dim strPermissionList As String
        Dim strInherited As String
        Dim strUserPermissions As String
        Dim strPassedinShareNamefromArray As String
        Dim strEntryType As String = String.Empty
        Dim strAccountName As String = String.Empty
        Dim strServerName As String = String.Empty
        strPermissionList = String.Empty
        strStatus = String.Empty
        Dim strDomain As String = String.Empty
        blnIsMultiPermissions = False
        strApplyTo = String.Empty
        strPassedinShareNamefromArray = String.Empty
        strInherited = String.Empty
        strType = String.Empty
        strObjectType = String.Empty
        mcolMemberShipInfo = New List(Of String)
        m_SessionSb = New StringBuilder
        strUserPermissions = String.Empty
        Dim oShare As FileSystemAccessRule
        Dim objSb As StringBuilder

        Try
            ' For resource reports the server name is stored with a "\\" prefix, and that form is
            ' what the rows below are written with.
            strServerName = GetServerNameFromUNCPath(strFolderPath)
            If IsResourceReport = False Then
                AssignedServerName = strServerName
            Else
                AssignedServerName = "\\" & strServerName
            End If

            objAcl = Directory.GetAccessControl(strFolderPath)
            ' Both explicit and inherited rules are returned, with identities as SIDs so
            ' TranslateAccountSid can resolve them against the folder's server.
            objAuthRules = objAcl.GetAccessRules(True, True, GetType(SecurityIdentifier))
            ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(strFolderPath), String.Empty, False)
            ''Lookup corresponding sharename for folder 
            strPassedinShareNamefromArray = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            strPassedinShareNamefromArray = Path.GetFileName(strPassedinShareNamefromArray)

            For Each oShare In objAuthRules
                TranslateAccountSid(CType(oShare.IdentityReference, SecurityIdentifier), strServerName, strAccountName, strEntryType)
                ' The flag is reset before each rule so that a multi-right result from the
                ' previous rule cannot leak into this one.
                blnIsMultiPermissions = False
                ' When the mask maps to several rights, strPermissionList receives their names
                ' separated by "#" and the flag is set.
                strStatus = InterpretAccessMaskBasicRights(oShare.FileSystemRights, blnIsMultiPermissions, strPermissionList)
                If blnIsMultiPermissions = False Then
                    strUserPermissions = strStatus
                Else
                    Dim marrPermissionsToUse() As String = Split(strPermissionList, "#")
                    For Each strPermissions As String In marrPermissionsToUse
                        objSb = New StringBuilder
                        objSb = objSb.Append(strPermissions)
                    Next
                    strUserPermissions = strUserPermissions.ToString

                End If
                ' The apply-to text is derived from the rule's inheritance and propagation flags,
                ' relative to this folder.
                strApplyTo = GetApplyTo(oShare.InheritanceFlags, oShare.PropagationFlags, strFolderPath)
                If oShare.IsInherited Then
                    strInherited = YES
                Else
                    strInherited = NO
                End If
                If oShare.AccessControlType = AccessControlType.Allow Then
                    strType = ALLOW_ONLY
                Else
                    strType = DENY_ONLY
                End If
                ' "Alias" and "Group" entries are both treated as groups. Entry types other than
                ' the three listed here do not take the group branch below.
                If strEntryType = "Alias" Or strEntryType = "Group" Then
                    strObjectType = "Group"
                    objObjectType = SELLETOCommon.mGlob.ObjectType.Group
                ElseIf strEntryType = "User" Then
                    strObjectType = "User"
                    objObjectType = SELLETOCommon.mGlob.ObjectType.User
                ElseIf strEntryType = "Well Known Sid" Then
                    strObjectType = "Well Known Sid"
                    objObjectType = SELLETOCommon.mGlob.ObjectType.WellKnownSid
                Else
                    objObjectType = Nothing
                End If
                ' Cancellation is checked once per rule. Any non-blank text sets g_blnCancel and
                ' returns at once, so the remaining rules of this folder are not written and the
                ' outer loops stop.
                If Not g_txtCancel Is Nothing Then
                    If Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                        g_blnCancel = True
                        Return
                    End If
                End If
                ' Groups, except the unknown-account marker, get no row of their own here. Their
                ' members are looked up and stored by the membership methods.
                If (objObjectType = SELLETOCommon.mGlob.ObjectType.Group) And (strAccountName <> UNKNOWN_ACCOUNT) Then
                    mcolMemberShipInfo.Clear()
                    m_SessionSb.Length = 0
                    ShowStatus(mstrCurrentFolderPath, objObjectType, String.Empty, True)

                    mcolMemberShipInfo = GetMemberShipInformationForNestedGroups(objObjectType, strAccountName, AssignedServerName, strShareName, strFolderName, strFolderPath, strUserPermissions, strInherited, strApplyTo)
                ElseIf Not blnIsMultiPermissions Then
                    StoreBasicFolderSecurityForNestedGroups(g_strFolderSecurityTable, AssignedServerName, strPassedinShareNamefromArray, strFolderName, strFolderPath, strAccountName, strStatus, strInherited, strApplyTo, "", "", "", "Explicitly assigned")
                ElseIf blnIsMultiPermissions Then
                    ' Several rights give one row each. For example, "Read#Write#" splits into
                    ' "Read", "Write" and "", which gives two rows because the empty piece is
                    ' skipped.
                    Dim arrPermissions() As String = Split(strPermissionList, "#")
                    For Each strInheritingObjectName As String In arrPermissions
                        If Not String.IsNullOrEmpty(strInheritingObjectName) Then
                            StoreBasicFolderSecurityForNestedGroups(g_strFolderSecurityTable, AssignedServerName, strPassedinShareNamefromArray, strFolderName, strFolderPath, strAccountName, strInheritingObjectName, strInherited, strApplyTo, "", "", "", "Explicitly assigned")
                        End If
                    Next

                End If

            Next
        Catch ex As Exception
            ' The loop is inside the Try, so an exception on one rule also drops all the rules
            ' after it for this folder.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "ProcessUserAndGroupsFromAceListWithNestedGroupMembers")
        Finally
            objAcl = Nothing
            objAuthRules = Nothing
            strEntryType = Nothing
            strAccountName = Nothing
            strServerName = Nothing
            strPermissionList = Nothing
            strStatus = Nothing
            strDomain = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Walks parallel arrays that share one index: folder path, enumerate flag, sub-folder level
    ''' and domain. The two table names are put into globals that the store methods use.
    ''' </summary>
    Public Sub GetSharesPermissionsForFoldersForNestedGroupMembers(ByVal varShareFoldersList() As Object, ByVal varEnumShareFolderslevel() As Object, ByVal varSubFolderlevelList() As Object, ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList() As Object)
        Dim strCurrentServerName As String = String.Empty
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow

            g_strMainTable = strTableName1
            g_strFolderSecurityTable = strTableName2
            ' The loop runs to one below the upper bound. With an upper bound of 3, rows 0, 1 and
            ' 2 are processed and row 3 is not.
            For lngrows = 0 To varShareFoldersList.GetUpperBound(0) - 1
                ' Cancellation is checked before each share root, so a cancel raised deep in one
                ' root ends the whole run once control returns here.
                If g_blnCancel = True Then
                    Exit For
                End If
                strCurrentServerName = GetServerNameFromUNCPath(varShareFoldersList(lngrows))
                GetListedSubFolderPermissionsForNestedGroups(strCurrentServerName, varShareFoldersList(lngrows), varEnumShareFolderslevel(lngrows), varSubFolderlevelList(lngrows), blnHideIdenticalPermissons, varShareDomainList(lngrows))
            Next
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSharePermissionsForFolders")
        End Try
    End Sub
    ''' <summary>
    ''' Prepares the domain context and connection for one share root, processes the root, then
    ''' processes its sub-folders, either by traversal or from a list limited to a depth.
    ''' </summary>
    Private Sub GetListedSubFolderPermissionsForNestedGroups(ByVal strCurrentServerName As String, ByVal strShareFolderPath As String, ByVal blnEnumeratesubfolderlevel As Boolean, _
    ByVal lngSubFolderLevel As Long, ByVal blnHidePermissions As Boolean, ByVal strDomainName As String)
        Dim blnIsConnection As Boolean
        Dim blnIsConnectionNeeded As Boolean
        Dim blnSameDomaininThread As Boolean
        Dim objConnectionStatus As mDeclarations.ConMGRConnectionStatus
        Dim ConMngrAsInfoInstance As Object
        Dim objConnectedUser As Object
        Dim obJcollectionOfFoldersNames As New List(Of String)
        Dim objReturn As Object
        Dim objConnectionResult As Object = Nothing
        blnIsConnection = False
        objConnectedUser = Nothing
        ConMngrAsInfoInstance = Nothing
        blnSameDomaininThread = False
        Dim strNames() As String
        Dim mcolUserProperty As Object
        Dim strSubFolder As String
        Try
            ' Every later method compares against this root path and takes the share name from it,
            ' so it must be set before any folder is processed.
            mstrCurrentFolderPath = strShareFolderPath
            ' The new domain is compared with the one left by the previous root before it is
            ' overwritten. When they match, the domain controller lookup is skipped and the
            ' previous AssignedDomainController is reused.
            If Not String.IsNullOrEmpty(AssignedDomainName) Then
                If String.Equals(strDomainName, AssignedDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                    blnSameDomaininThread = True
                End If
            End If

            AssignedDomainName = strDomainName
            ' Credentials are always cleared, even for the same domain, so they are fetched again
            ' below.
            mstrCurrentUserName = String.Empty
            mstrCurrentUsersPassword = String.Empty
            If Not String.IsNullOrEmpty(strDomainName) AndAlso Not blnSameDomaininThread Then '  For Different Domains
                strNames = strDomainName.Split("\"c)
                AssignedDomainName = strDomainName

                mstrCurrentUserName = String.Empty
                mstrCurrentUsersPassword = String.Empty
                ' The "\\" prefix is removed from the controller name. If no controller is found
                ' the failure is only logged, and collection carries on without one.
                AssignedDomainController = SELLETOCommon.Utilities.GetDCName(strCurrentServerName, strDomainName)
                AssignedDomainController = AssignedDomainController.Replace("\\", "").Trim()

                If AssignedDomainController = "" Then
                    SELLETOCommon.mGlob.WriteToLog(0, "Unable to find domain controller.The reported information may be incorrect", "Built-in Reports", "FindSubFolderPermissions")
                End If
            End If
            objConnectionStatus = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            blnIsConnection = True
            ' Interactive runs try the stored credentials for the domain first. Only when the
            ' account has no rights and no credentials were found is the connection manager asked.
            If IsInteractive = "Y" Then
                If Not String.IsNullOrEmpty(AssignedDomainName) Then
                    SELLETOCommon.ADConnectionManager.GetUserNamePasswordForDomain(AssignedDomainName, Me.mstrCurrentUserName, Me.mstrCurrentUsersPassword)
                End If
                ' And is not short-circuit, so HasRights is called even when credentials were
                ' found.
                If Not HasRights() And String.IsNullOrEmpty(mstrCurrentUserName) And String.IsNullOrEmpty(mstrCurrentUsersPassword) Then
                    objReturn = g_ConnectionManager.GetConnectionStatus(AssignedDomainName)
                    mcolUserProperty = Nothing
                    If g_ConnectionManager.GetConnectionObject(AssignedDomainName, mcolUserProperty) Then
                        mstrCurrentUserName = CStr(mcolUserProperty.GetInfo(mDeclarations.ConMGRProperty.ConMGRPropertyUserName))
                        mstrCurrentUsersPassword = CStr(mcolUserProperty.GetInfo(mDeclarations.ConMGRProperty.ConMGRPropertyPassword))
                        mcolUserProperty = Nothing
                    End If
                    ' A cancelled login skips the connection attempt, and mblnIsConnected keeps
                    ' its previous value.
                    If Not (objReturn = mDeclarations.ConMGRProperty.ConMGRPropertyLoginCanceled) Then
                        mblnIsConnected = mFunctions.ConnectToComputer(g_ConnectionManager, AssignedDomainName, AssignedDomainController, "root\cimv2", mstrCurrentUserName, mstrCurrentUsersPassword, objConnectedUser, blnIsConnection, MainWindowHandle, objConnectionStatus, blnIsConnectionNeeded, objConnectionResult)

                        ' When ConnectToComputer reports that a connection was needed, the
                        ' credentials it set up are read back from the connection manager.
                        If blnIsConnectionNeeded Then
                            If g_ConnectionManager.GetConnectionObject(AssignedDomainName, ConMngrAsInfoInstance) Then
                                mstrCurrentUserName = ConMngrAsInfoInstance.GetInfo(mDeclarations.ConMGRProperty.ConMGRPropertyUserName)
                                mstrCurrentUsersPassword = ConMngrAsInfoInstance.GetInfo(mDeclarations.ConMGRProperty.ConMGRPropertyPassword)
                                ConMngrAsInfoInstance = Nothing
                            End If
                        End If

                    End If

                Else
                    mblnIsConnected = True
                End If
            Else
                ' Non-interactive runs make no connection attempt. They only record whether the
                ' current account has rights.
                mblnHasAccessRights = HasRights()
            End If

            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)
            ' The root is always processed first, before any of its sub-folders.
            FindSubFolderPermissionsForNestedGroups(strCurrentServerName, mstrCurrentFolderPath, blnHidePermissions, strDomainName)
            ' A level of 0 hands sub-folder handling to TraverseDirectoryForNestedGroups, which is
            ' controlled by the enumerate flag, and the method ends there.
            If lngSubFolderLevel = 0 Then
                TraverseDirectoryForNestedGroups(blnEnumeratesubfolderlevel, mstrCurrentFolderPath, strCurrentServerName, blnHidePermissions)
                Return
            End If
            ' For a level other than 0, the folder list is filled up to that level. The root is
            ' skipped in the loop because it was already written, using a case-sensitive
            ' comparison.
            FindSubFolderPermissions(strShareFolderPath, lngSubFolderLevel, obJcollectionOfFoldersNames)
            For Each strSubFolder In obJcollectionOfFoldersNames
                ShowStatus(mstrCurrentFolderPath, Path.GetFileName(strSubFolder), "", False)
                If Not String.Equals(strSubFolder, mstrCurrentFolderPath) Then
                    FindSubFolderPermissionsForNestedGroups(strCurrentServerName, strSubFolder, blnHidePermissions, strDomainName)
                End If
            Next

        Catch ex As Exception
            ' Error 5 is logged with an access-denied message. Every other error is logged with
            ' its own description.
            If Err.Number = 5 Then
                SELLETOCommon.mGlob.WriteToLog(Err.Number, "Acess is denied", "Built-in Reports", "GetListedSubFolderPermissions")
            Else
                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetListedSubFolderPermissions")
            End If
        Finally
        End Try

    End Sub
    ''' <summary>
    ''' Writes the folder-level row for one folder. Its access rules are expanded only when the
    ''' folder's ACL differs from its parent's.
    ''' </summary>
    Private Sub FindSubFolderPermissionsForNestedGroups(ByVal strCurrentServerName As String, ByVal strShareFolderPath As String, ByVal blnHidePermissions As Boolean, ByVal strDomainName As String)
        Dim objAuthRules As AuthorizationRuleCollection
        Dim objAcl As DirectorySecurity = Nothing
        objAuthRules = Nothing
        Dim strOwnerName As String
        Dim strAccountName As String
        Dim strFolderOwner As String
        Dim strInherited As String
        Dim strFolderName As String
        Dim strShare As String = String.Empty
        Dim strShareFolderName As String = String.Empty
        strFolderName = String.Empty
        Dim strApplyTo As String
        Dim strFolderPermissions As String = String.Empty
        strInherited = String.Empty
        strAccountName = String.Empty
        strOwnerName = String.Empty
        strApplyTo = String.Empty
        strFolderOwner = String.Empty
        Try
            ' Reading the ACL comes first, so if GetAccessControl throws, nothing is written for
            ' this folder.
            objAcl = Directory.GetAccessControl(strShareFolderPath)
            objAuthRules = objAcl.GetAccessRules(True, True, GetType(SecurityIdentifier))
            ' The owner is resolved against the folder's server and passed on to the folder row
            ' and the rule processing.
            GetOwnerName(objAcl, strCurrentServerName, strFolderOwner)

            ' As with the rules, the share name is taken from the root path, so sub-folders are
            ' reported under their root's share.
            strShareFolderName = GetShareFolderNameFromUNCPath(mstrCurrentFolderPath)
            strShareFolderName = Path.GetFileName(strShareFolderName)
            ' The root and a sub-folder both take the last path segment as the folder name. They
            ' differ only in how strShare is built.
            If String.Equals(mstrCurrentFolderPath, strShareFolderPath) Then
                strShare = mstrCurrentFolderPath
                strFolderName = GetShareFolderNameFromUNCPath(strShareFolderPath)
                strFolderName = System.IO.Path.GetFileName(strFolderName)
            Else
                strShare = GetShareFolderNameFromUNCPath(strShareFolderPath)
                strShare = System.IO.Path.GetDirectoryName(strShare)
                strShare = "\\" & strShare

                strFolderName = GetShareFolderNameFromUNCPath(strShareFolderPath)
                strFolderName = Path.GetFileName(strFolderName)

            End If

            ' A folder with its own permissions gets one row per rule, but only when
            ' StoreBasicFolderProperties returns True; otherwise nothing is written for it. A
            ' folder that matches its parent gets a single "Same as parent" row, unless identical
            ' permissions are hidden.
            If Not IsEqualACE(strShareFolderPath) Then
                ' The folder row is written with the owner and an empty permissions column, and
                ' the rule rows follow only when that write reports success.
                If StoreBasicFolderProperties(MainTable, strCurrentServerName, strShareFolderName, strFolderName, strShareFolderPath, strFolderOwner, "", "") Then
                    ProcessUserAndGroupsFromAceListWithNestedGroupMembers(strShareFolderName, strFolderName, strShareFolderPath, strCurrentServerName, strFolderOwner)
                    Return
                End If

            ElseIf blnHidePermissions = False Then
                ''Write Parent folder permissions Only for folders have permissions

                strOwnerName = SAME_AS_PARENT
                ' The same-as-parent marker fills both the permissions and the owner columns, with
                ' inherited set to YES. The account and apply-to columns stay empty.
                strFolderPermissions = SAME_AS_PARENT
                strInherited = YES
                StoreBasicFolderProperties(MainTable, strCurrentServerName, strShareFolderName, strFolderName, strShareFolderPath, strFolderOwner, "", strFolderPermissions)
                ' Resource reports write this row with StoreBasicFolderSecurity, and other reports
                ' use the nested-groups variant with the same arguments.
                If Not IsResourceReport Then
                    StoreBasicFolderSecurityForNestedGroups(g_strFolderSecurityTable, strCurrentServerName, strShareFolderName, strFolderName, strShareFolderPath, strFolderPermissions, strOwnerName, strInherited, strAccountName, strApplyTo, "", "", "")

                Else
                    StoreBasicFolderSecurity(g_strFolderSecurityTable, strCurrentServerName, strShareFolderName, strFolderName, strShareFolderPath, strFolderPermissions, strOwnerName, strInherited, strAccountName, strApplyTo, "", "", "")

                End If
            End If
        Catch ex As Exception
            If Err.Number = 5 Then
                SELLETOCommon.mGlob.WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "GetFolderObjectPermissions")
            Else
                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetFolderObjectPermissions")
            End If

        Finally
            objAcl = Nothing
            objAuthRules = Nothing
            strShare = Nothing
            strFolderName = Nothing
            strOwnerName = Nothing
            strAccountName = Nothing
            strInherited = Nothing
            strFolderPermissions = Nothing
        End Try


    End Sub
    ''' <summary>
    ''' Expands a group found on an ACL into its members. Domain groups are resolved against a
    ''' domain controller and local groups against the server, and the group name is passed as the
    ''' parent so that member rows name it.
    ''' </summary>
    Public Function GetMemberShipInformationForNestedGroups(ByVal objType As SELLETOCommon.mGlob.ObjectType, ByVal strObjectName As String, ByVal strServerName As String, ByVal ShareName As String, _
ByVal ShareFolderName As String, ByVal ShareFolderPath As String, ByVal Permissions As String, ByVal Inherited As String, ByVal ApplyTo As String) As List(Of String)
        Dim mcolMemberCollection As List(Of String)
        Dim mcoldatas As New List(Of String)
        Dim mstrParentObject As String = String.Empty
        mcolMemberCollection = New List(Of String)
        Try
            ' Only groups are expanded. Any other object type returns without calling either
            ' lookup.
            If objType = SELLETOCommon.mGlob.ObjectType.Group Then
                mstrParentObject = strObjectName
                If IsLocalGroupForMembership(strObjectName) = False Then

                    ' The members are gathered in mcolMemberCollection and stored by the callee,
                    ' together with the folder, permission, inherited and apply-to values passed
                    ' in.
                    GetMembershipForGroupFromDCForNestedGroups(strObjectName, strServerName, ShareName, _
                                   ShareFolderName, ShareFolderPath, Permissions, Inherited, ApplyTo, mstrParentObject, mcolMemberCollection)
                Else
                    GetLocalCustomGroupMemberhipForNestedGroups(strServerName, strObjectName, ShareName, _
                                   ShareFolderName, ShareFolderPath, Permissions, Inherited, ApplyTo, mstrParentObject, mcolMemberCollection)
                End If


            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetMemberShipInformationForNestedGroups")
        End Try
        Return mcoldatas
    End Function
    ''' <summary>
    ''' Lists names for a local group on a server by reading fixed-size records from a Net API
    ''' buffer. Duplicate names are dropped, and errors are logged and leave the list as collected
    ''' so far.
    ''' </summary>
    Public Function GetBultinGroupMembersForNestedGroups(ByVal strServername As String, ByVal strLocalGroupName As String) As List(Of String)

        Dim num_entries As Integer
        Dim total_entries As Integer
        Dim bufptr As IntPtr = Nothing
        Dim blnIsMembersFound As Boolean
        Dim objGroupUserinfo As LOCALGROUP_USERS_INFO_0
        Dim lstStoreLocalUsers As List(Of String)
        Dim totalGroupscount As Integer = 0
        blnIsMembersFound = False
        lstStoreLocalUsers = New List(Of String)
        Dim returnValue As Integer
        Dim i As Integer
        Dim current_position As IntPtr
        Dim j As Integer
        Dim next_position As IntPtr
        Try
            ''Changing to work on 64 bit for local usergroup enumeration
            Dim resumed_entries As Integer = 0
            ' The buffer size passed to both API calls is 1024.
            Dim max_buffer_size As Integer = 1024
            Dim curr_read As Integer = 0
            returnValue = SELLETOCommon.Utilities.NetLocalGroupGetMembers(strServername, strLocalGroupName, resumed_entries, bufptr, max_buffer_size, num_entries, total_entries, curr_read)
            ' A return of 5 is treated as access denied. Reading continues only if the session
            ' check passes and registry access on the server is allowed. Otherwise an empty list
            ' is returned.
            If returnValue = 5 Then 'If it is access denied Then
                If Not mFunctions.CheckSessionStatus(strServername, IsInteractive) Then
                    Return lstStoreLocalUsers
                End If
                curr_read = 0
                If mFunctions.IsRegistryAccessAllowed(strServername, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", curr_read) Then
                    ' A return value of 0 means the buffer holds num_entries records to read.
                    returnValue = NetUserGetLocalGroups(strServername, strLocalGroupName, 0, 1, bufptr, 1024, num_entries, total_entries)
                    If returnValue = 0 Then 'If return value is equal to 0, then data is available to read
                        For i = 0 To num_entries - 1
                            ' Each record sits at the buffer start plus the running offset, which
                            ' grows by one record size each time, so record i is read at i times
                            ' Marshal.SizeOf. Int64 arithmetic keeps the address correct on 64-bit
                            ' processes.
                            current_position = New IntPtr(bufptr.ToInt64 + totalGroupscount)
                            Dim groupInfo As Object = Marshal.PtrToStructure(current_position, GetType(LOCALGROUP_USERS_INFO_0))
                            objGroupUserinfo = CType(groupInfo, LOCALGROUP_USERS_INFO_0)
                            totalGroupscount = totalGroupscount + Marshal.SizeOf(GetType(LOCALGROUP_USERS_INFO_0))
                            ' A name already in the list is not added again.
                            If Not lstStoreLocalUsers.Contains(objGroupUserinfo.GroupName) Then
                                lstStoreLocalUsers.Add(objGroupUserinfo.GroupName)
                            End If
                        Next

                        ' The buffer is freed only after a successful read, once all the records
                        ' have been copied into managed strings.
                        NetApiBufferFree(bufptr)
                    End If
                End If
            Else
                ' Any return other than 5, including success of the first call, goes on to the
                ' same enumeration without the session and registry checks.
                returnValue = NetUserGetLocalGroups(strServername, strLocalGroupName, 0, 1, bufptr, 1024, num_entries, total_entries)
                If returnValue = 0 Then 'If return value is equal to 0, then data is available to read
                    For j = 0 To num_entries - 1
                        next_position = New IntPtr(bufptr.ToInt64 + totalGroupscount)
                        Dim groupInfo As Object = Marshal.PtrToStructure(next_position, GetType(LOCALGROUP_USERS_INFO_0))
                        objGroupUserinfo = CType(groupInfo, LOCALGROUP_USERS_INFO_0)
                        totalGroupscount = totalGroupscount + Marshal.SizeOf(GetType(LOCALGROUP_USERS_INFO_0))
                        If Not lstStoreLocalUsers.Contains(objGroupUserinfo.GroupName) Then
                            lstStoreLocalUsers.Add(objGroupUserinfo.GroupName)
                        End If
                    Next

                    NetApiBufferFree(bufptr)

                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetBultinGroupMembersForNestedGroups")
        End Try

        ' The list can be empty when access is refused, when a call fails or when the group has no
        ' entries.
        Return lstStoreLocalUsers
    End Function

End Class
