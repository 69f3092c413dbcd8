Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon
Imports ARKWECommon.Utilities

Namespace NorbeVo
''' <summary>
''' Dialog that edits one share scan profile. Each list view item is keyed by the lowercased UNC
''' path, shows the path as entered, and carries the resolved domain name, possibly empty, in Tag.
''' Only Text and Tag are saved.
''' </summary>
Public Class frmShareProfile

    Public Const MODULE_NAME As String = "frmShareProfile"
    ''' <summary>
    ''' Keyed by LCase of the share path, the same keys as the list view. Removing a list item does
    ''' not remove its entry here, and saving reads only the list view.
    ''' </summary>
    Dim mcolSharesToScan As New Collection
    ''' <summary>
    ''' Set from the file dialog and read by Prepare while the processing dialog is shown.
    ''' </summary>
    Dim mstrFilePath As String
    Private WithEvents mobjProcessingDialog As ProcessingDialog
    Private mobjShareInfo As ShareProfileInfo

    ''' <summary>
    ''' Must be assigned, by this property or the constructor taking a profile, before the form
    ''' loads. Load reads OperationMode, ProfileName and ShareDomWrapper; cmdOK_Click reads
    ''' DatabasePath and ErrorLogFile and writes ProfileName back.
    ''' </summary>
    Public Property ShareInfo() As ShareProfileInfo
        Get
            Return mobjShareInfo
        End Get
        Set(ByVal value As ShareProfileInfo)
            mobjShareInfo = value
        End Set
    End Property

    ''' <summary>
    ''' This event is fired when the user clicks on add button.
    ''' The UNC path put in by the user is added to the list box collection.
    ''' If the path specified is for a server based path then
    ''' we add it according to to its path type.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddFolder.Click
        On Error GoTo ErrorHandler
        Dim strComputerName As String = ""
        Dim strDomainName As String = ""
        Dim strSanAMAccountname As String = ""
        Dim strErr As String
        Dim strListItemName As String
        Dim varErrorInfo As Object = Nothing
        strErr = ""
        strListItemName = Trim(txtFolderPath.Text)

        ' Only one trailing backslash is dropped, so "\\srv\share\" becomes "\\srv\share" and
        ' matches an existing key. "\\srv\share\\" keeps one and is rejected by IsValidUNCPath.
        If Strings.Right(strListItemName, 1) = "\" Then
            strListItemName = Mid(strListItemName, 1, Len(strListItemName) - 1)
        End If

        'Check for a valid UNC Path//computer\share
        If Not IsValidUNCPath(strListItemName) Then
            MsgBox("The share/folder UNC path is incorrect.", MsgBoxStyle.Exclamation, "ARKWE")
            Exit Sub
        End If

        'Validate for duplicate entry in the listbox
        If ListItemPresent(lvwFolders, strListItemName) Then
            MsgBox("The specified share/folder UNC path already exists in the list.", MsgBoxStyle.Exclamation, "ARKWE")
            Exit Sub
        End If

        ' When GB_FullVersion is False, the path is accepted only if the domain lookup succeeds
        ' with a non-empty name. When it is True, a failed lookup still adds the path, with an
        ' empty domain.
        If Not GB_FullVersion Then
            If GetComputerNameFromUncPath(strListItemName, strComputerName) Then
                'Get the domain name corresponding to the computer in the UNC path
                If GetComputerDomainName(strComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, strDomainName, strSanAMAccountname, varErrorInfo) Then
                    ' Case True has no statements, so a non-empty domain falls through to the add
                    ' below.
                    Select Case Not ISEmpty(strDomainName)
                        Case True
                        Case Else
                            MsgBox("Unable to determine the domain to which the computer belongs.", MsgBoxStyle.Exclamation, "ARKWE")
                            Exit Sub
                    End Select
                Else
                    strErr = "An unknown error occurred."
                    If Not IsNothing(varErrorInfo) Then
                        ' varErrorInfo is set only on failure, as a two-element array whose index
                        ' 1 holds the description.
                        strErr = varErrorInfo(1)
                        varErrorInfo = Nothing
                    End If
                    MsgBox("Unable to determine domain name to which the computer belongs." & vbCrLf & vbCrLf & _
                        "The following error occurred while connecting to " & Trim(strComputerName) & ":" & vbCrLf & strErr, MsgBoxStyle.Exclamation, "ARKWE")
                    Exit Sub
                End If
            End If
        End If

        'Get the server name part from UNC Path
        GetComputerNameFromUncPath(strListItemName, strComputerName)

        ' The Boolean result is ignored; only the two returned names decide below whether the
        ' domain is stored. When GB_FullVersion is False, this repeats the lookup already done
        ' above.
        Call GetComputerDomainName(strComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, strDomainName, strSanAMAccountname, varErrorInfo)

        ' The domain goes into the item's Tag only when both the domain and the account name came
        ' back non-empty. Otherwise the path is kept with an empty domain, and that empty value is
        ' what gets saved.
        If Not ISEmpty(strDomainName) And Not ISEmpty(strSanAMAccountname) Then
            Dim strDomainComp As String = String.Empty
            strDomainComp = "D" & strDomainName & "\" & strSanAMAccountname
            AddCollectedSharedFolderToListview(lvwFolders, strListItemName, mcolSharesToScan, strDomainName)
        Else
            AddCollectedSharedFolderToListview(lvwFolders, strListItemName, mcolSharesToScan, "")
        End If
        ' Items(key) returns Nothing when the add above did not happen. Setting Checked then
        ' raises, control jumps to ErrorHandler, and the typed path stays in the box.
        lvwFolders.Items(LCase(strListItemName)).Checked = True

        cmdRemove.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)
        cmdOK.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)

        txtFolderPath.Text = vbNullString
        If Not IsNothing(varErrorInfo) Then varErrorInfo = Nothing
        Exit Sub

ErrorHandler:
        ' Errors here are only logged; the user gets no message.
        Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdAddFolder_Click")
    End Sub

    ''' <summary>
    ''' This function validates the UNC Path supplied by user for correctness.
    ''' </summary>
    ''' <param name="strUncpath">UNC Path</param>
    ''' <returns>True if UNC path is valid</returns>
    ''' <remarks></remarks>
    Public Function IsValidUNCPath(ByRef strUncpath As String) As Boolean
        ' "\\srv\share" and "\\srv\share\sub" pass. "\\srv" fails for having no backslash after
        ' the server name, "\\srv\share\" for its trailing backslash, and "\\\srv\share" because
        ' Occurs finds "\\" twice. Both cmdAddFolder_Click and the import strip one trailing
        ' backslash before calling this. The argument is ByRef but is never changed.
        IsValidUNCPath = False

        If ISEmpty(strUncpath) Then Exit Function

        'UNC Path must begin with 2 *BackSlash characters
        If Strings.Left(strUncpath, 2) <> "\\" Then Exit Function

        'UNC Path must not end with backslashes
        If Strings.Right(strUncpath, 1) = "\" Then Exit Function

        'This function is intended to validate UNC path throughout the product
        'and is also used for checking UNC paths provided for uploading groups' details,
        'in which case the group name part also gets appended with the UNC path by the user
        'hence to avoid that part of the path throwing an error, we are consandring it as valid UNc path
        If Occurs(strUncpath, "\\") > 1 Then Exit Function
        ' InStr returns a 1-based position or 0, so any non-zero position counts as True and
        ' rejects the path.
        If InStr(strUncpath, "/") Then Exit Function
        If InStr(strUncpath, "[") Then Exit Function
        If InStr(strUncpath, "]") Then Exit Function
        If InStr(strUncpath, ":") Then Exit Function
        If InStr(strUncpath, "|") Then Exit Function
        If InStr(strUncpath, "<") Then Exit Function
        If InStr(strUncpath, ">") Then Exit Function
        If InStr(strUncpath, "+") Then Exit Function
        If InStr(strUncpath, ";") Then Exit Function
        If InStr(strUncpath, ",") Then Exit Function
        If InStr(strUncpath, "?") Then Exit Function
        If InStr(strUncpath, "*") Then Exit Function
        If InStr(strUncpath, "=") Then Exit Function

        ' Searching from position 3 skips the leading "\\". A hit proves a share part follows the
        ' server name, which GetComputerNameFromUncPath relies on.
        If InStr(3, strUncpath, "\") = 0 Then
            'Exit false function if the UNC path specified is of Server only (ie. \\server)
            Exit Function
        End If

        IsValidUNCPath = True
    End Function

    ''' <summary>
    ''' This function checks if the specified item is already present in the collection.
    ''' </summary>
    ''' <param name="objListView">Listview</param>
    ''' <param name="strAccountName">Value to look for</param>
    ''' <returns>true if value exists in the collection</returns>
    ''' <remarks></remarks>
    Public Function ListItemPresent(ByRef objListView As ListView, ByRef strAccountName As String) As Boolean
        ' The string indexer of Items returns Nothing for a missing key, so a miss leaves the
        ' result False. The match is case-insensitive only because every item is added under LCase
        ' of its path.
        On Error Resume Next
        Dim objListViewItem As ListViewItem

        ListItemPresent = False

        If ISEmpty(strAccountName) Then Exit Function

        Err.Clear()

        objListViewItem = objListView.Items(LCase(strAccountName))

        If (Err.Number = 0) And Not objListViewItem Is Nothing Then
            ListItemPresent = True
        End If

    End Function

    ''' <summary>
    ''' This function extracts the computer name part from the UNC Path.
    ''' </summary>
    ''' <param name="strUncpath">UNC Path</param>
    ''' <param name="strComputerName">Computer name gets returned here.</param>
    ''' <returns>True if the computer name was found</returns>
    ''' <remarks></remarks>
    Public Function GetComputerNameFromUncPath(ByVal strUncpath As String, ByRef strComputerName As String) As Boolean
        ' Example: in "\\srv01\share" the backslash after the server is at 8, and Mid(path, 3, 5)
        ' gives "srv01". With no backslash after position 3, the function returns False and leaves
        ' strComputerName unchanged. A position above 32767 overflows the Int16 and ends in
        ' ErrorHandler.
        On Error GoTo ErrorHandler
        Dim shntFirstSlashPos As Int16

        GetComputerNameFromUncPath = False

        shntFirstSlashPos = InStr(3, strUncpath, "\")

        If shntFirstSlashPos > 0 Then
            strComputerName = Mid(strUncpath, 3, shntFirstSlashPos - 3)
            GetComputerNameFromUncPath = True
        End If

CleanupAndExit:
        Exit Function

ErrorHandler:
        Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetComputerNameFromUncPath")
        GetComputerNameFromUncPath = False
        Resume CleanupAndExit
    End Function

    ''' <summary>
    ''' This function gets domain name that the computer belongs to.
    ''' </summary>
    ''' <param name="strComputerName">Computer (Exchange/AD) to connect to.</param>
    ''' <param name="strUserName">User Name to run the query under.</param>
    ''' <param name="strPassword">Password corresponding to the user.</param>
    ''' <param name="blnShowConnectAsDlg">Whether to show dialog to find resource on systems without Active Directory
    ''' or if the current connected user does not have access to the ADS API.</param>
    ''' <param name="lngHandletoWindow">Handle to parent window.</param>
    ''' <param name="strNetbiosDomainName">(optional) Netbios domain name of the computer gets returned here.</param>
    ''' <param name="strNetbiosComputerName">(optional) Netbios computer of the CPu name gets returned here.</param>
    ''' <param name="varErrorInfo">(optional) If function fails, varErrorInfo(1) has the error information.</param>
    ''' <returns>True on success else false.</returns>
    ''' <remarks></remarks>
    Public Function GetComputerDomainName(ByVal strComputerName As String, _
                                                ByVal strUserName As String, _
                                                ByVal strPassword As String, _
                                                ByVal blnShowConnectAsDlg As Boolean, _
                                                ByVal lngHandletoWindow As Integer, _
                                                ByRef strNetbiosDomainName As String, _
                                                ByRef strNetbiosComputerName As String, _
                                                ByRef varErrorInfo As Object) As Boolean
        ' A non-zero code from GetNetBiosNameEX is a failure. In that case varErrorInfo becomes a
        ' two-element array, code at 0 and description at 1, and the failure is logged. On success
        ' varErrorInfo is left as passed in, which is why callers test IsNothing before reading
        ' index 1.
        On Error GoTo ErrHandler
        Dim lngErrCode As Integer, objTemp
        Dim strErrDescription As String = ""

        lngErrCode = GetNetBiosNameEX(lngHandletoWindow, strComputerName, strUserName, strPassword, blnShowConnectAsDlg, strNetbiosDomainName, strNetbiosComputerName, strErrDescription)

        If lngErrCode Then
            ' -1 is given a fixed description, replacing any text returned with it.
            If lngErrCode = -1 Then strErrDescription = "An exception occurred."
            varErrorInfo = New Object(1) {}
            varErrorInfo(0) = lngErrCode
            If ISEmpty(strErrDescription) Then strErrDescription = "An unknown error occurred."
            varErrorInfo(1) = strErrDescription
            GetComputerDomainName = False
            Call mGlob.WriteToLog(lngErrCode, strErrDescription, MODULE_NAME, "GetComputerDomainName")
        Else
            GetComputerDomainName = True
        End If

CleanupAndExit:
        objTemp = Nothing
        Exit Function

ErrHandler:
        lngErrCode = Err.Number
        strErrDescription = Err.Description

        ' Same array shape as the failure branch, so callers read index 1 the same way for raised
        ' errors.
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrCode
        varErrorInfo(1) = strErrDescription
        GetComputerDomainName = False
        Call mGlob.WriteToLog(lngErrCode, strErrDescription, MODULE_NAME, "GetComputerDomainName")
        Resume CleanupAndExit
    End Function


    ''' <summary>
    ''' Adds the selected item to listview
    ''' </summary>
    ''' <param name="objListView">Listview</param>
    ''' <param name="strAccountName"></param>
    ''' <param name="colSharesToScan"></param>
    ''' <param name="strDomainName"></param>
    ''' <remarks></remarks>
    Private Sub AddCollectedSharedFolderToListview(ByRef objListView As ListView, ByRef strAccountName As String, ByRef colSharesToScan As Collection, ByVal strDomainName As String)
        ' Under Resume Next a failing line is skipped, so a failure part way through can leave an
        ' item without its sub-items or without a collection entry. This overload does not set
        ' Checked; callers that need it set it after the call.
        On Error Resume Next
        Dim objListViewItem As ListViewItem
        Dim objSharedFolderInfo As SharedFolderInfo
        Dim shntSubFolder As Int16
        Dim blnIncludeSubFolders As Boolean

        If Not objListView Is Nothing Then
            Err.Clear()
            'Check if item is not already present in the list
            objListViewItem = objListView.Items(LCase(strAccountName))
            If objListViewItem Is Nothing Then
                ' The key is LCase of the path and the text is the path as given. Tag carries the
                ' domain name that CollectShareFolders saves.
                objListViewItem = objListView.Items.Add(LCase(strAccountName), strAccountName, strDomainName)
                objListViewItem.Tag = strDomainName
                Err.Clear()
                'Store blank sub-folder file path because at Power Export we give the user option to select
                'sub-folders and these info is stored later in the list under the same LCase key
                objSharedFolderInfo = New SharedFolderInfo
                objSharedFolderInfo.SharedFolderName = strAccountName
                blnIncludeSubFolders = objSharedFolderInfo.IncludeSubFolders
                shntSubFolder = objSharedFolderInfo.SubFolderLevel
                ' Reached only for a key new to the list view. If the collection already holds the
                ' key, Add raises and Resume Next skips it, so the older entry is kept.
                colSharesToScan.Add(objSharedFolderInfo, LCase(strAccountName), Nothing, Nothing)
                objSharedFolderInfo = Nothing

                ' A freshly added item has one sub-item, its own text, so the Insert branches are
                ' the ones that run here.
                If objListViewItem.SubItems.Count > 1 Then
                    objListViewItem.SubItems(0).Text = CStr(blnIncludeSubFolders)
                Else
                    objListViewItem.SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, CStr(blnIncludeSubFolders)))
                End If

                ' A sub-folder level of 0 is shown as "All".
                If shntSubFolder = 0 Then
                    If objListViewItem.SubItems.Count > 2 Then
                        objListViewItem.SubItems(1).Text = "All"
                    Else
                        objListViewItem.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, "All"))
                    End If
                Else
                    If objListViewItem.SubItems.Count > 2 Then
                        objListViewItem.SubItems(1).Text = shntSubFolder
                    Else
                        objListViewItem.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, shntSubFolder))
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Counts matches of AStr_Search in AStr_Source, restarting one character after each hit, so
    ''' overlapping matches count. Example: Occurs("\\\srv", "\\") is 2, with matches at 1 and 2.
    ''' </summary>
    Public Function Occurs(ByVal AStr_Source As String, _
ByVal AStr_Search As String) As Int16
        Dim lintLoopPos As Int16
        Dim lintPos As Int16

        lintLoopPos = 0
        lintPos = 0
        Do
            lintPos = InStr(lintPos + 1, AStr_Source, AStr_Search)
            lintLoopPos = lintLoopPos + 1
        Loop While lintPos <> 0
        Occurs = lintLoopPos - 1
    End Function

    ''' <summary>
    ''' Sets parameters required for active directory search
    ''' and opens the search dlg.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AddServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddServer.Click
        ' Errors are ignored line by line. After OK, picked shares in the tvwEnterprise tree are
        ' added to both the list view and mcolSharesToScan.
        On Error Resume Next

        Dim objReportInfo As SearchInfo = New SearchInfo
        Dim odlgResultDlg As NorbeVo.frmEnterpriseWithShare
        Dim drDialogResult As System.Windows.Forms.DialogResult

        mGlob.IsInputAlreadyGiven = True
        objReportInfo.IsPermissionsReport = True
        objReportInfo.ReportID = "Report277"
        objReportInfo.EnableApplyToOption = False
        objReportInfo.OperationMode = True
        objReportInfo.ReportName = "Report277"
        objReportInfo.HostSelectionDescriptionType = SearchInfo.PowerExportActionEnum.SelectServers
        objReportInfo.IsSearchReport = True
        objReportInfo.EnumObjectType = CStr(1)
        'Create report output dialog
        odlgResultDlg = New NorbeVo.frmEnterpriseWithShare
        odlgResultDlg.gobjReportInfo = objReportInfo

        drDialogResult = New System.Windows.Forms.DialogResult

        'get the resultset 
        drDialogResult = odlgResultDlg.ShowDialog()

        'If the user clicks on the ok button.
        If (drDialogResult = Windows.Forms.DialogResult.OK) Then
            'get the collection of shares from the treeview
            CollectSelectedShares(odlgResultDlg.tvwEnterprise, False, True)
        End If


        'clean dialog object ref
        odlgResultDlg = Nothing

        'Update UI
        cmdRemove.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)
        cmdOK.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)

        Exit Sub
    End Sub
    ''' <summary>
    ''' A node counts as picked when its ImageKey is "checked1" and its Tag is neither "server" nor
    ''' "scanserver". blnIsCanelled False lets picked shares reach the list view; blnCollect True
    ''' also records them in mcolSharesToScan.
    ''' </summary>
    Public Sub CollectSelectedShares(ByRef trvShareFolder As TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)

        Dim strSharePath As String = String.Empty
        Dim strDomain As String = String.Empty
        Dim PresentRootNode As TreeNode
        Dim blnIncludeSubFolders As Boolean = False
        Dim shntSubFolderLevel As Integer = 0

        ' Any exception ends the walk over the remaining root nodes; what was already added stays.
        Try
            'enumerate from root node
            For Each PresentRootNode In trvShareFolder.Nodes

                'get the value of tag of the node
                If PresentRootNode IsNot Nothing And PresentRootNode.ImageKey = "checked1" And Not (PresentRootNode.Tag = "server" Or PresentRootNode.Tag = "scanserver") Then

                    strDomain = PresentRootNode.Tag

                    If blnCollect AndAlso Not String.IsNullOrEmpty(strDomain) Then
                        ' Root nodes enter mcolSharesToScan only when their tag is exactly
                        ' "#SHARE#", while the list-view add below needs a tag starting with
                        ' "*$^&@". SearchSharesSubNodes then examines the same root again under
                        ' the prefix rule.
                        If strDomain = "#SHARE#" Then
                            Dim objShareFolderInfo As SharedFolderInfo
                            objShareFolderInfo = New SharedFolderInfo
                            objShareFolderInfo.SharedFolderName = PresentRootNode.Text
                            blnIncludeSubFolders = objShareFolderInfo.IncludeSubFolders
                            shntSubFolderLevel = objShareFolderInfo.SubFolderLevel
                            If Not mcolSharesToScan.Contains(LCase(PresentRootNode.Text)) Then
                                mcolSharesToScan.Add(objShareFolderInfo, LCase(PresentRootNode.Text), Nothing)
                            End If
                            objShareFolderInfo = Nothing
                        End If
                    End If
                End If

                'we need to get Sharepath value of the user cick on sharepath
                If PresentRootNode.ImageKey = "checked1" And Not (PresentRootNode.Tag = "server" Or PresentRootNode.Tag = "scanserver") Then
                    strSharePath = PresentRootNode.Tag

                    If Not blnIsCanelled Then
                        If Not String.IsNullOrEmpty(strSharePath) Then

                            If strSharePath.StartsWith("*$^&@") Then
                                Dim trimmedpath As String = strSharePath.Replace("*$^&@", "").Trim
                                ' The domain stored with the share comes from the node's
                                ' ancestors. It is the great-grandparent's text when the
                                ' grandparent's tag is "WKC" or "DC", the parent's text when the
                                ' grandparent's text is "Domains", and the grandparent's text
                                ' otherwise.
                                If PresentRootNode.Parent.Parent.Tag = "WKC" Or PresentRootNode.Parent.Parent.Tag = "DC" Then

                                    AddCollectedSharedFolderToListview(lvwFolders, PresentRootNode.Text, PresentRootNode.Parent.Parent.Parent.Text)
                                ElseIf PresentRootNode.Parent.Parent.Text = "Domains" Then

                                    AddCollectedSharedFolderToListview(lvwFolders, PresentRootNode.Text, PresentRootNode.Parent.Text)

                                Else

                                    AddCollectedSharedFolderToListview(lvwFolders, PresentRootNode.Text, PresentRootNode.Parent.Parent.Text)

                                End If

                            End If
                        End If
                    End If
                End If
                ' Every root node is searched, picked or not, so picked shares under an unpicked
                ' root are still found.
                SearchSharesSubNodes(PresentRootNode, blnIsCanelled, blnCollect)
            Next

        Catch ex As Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectSelectedShares")
        End Try
    End Sub

    ''' <summary>
    ''' Examines PresentNode, then each direct child, then recurses into each child, so every
    ''' non-root node is examined twice: once from its parent's loop and once as PresentNode. A
    ''' share is not added twice only because mcolSharesToScan.Add is guarded by Contains and the
    ''' list-view add skips keys that already exist. Keep both guards if this walk changes.
    ''' </summary>
    Public Sub SearchSharesSubNodes(ByRef PresentNode As TreeNode, ByVal blnIsCancelled As Boolean, ByVal blnCollect As Boolean)
        Dim strSharePath As String = String.Empty
        Dim strDomain As String = String.Empty
        Dim blnIncludeSubFolders As Boolean = False
        Dim shntSubFolderLevel As Integer = 0

        ' Any exception ends this call and skips the node's remaining children. The caller's loop
        ' still goes on to the next sibling, because each recursive call catches its own errors.
        Try
            If PresentNode IsNot Nothing And PresentNode.ImageKey = "checked1" And Not (PresentNode.Tag = "server" Or PresentNode.Tag = "scanserver") Then
                strDomain = PresentNode.Tag
                If blnCollect AndAlso Not String.IsNullOrEmpty(strDomain) Then
                    If strDomain.StartsWith("*$^&@") Then
                        Dim objShareFolderInfo As SharedFolderInfo
                        objShareFolderInfo = New SharedFolderInfo
                        objShareFolderInfo.SharedFolderName = PresentNode.Text
                        blnIncludeSubFolders = objShareFolderInfo.IncludeSubFolders
                        shntSubFolderLevel = objShareFolderInfo.SubFolderLevel
                        If Not mcolSharesToScan.Contains(LCase(PresentNode.Text)) Then
                            mcolSharesToScan.Add(objShareFolderInfo, LCase(PresentNode.Text), Nothing)
                        End If
                        objShareFolderInfo = Nothing
                    End If
                End If
            End If
            'we need to get Sharepath value of the user cick on sharepath
            If PresentNode.ImageKey = "checked1" And Not (PresentNode.Tag = "server" Or PresentNode.Tag = "scanserver") Then
                strSharePath = PresentNode.Tag
            End If
            ' strSharePath stays empty unless the node is picked, so unpicked nodes add nothing to
            ' the list view.
            If Not blnIsCancelled Then
                If Not String.IsNullOrEmpty(strSharePath) Then
                    If strSharePath.StartsWith("*$^&@") Then
                        ' Same ancestor rule for the domain as in CollectSelectedShares.
                        If PresentNode.Parent.Parent.Tag = "WKC" Or PresentNode.Parent.Parent.Tag = "DC" Then
                            AddCollectedSharedFolderToListview(lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Parent.Text)
                        ElseIf PresentNode.Parent.Parent.Text = "Domains" Then
                            AddCollectedSharedFolderToListview(lvwFolders, PresentNode.Text, PresentNode.Parent.Text)
                        Else
                            AddCollectedSharedFolderToListview(lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Text)
                        End If
                    End If
                End If
            End If

            If PresentNode.Nodes.Count > 0 Then
                For Each childNode As TreeNode In PresentNode.Nodes

                    If childNode IsNot Nothing Then
                        strDomain = String.Empty
                        strDomain = childNode.Tag
                        ' Unlike the list-view add below, this records a child whose tag starts
                        ' with the marker whether or not its ImageKey is "checked1".
                        If blnCollect AndAlso Not String.IsNullOrEmpty(strDomain) Then
                            If strDomain.StartsWith("*$^&@") Then
                                Dim objShareFolderInfo As SharedFolderInfo
                                objShareFolderInfo = New SharedFolderInfo
                                objShareFolderInfo.SharedFolderName = childNode.Text
                                blnIncludeSubFolders = objShareFolderInfo.IncludeSubFolders
                                shntSubFolderLevel = objShareFolderInfo.SubFolderLevel
                                If Not mcolSharesToScan.Contains(LCase(childNode.Text)) Then
                                    mcolSharesToScan.Add(objShareFolderInfo, LCase(childNode.Text), Nothing)
                                End If
                                objShareFolderInfo = Nothing
                            End If
                        End If
                        ' Cleared so a value left from PresentNode or an earlier child cannot
                        ' carry over to an unpicked child.
                        strSharePath = String.Empty
                        If childNode.ImageKey = "checked1" And Not (childNode.Tag = "server" Or childNode.Tag = "scanserver") Then
                            strSharePath = childNode.Tag
                            If Not blnIsCancelled Then
                                If Not String.IsNullOrEmpty(strSharePath) Then

                                    If strSharePath.StartsWith("*$^&@") Then

                                        ' Same ancestor rule for the domain as in
                                        ' CollectSelectedShares.
                                        If childNode.Parent.Parent.Tag = "WKC" Or childNode.Parent.Parent.Tag = "DC" Then

                                            AddCollectedSharedFolderToListview(lvwFolders, childNode.Text, childNode.Parent.Parent.Parent.Text)

                                        ElseIf childNode.Parent.Parent.Text = "Domains" Then
                                            AddCollectedSharedFolderToListview(lvwFolders, childNode.Text, childNode.Parent.Text)

                                        Else

                                            AddCollectedSharedFolderToListview(lvwFolders, childNode.Text, childNode.Parent.Parent.Text)

                                        End If

                                    End If
                                End If
                            End If
                        End If

                    End If
                    ' This call examines childNode again, as PresentNode.
                    SearchSharesSubNodes(childNode, blnIsCancelled, blnCollect)
                Next
            End If
        Catch ex As Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SearchSharesSubNodes")
        End Try


    End Sub
    ''' <summary>
    ''' Adds the selected item to listview
    ''' </summary>
    ''' <param name="objListView">Listview</param>
    ''' <param name="strAccountName"></param>
    ''' <param name="strDomainName"></param>
    ''' <remarks></remarks>
    Private Sub AddCollectedSharedFolderToListview(ByRef objListView As ListView, ByRef strAccountName As String, ByVal strDomainName As String)
        ' Same add as the four-argument overload, but without a collection entry and with Checked
        ' set. It uses Try, so the first exception stops the remaining steps while an item already
        ' added stays in the list.
        Try

            If Not objListView Is Nothing Then
                Dim objListViewItem As ListViewItem
                Dim objSharedFolderInfo As SharedFolderInfo
                Dim shntSubFolder As Int16
                Dim blnIncludeSubFolders As Boolean

                Err.Clear()
                'Check if item is not already present in the list
                objListViewItem = objListView.Items(LCase(strAccountName))
                If objListViewItem Is Nothing Then
                    objListViewItem = objListView.Items.Add(LCase(strAccountName), strAccountName, strDomainName)
                    objListViewItem.Tag = strDomainName
                    Err.Clear()
                    'Store blank sub-folder file path because at Power Export we give the user option to select
                    'sub-folders and these info is stored later in the list under the same LCase key
                    objSharedFolderInfo = New SharedFolderInfo
                    objSharedFolderInfo.SharedFolderName = strAccountName
                    blnIncludeSubFolders = objSharedFolderInfo.IncludeSubFolders
                    shntSubFolder = objSharedFolderInfo.SubFolderLevel

                    objSharedFolderInfo = Nothing

                    If objListViewItem.SubItems.Count > 1 Then
                        objListViewItem.SubItems(0).Text = CStr(blnIncludeSubFolders)
                    Else
                        objListViewItem.SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, CStr(blnIncludeSubFolders)))
                    End If

                    If shntSubFolder = 0 Then
                        If objListViewItem.SubItems.Count > 2 Then
                            objListViewItem.SubItems(1).Text = "All"
                        Else
                            objListViewItem.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, "All"))
                        End If
                    Else
                        If objListViewItem.SubItems.Count > 2 Then
                            objListViewItem.SubItems(1).Text = shntSubFolder
                        Else
                            objListViewItem.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, shntSubFolder))
                        End If
                    End If

                    objListViewItem.Checked = True

                End If
            End If
        Catch ex As Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddCollectedSharedFolderToListview")
        End Try
    End Sub
    ''' <summary>
    ''' Must run before items are loaded, since it clears items and columns. Sorting is Ascending,
    ''' so items added later are kept in text order, the same order CollectShareFolders saves them
    ''' in.
    ''' </summary>
    Private Sub InitListView(ByRef objListView As ListView)

        objListView.Refresh()
        objListView.Sorting = Windows.Forms.SortOrder.Ascending
        objListView.Sort()
        ' With label editing off, an item's Text cannot drift from the path its lowercase key was
        ' built from, and Text is what gets saved.
        objListView.LabelEdit = False
        objListView.FullRowSelect = True
        objListView.HideSelection = False
        objListView.View = View.Details
        objListView.Items.Clear()
        objListView.Columns.Clear()

        objListView.Columns.Add("Folder Path")
        ' Only one column is created, so the sub-items holding the include-sub-folders flag and
        ' level stay on each item but are not shown. Example: the designer width of 486 gives
        ' 291.6, stored as 292 pixels.
        objListView.Columns(0).Width = Convert.ToDouble(objListView.Width * 0.6) 'Width of remaining columns will be automatically calculated

    End Sub

    Private Sub frmShareProfile_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            InitListView(lvwFolders)
            ' In modify mode the name is read-only because OK deletes and rewrites the rows stored
            ' under it. Stored shares come back with their saved domains, without a new lookup.
            If mobjShareInfo.OperationMode = BuildReports.OperationType.ModifyProfile Then
                txtProfileName.ReadOnly = True
                txtProfileName.Text = mobjShareInfo.ProfileName
                Call LoadExistingShares(mobjShareInfo.ShareDomWrapper)
            Else
                txtProfileName.ReadOnly = False
            End If
            cmdRemove.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)
        Catch ex As Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmShareProfile_Load")
        End Try

    End Sub

    ''' <summary>
    ''' This event is fired when the user clicks on import button 
    ''' this method invokes a browse file dailog, and allows the 
    ''' user to choose a file from the system.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdImportFolderUNCPathFromFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImportFolderUNCPathFromFile.Click
        On Error GoTo ErrorHandler
        ' Clears the designer's "OpenFileDialog1" placeholder so it is not offered as the file
        ' name.
        dlgOpenFileDialog.FileName = ""

        'Specify that we are interested in only text documents
        dlgOpenFileDialog.Filter = "Text Documents (*.txt)|*.txt"

        'If the user selects a file store the file path and name in a variable...
        mstrFilePath = String.Empty
        If dlgOpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            mstrFilePath = dlgOpenFileDialog.FileName
        End If

        'If the user has specified a file name to import from then
        'display the processing dialog box and invoke the method..
        If Not ISEmpty(mstrFilePath) Then

            mobjProcessingDialog = New ProcessingDialog
            mobjProcessingDialog.DialogCaption = "Importing..."
            ' Prepare, which runs the import, relies on mobjProcessingDialog being set before the
            ' dialog is shown.
            mobjProcessingDialog.DataCollectorObject = Me

            'Create progress dialog
            Dim dlgProgressDialog As New frmProgressDialog()
            'Assign progress dialog to the processing dialog
            mobjProcessingDialog.ProgressDialog = dlgProgressDialog

            mobjProcessingDialog.ShowDialog()
            dlgProgressDialog.Dispose()

        End If
        'update the UI
        cmdRemove.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)
        cmdOK.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)

        Exit Sub
ErrorHandler:
        Call mGlob.WriteToLog(Err.Number, Err.Description, "frmPowerExport", "cmdImportFolderUNCPathFromFile_Click")
    End Sub
    ''' <summary>
    ''' Runs the file import while the processing dialog is shown, then reports the outcome.
    ''' blnSuccess is True when at least one valid path was added, even if other entries were
    ''' skipped.
    ''' </summary>
    Public Sub Prepare()
        'Sets the flag indicating whether the user has initiated cancel operation to false
        '(Set only once in this method so that further routines are not called accidently)

        Dim blnSuccess As Boolean

        'Disable the cancel button and modify the text on the processing dialog
        If Not mobjProcessingDialog Is Nothing Then
            ' The cancel button is hidden because the import loop has no cancel check.
            mobjProcessingDialog.ShowCancelButton(False)
            mobjProcessingDialog.SetReportDescription("Processing """ & mstrFilePath & """. Please wait...")
            'Call method to import list of folder path for scaning
            blnSuccess = ImportUNCFolderPathListFromFile(mstrFilePath)
        End If

        mobjProcessingDialog.CloseDialog()
        If blnSuccess Then
            MsgBox("Imported successfully.", MsgBoxStyle.Information, "ARKWE")
        Else
            MsgBox("Unable to import list of UNC paths to folders. The file is either invalid or does not contain valid entries.", MsgBoxStyle.Exclamation, "ARKWE")
        End If

    End Sub

    ''' <summary>
    ''' Imports a text file containging UNC path of the folders 
    ''' that needs to be scanned for permissions
    ''' </summary>
    ''' <param name="strFilePathName"></param>
    ''' <returns>True if operation succeeds</returns>
    ''' <remarks></remarks>
    Public Function ImportUNCFolderPathListFromFile(ByVal strFilePathName As String) As Boolean
        ' Input reads comma- or line-separated fields, not whole lines, and strips surrounding
        ' quotes, so "\\a\x,\\b\y" on one line yields two paths. A comma can never be part of an
        ' accepted path, since IsValidUNCPath rejects it. Invalid entries are skipped without a
        ' message, and the result is True once any entry is added.
        Dim FnumFileHandlerObj As Int16
        On Error GoTo ErrorHandler

        Dim strFolderPath As String = ""

        ImportUNCFolderPathListFromFile = False

        If Not ISEmpty(strFilePathName) Then

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            FnumFileHandlerObj = FreeFile()
            'Open the user specified file in input mode..
            FileOpen(FnumFileHandlerObj, strFilePathName, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

            While Not EOF(FnumFileHandlerObj)
                Input(FnumFileHandlerObj, strFolderPath)
                'Trim - Removes leading and trailing spaces in the path name
                strFolderPath = Trim(strFolderPath)
                'Remove any trailing backslashes from the UNC path, so we don't miss any similar path from the listview
                If Strings.Right(strFolderPath, 1) = "\" Then strFolderPath = Mid(strFolderPath, 1, Len(strFolderPath) - 1)
                'If we find a valid UNC path then add it to the collection...
                If Me.IsValidUNCPath(Trim(strFolderPath)) Then
                    'Do not do anything if progress dialog has not been initialized yet for importing
                    If Not mobjProcessingDialog Is Nothing Then _
                        mobjProcessingDialog.SetReportItemDescription(strFolderPath)

                    Dim strComputerName As String = String.Empty
                    Dim strDomainName = String.Empty
                    Dim strSanAMAccountname = String.Empty
                    Dim strDomainComp As String = String.Empty
                    Dim varError As Object = Nothing
                    Call GetComputerNameFromUncPath(strFolderPath, strComputerName)
                    ' Unlike cmdAddFolder_Click, there is no GB_FullVersion check here. The lookup
                    ' result is ignored, and a failed lookup adds the path with an empty domain.
                    Call Me.GetComputerDomainName(strComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, strDomainName, strSanAMAccountname, varError)
                    If Not ISEmpty(strDomainName) And Not ISEmpty(strSanAMAccountname) Then
                        strDomainComp = "D" & strDomainName & "\" & strSanAMAccountname
                        AddCollectedSharedFolderToListview(lvwFolders, strFolderPath, mcolSharesToScan, strDomainName)
                    Else
                        AddCollectedSharedFolderToListview(lvwFolders, strFolderPath, mcolSharesToScan, "")
                    End If

                    ' If the entry was not added, Items returns Nothing and this line raises.
                    ' ErrorHandler then returns False and stops reading, but entries already added
                    ' stay in the list, so Prepare reports failure for a partly imported file.
                    lvwFolders.Items(LCase(Trim(strFolderPath))).Checked = True
                    ImportUNCFolderPathListFromFile = True
                End If
            End While

        End If

CleanupAndExit:
        ' FnumFileHandlerObj stays 0 when no path was given, so nothing is closed then.
        If FnumFileHandlerObj Then FileClose(FnumFileHandlerObj)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Exit Function

ErrorHandler:
        Call mGlob.WriteToLog(Err.Number, Err.Description, "frmPowerExport", "ImportUNCFolderPathListFromFile")
        ImportUNCFolderPathListFromFile = False
        Resume CleanupAndExit
    End Function
    ''' <summary>
    ''' Removes selected listview item
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
        Try
            RemoveListItem(lvwFolders)
            cmdOK.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdRemove_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Example: removing the item at index 3 of 5 leaves 4 items and selects index 2, the one
    ''' before it. A pick that falls outside the list, as when index 0 is removed, raises, and the
    ''' Catch selects the last item instead.
    ''' </summary>
    Public Sub RemoveListItem(ByRef lvFolder As ListView)
        Dim intIndex As Integer = 0
        Dim itm As ListViewItem

        Try
            If lvFolder.SelectedItems.Count > 0 Then
                For Each itm In lvFolder.SelectedItems
                    ' With several items selected, intIndex ends as the index the last removed
                    ' item had when it was removed.
                    intIndex = itm.Index
                    lvFolder.Items.Remove(itm)
                Next
            End If
            If lvFolder.Items.Count > 0 Then
                If intIndex <> -1 Then
                    If intIndex > lvFolder.Items.Count Then
                        lvFolder.Items(intIndex).Selected = True
                    Else
                        lvFolder.Items(intIndex - 1).Selected = True
                    End If
                Else
                    lvFolder.Items(lvFolder.Items.Count - 1).Selected = True
                End If
            End If
            cmdRemove.Enabled = IIf(lvwFolders.Items.Count > 0, True, False)
        Catch ex As Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RemoveListItem")
            If lvFolder.Items.Count > 0 Then lvFolder.Items(lvFolder.Items.Count - 1).Selected = True
        End Try
    End Sub

    ''' <summary>
    ''' This constructor leaves the profile unset, so ShareInfo must be assigned before the form is
    ''' shown.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' The profile passed here becomes ShareInfo; cmdOK_Click writes the saved name back into this
    ''' same object.
    ''' </summary>
    Public Sub New(ByVal objProfile As ShareProfileInfo)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mobjShareInfo = objProfile
    End Sub

    ''' <summary>
    ''' ValidateInputs runs first so a rejected dialog changes nothing. Then every row saved under
    ''' the name is deleted and the list is inserted again, which is how modify mode replaces a
    ''' profile without duplicate rows. Setting DialogResult closes the modal dialog; when
    ''' validation or the save fails the dialog stays open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim objShareDomainCollection As List(Of ShareDomainWrapper) = New List(Of ShareDomainWrapper)
        Try
            If ValidateInputs() Then
                ' Written back so the caller sees the trimmed name the rows were saved under.
                ShareInfo.ProfileName = txtProfileName.Text.Trim
                DeleteSavedProfile(ShareInfo.ProfileName, ShareInfo.DatabasePath, ShareInfo.ErrorLogFile)
                objShareDomainCollection = CollectShareFolders(lvwFolders)
                If SaveProfileInDB(ShareInfo, objShareDomainCollection) Then DialogResult = DialogResult.OK
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdOK_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Passes only with a non-empty trimmed name and at least one list item, checked or not. In
    ''' create mode the name must also be absent from the database. Or evaluates both sides, so the
    ''' existence query runs in modify mode too, though its result does not count there.
    ''' </summary>
    Public Function ValidateInputs() As Boolean
        ValidateInputs = False
        Dim strProfileName As String = String.Empty
        Try
            strProfileName = txtProfileName.Text.Trim
            If Not String.IsNullOrEmpty(strProfileName) Then
                If lvwFolders.Items.Count > 0 Then
                    ValidateInputs = True
                    'Check if the Profile name entered is a new one and not saved in db already                   
                    If ShareInfo.OperationMode = BuildReports.OperationType.ModifyProfile Or IsSavedProfileExists(ShareInfo.DatabasePath, strProfileName) = False Then
                        ValidateInputs = True
                    Else
                        ShowBaloonTooltip(InfoTip, "Profile already exists.", txtProfileName, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)
                        ShowBaloonTooltip(InfoTip, "Profile already exists.", txtProfileName, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)
                        ValidateInputs = False
                    End If
                Else
                    ShowBaloonTooltip(InfoTip, "Select atleast one share path to create a profile.", lvwFolders, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Warning)
                    ShowBaloonTooltip(InfoTip, "Select atleast one share path to create a profile.", lvwFolders, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Warning)
                    ValidateInputs = False
                End If
            Else
                ShowBaloonTooltip(InfoTip, "Profile name cannot be empty.", txtProfileName, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Warning)
                ShowBaloonTooltip(InfoTip, "Profile name cannot be empty.", txtProfileName, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Warning)
                ValidateInputs = False
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateInputs")
        End Try
    End Function
    ''' <summary>
    ''' This routine insert inptuted and selected information in database.
    ''' </summary>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Private Function SaveProfileInDB(ByVal objShareInfo As ShareProfileInfo, ByVal objShareDomCollection As List(Of ShareDomainWrapper)) As Boolean
        ' "WHERE 1=2" opens an empty recordset over the table's columns, used only to AddNew one
        ' row per share. Access uses the bare table name; the other backend adds the
        ' GetSQLTablesName() prefix plus "SCPRSHARE". Returns True once any row was written; an
        ' empty collection, a failed open or an error gives False. Errors are written only when
        ' ErrorLogFile is set.
        On Error GoTo ErrorHandler
        Dim cnADOConn As Object = Nothing
        Dim rsADORecordSet As Object = Nothing
        Dim blnConnectionSucess As Boolean = False

        Dim blnRSSucess As Boolean = False
        SaveProfileInDB = False
        'open connection
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
            blnConnectionSucess = mGlob.OpenConnection(cnADOConn, objShareInfo.DatabasePath)
        Else
            blnConnectionSucess = mGlob.OpenDBConnectionEx(cnADOConn, objShareInfo.DatabasePath)
        End If

        If blnConnectionSucess Then
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
                blnRSSucess = mGlob.OpenRecordSet(rsADORecordSet, "SELECT * FROM [tblShareSavedProfileDetails] WHERE 1=2", cnADOConn)
            Else
                blnRSSucess = mGlob.OpenRecordsetEx(cnADOConn, rsADORecordSet, "SELECT * FROM [" & GetSQLTablesName() & "SCPRSHAREtblShareSavedProfileDetails] WHERE 1=2")
            End If

            If blnRSSucess Then
                Dim objWrapper As ShareDomainWrapper
                For Each objWrapper In objShareDomCollection
                    rsADORecordSet.AddNew()
                    rsADORecordSet("Profile Name") = objShareInfo.ProfileName
                    rsADORecordSet("Share Path") = objWrapper.SharePath
                    rsADORecordSet("DomainName") = objWrapper.DomainName
                    rsADORecordSet.Update()
                    SaveProfileInDB = True
                Next
            End If
        End If

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
            CloseConnection(cnADOConn)
        Else
            CloseDBConnectionEx(cnADOConn)
        End If

CleanupAndExit:
        If Not rsADORecordSet Is Nothing Then
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
                CloseRecordset(rsADORecordSet)
            Else
                CloseRecordsetEx(rsADORecordSet)
            End If
        End If
        If Not cnADOConn Is Nothing Then
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
                CloseConnection(cnADOConn)
            Else
                CloseDBConnectionEx(cnADOConn)
            End If
        End If
        Exit Function
ErrorHandler:
        If Not ISEmpty(objShareInfo.ErrorLogFile) Then
            Helpers.CommonFunctions.WriteToLogFile(objShareInfo.ErrorLogFile, Err.Number, Err.Description, MODULE_NAME, "SaveProfileInDB")
        End If
        SaveProfileInDB = False
        Resume CleanupAndExit
    End Function

    ''' <summary>
    ''' Text is the path as entered, not the lowercase key, and Tag is the domain, empty when no
    ''' lookup result was stored. Rows follow the list view's sorted order, and on an exception the
    ''' entries gathered so far are returned.
    ''' </summary>
    Public Function CollectShareFolders(ByRef ShareFolders As ListView) As List(Of ShareDomainWrapper)
        Dim objShareDom As ShareDomainWrapper
        Dim listViewItem As ListViewItem
        Dim objShareDomCollection As List(Of ShareDomainWrapper) = New List(Of ShareDomainWrapper)
        Try
            If ShareFolders.Items.Count > 0 Then
                For Each listViewItem In ShareFolders.Items
                    objShareDom = New ShareDomainWrapper 'Intiialize wrapper instance for each entry
                    objShareDom.SharePath = listViewItem.Text
                    objShareDom.DomainName = listViewItem.Tag
                    objShareDomCollection.Add(objShareDom)
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectShareFolder")
        End Try
        Return objShareDomCollection
    End Function
    ''' <summary>
    ''' Removes every row stored under the profile name; cmdOK_Click ignores the Boolean result.
    ''' </summary>
    Private Function DeleteSavedProfile(ByVal strProfileName As String, ByVal strDatabaseName As String, ByVal strErrorFile As String) As Boolean
        Dim cnADOConn As Object = Nothing
        Dim blnConnectionSucess As Boolean = False
        DeleteSavedProfile = False
        'open connection
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
            blnConnectionSucess = mGlob.OpenConnection(cnADOConn, strDatabaseName)
        Else
            blnConnectionSucess = mGlob.OpenDBConnectionEx(cnADOConn, strDatabaseName)
        End If

        If blnConnectionSucess Then
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
                cnADOConn.Execute("DELETE FROM [tblShareSavedProfileDetails] WHERE [Profile Name] = " & Quotes(strProfileName), , adExecuteNoRecords)
            Else
                cnADOConn.Execute("DELETE FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRSHAREtblShareSavedProfileDetails] WHERE [Profile Name] = " & Quotes(strProfileName), , adExecuteNoRecords)

            End If
        End If

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
            CloseConnection(cnADOConn)
        Else
            CloseDBConnectionEx(cnADOConn)
        End If

    End Function

    ''' <summary>
    ''' A non-zero record count means the name is taken. On an exception the function returns False,
    ''' which ValidateInputs reads as a free name.
    ''' </summary>
    Private Function IsSavedProfileExists(ByVal strDatabaseName As String, ByVal strProfileName As String) As Boolean
        Dim strCriteria As String = String.Empty
        Dim strTable As String = String.Empty
        Try
            strCriteria = "[Profile Name]=" & Quotes(strProfileName)
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.ACCESS Then
                strTable = "[tblShareSavedProfileDetails]"
            Else
                strTable = "[" & GetSQLTablesName() & "SCPRSHAREtblShareSavedProfileDetails]"
            End If
            If mGlob.GetRecordCount(strTable, strDatabaseName, strCriteria) Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsSavedProfileExists")
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Uses the overload that also fills mcolSharesToScan. Items are not checked here, and repeated
    ''' paths in the stored list are skipped by key.
    ''' </summary>
    Public Sub LoadExistingShares(ByVal ShareDomainCollection As List(Of ShareDomainWrapper))
        Dim objWrapper As ShareDomainWrapper
        Try
            For Each objWrapper In ShareDomainCollection
                AddCollectedSharedFolderToListview(lvwFolders, objWrapper.SharePath, mcolSharesToScan, objWrapper.DomainName)
            Next
        Catch ex As Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingShares")
        End Try
    End Sub
    ''' <summary>
    ''' Closes the modal dialog without touching the database.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class

End Namespace
