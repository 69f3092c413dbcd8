' Lets the user run a scheduled scan with no scan profile or with one picked from a combo box,
' keeping the OK and edit buttons in step with that choice and hiding the profile controls
' (resizing the tree to fill the space) when they do not apply. FillTreeReports walks the
' enterprise tree and copies checked nodes into tvwSelected. For domain reports it also records
' per-domain scan options through AddApplyToDomainNode and passes unchecked domains to
' FillDomainReports. FillDomainReports checks each domain's host level and, in domain mode, hands
' the checked host names to FillTreeWithDomains. FillTreeWithDomains rewrites that domain's rows
' in tblDomainSummaryHostsList in the temporary schedule database, on Access or SQL Server.
Imports SELLETOCommon
Imports SELLETOCommon.mGlob
Namespace NorbeVo
    Partial Friend Class frmEnterpriseWithShare
        Inherits System.Windows.Forms.Form
        'SCAN PROFILES
        Private bAnyNodeChecked As Boolean
        ''' <summary>
        ''' Set True by FillDomainReports whenever a host-level node is checked; no code here resets
        ''' it.
        ''' </summary>
        Private bAnyNodeUnChecked As Boolean
        ''' <summary>
        ''' Supplies the database name and table resource name for "TempScheduleInfo" that
        ''' FillTreeWithDomains uses on both back ends.
        ''' </summary>
        Private pSchedNow As WelraTor.DataHandler

        ''' <summary>
        ''' Checks only when bIsDomainNode is True: a message is shown for each top-level node whose
        ''' text is "Domains-Trust", and the result is False if any exist. When bIsDomainNode is
        ''' False the return value is never assigned, so the caller gets the Boolean default False.
        ''' </summary>
        Private Function CheckScanOptions(ByRef otvw As Object, ByRef bIsDomainNode As Boolean) As Boolean
            Dim bReturn As Boolean = True
            Dim i As Short
            If bIsDomainNode Then
                Dim k As Integer = 0
                '         UPGRADE_WARNING: Couldn't resolve default property of object otvw.Nodes().text. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                For i = k To otvw.Nodes.Count - 1
                    If otvw.Nodes(i).text = "Domains-Trust" Then
                        Call MsgBox("A Scan Profile cannot be applied to " & Quotes(otvw.Nodes(i).Text) & " report.", MsgBoxStyle.Information, "SELLETO")
                        bReturn = False
                    End If
                Next i
                CheckScanOptions = bReturn
            End If
        End Function

        ''' <summary>
        ''' With the first option OK is always enabled; with the profile option both OK and Edit
        ''' require a selected profile. If the combo box is empty, neither button's state is
        ''' changed.
        ''' </summary>
        Private Sub SetScheduleOption()
            If optScanOption0.Checked Then
                cmdOK.Enabled = True
            ElseIf optScanOption1.Checked Then
                If cboScanProfiles.Items.Count > 0 Then
                    If cboScanProfiles.SelectedIndex = -1 Then
                        cmdOK.Enabled = False
                        cmdEditProfile.Enabled = False
                    Else
                        cmdOK.Enabled = True
                        cmdEditProfile.Enabled = True
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' The profile dialog opens in edit mode only when a profile is selected. It receives the
        ''' combo box, the selected name, the working path and the error log path, and focus then
        ''' returns to Edit if it is still usable.
        ''' </summary>
        Private Sub cmdEditProfile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditProfile.Click
            'SCAN PROFILES
            Dim objScanProfile As String
            Dim strSelectedProfile As String = ""
            objScanProfile = ""
            If cboScanProfiles.Items.Count > 0 Then
                If cboScanProfiles.SelectedIndex >= 0 Then
                    strSelectedProfile = cboScanProfiles.Text
                    InvokeScanProfileDialog(cboScanProfiles, strSelectedProfile, NorbeVo.ScanProfile.ScanProfileCreationDispositionEnum.OPEN_SCAN_PROFILE_DIALOG, objScanProfile, CurrentPathNew("", True), CurrentPath("SELLETOErrorLog.Log", True), 1)
                End If
            End If
            If cmdEditProfile.Enabled And cmdEditProfile.Visible Then
                cmdEditProfile.Focus()
            End If
        End Sub

        ''' <summary>
        ''' Unlike Edit, this always opens the dialog in create mode, passing the current selection
        ''' when there is one and an empty name otherwise.
        ''' </summary>
        Private Sub cmdNewProfile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNewProfile.Click
            'SCAN PROFILES
            Dim objScanProfile As String
            Dim strSelectedProfile As String = ""
            objScanProfile = ""
            If cboScanProfiles.Items.Count > 0 Then
                If cboScanProfiles.SelectedIndex >= 0 Then
                    strSelectedProfile = cboScanProfiles.Text
                End If
            End If
            InvokeScanProfileDialog(cboScanProfiles, strSelectedProfile, NorbeVo.ScanProfile.ScanProfileCreationDispositionEnum.CREATE_NEW_SCAN_PROFILE, objScanProfile, CurrentPathNew("", True), CurrentPath("SELLETOErrorLog.Log", True), 1)
        End Sub

        ''' <summary>
        ''' Acts only when bShowScanOptions is False: the profile controls are hidden and the tree
        ''' moves up to where the option row began.
        ''' </summary>
        Private Sub SetScanOptionsVisibility(ByVal bIsDomainMode As Boolean, ByVal bShowScanOptions As Boolean)
            If Not bShowScanOptions Then
                optScanOption0.Visible = False
                optScanOption1.Visible = False
                cboScanProfiles.Visible = False
                cmdNewProfile.Visible = False
                cmdEditProfile.Visible = False
                tvwEnterprise.Left = 100
                tvwEnterprise.Top = optScanOption0.Top
                ' The tree stretches to 100 above the separator and leaves a 100 margin on the
                ' right; e.g. FraSeparator.Top 4000 with top 500 gives height 4000 - 600 = 3400,
                ' and client width 5000 gives width 5000 - 200 = 4800.
                tvwEnterprise.Height = FraSeparator.Top - (tvwEnterprise.Top + 100)
                tvwEnterprise.Width = Me.ClientRectangle.Width - (tvwEnterprise.Left + 100)
            End If
        End Sub

        ''' <summary>
        ''' For reports 222 to 225 at step 2, with bCheckSchedOption True and OperationMode False,
        ''' the profile controls are hidden. Search reports lose the Apply To button regardless of
        ''' the other flags.
        ''' </summary>
        Private Sub SetReportOptions(ByVal bIsDomainMode As Boolean, ByVal bCheckAndControlDialog As Boolean, ByVal bCheckSchedOption As Boolean)

            'SCAN PROFILES
            If bCheckSchedOption Then
                If Not gobjReportInfo.OperationMode Then
                    'SCAN PROFILES
                    If (gobjReportInfo.ReportID = "Report222" Or gobjReportInfo.ReportID = "Report223" Or gobjReportInfo.ReportID = "Report224" Or gobjReportInfo.ReportID = "Report225") AndAlso gobjReportInfo.Currentstep = 2 Then
                        optScanOption0.Visible = False
                        optScanOption1.Visible = False
                        cboScanProfiles.Visible = False
                        cmdNewProfile.Visible = False
                        cmdEditProfile.Visible = False
                        tvwEnterprise.Left = 100
                        ' The strip takes the option row's old top and the tree starts at its
                        ' bottom, so the height computed next is reduced by the strip's height.
                        addstrip.Top = optScanOption0.Top
                        tvwEnterprise.Top = addstrip.Bottom
                        tvwEnterprise.Height = FraSeparator.Top - (tvwEnterprise.Top + 100)
                        tvwEnterprise.Width = Me.ClientRectangle.Width - (tvwEnterprise.Left + 100)
                    End If
                End If
            End If
            'Added code to not display the Apply to button in case of search report
            If gobjReportInfo.IsSearchReport Then
                cmdApplyTo.Visible = False
            End If

        End Sub

        ''' <summary>
        ''' Keeps OK and Edit enabled only while the selection allows it.
        ''' </summary>
        Private Sub cboScanProfiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboScanProfiles.SelectedIndexChanged
            'SCAN PROFILES
            Call SetScheduleOption()
        End Sub

        Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
            ' DialogResult is set before closing so the caller sees Cancel rather than the default
            ' result.
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End Sub

        ''' <summary>
        ''' Rebuilds tvwSelected from otvw's top-level nodes, starting at Nodes(0), so otvw must
        ''' hold at least one node. The other branch adds only tvwEnterprise.SelectedNode, which
        ''' must then be set.
        ''' </summary>
        Private Sub FillTreeReports(ByRef otvw As Object, ByRef IsDomainMode As Boolean)
            Dim otvtmp As System.Windows.Forms.TreeNode
            tvwSelected.Nodes.Clear()
            otvtmp = otvw.Nodes(0)

            If gobjReportInfo.IsDomainReport Then
                While Not otvtmp Is Nothing

                    ' In domain mode a checked domain is taken whole and its option recorded in
                    ' column 0. An unchecked one is examined at host level, where individual hosts
                    ' may be checked.
                    If IsDomainMode Then
                        If otvtmp.Checked Then
                            bAnyNodeChecked = True
                            tvwSelected.Nodes.Add(otvtmp.Name, otvtmp.Text)
                            Call AddApplyToDomainNode(tvwApplyToReports, otvtmp.Text, 0)
                        Else
                            FillDomainReports(otvtmp, IsDomainMode)
                        End If
                    Else
                        If otvtmp.Checked Then
                            tvwSelected.Nodes.Add(otvtmp.Name, otvtmp.Text)
                        End If
                    End If
                    otvtmp = otvtmp.NextNode
                End While
            Else
                If gobjReportInfo.MaximumServerSelection = -1 Then
                    While Not otvtmp Is Nothing
                        If otvtmp.Checked Then
                            If otvtmp.GetNodeCount(False) > 0 Then
                                ' Before the host level is read, a checked node whose first child
                                ' has the "torch" image key is filled by FillTreeWithComputersEX
                                ' and then passed to SetChildNodes with its checked state;
                                ' FillDomainReports on the next lines reads the result.
                                If otvtmp.FirstNode.ImageKey = "torch" Then
                                    FillTreeWithComputersEX(tvwEnterprise, otvtmp, False, "unchecked", "", True)
                                    SetChildNodes(otvtmp, otvtmp.Checked)
                                End If
                            End If
                            If otvtmp.GetNodeCount(False) > 0 Then FillDomainReports(otvtmp, IsDomainMode)
                        Else
                            If otvtmp.GetNodeCount(False) > 0 Then
                                If otvtmp.FirstNode.ImageKey <> "torch" Then
                                    FillDomainReports(otvtmp, IsDomainMode)
                                End If
                            End If
                        End If
                        otvtmp = otvtmp.NextNode
                    End While
                Else
                    tvwSelected.Nodes.Add(tvwEnterprise.SelectedNode.Name, tvwEnterprise.SelectedNode.Text)

                End If
            End If
        End Sub

        ''' <summary>
        ''' Calls SetDomainScanOption with the domain name, column index and node key for every
        ''' top-level node of otvw except "Domains-Trust". FillTreeReports passes column 0 for a
        ''' whole-domain choice, and FillDomainReports passes 1 for a host-level one.
        ''' </summary>
        Private Sub AddApplyToDomainNode(ByRef otvw As Object, ByVal strNodeName As String, ByVal nColIndex As Short)
            Dim nCount As Integer
            Dim sKey As String
            Dim i As Short
            nCount = 0
            For i = nCount To otvw.Nodes.Count - 1
                sKey = otvw.Nodes(i).Name
                If sKey <> "Domains-Trust" Then
                    SetDomainScanOption(strNodeName, nColIndex, sKey, "", True)
                End If
            Next i
        End Sub

        ''' <summary>
        ''' Walks the children of otvw_Node's first child, so otvw_Node needs at least one child.
        ''' For a domain report in domain mode only the first checked host goes into tvwSelected,
        ''' standing for the domain; otherwise every checked host is added.
        ''' </summary>
        Private Sub FillDomainReports(ByRef otvw_Node As System.Windows.Forms.TreeNode, ByRef IsDomainMode As Boolean)
            Dim objCol As New Collection
            Dim objNodeTmp As System.Windows.Forms.TreeNode
            Dim bNodeAdded As Boolean
            objNodeTmp = otvw_Node.Nodes(0).FirstNode

            bNodeAdded = False

            While Not objNodeTmp Is Nothing
                If objNodeTmp.Checked Then 'selection made in DomainReports Level is transfered directly to
                    bAnyNodeUnChecked = True
                    If (gobjReportInfo.IsDomainReport And IsDomainMode) Then
                        If bNodeAdded = False Then
                            tvwSelected.Nodes.Add(objNodeTmp.Name, objNodeTmp.Text)
                            bNodeAdded = True
                        End If
                    Else
                        tvwSelected.Nodes.Add(objNodeTmp.Name, objNodeTmp.Text)
                    End If
                    ' Keeps the text after the first backslash: "CORP\HOST1" gives "HOST1". A name
                    ' with no backslash makes InStr return 0, so Mid starts at 1 and keeps the
                    ' whole name.
                    objCol.Add(Mid(objNodeTmp.Name, InStr(objNodeTmp.Name, "\") + 1))
                End If
                objNodeTmp = objNodeTmp.NextNode
            End While
            'The innerchild is checked means we need to add the computers to the ApplyToReports
            If (IsDomainMode And gobjReportInfo.IsDomainReport) Then
                If objCol.Count > 0 Then
                    Call FillTreeWithDomains(otvw_Node.Text, objCol)
                    Call AddApplyToDomainNode(tvwApplyToReports, otvw_Node.Text, 1)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Opens the back end's connection and an empty recordset, deletes this domain's existing
        ''' host rows, then appends one row per collected host. If the back end is neither Access
        ''' nor SQL Server, nothing is done.
        ''' </summary>
        Private Sub FillTreeWithDomains(ByRef sDname As String, ByRef HostNamesCol As Collection)
            Dim rs As Object = Nothing
            Dim dbconn As Object = Nothing
            Dim check As Boolean = False
            Dim bOpenConnection As Boolean
            Dim strSqlTable As String = String.Empty

            bOpenConnection = False
            'Check for database type
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                dbconn = CreateObject("ADODB.Connection")
                bOpenConnection = OpenConnection(dbconn, pSchedNow.DbName("TempScheduleInfo"))
                If (bOpenConnection = True) Then
                    rs = CreateObject("ADODB.Recordset")
                    ' The condition 1=2 returns no rows, so the recordset only provides the
                    ' table's columns for AddNew.
                    check = OpenRecordSet(rs, "Select * from tblDomainSummaryHostsList where 1=2", dbconn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                End If
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                bOpenConnection = OpenDBConnectionEx(dbconn, pSchedNow.SingleSQLDbName("TempScheduleInfo"))
                ' Only the SQL Server path sets strSqlTable; on Access it stays empty in the
                ' delete statement.
                strSqlTable = pSchedNow.GetTableResName("TempScheduleInfo")
                If (bOpenConnection = True) Then
                    check = OpenRecordsetEx(dbconn, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName & strSqlTable & "tblDomainSummaryHostsList] where 1=2")
                End If
            End If
            'If database connection succeeds
            If (bOpenConnection = True) Then
                Try
                Dim cmdDelete As Object = CreateObject("ADODB.Command")
                cmdDelete.ActiveConnection = dbconn
                cmdDelete.CommandText = "Delete from [" & ADConnectionManager.GetSQLTablesName & strSqlTable & "tblDomainSummaryHostsList] where DomainName = ?"
                ' 202 and 1 are the ADO codes for adVarWChar and adParamInput; the size is at
                ' least 1 so an empty domain name still gives a valid parameter size.
                cmdDelete.Parameters.Append(cmdDelete.CreateParameter("DomainName", 202, 1, Math.Max(1, Len(sDname)), sDname))
                ' The delete runs whenever the connection opened, whether or not the recordset
                ' did, so a failed recordset leaves the domain with no rows.
                cmdDelete.Execute(, , adExecuteNoRecords)
                cmdDelete = Nothing
                If (check = True) Then
                    ' Item 1 is always written and then removed, so the loop drains HostNamesCol,
                    ' and the caller's collection is empty afterwards.
                    While HostNamesCol.Count() <> 0
                        rs.AddNew()
                        rs("DomainName") = sDname
                        rs("Host Name") = HostNamesCol(1)
                        rs.Update()
                        HostNamesCol.Remove(1)
                    End While
                End If
                Finally
                ' Runs even if an insert throws: the recordset is closed only if it was opened,
                ' then the connection, each with the close routine matching the back end.
                If (check = True) Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseConnection(dbconn)
                Else
                    CloseDBConnectionEx(dbconn)
                End If
                End Try
            End If
        End Sub

    End Class
End Namespace
