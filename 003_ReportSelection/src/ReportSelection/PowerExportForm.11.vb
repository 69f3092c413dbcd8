' Manages the report-selection trees of the export form. A right-button press on the domain or
' server tree suppresses that tree's double-click and node-click handlers. Other clicks load the
' hosts for the clicked report into the matching grid. Checking report nodes by mouse or keyboard
' passes the check to child and parent nodes through DomainTreeBuilder, keeps a running count of
' checked reports, and recomputes whether Next is enabled from the wizard step and report
' category. RebuildReportCriteria works out each report's criteria from stored rows or from
' Reports defaults and hands them to SaveReportCriteria, which writes the criteria tables and
' refreshes the cache that LoadReportCriteria reads. A key press that DomainTreeBuilder ignores
' sets _domainsChanged, so the next node click is skipped and the flag is cleared.
Option Strict Off
Option Explicit On

Imports ARKWECommon

Namespace ReportSelection
    Partial Friend Class PowerExportForm
        Inherits System.Windows.Forms.Form

        'specifies the selected reports collection

        'holds the report information of the currently clicked node

        'used to check the keyboard input
        Private _domainsChanged As Boolean

        'indicates if the user has clicked the right key

        'the number of reports selected in the checked state. this is the counter for sub checked/unchecked items
        Private _checkedReportCount As Short

        Private Sub LoadReportCriteria(ByRef strRepName As String, ByRef mSelReps As Collection)
            ' Any failure below, such as a report name missing from _reportCache, is skipped;
            ' strCriteria then stays empty and the box keeps showing "Not Applicable".
            On Error Resume Next

            txtCriteriaDesc.Text = "Not Applicable"

            _reportSettings.Initialize()
            _reportSettings.ReportName = strRepName

            Dim strCriteria As String
            ' _reportCache is keyed by report name, and SaveReportCriteria replaces the entry each
            ' time criteria are saved.
            strCriteria = _reportCache.Item(strRepName).CriteriaDesc

            ' Blank or whitespace-only descriptions are ignored, so the default text stays and
            ' CriteriaDesc is not set.
            If Len(Trim(strCriteria)) > 0 Then
                txtCriteriaDesc.Text = strCriteria
                _reportSettings.CriteriaDesc = strCriteria
            End If

        End Sub

        ''' <summary>
        ''' A double-click forwards to the shared selection handler with cmdDomainList0 as sender,
        ''' unless the last mouse press on either host tree was the right button.
        ''' </summary>
        Private Sub OnDomainListPrimaryClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tvwDomainReports.DoubleClick
            If _isEditing Then Exit Sub
            OnReportSelectionClick(cmdDomainList0, New System.EventArgs())
        End Sub

        Private Sub OnGridMouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwDomainReports.MouseDown
            ' MouseButtons values are bit flags (Left &H100000, Right &H200000, Middle &H400000),
            ' so integer division gives 1, 2 or 4 for a single button, and a right press gives 2.
            Dim Button As Short = eventArgs.Button \ &H100000
            Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
            Dim X As Single = eventArgs.X
            Dim Y As Single = eventArgs.Y

            ' A right press sets _isEditing, and both host trees' double-click and node-click
            ' handlers do nothing while it is True; any later non-right press on either tree
            ' clears it.
            _isEditing = (Button = 2)
        End Sub

        Private Sub OnDomainNodeMouseClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwDomainReports.NodeMouseClick
            Dim Node As System.Windows.Forms.TreeNode = eventArgs.Node

            If _isEditing Then Exit Sub

            ' In delivery-only mode the report is identified by the node's Text, otherwise by its
            ' Name; either way the hosts load into grdDomains as domain hosts.
            If IsDeliveryOnly Then
                Call LoadSelectedHostsForReport(grdDomains, Node.Text, IsDeliveryOnly, AppConstants.ReportHostType.ReportHostTypeDomain)
            Else
                Call LoadSelectedHostsForReport(grdDomains, Node.Name, IsDeliveryOnly, AppConstants.ReportHostType.ReportHostTypeDomain)
            End If
        End Sub

        Private Sub OnDomainListSecondaryClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tvwServerReports.DoubleClick
            If _isEditing Then Exit Sub
            ' Same forwarding as the domain tree, using cmdDomainList1 as sender.
            OnReportSelectionClick(cmdDomainList1, New System.EventArgs())
        End Sub

        Private Sub OnTreeMouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwServerReports.MouseDown
            Dim Button As Short = eventArgs.Button \ &H100000
            Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
            Dim X As Single = eventArgs.X
            Dim Y As Single = eventArgs.Y
            ' Shares _isEditing with the domain tree, so a right press here also blocks the domain
            ' tree's handlers.
            _isEditing = (Button = 2)
        End Sub

        Private Sub OnServerNodeMouseClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwServerReports.NodeMouseClick
            Dim Node As System.Windows.Forms.TreeNode = eventArgs.Node

            If _isEditing Then Exit Sub

            ' Both modes pass Node.Name, so grdServers is loaded by node key as computer hosts
            ' whatever IsDeliveryOnly is.
            If IsDeliveryOnly Then
                Call LoadSelectedHostsForReport(grdServers, Node.Name, IsDeliveryOnly, AppConstants.ReportHostType.ReportHostTypeComputer)
            Else
                Call LoadSelectedHostsForReport(grdServers, Node.Name, IsDeliveryOnly, AppConstants.ReportHostType.ReportHostTypeComputer)
            End If
        End Sub

        ''' <summary>
        ''' Setting Checked in code also raises AfterCheck, so the key and click handlers re-run
        ''' this check too; user/resource reports accept any checked node, and other categories need
        ''' a checked non-root node.
        ''' </summary>
        Private Sub OnReportSelectionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwReports.AfterCheck
            Dim enmCurrentReportCategory As ReportCategory
            enmCurrentReportCategory = GetSelectedCategory()
            If enmCurrentReportCategory = ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS Then
                cmdNext.Enabled = HasCheckedNodeInTree(tvwReports)
            Else
                cmdNext.Enabled = HasCheckedNonRootNode(tvwReports)
            End If
        End Sub

        Private Sub OnReportTreeBeforeSelect(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwReports.BeforeExpand
        End Sub

        Private Sub OnReportTreeKeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwReports.KeyDown
            Dim KeyCode As Short = eventArgs.KeyCode
            Dim Shift As Short = eventArgs.KeyData \ &H10000

            Dim clickedNode As System.Windows.Forms.TreeNode
            Dim intCount As Short

            ' The flag becomes True only when DomainTreeBuilder says this key should be ignored;
            ' the next NodeMouseClick then exits early and clears it.
            _domainsChanged = False

            If tvwReports.SelectedNode Is Nothing Then Exit Sub

            ' Report nodes are never toggled from the keyboard.
            If tvwReports.SelectedNode.ImageKey = "Report" Then Exit Sub

            _domainsChanged = DomainTreeBuilder.IgnoreKeyboardInputForNodeSelection(KeyCode)

            If _domainsChanged Then Exit Sub

            KeyCode = 0

            clickedNode = tvwReports.SelectedNode

            ' The node is toggled so that SetChildNodes, SetParentNode and the counter all work
            ' from the new state; the toggle at the end of this handler restores the node's own
            ' value.
            clickedNode.Checked = IIf(clickedNode.Checked, False, True)

            ' A leaf updates only its parent and counts as one report; a node with children pushes
            ' the new state down, takes its count from SetChildNodes, and updates its parent only
            ' if it has one.
            If clickedNode.GetNodeCount(False) = 0 Then
                DomainTreeBuilder.SetParentNode(clickedNode)
                intCount = 1
            Else
                intCount = DomainTreeBuilder.SetChildNodes(clickedNode, clickedNode.Checked)
                If Not (clickedNode.Parent Is Nothing) Then
                    DomainTreeBuilder.SetParentNode(clickedNode)
                End If
            End If
            ' If SetChildNodes returns 3, checking adds 3 to the counter and unchecking subtracts
            ' 3.
            If clickedNode.Checked Then
                _checkedReportCount = _checkedReportCount + intCount
            Else
                _checkedReportCount = _checkedReportCount - intCount
            End If

            ' This restores the node's own Checked value, and AfterCheck fires again.
            clickedNode.Checked = IIf(clickedNode.Checked, False, True)

        End Sub

        Private Sub OnReportTreeNodeMouseClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwReports.NodeMouseClick
            Dim intCount As Short
            Dim clickedNode As System.Windows.Forms.TreeNode
            Dim blnCheckHit As Boolean

            clickedNode = eventArgs.Node
            ' The click counts as a checkbox hit when it landed on the state image or carries no
            ' button; only such hits change _checkedReportCount.
            blnCheckHit = (eventArgs.Button = System.Windows.Forms.MouseButtons.None) OrElse (tvwReports.HitTest(eventArgs.Location).Location = System.Windows.Forms.TreeViewHitTestLocations.StateImage)

            ' This uses up the flag left by an ignored key press, so that one click is not
            ' handled.
            If _domainsChanged Then
                _domainsChanged = False
                Exit Sub
            End If

            _isInitialLoad = True

            ' Report nodes are only focused and selected; a leaf updates its parent and counts as
            ' one; a node with children passes its Checked state down and, if it is not a root,
            ' up.
            If clickedNode.ImageKey = "Report" Then
                tvwReports.Focus()
                tvwReports.SelectedNode = clickedNode
            ElseIf clickedNode.GetNodeCount(False) = 0 Then
                DomainTreeBuilder.SetParentNode(clickedNode)
                ' A click away from the checkbox leaves the counter unchanged.
                If Not blnCheckHit Then
                ElseIf clickedNode.Checked Then
                    _checkedReportCount = _checkedReportCount + 1
                Else
                    _checkedReportCount = _checkedReportCount - 1
                End If
            Else
                intCount = DomainTreeBuilder.SetChildNodes(clickedNode, clickedNode.Checked)
                If Not (clickedNode.Parent Is Nothing) Then
                    DomainTreeBuilder.SetParentNode(clickedNode)
                End If
                If Not blnCheckHit Then
                ElseIf clickedNode.Checked Then
                    _checkedReportCount = _checkedReportCount + intCount
                Else
                    _checkedReportCount = _checkedReportCount - intCount
                End If
            End If

            ' This runs for every handled click, including a plain selection of a report node.
            UpdateNextButtonState()
        End Sub

        Private Sub UpdateNextButtonState()
            Dim enmCurrentReportCategory As ReportCategory
            'determines the authorities that have been selected and checks if they can select the user/resources report.
            '**************************************************************************
            Select Case _currentStep

                ' Step 1 applies the category rules, steps 2 to 7 always enable Next, and any
                ' other step leaves Next as it is.
                Case 1
                    'allow users to perform user/resource reports only for a single domain/machine/container at a time
                    If IsDeliveryOnly Then
                        cmdNext.Enabled = HasCheckedNonRootNode(tvwReports)
                    Else
                        enmCurrentReportCategory = GetSelectedCategory()
                        ' Next starts disabled, so categories other than user/resource and
                        ' permissions keep it off.
                        cmdNext.Enabled = False
                        If enmCurrentReportCategory = ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS Then
                            cmdNext.Enabled = HasCheckedNodeInTree(tvwReports)
                        ElseIf enmCurrentReportCategory = ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS Then
                            ' Permissions reports need no checked node.
                            cmdNext.Enabled = True
                        End If
                    End If
                Case 2 To 7
                    'allow other reports to be run for 7 domains/machines/containers at a time only
                    cmdNext.Enabled = True
            End Select
            '***************************************************************************
        End Sub

        ''' <summary>
        ''' reportTree is late bound, and only the entries of its own Nodes collection are visited,
        ''' not their descendants.
        ''' </summary>
        Private Sub RebuildReportCriteria(ByRef reportTree As Object)
            Dim combo2each As Boolean
            Dim bCriteria1Valid As Boolean
            Dim allnull As Boolean
            Dim bCriteria2 As Boolean
            Dim blnConnected As Boolean
            Dim i As Short
            Dim repID As Short
            Dim objConn As Object = Nothing
            Dim objRep As Object
            Dim blnIsOrgCriteriaValid As Boolean
            Dim crit1 As Object = Nothing
            Dim crit2forall As Object = Nothing

            blnConnected = False
            blnIsOrgCriteriaValid = False

            Dim arrCriteria2 As String
            Dim RepName As String
            Dim strSql As String
            Dim TableStr As String = String.Empty

            ' default criteria is added in the database for the reports selected by user
            If ADConnectionManager.BackEndDatabase = 0 Then
                objConn = CreateObject("ADODB.Connection")
                blnConnected = mGlob.OpenConnection(objConn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                blnConnected = mGlob.OpenDBConnectionEx(objConn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
                TableStr = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
            End If

            If blnConnected Then

                objRep = New WelraTor.Reports
                objRep.GObj_DataHandler = MainModule.GObj_DataHandler

                For i = 0 To reportTree.Nodes.Count - 1

                    RepName = reportTree.Nodes(i).Name
                    ' Node names are expected to be "Report" followed by a number, and with Option
                    ' Strict Off the remainder converts to Short; for example, "Report150" gives
                    ' 150, which lies between 101 and 299 and sets bCriteria2.
                    repID = Replace(RepName, "Report", "")

                    bCriteria2 = False
                    If repID > 100 And repID < 300 Then bCriteria2 = True

                    'select criteria of all selected reports
                    If repID < 300 Then
                        MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & RepName
                        strSql = "Select * from [" & ADConnectionManager.GetSQLTablesName() & TableStr & "tblCriteria1] where [ReportID] = " & mGlob.Quotes(RepName)
                        ' allnull is True when tblCriteria1 holds no rows for this report;
                        ' defaults from the Reports object are then used instead of stored
                        ' settings.
                        bCriteria1Valid = mGlob.HasData(strSql, IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")))
                        allnull = Not bCriteria1Valid

                        If allnull = False Then
                            DomainTreeBuilder.GetCriteriaSettings(RepName, crit1, Nothing, "2")
                        Else
                            crit1 = objRep.GetCriteria1.clone
                        End If

                        combo2each = False

                        ' When criteria 2 is required, a report with no stored rows clones the
                        ' defaults and, for reports 101 to 299, prefixes the first value with
                        ' ".."; otherwise the stored settings are read with GetCriteriaSettings
                        ' and "1".
                        If objRep.IsCriteria2Required(RepName) Then
                            combo2each = True

                            If allnull = True Then
                                crit2forall = objRep.GetCriteria2.Clone
                                If bCriteria2 Then
                                    crit2forall(0) = ".." & crit2forall(0)
                                End If
                            Else
                                DomainTreeBuilder.GetCriteriaSettings(RepName, Nothing, crit2forall, "1")
                            End If
                        End If

                        ' save default criteria in the database
                        If combo2each = False Then
                            arrCriteria2 = objRep.GetCriteriaDescription(RepName, crit1, crit2forall, allnull)
                            Call SaveReportCriteria(objConn, RepName, crit1, allnull, arrCriteria2, TableStr)
                        Else
                            ' Only this branch passes crit2forall, so tblCriteria2 is written only
                            ' for reports that require criteria 2.
                            arrCriteria2 = objRep.GetCriteriaDescription(RepName, crit1, crit2forall, allnull)
                            Call SaveReportCriteria(objConn, RepName, crit1, allnull, arrCriteria2, TableStr, crit2forall)
                        End If

                    End If
                    ' Both are cleared on each pass so one report's criteria never reach the next.
                    crit1 = Nothing
                    crit2forall = Nothing
                Next i

                ' The connection is closed by the same backend route that opened it.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseConnection(objConn)
                Else
                    mGlob.CloseDBConnectionEx(objConn)
                End If

                objRep = Nothing
                crit1 = Nothing
                crit2forall = Nothing
            End If
        End Sub

        ''' <summary>
        ''' prvIsFirst receives allnull from RebuildReportCriteria, so True means no criteria rows
        ''' were stored for the report.
        ''' </summary>
        Private Sub SaveReportCriteria(ByRef cConnectionObj As Object, ByRef cReportName As String, ByRef cReportCriteria1 As Object, ByRef prvIsFirst As Boolean, ByRef cCriteriaDescStr As String, ByVal cTable As String, Optional ByRef cReportCriteria2 As Object = Nothing, Optional ByRef cCustomListCriteria2Arr As Object = Nothing)

            On Error Resume Next

            Dim intCriteria1Upper As Short
            Dim intCriteria2Upper As Short

            Dim intPipePos As Short
            Dim strNodeText As String
            Dim intKeyPos As Short

            Dim RepInfo As New ReportExportSettings

            ' ADO State 0 means the connection is closed, and nothing is written.
            If cConnectionObj.state = 0 Then Exit Sub
            ' With no stored rows, only element 0 of each array is written and nothing is deleted;
            ' otherwise both criteria tables are cleared for the report and every element is
            ' rewritten. For example, a three-entry default crit1 stores only its first entry.
            If prvIsFirst Then
                intCriteria1Upper = 0
                intCriteria2Upper = 0
            Else
                intCriteria1Upper = UBound(cReportCriteria1)

                If IsNothing(cReportCriteria2) = False Then
                    intCriteria2Upper = UBound(cReportCriteria2)
                End If
                cConnectionObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & cTable & "tblCriteria1] where [ReportID] = " & mGlob.Quotes(cReportName), , adExecuteNoRecords)
                cConnectionObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & cTable & "tblCriteria2] where [ReportID] = " & mGlob.Quotes(cReportName), , adExecuteNoRecords)
            End If
            Dim sqlCrit1 As String = "Select [Criteria1] from [" & ADConnectionManager.GetSQLTablesName() & cTable & "tblCriteria1] where ReportID = " & mGlob.Quotes(cReportName)
            Dim cDb As String = IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))

            ' Rows are inserted only when none exist, so after the deletes above every element
            ' gets written.
            If Not mGlob.HasData(sqlCrit1, cDb) Then
                For intKeyPos = 0 To intCriteria1Upper
                    cConnectionObj.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName() & cTable & "tblCriteria1] ([ReportID], [Criteria1]) values(" & mGlob.Quotes(cReportName) & "," & mGlob.Quotes(cReportCriteria1(intKeyPos)) & ")", , adExecuteNoRecords)
                Next
            End If

            If (IsNothing(cReportCriteria2) = False) Then

                ' An empty first entry means there is no criteria 2, and tblCriteria2 is left
                ' alone.
                If (cReportCriteria2(0) <> "") Then

                    Dim sqlCrit2 As String = "Select [Criteria2] from [" & ADConnectionManager.GetSQLTablesName() & cTable & "tblCriteria2] where ReportID = " & mGlob.Quotes(cReportName)
                    cDb = IIf(ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"), MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))

                    If Not mGlob.HasData(sqlCrit2, cDb) Then

                        For intKeyPos = 0 To intCriteria2Upper
                            cConnectionObj.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName() & cTable & "tblCriteria2] ([ReportID],[Criteria2]) values(" & mGlob.Quotes(cReportName) & "," & mGlob.Quotes(cReportCriteria2(intKeyPos)) & ")", , adExecuteNoRecords)
                        Next
                    End If
                End If
            End If

            If (IsNothing(cCustomListCriteria2Arr) = False) Then
                ' Existing custom-list rows for the report are replaced; each entry is "text|tag"
                ' split at the first pipe, so "Srv1|x" becomes NodeText "Srv1" and NodeTag "x".
                If (cCustomListCriteria2Arr(0) <> "") Then
                    cConnectionObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & cTable & "tbltCustomList] where ReportID = " & mGlob.Quotes(cReportName), , adExecuteNoRecords)

                    For intKeyPos = 0 To UBound(cCustomListCriteria2Arr)
                        intPipePos = InStr(cCustomListCriteria2Arr(intKeyPos), "|")
                        strNodeText = Mid(cCustomListCriteria2Arr(intKeyPos), 1, intPipePos - 1)
                        Dim strNodeTag As String
                        strNodeTag = Mid(cCustomListCriteria2Arr(intKeyPos), intPipePos + 1)
                        cConnectionObj.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName() & cTable & "tbltCustomList] ([ReportID],[NodeText],[NodeTag]) values(" & mGlob.Quotes(cReportName) & "," & mGlob.Quotes(strNodeText) & "," & mGlob.Quotes(strNodeTag) & " )", , adExecuteNoRecords)
                    Next

                End If
            End If

            'Save info to report object
            RepInfo.ReportName = cReportName
            RepInfo.CriteriaDesc = cCriteriaDescStr

            Err.Clear()

            ' Remove raises an error when the name is not cached, and On Error Resume Next skips
            ' it; Add then stores the new entry, so the cache keeps one current entry per report
            ' for LoadReportCriteria.
            _reportCache.Remove(cReportName)

            Err.Clear()
            _reportCache.Add(RepInfo, cReportName)

            RepInfo = Nothing

        End Sub
    End Class
End Namespace
