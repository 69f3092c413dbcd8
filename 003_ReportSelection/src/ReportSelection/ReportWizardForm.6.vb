' Drives a multi-step wizard form for picking a built-in report, the domains, servers or saved
' scan profile to run it against, and the accounts to report on. The button named cmdOK moves back
' a step and cmdCancel serves as the Next button, so most handlers end by deciding whether
' cmdCancel may be enabled. _currentStep and _totalSteps are shared by the step handlers.
' OnReportNodeSelected sets the step count from the report key, and LoadAccountList fills
' tvwAccounts under lowercase keys. ValidateInput relies on those lowercase keys for its duplicate
' checks.
Option Strict Off
Option Explicit On
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Namespace ReportSelection
Partial Friend Class ReportWizardForm
    Inherits System.Windows.Forms.Form

    Private _isAdvancedMode As Boolean = False
    Private _isCancelled As Boolean = False
    Private _isBusy As Boolean = False

    ''' <summary>
    ''' Remembers the last account type chosen while the first domain option is selected, storing 0,
    ''' 1 or -1 (any other type) in optDom0.Tag. UpdateAccountTypeOptions reads this tag back.
    ''' </summary>
    Private Sub UpdateDomainOptionTag(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optAcctType2.CheckedChanged, optAcctType1.CheckedChanged, optAcctType0.CheckedChanged
        ' CheckedChanged also fires on the option being unchecked, so only the newly checked
        ' option acts.
        If eventSender.Checked Then
            Dim Index As Short = eventSender.TabIndex
            If optDom0.Checked Then
                optDom0.Tag = IIf(optAcctType0.Checked, 0, IIf(optAcctType1.Checked, 1, -1))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reacts to the domain/server choice: optAcctType0 is enabled only when the sender's TabIndex
    ''' is 58, and optAcctType1 is always enabled.
    ''' </summary>
    Private Sub UpdateAccountTypeOptions(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDom0.CheckedChanged, optDom1.CheckedChanged
        If eventSender.Checked Then
            Dim Index As Short = eventSender.TabIndex
            optAcctType0.Enabled = (Index = 58)
            optAcctType1.Enabled = True
            ' For TabIndex 0 the type remembered in optDom0.Tag is restored; for example a tag of
            ' 1 rechecks optAcctType1, while "" or "-1" clears both type options. Any other
            ' TabIndex forces type 1.
            If Index = 0 Then
                If CStr(optDom0.Tag) = "" Or CStr(optDom0.Tag) = "-1" Then
                    optAcctType0.Checked = False
                    optAcctType1.Checked = False
                Else
                    ' With Option Strict Off the Object tag is compared to the integer by late
                    ' binding.
                    If optDom0.Tag = 0 Then
                        optAcctType0.Checked = True
                    End If
                    If optDom0.Tag = 1 Then
                        optAcctType1.Checked = True
                    End If
                End If
            Else
                optAcctType1.Checked = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Switches between the server tree (sender TabIndex 17) and the saved-profile combo and its
    ''' profile buttons (TabIndex 18). It then re-derives whether Next is allowed for the chosen
    ''' source.
    ''' </summary>
    Private Sub OnServerOptionCheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optDomServers0.CheckedChanged, optDomServers2.CheckedChanged, optDomServers1.CheckedChanged
        Dim Index As Short
        Try
            If eventSender.Checked Then
                Index = eventSender.TabIndex

                tvwDomServers.Enabled = (Index = 17)
                SavedProfilesComboBox.Enabled = (Index = 18)
                ReportButton.Enabled = (Index = 18)
                FinishButton.Enabled = (Index = 18)
                ' Next starts enabled and is narrowed below only for TabIndex 17 or 18.
                cmdCancel.Enabled = True

                If Index = 17 Then
                    ' The checked-node counters are restored from their snapshots when returning
                    ' to tree mode. Next then depends on at least one usable checked node.
                    _domainCheckedCount = _domainCountSnapshot
                    _childCheckedCount = _childCountSnapshot
                    cmdCancel.Enabled = IsNodeSelectedInTree(tvwDomServers)
                ElseIf Index = 18 Then
                    ' Only a real profile enables Next; the placeholder text or an empty entry
                    ' disables it.
                    If SavedProfilesComboBox.Items.Count > 0 Then
                        If SavedProfilesComboBox.SelectedItem.ToString() <> "--Select a Profile--" And SavedProfilesComboBox.SelectedItem.ToString() <> "" Then
                            cmdCancel.Enabled = True
                        Else
                            cmdCancel.Enabled = False
                        End If
                    End If
                End If
            End If
            ' The Enumerate button exists only in Active Directory enumeration mode and is usable
            ' only while optDomServers1 is checked. This part also runs on uncheck events.
            If ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                EnumerateButton.Visible = True
                If optDomServers1.Checked Then
                    EnumerateButton.Enabled = True
                Else
                    EnumerateButton.Enabled = False
                End If
            Else
                EnumerateButton.Visible = False
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, "ARKWE-Main-frmBRWizard", "optDomServers_CheckedChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Moves back one step; both branches decrement by exactly one.
    ''' </summary>
    Private Sub GoToPreviousStep(ByVal e As Object, ByVal o As System.EventArgs) Handles cmdOK.Click
        If _currentStep = _totalSteps Then
            _currentStep = _currentStep - 1
        Else
            _currentStep = _currentStep - 1
        End If
        ' When launched from the action pane the displayed numbers are shifted down by one. For
        ' example, returning to step 2 of 4 shows "Step 1 of 3" instead of "Step 2 of 4".
        If IsInputFromActionPane Then
            lblInfo.Text = "Step " & _currentStep - 1 & " of " & _totalSteps - 1
        Else
            lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps

        End If
        ' Stepping back always leaves a step ahead, so the forward button is relabelled Next (the
        ' ampersand marks its access key) and enabled. ToggleFrames is then called after
        ' _currentStep has its new value.
        cmdCancel.Text = "&Next"
        cmdCancel.Enabled = True
        ToggleFrames()
    End Sub

    Private Sub ConfirmClose(ByVal e As Object, ByVal o As System.EventArgs) Handles cmdClose.Click
        ' From step 2 onward closing asks for confirmation, with No as the default button, and a
        ' Yes also sets _isCancelled. Earlier, the form closes at once and only the selection info
        ' is flagged as cancelled.
        If _currentStep >= 2 Then


            If MsgBox("Are you sure you want to close the Built-in Reports Wizard?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, "ARKWE") = MsgBoxResult.Yes Then
                _isCancelled = True
                _selectionInfo.IsDialogCancelled = True
                Me.Close()
            End If
        Else
            _selectionInfo.IsDialogCancelled = True
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when every check passes, and stops at the first failure. bln_ShowMsg
    ''' decides whether a message is shown and focus moved. With i_all True, Next is disabled first
    ''' and at least one account node must be checked. With i_all False, the typed account must not
    ''' already be in tvwAccounts.
    ''' </summary>
    Private Function ValidateInput(Optional ByVal i_all As Boolean = True, Optional ByVal bln_ShowMsg As Boolean = False) As Boolean

        Dim Int_Sel As Short
        Dim Str_AcctName As String

        'First check account panel


        ValidateInput = False
        If i_all = True Then
            cmdCancel.Enabled = False
        End If
        ' Int_Sel becomes 0 for domain, 1 for server or 2 for neither; the GoTo skips the
        ' assignment of 2.
        If optDom0.Checked Then
            Int_Sel = 0
        Else
            Int_Sel = 1
            If optDom1.Checked Then GoTo Found_OK
            Int_Sel = 2
            '..Found No Sel
        End If
Found_OK:
        If Int_Sel > 1 Then

            If bln_ShowMsg Then
                MsgBox("Please select either Domain or Server option", MsgBoxStyle.Exclamation, "ARKWE")

            End If
            Exit Function
        End If

        If Len(Trim(txtDomName.Text)) = 0 Then
            If bln_ShowMsg Then
                MsgBox(IIf(optDom0.Checked, "Domain", "Server") & " name cannot be empty", MsgBoxStyle.Exclamation, "ARKWE")

                txtDomName.Focus()
            End If
            Exit Function
        End If
        ' A backslash is rejected because domain and account names are later joined with "\" to
        ' build a key.
        If InStr(Trim(txtDomName.Text), "\") <> 0 Then
            If bln_ShowMsg Then
                MsgBox("Invalid '\' character in " & IIf(optDom0.Checked, "Domain", "Server") & " name", MsgBoxStyle.Exclamation, "ARKWE")

                txtDomName.Focus()
            End If
            Exit Function
        End If


        If Len(Trim(txtAcctName.Text)) = 0 Then
            If bln_ShowMsg Then
                MsgBox("Account name cannot be empty", MsgBoxStyle.Exclamation, "ARKWE")

                txtAcctName.Focus()
            End If
            Exit Function
        End If

        If InStr(Trim(txtAcctName.Text), "\") <> 0 Then
            If bln_ShowMsg Then
                MsgBox("Invalid '\' character in account name", MsgBoxStyle.Exclamation, "ARKWE")

                txtAcctName.Focus()
            End If
            Exit Function
        End If
        '..Check account type 0-3
        If optAcctType0.Checked Then
            Int_Sel = 0
        Else
            Int_Sel = 1
            If optAcctType1.Checked Then GoTo Found_OK1
            Int_Sel = 2
            If optAcctType2.Checked Then GoTo Found_OK1
            Int_Sel = 3
            '..Found No Sel
        End If
Found_OK1:
        If Int_Sel > 2 Then
            If bln_ShowMsg Then
                MsgBox("Please select an account type", MsgBoxStyle.Exclamation, "ARKWE")

            End If
            Exit Function
        End If

        ' A key lookup that finds no node yields Nothing, so reading .Text raises an error that
        ' Resume Next records in Err. Err.Number = 0 therefore means a node with that key exists.
        ' Keys are lowercased to match those added by LoadAccountList.
        If i_all <> True Then
            On Error Resume Next
            Err.Clear()
            Str_AcctName = tvwAccounts.Nodes.Item(Trim(LCase(txtAcctName.Text))).Text
            If Err.Number = 0 Then
                If bln_ShowMsg Then
                    MsgBox("The specified account name already exists in the list", MsgBoxStyle.Exclamation, "ARKWE")

                End If
                Exit Function
            End If
            Err.Clear()
            ' Also checks the "domain\account" form of the key.
            Str_AcctName = Trim(txtDomName.Text) & "\" & Trim(Me.txtAcctName.Text)
            Str_AcctName = tvwAccounts.Nodes.Item(LCase(Str_AcctName)).Text
            If Err.Number = 0 Then
                If bln_ShowMsg Then
                    MsgBox("The specified account name already exists in the list", MsgBoxStyle.Exclamation, "ARKWE")

                End If
                Exit Function
            End If
        End If
        ' Restores normal error handling before the checked-node scan.
        On Error GoTo 0
        If i_all = True Then
            ' Finds the first checked account node. If the loop runs out, Int_Sel equals
            ' Nodes.Count, and an empty tree gives 0 >= 0, so both cases fail validation.
            For Int_Sel = 0 To tvwAccounts.Nodes.Count - 1
                If tvwAccounts.Nodes.Item(Int_Sel).Checked Then
                    Exit For
                End If
            Next
            If Int_Sel >= tvwAccounts.Nodes.Count Then
                Exit Function
            End If
        End If
        ValidateInput = True

    End Function

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Set after InitializeComponent so the form starts in the loaded state.
        _isLoaded = True

    End Sub
    ''' <summary>
    ''' Rebuilds tvwAccounts from two sources in order: the report's criteria list (empty tags),
    ''' then saved rows from tbltCustomList for this report whose TaskName is null. Each node is
    ''' keyed by its lowercased text, and the first node ends up checked.
    ''' </summary>
    Private Sub LoadAccountList()
        Dim xRs As Object
        Dim xCon As Object
        Dim ObjReport As Object
        Dim strArray() As String
        Dim i, UpperBound, index As Short
        xRs = Nothing
        xCon = Nothing
        tvwAccounts.Nodes.Clear()

        ObjReport = New WelraTor.Reports
        ObjReport.GObj_DataHandler = MainModule.GObj_DataHandler
        ' GStr_Tab is set to "Reports-" plus the report key before GetCriteria2 is called.
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & _selectionInfo.ReportKey
        strArray = ObjReport.GetCriteria2.clone
        For i = 0 To UBound(strArray)
            Dim nodeM As System.Windows.Forms.TreeNode
            nodeM = tvwAccounts.Nodes.Add(LCase(strArray(i)), strArray(i))
            nodeM.Tag = ""
        Next i
        strArray = Nothing

        xCon = CreateObject("ADODB.Connection")
        xRs = CreateObject("ADODB.Recordset")
        ARKWECommon.mGlob.OpenConnection(xCon, MainModule.GObj_DataHandler.DbName("Schedule"))
        xRs.CursorLocation = ARKWECommon.mGlob.CursorLocationEnum.adUseClient
        ' The report key goes through mGlob.Quotes before being joined into the SQL text. The
        ' client-side cursor matches the CursorLocation set just above.
        ARKWECommon.mGlob.OpenRecordSet(xRs, "Select * from tbltCustomList where [ReportID] = " & mGlob.Quotes(_selectionInfo.ReportKey) & " and  [TaskName] is null", xCon, ARKWECommon.mGlob.CursorTypeEnum.adOpenDynamic, ARKWECommon.mGlob.LockTypeEnum.adLockPessimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)

        Do While Not xRs.EOF
            Dim nodeX As System.Windows.Forms.TreeNode
            nodeX = tvwAccounts.Nodes.Add(LCase(xRs("NodeText").value), xRs("NodeText").Value)
            nodeX.Tag = xRs("NodeTag").Value
            xRs.MoveNext()
        Loop
        ' The recordset and connection are closed only after every row has become a node.
        ARKWECommon.mGlob.CloseRecordset(xRs, True)
        ARKWECommon.mGlob.CloseConnection(xCon)
        tvwAccounts.Nodes(0).Checked = True
        ObjReport = Nothing
    End Sub
    ''' <summary>
    ''' Records the chosen report and derives _totalSteps from the number in its key. _isLoaded
    ''' becomes True only when a different node from the last one is selected.
    ''' </summary>
    Private Sub OnReportNodeSelected(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwBuiltinReports.AfterSelect
        _selectionInfo.ReportName = eventArgs.Node.Text
        _selectionInfo.ReportKey = eventArgs.Node.Name
        If _currentDomain <> tvwBuiltinReports.SelectedNode.Name Then
            _isLoaded = True
            _currentDomain = tvwBuiltinReports.SelectedNode.Name
        Else
            _isLoaded = False
        End If
        Dim iComp As Integer
        If _selectionInfo.ReportKey <> "" Then
            ' For example, "Report105" becomes 105. An empty key leaves iComp at 0, which gives 3
            ' steps.
            iComp = CInt(Replace(_selectionInfo.ReportKey, "Report", ""))
        End If
        'Single Account   1-100
        If iComp < 100 Then
            _totalSteps = 3

        ElseIf iComp > 100 And iComp < 200 Then
            _totalSteps = 4

        ElseIf iComp > 200 And iComp < 300 Then
            If iComp > 220 Then
                _totalSteps = 5
            Else
                _totalSteps = 3
            End If
        Else
            _totalSteps = 2
        End If

        Me.lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps

        UpdateStepDescription()

        ' Only nodes with the "Report" image are runnable reports; for them the description comes
        ' from the node Tag and Next is enabled. Category nodes show a prompt instead and disable
        ' Next.
        If eventArgs.Node.ImageKey = "Report" Then
            lblDescription.Text = Space(13) & eventArgs.Node.Tag
            Me.Text = "Built-in Reports - " & eventArgs.Node.Text
            cmdCancel.Enabled = True
            _selectionInfo.ReportName = eventArgs.Node.Text
            _selectionInfo.ReportKey = eventArgs.Node.Name
        Else
            lblDescription.Text = Space(13) & eventArgs.Node.Text & vbCrLf & "        ......Select any of the child reports to proceed"
            cmdCancel.Enabled = False
            Me.Text = "Built-in Reports"
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Uppercases each typed character, so 'a' becomes 'A'. A character whose code is 0 is marked
    ''' handled so it is discarded.
    ''' </summary>
    Private Sub ForceUppercaseKey(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        KeyAscii = Asc(UCase(Chr(KeyAscii)))
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first and stops at the first checked node whose image is not
    ''' "domainerror" or "computererror". If an exception is logged the function returns its
    ''' default, False.
    ''' </summary>
    Private Function IsNodeSelectedInTree(ByRef tvw As Object) As Boolean
        Try

            Dim bln_IsNodeSelected As Boolean = False
            For Each nod As TreeNode In tvw.nodes
                If nod.Checked Then
                    If nod.ImageKey = "domainerror" Or nod.ImageKey = "computererror" Then
                    Else
                        bln_IsNodeSelected = True
                        Exit For
                    End If
                End If
                ' Descends into the node's children; the shared ByRef flag ends the outer loop
                ' once any descendant qualifies.
                CheckNodeSelection(nod, bln_IsNodeSelected)
                If bln_IsNodeSelected = True Then
                    Exit For
                End If
            Next
            Return bln_IsNodeSelected
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, "ARKWE-Main-frmBRWizard", "IsNodeSelectedInTree")
        End Try

    End Function
    ''' <summary>
    ''' Recursive helper: blNode is passed ByRef so one hit anywhere in the subtree ends every level
    ''' of the recursion.
    ''' </summary>
    Private Sub CheckNodeSelection(ByVal nod As TreeNode, ByRef blNode As Boolean)
        If nod.Checked = True Then

            If nod.ImageKey = "domainerror" Or nod.ImageKey = "computererror" Then
            Else
                blNode = True
                Exit Sub
            End If
        End If


        Dim n As TreeNode
        For Each n In nod.Nodes
            CheckNodeSelection(n, blNode)
            If blNode = True Then
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' In profile mode only, Next follows the same rule as in OnServerOptionCheckedChanged: the
    ''' placeholder or an empty entry disables it.
    ''' </summary>
    Private Sub OnProfileSelectionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles SavedProfilesComboBox.SelectedIndexChanged
        If optDomServers2.Checked Then
            '..Select item from combo
            If SavedProfilesComboBox.Items.Count > 0 Then
                If SavedProfilesComboBox.SelectedItem.ToString() <> "--Select a Profile--" And SavedProfilesComboBox.SelectedItem.ToString() <> "" Then
                    cmdCancel.Enabled = True
                Else
                    cmdCancel.Enabled = False
                End If
            End If
        End If
        Exit Sub

    End Sub

    ''' <summary>
    ''' Opens the scan-profile dialog in edit mode for the selected profile. Entries whose item data
    ''' is -1 are skipped.
    ''' </summary>
    Private Sub EditProfile(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles FinishButton.Click

        Dim strProfileName As String = String.Empty
        Dim strErrMsg As String = String.Empty

        Try

            If SavedProfilesComboBox.Items.Count > 0 AndAlso SavedProfilesComboBox.SelectedIndex >= 0 Then

                If VB6.GetItemData(SavedProfilesComboBox, SavedProfilesComboBox.SelectedIndex) <> -1 Then
                    strProfileName = VB6.GetItemString(SavedProfilesComboBox, SavedProfilesComboBox.SelectedIndex)
                    DomainTreeBuilder.InvokeScanProfileDialog(SavedProfilesComboBox, strProfileName, AppConstants.DispositionMode.spDispositionEditExisting, strErrMsg, 1)
                End If

            End If

        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "Editprofile_Click")
        End Try


    End Sub

    ''' <summary>
    ''' Opens the scan-profile dialog in create-new mode whenever any combo entry is selected,
    ''' passing that entry's text as the profile name.
    ''' </summary>
    Private Sub CreateProfile(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ReportButton.Click

        Dim strProfileName As String = String.Empty
        Dim strErrMsg As String = String.Empty

        Try

            If SavedProfilesComboBox.Items.Count > 0 AndAlso SavedProfilesComboBox.SelectedIndex >= 0 Then
                strProfileName = VB6.GetItemString(SavedProfilesComboBox, SavedProfilesComboBox.SelectedIndex)
                DomainTreeBuilder.InvokeScanProfileDialog(SavedProfilesComboBox, strProfileName, AppConstants.DispositionMode.spDispositionCreateNew, strErrMsg, 1)
            End If

        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "Newprofile_Click_1")
        End Try

    End Sub
End Class
End Namespace
