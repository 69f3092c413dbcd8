' Handles the OK button of a dialog where hosts for one or more reports are picked, either
' directly from the enterprise tree or from a recent scan profile chosen in cboScanProfiles.
' CmdOkClick first checks the selection and makes sure tvwApplyToReports has a root node for the
' current report. It then branches on gobjReportInfo (domain report, permissions report, object or
' domain mode) and on enmHostInputOption, and either saves the selected hosts or resolves the
' profile and applies its hosts. The dialog closes with OK only if no step exits early. AddDomains
' is the extra check on the domain report path and reads the fields gb and ga.
Imports SELLETOCommon

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Read only by AddDomains, where the trust warning fires when this is True and ga is False.
    ''' </summary>
    Private gb As Boolean
    Private ga As Boolean

    ''' <summary>
    ''' Every branch of CmdOkClick reads this, so it must be set before OK is clicked; if it is
    ''' Nothing, the exception goes to the Catch, is logged, and the dialog stays open.
    ''' </summary>
    Public gobjReportInfo As SearchInfo
    ''' <summary>
    ''' enmHostInputOption chooses the host source: SelectDirectly reads the trees, SelectFromRecentScanProfile
    ''' reads the profile chosen in cboScanProfiles.
    ''' </summary>
    Dim enmHostInputOption As SELLETOCommon.mVariables.ReportHostInputOptionEnum

    ''' <summary>
    ''' On every early Exit Sub the dialog stays open with no DialogResult, so the user can correct
    ''' the selection and press OK again.
    ''' </summary>
    Private Sub CmdOkClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Try

            Dim strSelectedProfile As String
            Dim strSearchFor As String
            Dim strReportname As String
            Dim objProfileType As mVariables.ScanProfileTypeEnum


            '//=====================================================================
            '//
            '//      IS-IWS REPORT OPTIONS CHANGES    03 AUG 2005
            '//

            If enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectDirectly Then
                ' With direct selection, nothing further runs until a node in the enterprise tree
                ' is selected; the message text is the same whether or not domain selection is
                ' allowed.
                If Me.IsEnterpriseNodeSelected() = False Then

                    If (CBool(gobjReportInfo.AllowDomainSelection)) Then
                        MsgBox("Select Shares ", MsgBoxStyle.Exclamation, "SELLETO")
                    Else
                        MsgBox("Select Shares", MsgBoxStyle.Exclamation, "SELLETO")
                    End If

                    Exit Sub
                End If
            End If


            '//=====================================================================
            '//
            '//      IS-IWS REPORT OPTIONS CHANGES    03 AUG 2005
            '//-----------------------------------------------------------------------

            If (mGlob.GB_FullVersion = False) Then
                If (gobjReportInfo.IsPermissionsReport = False) Then
                    If (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectDirectly) Then
                    ElseIf (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectFromRecentScanProfile) Then
                        If (Me.cboScanProfiles.Items.Count > 0) Then
                            If (Me.cboScanProfiles.SelectedIndex > -1) Then
                                strSelectedProfile = Me.cboScanProfiles.Text
                            End If
                        End If
                    End If
                ElseIf (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectDirectly) Then
                    If CBool(gobjReportInfo.AllowDomainSelection) = False Then
                        If tvwEnterprise.SelectedNode IsNot Nothing Then
                            GoTo DoNotExit
                        End If
                    End If
                ElseIf (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectFromRecentScanProfile) Then
                    If (Me.cboScanProfiles.Items.Count > 0) Then
                        If (Me.cboScanProfiles.SelectedIndex > -1) Then
                            strSelectedProfile = Me.cboScanProfiles.Text
                        End If
                    End If
                End If
            End If

DoNotExit:
            'If no topmost node is already there in treeview of Report Option
            If tvwApplyToReports.Nodes.Count = 0 Then
                ' InStr returns a 1-based position, and any non-zero value counts as True. For
                ' "Access|acc", InStr gives 7, so the node text is Mid(…,1,6) = "Access" and the
                ' key is Mid(…,8) = "acc".
                If InStr(gobjReportInfo.ReportName, "|") Then
                    strReportname = Mid(gobjReportInfo.ReportName, 1, InStr(gobjReportInfo.ReportName, "|") - 1)
                    strSearchFor = Mid(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
                    ' TreeNodeCollection.Add(key, text) takes the key first, so the part after "|"
                    ' becomes the node Name and the part before it becomes the visible Text.
                    tvwApplyToReports.Nodes.Add(strSearchFor, strReportname)
                Else
                    ' Without a "|", the whole report name becomes the node text and no key is
                    ' given.
                    tvwApplyToReports.Nodes.Add(gobjReportInfo.ReportName)
                End If
            End If
            '//=====================================================================


            '//=====================================================================
            '//
            '//      IS-IWS REPORT OPTIONS CHANGES    03 AUG 2005
            '//

            If (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectDirectly) Then
                If Me.IsEnterpriseNodeSelected() = False Then
                    '//
                    '//      Report must have a domain selected, if not then warn user.
                    '//
                    If (CBool(gobjReportInfo.AllowDomainSelection)) Then
                        MsgBox("Select a domain/server", MsgBoxStyle.Exclamation, "SELLETO")
                    Else
                        MsgBox("Select a server", MsgBoxStyle.Exclamation, "SELLETO")
                    End If
                    Exit Sub
                End If
                ' Runs only after the selection check has passed, and before the domain and
                ' permission branches below that read the trees.
                Call FillTreeReports(Me.tvwEnterprise, gobjReportInfo.IsStandardReport)
            End If

            If (gobjReportInfo.IsDomainReport = True) Then
                If (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectDirectly) Then
                    ' A False result stops the handler before DeleteSelectedReports runs, so no
                    ' reports change when the trust warning has been shown.
                    If (AddDomains(Me.tvwApplyToReports, gobjReportInfo.IsDomainReport) = False) Then
                        Exit Sub
                    End If
                    Call DeleteSelectedReports(Me.tvwApplyToReports, Me.tvwSelected, gobjReportInfo.IsStandardReport, enmHostInputOption)
                ElseIf (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectFromRecentScanProfile) Then
                    ' On the profile path, a failed CheckScanOptions stops the handler before any
                    ' profile is looked up or applied.
                    If (CheckScanOptions(Me.tvwApplyToReports, gobjReportInfo.IsDomainReport) = False) Then
                        Exit Sub
                    End If

                    '//      Profiles
                    If (Me.cboScanProfiles.Items.Count > 0) Then
                        If (Me.cboScanProfiles.SelectedIndex > -1) Then
                            strSelectedProfile = Me.cboScanProfiles.Text
                            ' objProfileType is passed on to the apply call only after
                            ' GetScanProfileType returns True; if it fails, the handler warns and
                            ' exits with nothing applied.
                            If (Me.GetScanProfileType(strSelectedProfile, objProfileType) = False) Then
                                MsgBox("Unable to retrive profile type for " & Quotes(strSelectedProfile) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "SELLETO")
                                Exit Sub
                            End If
                            ' The back end decides which apply routine runs. If it is neither SQL
                            ' Server nor Access, nothing is applied, but the dialog still closes
                            ' with OK.
                            If (ADConnectionManager.BackEndDatabase = mVariables.BackEndDatabaseEnum.SQLServerDatabase) Then
                                Call ApplyScanProfileToSelectedReportsSQL(Me.tvwApplyToReports, enmHostInputOption, strSelectedProfile, objProfileType)
                            ElseIf (ADConnectionManager.BackEndDatabase = mVariables.BackEndDatabaseEnum.AccessDatabase) Then
                                Call ApplyScanProfileToSelectedReports(Me.tvwApplyToReports, enmHostInputOption, strSelectedProfile, objProfileType)
                            End If
                        End If
                    End If

                End If
            Else    '//      If report has permission effects along with domain effect or report with no domain effects

                If gobjReportInfo.IsPermissionsReport = False Then
                    If (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectDirectly) Then
                        ' This is the direct-selection path for reports that are neither domain
                        ' nor permission reports; the standard-report flag is converted with CBool
                        ' before it is passed.
                        Call DeleteSelectedProReports(Me.tvwApplyToReports, Me.tvwSelected, CBool(gobjReportInfo.IsStandardReport), enmHostInputOption)
                    ElseIf (enmHostInputOption = mVariables.ReportHostInputOptionEnum.SelectFromRecentScanProfile) Then
                        ' Same profile handling as in the domain-report branch: the type must
                        ' resolve first, then the back end picks the apply routine.
                        If (Me.cboScanProfiles.Items.Count > 0) Then
                            If (Me.cboScanProfiles.SelectedIndex > -1) Then
                                strSelectedProfile = Me.cboScanProfiles.Text
                                If (Me.GetScanProfileType(strSelectedProfile, objProfileType) = False) Then
                                    MsgBox("Unable to retrive profile type for " & Quotes(strSelectedProfile) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "SELLETO")
                                    Exit Sub
                                End If
                                If (ADConnectionManager.BackEndDatabase = mVariables.BackEndDatabaseEnum.SQLServerDatabase) Then
                                    Call ApplyScanProfileToSelectedReportsSQL(Me.tvwApplyToReports, enmHostInputOption, strSelectedProfile, objProfileType)
                                ElseIf (ADConnectionManager.BackEndDatabase = mVariables.BackEndDatabaseEnum.AccessDatabase) Then
                                    Call ApplyScanProfileToSelectedReports(Me.tvwApplyToReports, enmHostInputOption, strSelectedProfile, objProfileType)
                                End If
                            End If
                        End If
                    End If
                Else
                    '//
                    '//      Permission reports
                    '//
                    If CBool(gobjReportInfo.OperationMode) = False Then '//by object mode

                        ' In object mode, any input option other than a scan profile saves the
                        ' hosts selected in tvwSelected against the nodes of tvwApplyToReports.
                        If (enmHostInputOption <> mVariables.ReportHostInputOptionEnum.SelectFromRecentScanProfile) Then
                            Call SaveHostsForReportNodes(Me.tvwApplyToReports, Me.tvwSelected, gobjReportInfo.EnumObjectType)
                        Else
                            If (Me.cboScanProfiles.Items.Count > 0) Then
                                If (Me.cboScanProfiles.SelectedIndex > -1) Then

                                    strSelectedProfile = Me.cboScanProfiles.Text
                                    If (Me.GetScanProfileType(strSelectedProfile, objProfileType) = False) Then
                                        MsgBox("Unable to retrive profile type for " & Quotes(strSelectedProfile) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "SELLETO")
                                        Exit Sub
                                    End If

                                    ' Collects one "D" & domain & "\" & computer entry per host in
                                    ' the profile; for domain CORP and computer FS01 the entry is
                                    ' "DCORP\FS01". The Contains check drops duplicates when a
                                    ' computer is listed twice.
                                    Dim listofsearch As New List(Of String)
                                    Dim DomainsList As Object = Nothing
                                    Dim ComputersList As Object = Nothing
                                    Dim strList As Object = Nothing
                                    Dim I As Integer
                                    Dim J As Integer
                                    Dim F As Object = Nothing

                                    ' The domain and computer lists come back as arrays walked
                                    ' with UBound. If a lookup returns False or Nothing, that
                                    ' level adds nothing, and the list can end up empty.
                                    If (Me.GetDomainListForScanProfile(strSelectedProfile, DomainsList, strList) = True) Then
                                        If (IsNothing(DomainsList) = False) Then
                                            For I = 0 To UBound(DomainsList)
                                                If (Me.GetComputerListForScanProfile(strSelectedProfile, DomainsList(I), ComputersList, F) = True) Then
                                                    If (IsNothing(ComputersList) = False) Then
                                                        For J = 0 To UBound(ComputersList)
                                                            If (listofsearch.Contains("D" & DomainsList(I) & "\" & ComputersList(J)) = False) Then
                                                                listofsearch.Add("D" & DomainsList(I) & "\" & ComputersList(J))
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If

                                    ' The host list is saved only when at least one host was
                                    ' found. The input option is still saved below even when the
                                    ' list is empty.
                                    If (listofsearch.Count > 0) Then
                                        Call SaveHostListForReportNodes(Me.tvwApplyToReports, gobjReportInfo.EnumObjectType, listofsearch)
                                    End If

                                    If (gobjReportInfo.IsPermissionsReport) Then
                                        Dim strList1 As String = String.Empty
                                        ' The profile name and its resolved type are saved
                                        ' together with the input option, for every report. The
                                        ' type must have been retrieved above, or this line is
                                        ' never reached.
                                        For K As Integer = 0 To Me.tvwApplyToReports.Nodes.Count - 1
                                            strList1 = Me.tvwApplyToReports.Nodes(K).Name
                                            Call SaveReportHostInputOption(strList1, Nothing, True, enmHostInputOption, strSelectedProfile, objProfileType)
                                        Next

                                    End If
                                End If
                            End If
                        End If
                    Else                                                                '//by domain mode
                        ' In domain mode the hosts are saved under the report's name:
                        ' TempReportName for a search report, otherwise ReportName.
                        If (enmHostInputOption <> mVariables.ReportHostInputOptionEnum.SelectFromRecentScanProfile) Then
                            If (gobjReportInfo.IsSearchReport = True) Then
                                Call SaveHostsForReport(Me.tvwSelected, gobjReportInfo.EnumObjectType, gobjReportInfo.TempReportName)
                            Else
                                Call SaveHostsForReport(Me.tvwSelected, gobjReportInfo.EnumObjectType, gobjReportInfo.ReportName)
                            End If
                        Else
                            If (Me.cboScanProfiles.Items.Count > 0) Then
                                If (Me.cboScanProfiles.SelectedIndex > -1) Then
                                    ' Repeats the selection test on the line above, so it holds
                                    ' whenever that one does.
                                    If (Me.cboScanProfiles.SelectedIndex <> -1) Then

                                        strSelectedProfile = Me.cboScanProfiles.Text
                                        If (Me.GetScanProfileType(strSelectedProfile, objProfileType) = False) Then

                                            MsgBox("Unable to retrive profile type for " & Quotes(strSelectedProfile) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "SELLETO")
                                            Exit Sub

                                        End If
                                        ' Builds the same de-duplicated "D<domain>\<computer>"
                                        ' list as the object-mode branch, this time from the
                                        ' selected profile.
                                        Dim ClistofMc As New List(Of String)
                                        Dim DomainsList As Object = Nothing
                                        Dim ComputersList As Object = Nothing
                                        Dim strList As Object = Nothing
                                        Dim i As Integer
                                        Dim I1 As Integer
                                        Dim J As Integer
                                        Dim f As Object = Nothing

                                        If (Me.GetDomainListForScanProfile(strSelectedProfile, DomainsList, strList) = True) Then
                                            If (IsNothing(DomainsList) = False) Then
                                                For I1 = 0 To UBound(DomainsList)
                                                    If (Me.GetComputerListForScanProfile(strSelectedProfile, DomainsList(I1), ComputersList, f) = True) Then
                                                        If (IsNothing(ComputersList) = False) Then
                                                            For J = 0 To UBound(ComputersList)
                                                                If (ClistofMc.Contains("D" & DomainsList(I1) & "\" & ComputersList(J)) = False) Then
                                                                    ClistofMc.Add("D" & DomainsList(I1) & "\" & ComputersList(J))
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If

                                        ' Hosts are collected only when the profile produced at
                                        ' least one host. Search reports again use TempReportName
                                        ' and other reports use ReportName.
                                        If (ClistofMc.Count > 0) Then
                                            If (gobjReportInfo.IsSearchReport = True) Then
                                                Call CollectHostsFromSQLTable(gobjReportInfo.EnumObjectType, ClistofMc, gobjReportInfo.TempReportName)
                                            Else
                                                Call CollectHostsFromSQLTable(gobjReportInfo.EnumObjectType, ClistofMc, gobjReportInfo.ReportName)
                                            End If
                                        End If
                                        If (gobjReportInfo.IsPermissionsReport) Then
                                            Dim strList1 As String = String.Empty
                                            For i = 0 To Me.tvwApplyToReports.Nodes.Count - 1
                                                strList1 = Me.tvwApplyToReports.Nodes(i).Name
                                            Next
                                            ' Unlike object mode, which saves once per report
                                            ' node, domain mode saves the input option once. It
                                            ' uses ReportName and also passes the current step,
                                            ' the search flag and TempReportName.
                                            Call SavePermissionReportHostInputOption(gobjReportInfo.ReportName, enmHostInputOption, strSelectedProfile, objProfileType, gobjReportInfo.Currentstep, gobjReportInfo.IsSearchReport, gobjReportInfo.TempReportName)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            '
            ' //===========================================================


            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            ' Reached only when no check above exited, so the caller sees DialogResult OK only
            ' after the hosts or profile have been handled.
            Me.Close()
        Catch exp As Exception
            ' Any exception in the handler is logged through the Err object, which VB fills in
            ' inside a Catch. Nothing is rethrown, and the dialog stays open.
            mGlob.WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "CmdOkClick")
        End Try
    End Sub

    ''' <summary>
    ''' The parameters are passed ByRef but are not assigned here. tvwDomains is late-bound, so it
    ''' only needs to expose Nodes with Text.
    ''' </summary>
    Private Function AddDomains(ByRef tvwDomains As Object, ByRef mblnDomainReport As Boolean) As Boolean
        Dim blnResult As Boolean = True

        ' Exiting before AddDomains is assigned returns the default False. CmdOkClick calls this
        ' only when IsDomainReport is True, so that case does not arise there.
        If mblnDomainReport = False Then Exit Function
        Dim i As Short

        ' Each node whose text is "Domains-Trust" is tested, so several such nodes can show the
        ' message more than once, but the result is simply False.
        For i = 0 To tvwDomains.Nodes.Count - 1
            If tvwDomains.Nodes(i).Text = "Domains-Trust" Then
                If gb = True And ga = False Then
                    MsgBox("Selected server(s) may not be applicable for all the reports", MsgBoxStyle.Information, "SELLETO")
                    blnResult = False
                End If
            End If
        Next

        ' True means the caller may go on to DeleteSelectedReports; False means a trust node was
        ' found while gb is True and ga is False.
        AddDomains = blnResult
    End Function
End Class
End Namespace
