' Collects the domains and servers the user picked in the report wizard into _selectionInfo, and
' keeps the dialog's check counters and buttons in step with its tree views. GetTreeElementsEX
' reads one of three sources, chosen by option button: every root of tvwDomServers, only the
' checked nodes of tvwDomServers, or the computers of a saved scan profile. It builds lists of
' anonymous records holding domain, server and credentials, using GetSelectedServersInTreeView and
' GetProfCompForNotDomReports as helpers. The check and click handlers update shared counters such
' as _criteria1CheckedCount, _selectedAccountCount, _domainCheckedCount and _childCheckedCount,
' and these decide cmdCancel.Enabled. The add and remove handlers keep tvwAccounts and the
' tbltCustomList rows matched.
Imports ARKWECommon

Namespace ReportSelection
    Partial Friend Class ReportWizardForm
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Collects the selection and then closes the form. Results reach _selectionInfo only when
        ''' every step succeeds. On an exception the error is logged, the form stays open, and
        ''' _selectionInfo keeps its earlier lists and cancel flag.
        ''' </summary>
        Public Sub GetTreeElementsEX()
            Dim tvwReference As System.Windows.Forms.TreeNode, TnodeReference As System.Windows.Forms.TreeNode
            Dim strDomainName As String = String.Empty, strUserName As String = String.Empty, strPassword As String = String.Empty

            Dim listSelectedDomains As System.Collections.Generic.List(Of Object) = Nothing
            Dim listSelectedServers As System.Collections.Generic.List(Of Object) = Nothing

            Try
                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                ' The Finally block releases this lock, so the window is unlocked even when a step
                ' throws.
                Call DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32)   '  Lock window to speed up screen refresh

                listSelectedDomains = New System.Collections.Generic.List(Of Object)
                listSelectedServers = New System.Collections.Generic.List(Of Object)

                Dim tnodX As System.Windows.Forms.TreeNode
                Dim strDomainServerName As String
                Dim nSubnetActual As Long
                Dim dictDomainServers As System.Collections.Generic.Dictionary(Of String, String)
                Dim nAddress As Long
                Dim strComputer As String

                ' In this branch every root node is processed, whatever its check state.
                If optDomServers0.Checked Then
                    If tvwDomServers.Nodes.Count > 0 Then
                        For Each tnodX In tvwDomServers.Nodes
                            strDomainName = tnodX.Text

                            ' In ActiveDirectory mode a domain becomes one record in
                            ' listSelectedDomains and adds nothing to listSelectedServers. In any
                            ' other mode the domain's hosts are each added as server records.
                            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                                ' Binding options are fetched before the credential lookup, the
                                ' same order used wherever a domain record is built here.
                                Call ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing)
                                Call ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)
                                listSelectedDomains.Add(New With {.DomainName = strDomainName, _
                                                                  .UserName = strUserName, _
                                                                  .Password = strPassword})
                                ' The credentials are cleared so that values returned for one
                                ' domain cannot carry into the record of the next domain.
                                strUserName = ""
                                strPassword = ""
                            Else
                                '   Get all hosts of the domain.

                                dictDomainServers = New System.Collections.Generic.Dictionary(Of String, String)
                                ' The host list used afterwards is read from
                                ' ADConnectionManager.DomainMachines, not from the dictionary
                                ' passed in here.
                                ADConnectionManager.ShowStatusForAllDomains(strDomainName, dictDomainServers)

                                dictDomainServers = ADConnectionManager.DomainMachines
                                'If no host was found, add the name itself when it answers a ping
                                If dictDomainServers.Count = 0 Then
                                    Dim strDomHost As Object = Nothing
                                    If ADConnectionManager.IsHostPinging(strDomainName, nAddress) Then
                                        dictDomainServers.Add(strDomainName, strDomainName)
                                    End If
                                End If

                                strUserName = ""
                                strPassword = ""
                                Call ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)

                                ' One record is added per dictionary key, and each key is a host
                                ' name. Every record of the domain shares the same credentials,
                                ' which are looked up once just above.
                                For Each strDomainServerName In dictDomainServers.Keys
                                    listSelectedServers.Add(New With {.DomainName = strDomainName, _
                                                                      .ServerName = strDomainServerName, _
                                                                      .UserName = strUserName, _
                                                                      .Password = strPassword})
                                Next
                                dictDomainServers = Nothing

                            End If
                        Next
                    End If

                ElseIf optDomServers1.Checked Then      '   Now load servers
                    ' Roots are walked through NextNode, starting at Nodes(0). If the tree has no
                    ' roots, Nodes(0) throws, the Catch logs the error and the form stays open.
                    tvwReference = tvwDomServers.Nodes(0)
                    Do Until tvwReference Is Nothing
                        ' A checked root without the "domainerror" image is taken whole and its
                        ' children are not walked. Any other root adds only its own checked
                        ' descendants, through the Else branch.
                        strDomainName = tvwReference.Text
                        '   TnodeReference is the first child.
                        TnodeReference = tvwReference.FirstNode
                        '   check domain or host, add if only checked
                        If tvwReference.Checked = True AndAlso tvwReference.ImageKey <> "domainerror" Then
                            ' This tests for ActiveDirectory and then for BrowserService only. In
                            ' any other enumeration mode a checked root adds no record.
                            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then

                                ' This is the same counter that OnServerNodeClick maintains, so
                                ' collecting in AD mode raises it once more for each checked
                                ' domain.
                                _domainCheckedCount = _domainCheckedCount + 1
                                ' Get a domain controller name and credentials for use in enumeration of domains
                                Call ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing)
                                Call ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)

                                listSelectedDomains.Add(New With {.DomainName = strDomainName, _
                                                                  .UserName = strUserName, _
                                                                  .Password = strPassword})

                                strUserName = "" : strPassword = ""

                            ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                                ' In BrowserService mode a checked domain is expanded into one
                                ' server record per host, in the same way as the Else branch of
                                ' the first option.
                                dictDomainServers = New System.Collections.Generic.Dictionary(Of String, String)
                                ADConnectionManager.ShowStatusForAllDomains(strDomainName, dictDomainServers)
                                dictDomainServers = ADConnectionManager.DomainMachines
                                'If no host was found, add the name itself when it answers a ping
                                If dictDomainServers.Count = 0 Then
                                    Dim strDomHost As Object = Nothing
                                    ' When no hosts are known, the root's text is pinged, and if
                                    ' it answers it is used as the single host.
                                    If ADConnectionManager.IsHostPinging(tvwReference.Text, nSubnetActual) Then
                                        dictDomainServers.Add(tvwReference.Text, tvwReference.Text)
                                    End If
                                End If

                                strUserName = "" : strPassword = ""
                                Call ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)

                                For Each strComputer In dictDomainServers.Keys
                                    listSelectedServers.Add(New With {.DomainName = strDomainName, _
                                                                      .ServerName = strComputer, _
                                                                      .UserName = strUserName, _
                                                                      .Password = strPassword})
                                Next
                                dictDomainServers = Nothing
                            End If
                        Else
                            '   Do while we're in the same container in tvwDomServers.
                            Do Until TnodeReference Is Nothing
                                ' Each first-level child is passed in as a container. The helper
                                ' tests only that child's descendants, never the child itself.
                                Call GetSelectedServersInTreeView _
                                    (TnodeReference, _
                                     strDomainName, strUserName, strPassword, _
                                     listSelectedServers)

                                TnodeReference = TnodeReference.NextNode
                            Loop
                        End If
                        ' The domain name is cleared before the next root is read.
                        strDomainName = ""
                        tvwReference = tvwReference.NextNode
                    Loop

                Else
                    '   Get all computers of the selected scan profile.
                    If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) And _
                       ((_selectionInfo.ReportCategory = "Users and Groups") Or _
                        (_selectionInfo.ReportCategory = "Domains")) Then
                        ' For the "Users and Groups" and "Domains" categories on an MDB back end,
                        ' BackEndDatabase is switched to its backup value while the profile is
                        ' read.
                        ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                    End If
                    GetProfCompForNotDomReports(listSelectedServers)
                    If (_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains") Then
                        ' For these two categories BackEndDatabase is set to 0 after the read,
                        ' whether or not it was switched above.
                        ADConnectionManager.BackEndDatabase = 0
                    End If
                End If

                ' The Finally block only clears the local variables. _selectionInfo keeps
                ' references to the filled lists.
                _selectionInfo.SelectedDomainsList = listSelectedDomains
                _selectionInfo.SelectedServersList = listSelectedServers
                _selectionInfo.IsDialogCancelled = False
                Me.Close()


            Catch ex As Exception
                ' The Err object carries the number and description of the exception caught here.
                mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "GetTreeElementsEX")
            Finally
                Call DomainTreeBuilder.LockWindowUpdate(0)     'Release lock on the dialog
                Me.Cursor = System.Windows.Forms.Cursors.Default
                tvwReference = Nothing : TnodeReference = Nothing
                listSelectedDomains = Nothing : listSelectedServers = Nothing
            End Try
        End Sub
        ''' <summary>
        ''' Walks the tree depth-first from the given node's children. A node is added only if it is
        ''' checked, lacks the "domainerror" image, and has the Tag "server" or "DC". The recursion
        ''' goes into every child whatever its check state, so a checked server under an unchecked
        ''' container is still found. Credential parameters are ByVal, so clearing them affects only
        ''' this call.
        ''' </summary>
        Public Sub GetSelectedServersInTreeView _
                        (ByRef tvwReference As TreeNode, _
                         ByVal strDomainName As String, _
                         ByVal strUserName As String, ByVal strPassword As String, _
                         ByRef listSelectedServers As List(Of Object))
            Dim tvwNode As TreeNode
            Try
                ' A node with no children ends the recursion.
                If tvwReference.Nodes.Count > 0 Then
                    For Each tvwNode In tvwReference.Nodes
                        If tvwNode.Checked And Not tvwNode.ImageKey = "domainerror" Then
                            If tvwNode.Tag = "server" Or tvwNode.Tag = "DC" Then
                                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                                    ' Binding options are fetched only in ActiveDirectory mode,
                                    ' while credentials are fetched for every added server.
                                    Call ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing)
                                End If
                                strUserName = "" : strPassword = ""
                                Call ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)

                                listSelectedServers.Add(New With {.DomainName = strDomainName, _
                                                                  .ServerName = tvwNode.Text, _
                                                                  .UserName = strUserName, _
                                                                  .Password = strPassword})
                                strUserName = "" : strPassword = ""

                            End If
                        End If
                        ' An exception in a deeper call is caught and logged at that level, so the
                        ' loop here goes on with the next sibling. Records added before the
                        ' failure stay in the list.
                        GetSelectedServersInTreeView _
                            (tvwNode, _
                             strDomainName, strUserName, strPassword, _
                             listSelectedServers)
                    Next
                End If
            Catch ex As Exception
                mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "GetSelectedServersInTreeView")
            End Try
        End Sub

        ''' <summary>
        ''' Reads the domains of the scan profile selected in SavedProfilesComboBox, then each
        ''' domain's computers, and appends one record per computer with the domain's credentials.
        ''' With no profile selected, SelectedItem.ToString throws and the error is logged, leaving
        ''' lstServerList unchanged.
        ''' </summary>
        Public Sub GetProfCompForNotDomReports(ByRef lstServerList As List(Of Object))
            Dim strDomainName As String = Nothing, strUserName As String = Nothing, strPassword As String = Nothing
            Dim vntDomains, vntComputers As Object
            Dim strComputer As Object
            Try
                vntDomains = New Object : vntComputers = New Object
                If DomainTreeBuilder.GetDomainListForScanProfile(SavedProfilesComboBox.SelectedItem.ToString, _
                                               vntDomains, vntComputers) Then
                    ' vntDomains is enumerated late-bound, so it must be something For Each can
                    ' walk, such as an array.
                    If Not vntDomains Is Nothing Then
                        For Each vntDomain As Object In vntDomains
                            strDomainName = CStr(vntDomain)
                            Dim lstComputers As List(Of String) = Nothing
                            lstComputers = New List(Of String)
                            vntComputers = New Object()
                            ' The computer names come back in lstComputers.
                            DomainTreeBuilder.GetComputerListForScanProfile(SavedProfilesComboBox.SelectedItem.ToString, CStr(vntDomain), lstComputers, vntComputers)
                            If lstComputers.Count > 0 Then
                                ' Binding and credentials are looked up only for domains that have
                                ' at least one computer in the profile.
                                Call ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing)
                                strUserName = "" : strPassword = ""
                                Call ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)
                            End If
                            For Each strComputer In lstComputers
                                lstServerList.Add(New With {.DomainName = strDomainName, _
                                                            .ServerName = strComputer, _
                                                            .UserName = strUserName, _
                                                            .Password = strPassword})
                            Next
                            lstComputers = Nothing : vntComputers = Nothing
                            ' Everything is reset per domain, so a domain with no computers never
                            ' reuses the previous domain's credentials.
                            strDomainName = "" : strUserName = "" : strPassword = ""
                        Next
                    End If
                    vntDomains = Nothing
                End If
                vntComputers = Nothing
            Catch ex As Exception
                mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "GetProfCompForNotDomReports")
            End Try
            strDomainName = Nothing : strUserName = Nothing : strPassword = Nothing
        End Sub
        ''' <summary>
        ''' A VB Collection is 1-based, so removing index 1 until Count is 0 empties it from the
        ''' front. The ByRef parameter then lets the caller's variable be set to Nothing. A Nothing
        ''' input returns at once.
        ''' </summary>
        Private Sub ClearCollection(ByRef colItems As Microsoft.VisualBasic.Collection)
            'Remove all list items
            If colItems Is Nothing Then Exit Sub
            While colItems.Count > 0
                colItems.Remove(1)
            End While

            colItems = Nothing
        End Sub
        Private Sub ResetFlag(ByRef blnFlag As Boolean)
        End Sub

        ''' <summary>
        ''' Fills tvwCriteria1 and tvwCriteria2 from a late-bound Reports object. GStr_Tab is set to
        ''' "Reports-" plus the report key before any criteria are requested, so that state must be
        ''' in place first. Report18 gets the CriteriaOption and DefaultOption buttons instead of a
        ''' first criteria list.
        ''' </summary>
        Private Sub LoadCriteria()
            'This function is to populate the values on all user defined tree views
            'values are filled as programmed in its respective class modules.
            'the corresponding class function is called for every criteria under the report
            Dim blnCriteria2 As Boolean
            Dim myReports As Object
            Dim vntCriteria As String()
            Dim nIndex As Short
            tvwCriteria1.Nodes.Clear()
            tvwCriteria2.Nodes.Clear()
            myReports = New WelraTor.Reports
            myReports.GObj_DataHandler = MainModule.GObj_DataHandler
            MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & _selectionInfo.ReportKey

            If _selectionInfo.ReportKey <> "Report18" Then
                CriteriaOption.Visible = False
                DefaultOption.Visible = False
                ' With an empty array UBound is -1, so no nodes are added and Nodes(0) below
                ' throws.
                vntCriteria = CType(myReports.GetCriteria1.clone, String())
                For nIndex = 0 To UBound(vntCriteria)
                    Me.tvwCriteria1.Nodes.Add(vntCriteria(nIndex))
                Next nIndex
                vntCriteria = Nothing

                frCriteria1.Text = myReports.GetCriteria1Caption()
                ' Setting Checked raises AfterCheck, which runs OnCriteria1AfterCheck and adds 1
                ' to _criteria1CheckedCount. The Clear above does not reset that counter.
                tvwCriteria1.Nodes(0).Checked = True
            Else
                frCriteria1.Text = myReports.GetCriteria1Caption()
                CriteriaOption.Visible = True
                DefaultOption.Visible = True
            End If
            Dim nReportNumber As Short
            ' The number is taken from the key by removing "Report". For example "Report105" gives
            ' 105, which hides the second criteria and returns, while "Report18" gives 18. A key
            ' whose remainder is not a number makes this conversion throw.
            nReportNumber = CType(Replace(_selectionInfo.ReportKey, "Report", ""), Short)
            If nReportNumber > 100 Then
                Call SetCriteria2Visible(False)
                myReports = Nothing
                Exit Sub
            End If

            ' The second list is filled and shown only when the Reports object says it is
            ' required. Its first node is checked in the same way, which raises
            ' _selectedAccountCount through OnCriteria2AfterCheck.
            blnCriteria2 = myReports.IsCriteria2Required(_selectionInfo.ReportKey)
            Call SetCriteria2Visible(blnCriteria2)
            If blnCriteria2 <> False Then
                vntCriteria = CType(myReports.GetCriteria2.clone, String())
                For nIndex = 0 To UBound(vntCriteria)
                    tvwCriteria2.Nodes.Add(vntCriteria(nIndex))
                Next nIndex
                frCriteria2.Text = myReports.GetCriteria2Caption()
                tvwCriteria2.Nodes(0).Checked = True
            End If
            myReports = Nothing
        End Sub
        ''' <summary>
        ''' The frame and the tree are shown or hidden together. UpdateCancelButtonState reads
        ''' tvwCriteria2.Visible to decide whether the second count matters.
        ''' </summary>
        Private Sub SetCriteria2Visible(ByVal bVisible As Boolean)
            frCriteria2.Visible = bVisible
            tvwCriteria2.Visible = bVisible
        End Sub
        ''' <summary>
        ''' Recounts from scratch rather than by events, and counts only top-level nodes.
        ''' </summary>
        Private Sub CountCriteria1Checked()
            _criteria1CheckedCount = 0
            Dim nIndex As Short
            For nIndex = 0 To tvwCriteria1.Nodes.Count - 1
                If tvwCriteria1.Nodes(nIndex).Checked Then
                    _criteria1CheckedCount = _criteria1CheckedCount + 1
                End If
            Next nIndex
        End Sub
        ''' <summary>
        ''' Counts only the top-level checked nodes of whichever tree is passed in, and always
        ''' stores the result in _selectedAccountCount.
        ''' </summary>
        Private Sub CountCheckedNodes(ByRef tvwTarget As TreeView)
            _selectedAccountCount = 0
            Dim nIndex As Short
            For nIndex = 0 To tvwTarget.Nodes.Count - 1
                If tvwTarget.Nodes(nIndex).Checked Then
                    _selectedAccountCount = _selectedAccountCount + 1
                End If
            Next nIndex
        End Sub
        ''' <summary>
        ''' The first criteria list needs at least one checked node. When tvwCriteria2 is visible,
        ''' the second needs one as well. For example, with counts of 2 and 0 and tvwCriteria2
        ''' visible, the button is disabled.
        ''' </summary>
        Private Sub UpdateCancelButtonState()
            cmdCancel.Enabled = _criteria1CheckedCount > 0
            If tvwCriteria2.Visible Then
                cmdCancel.Enabled = (_criteria1CheckedCount > 0) And (_selectedAccountCount > 0)
            End If
        End Sub
        ''' <summary>
        ''' Handles tvwAccounts and shares _selectedAccountCount with OnCriteria2AfterCheck. The
        ''' button state here depends on that count alone, ignoring _criteria1CheckedCount.
        ''' </summary>
        Private Sub OnDomServerAfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwAccounts.AfterCheck
            Dim tnd As System.Windows.Forms.TreeNode
            tnd = e.Node
            If tnd.Checked Then
                _selectedAccountCount = _selectedAccountCount + 1
            Else
                _selectedAccountCount = _selectedAccountCount - 1
            End If
            cmdCancel.Enabled = _selectedAccountCount > 0
        End Sub

        Private Sub OnAccountNodeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwAccounts.NodeMouseClick
            Dim tnd As System.Windows.Forms.TreeNode

            tnd = e.Node
            ' A Nothing tag converts to Nothing and trims to "", so only nodes given a tag, such
            ' as those from OnAddAccountClick, enable cmdRemove.
            cmdRemove.Enabled = Len(Trim(CType(tnd.Tag, String))) > 0

        End Sub
        ''' <summary>
        ''' The count moves by one for each check event, so it stays right only if every check
        ''' change fires this event.
        ''' </summary>
        Private Sub OnCriteria1AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwCriteria1.AfterCheck
            Dim tnd As System.Windows.Forms.TreeNode
            tnd = e.Node
            If tnd.Checked Then
                _criteria1CheckedCount = _criteria1CheckedCount + 1
            Else
                _criteria1CheckedCount = _criteria1CheckedCount - 1
            End If
            UpdateCancelButtonState()
        End Sub

        Private Sub OnCriteria2AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwCriteria2.AfterCheck
            Dim tnd As System.Windows.Forms.TreeNode
            tnd = e.Node
            If tnd.Checked Then
                _selectedAccountCount = _selectedAccountCount + 1
            Else
                _selectedAccountCount = _selectedAccountCount - 1
            End If
            UpdateCancelButtonState()
        End Sub

        ''' <summary>
        ''' The button state is recomputed from the tree after each check change instead of from a
        ''' counter.
        ''' </summary>
        Private Sub OnDomServersChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwDomServers.AfterCheck
            cmdCancel.Enabled = IsNodeSelectedInTree(tvwDomServers)
        End Sub

        ''' <summary>
        ''' Runs after a node expands. When the first child has the "torch" image key,
        ''' FillTreeWithComputersEX fills the node's children. The node must have a child, because
        ''' FirstNode is Nothing otherwise.
        ''' </summary>
        Private Sub OnDomServerBeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwDomServers.AfterExpand
            Dim tnd As System.Windows.Forms.TreeNode
            tnd = e.Node
            If tnd.FirstNode.ImageKey = "torch" Then
                DomainTreeBuilder.FillTreeWithComputersEX(tvwDomServers, tnd, False, "unchecked", "", True)
                System.Windows.Forms.Application.DoEvents()
            End If
        End Sub

        Private Sub OnNavigationKeyDown _
        (ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles tvwDomServers.KeyDown
            Dim KeyCode As Short = CShort(e.KeyCode)
            Dim KeyData As Short = CShort(e.KeyData \ 65536)

            ' Any of the listed key codes marks the tree dirty, and any other key clears the flag.
            ' OnServerNodeClick skips one click while the flag is set.
            Select Case KeyCode
                Case 35, 36, 37, 38, 39, 40
                    _isDirty = True
                Case Else
                    _isDirty = False
            End Select
        End Sub

        Private Sub OnSpaceOrEnterKeyPress _
        (ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
        Handles tvwDomServers.KeyPress
            Dim KeyAscii As Short = CShort(Asc(e.KeyChar))

            ' Return or Space runs the node-click logic on the selected node. _isDirty is cleared
            ' first so that this simulated click is not skipped.
            If KeyAscii = System.Windows.Forms.Keys.Return Or _
                KeyAscii = System.Windows.Forms.Keys.Space Then
                KeyAscii = 0
                _isDirty = False

                Call OnServerNodeClick _
                    (tvwDomServers, _
                     New System.Windows.Forms.TreeNodeMouseClickEventArgs _
                         (tvwDomServers.SelectedNode, _
                          System.Windows.Forms.MouseButtons.None, 0, 0, 0))

            End If

            ' A zeroed character marks the key as handled, which suppresses its default processing
            ' in the tree.
            e.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                e.Handled = True
            End If
        End Sub

        Private Sub OnServerMouseDown _
        (ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles tvwDomServers.MouseDown
            Dim Button As Short = CShort(e.Button \ 1048576)
            Dim ModifierKeys As Short = CShort(System.Windows.Forms.Control.ModifierKeys \ 65536)
            Dim X As Single = e.X, Y As Single = e.Y

            ' _isAdvancedMode is set again on every mouse press in tvwDomServers, and is true only
            ' when the scaled button value is 2.
            _isAdvancedMode = Button = 2

        End Sub

        Private Sub OnServerNodeClick _
                                (ByVal sender As Object, _
                                 ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) _
                                 Handles tvwDomServers.NodeMouseClick
            ' With On Error Resume Next, a failing step is skipped and the remaining counter
            ' updates still run.
            On Error Resume Next
            Dim nDelta As Short
            Dim nChildCount As Short
            Dim tvwReference As TreeNode
            Dim vntSign As Object
            Dim ParentCheckState As System.Windows.Forms.CheckState
            Dim cReference As System.Windows.Forms.TreeNode

            tvwReference = e.Node

            ' A click that follows a key marked dirty is ignored once, and the flag is cleared.
            If _isDirty Then
                _isDirty = False
                Exit Sub
            End If

            '   Expand the checked node so that its child nodes are checked.
            If tvwReference.Checked And Not tvwReference.IsExpanded Then
                ' Expanding and then collapsing raises AfterExpand, so OnDomServerBeforeExpand
                ' fills any pending children before the check is spread to them. The node is left
                ' collapsed.
                tvwReference.Expand()
                tvwReference.Collapse(False)
            End If

            ' A leaf with a parent updates the child count and lets SetParentNode recompute the
            ' parent. The domain count moves only if the parent's check state changed. For
            ' example, checking the last unchecked server may check its domain and give nDelta =
            ' 1.
            If tvwReference.GetNodeCount(False) = 0 And tvwReference.Parent Is Nothing = False Then
                ParentCheckState = tvwReference.Parent.Checked
                _childCheckedCount = _childCheckedCount + IIf(tvwReference.Checked, 1, -1)
                Call DomainTreeBuilder.SetParentNode(tvwReference)
                If ParentCheckState <> tvwReference.Parent.Checked Then
                    nDelta = IIf(tvwReference.Parent.Checked, 1, -1)
                    _domainCheckedCount = _domainCheckedCount + nDelta
                End If
            Else
                ' A container or root changes the domain count by one and the child count by the
                ' number of children that SetChildNodes set. For example, checking a domain with 5
                ' children gives +1 and +5, and unchecking it gives -1 and -5.
                _domainCheckedCount = _domainCheckedCount + IIf(tvwReference.Checked, 1, -1)
                vntSign = IIf(tvwReference.Checked, 1, -1)
                cReference = tvwReference
                nChildCount = DomainTreeBuilder.SetChildNodes(tvwReference, cReference.Checked)
                nDelta = vntSign * nChildCount
                _childCheckedCount = _childCheckedCount + nDelta

            End If
            ' The snapshots are taken before the clamps below, so they can hold negative values.
            _domainCountSnapshot = _domainCheckedCount
            _childCountSnapshot = _childCheckedCount

            If _domainCheckedCount < 0 Then
                _domainCheckedCount = 0
                _domainIndex = 0
            End If

            If _childCheckedCount < 0 Then
                _childCheckedCount = 0
                _domainIndex = 0
            End If
            ' Following the example above, checking a domain with 5 children adds 1 + 5 = 6 here,
            ' and unchecking it subtracts 6 before the result is clamped to 0.
            _domainIndex = _domainIndex + IIf(tvwReference.Checked, 1, -1) + nDelta
            If _domainIndex < 0 Then _domainIndex = 0
            cmdCancel.Enabled = IsNodeSelectedInTree(tvwDomServers)
        End Sub
        ''<Summary>
        ''Adds a custom account to the list and saves it in the database.
        ''</Summary>
        Private Sub OnAddAccountClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
            ' After ValidateInput passes, adds "domain\account" as a node keyed by its lower-case
            ' text, so the remove handler and its case-insensitive delete can find it. The tag is
            ' the first letter of the chosen domain option's caption followed by the first letter
            ' of the chosen account type's caption.
            Dim objConnection As Object
            Dim tnodAccount As TreeNode
            Dim strAccount As String
            Dim strTag As String = ""
            objConnection = Nothing
            If ValidateInput(False, True) = True Then

                strAccount = Trim(txtDomName.Text) & "\" & Trim(txtAcctName.Text)
                If optDom0.Checked Then
                    strTag = Strings.Left(optDom0.Text, 1)
                ElseIf optDom1.Checked Then
                    strTag = Strings.Left(optDom1.Text, 1)
                End If
                If optAcctType0.Checked Then
                    strTag = strTag & Strings.Left(optAcctType0.Text, 1)
                ElseIf optAcctType1.Checked Then
                    strTag = strTag & Strings.Left(optAcctType1.Text, 1)
                ElseIf optAcctType2.Checked Then
                    strTag = strTag & Strings.Left(optAcctType2.Text, 1)
                End If
                tnodAccount = tvwAccounts.Nodes.Add(LCase(strAccount), strAccount)
                tnodAccount.Tag = strTag
                tvwAccounts.SelectedNode = tnodAccount
                ' Checking the new node raises AfterCheck, which runs OnDomServerAfterCheck and
                ' adds 1 to _selectedAccountCount.
                tnodAccount.Checked = True
                tnodAccount.EnsureVisible()
                ' Runs the click logic so cmdRemove reflects the new node's tag.
                Call OnAccountNodeClick(tvwAccounts, _
                        New System.Windows.Forms.TreeNodeMouseClickEventArgs(tnodAccount, Windows.Forms.MouseButtons.None, 0, 0, 0))

                'Add the node into the database.
                System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

                ' The row goes to tbltCustomList in the Schedule database. On the SQL back end the
                ' table name is prefixed with the SQL table prefix and the resource name. If the
                ' connection does not open, the node stays in the tree with no row written.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objConnection = CreateObject("ADODB.Connection")
                    If mGlob.OpenConnection(objConnection, MainModule.GObj_DataHandler.DbName("Schedule")) Then
                        objConnection.Execute("insert into tbltCustomList (ReportID,NodeText,NodeTag) values (" & _
                                       mGlob.Quotes(_selectionInfo.ReportKey) & "," & _
                                       mGlob.Quotes(strAccount) & "," & mGlob.Quotes(strTag) & ")", , CShort(128))
                        mGlob.CloseConnection(objConnection)
                    End If
                Else
                    If mGlob.OpenDBConnectionEx(objConnection, MainModule.GObj_DataHandler.SingleSQLDbName("Schedule")) Then
                        objConnection.Execute("insert into [" & ADConnectionManager.GetSQLTablesName() & _
                                        MainModule.GObj_DataHandler.GetTableResName("Schedule") & _
                                       "tbltCustomList] (ReportID,NodeText,NodeTag) values (" & _
                                       mGlob.Quotes(_selectionInfo.ReportKey) & "," & _
                                       mGlob.Quotes(strAccount) & "," & mGlob.Quotes(strTag) & ")", , CShort(128))
                        mGlob.CloseDBConnectionEx(objConnection)
                    End If
                End If

                System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

                ' The input fields and options are reset so the next account starts empty.
                ' optAcctType0 is enabled again and optDom0's tag is cleared.
                txtDomName.Text = ""
                txtAcctName.Text = ""
                optAcctType0.Enabled = True
                optDom0.Tag = ""
                optDom0.Checked = False
                optDom1.Checked = False
                optAcctType0.Checked = False
                optAcctType1.Checked = False
                optAcctType2.Checked = False
            End If
        End Sub
        ''<Summary>
        ''Removes the selected custom object from memory and the visible screen.
        ''</Summary>
        Private Sub OnRemoveAccountClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
            Dim stKeys As String
            Dim stxtSelectNextItem As String

            ' Only tagged nodes, which are custom accounts, can be removed.
            If tvwAccounts.SelectedNode Is Nothing Then Exit Sub
            If tvwAccounts.SelectedNode.Tag = "" Then Exit Sub

            ' The node name is the lower-case key given at add time, so it matches the lower-cased
            ' NodeText in the delete filter.
            stKeys = tvwAccounts.SelectedNode.Name

            ' Selection moves to the next sibling, or to the previous one when the node is last.
            ' This needs at least one other node to be present.
            If tvwAccounts.Nodes.Item(stKeys).NextNode Is Nothing Then
                stxtSelectNextItem = _
                        tvwAccounts.Nodes.Item(stKeys).PrevNode.Name
            Else
                stxtSelectNextItem = _
                        tvwAccounts.Nodes.Item(stKeys).NextNode.Name
            End If
            '   Remove the node from the database.
            Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
            ' Deletes the rows for this report whose NodeText matches the key in lower case and
            ' whose TaskName is null.
            Call DomainTreeBuilder.Zap("tbltCustomList", MainModule.GObj_DataHandler.DbName("Schedule"), "[ReportID] = " & _
                      mGlob.Quotes(_selectionInfo.ReportKey) & " and [TaskName] is null " & _
                      "and lcase([NodeText]) = " & LCase(mGlob.Quotes(stKeys)))
            Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default


            tvwAccounts.Nodes.RemoveByKey(stKeys)
            tvwAccounts.SelectedNode = tvwAccounts.Nodes.Item(stxtSelectNextItem)
            Call OnAccountNodeClick(tvwAccounts, _
                    New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwAccounts.SelectedNode, Windows.Forms.MouseButtons.None, 0, 0, 0))

            ' Removing a node raises no AfterCheck, so _selectedAccountCount is recounted from the
            ' tree instead of being adjusted by one.
            CountCheckedNodes(tvwAccounts)

            cmdCancel.Enabled = IsNodeSelectedInTree(tvwAccounts)
        End Sub
    End Class
End Namespace
