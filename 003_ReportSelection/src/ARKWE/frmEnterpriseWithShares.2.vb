' Handles the OK button of a dialog that picks hosts for one or more reports, either as checked
' servers in the enterprise tree or as a saved scan profile chosen in cboScanProfiles. CmdOKClick
' first checks that the choice in _hostInputOption is complete and makes sure tvwApplyToReports
' has at least one node. It then branches on the kind of report in gobjReportInfo (domain,
' non-permissions, or permissions in either operation mode) and hands the trees, profile name and
' profile type to the matching save or apply routine. ValidateDomainTrustSelection reads the
' _domainTrustPending and _domainTrustAcknowledged flags to block the domain-report network path.
' Any early Exit Sub leaves the dialog open; only a complete run sets DialogResult to OK and
' closes it.
Imports ARKWECommon
Imports ReportSelection
Imports ReportSelection.AppConstants
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace ARKWE
Partial Public Class frmEnterpriseWithShares
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "Control Events"

    ''' <summary>
    ''' Applies the hosts selected from the network or from a scan profile
    ''' to the reports and closes the dialog.
    ''' </summary><remarks></remarks>
    Private Sub CmdOKClick(eventSender As System.Object, eventArgs As System.EventArgs) Handles cmdOK.Click
        ' Set from the selected combo entry in each branch that needs it, and passed on as the
        ' profile to apply or record.
        Dim strScanProfileName As String
        ' Filled by DomainTreeBuilder.GetScanProfileType before any scan profile is applied. The
        ' network paths pass ScanProfileType2.spTypeUnknown instead.
        Dim scanprofiletype As ScanProfileType2 = Nothing
        Try

            ' With network input at least one server node must be checked. Both messages are the
            ' same, so the AllowDomainSelection flag changes nothing here. Either way the handler
            ' exits without saving.
            If _hostInputOption = HostInputOption2.HostInputOptionFromNetwork Then
                If HasCheckedServerNode() = False Then
                    If gobjReportInfo.AllowDomainSelection = True Then
                        MsgBox("Select Shares ", vbExclamation, "ARKWE")
                        Exit Sub
                    End If
                    MsgBox("Select Shares", vbExclamation, "ARKWE")
                    Exit Sub
                End If
            End If

            If _hostInputOption = HostInputOption2.HostInputOptionFromScanProfile Then
                ' A missing selection and an entry whose item data is -1 are treated alike. In
                ' both cases no real profile is chosen, and the later branches rely on this check
                ' having passed.
                If Me.cboScanProfiles.SelectedIndex < 0 OrElse VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) = -1 Then
                    MsgBox("Select a scan profile", vbExclamation, "ARKWE")
                    Exit Sub
                End If
            End If

            ' In the non-full version these two blocks only read the selected profile's name into
            ' strScanProfileName for scan profile input. Network input does nothing in either
            ' block.
            If mGlob.GB_FullVersion = False And gobjReportInfo.IsPermissionsReport = False Then
                If _hostInputOption = HostInputOption2.HostInputOptionFromNetwork Then
                ElseIf _hostInputOption = HostInputOption2.HostInputOptionFromScanProfile Then
                    If Me.cboScanProfiles.Items.Count > 0 Then
                        If Me.cboScanProfiles.SelectedIndex > -1 Then
                            If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                strScanProfileName = VB6.GetItemString(Me.cboScanProfiles, cboScanProfiles.SelectedIndex)
                            End If
                        End If
                    End If
                End If
            ElseIf mGlob.GB_FullVersion = False And gobjReportInfo.IsPermissionsReport = True Then
                If _hostInputOption = HostInputOption2.HostInputOptionFromNetwork Then
                ElseIf _hostInputOption = HostInputOption2.HostInputOptionFromScanProfile Then
                    If Me.cboScanProfiles.Items.Count > 0 Then
                        If Me.cboScanProfiles.SelectedIndex > -1 Then
                            If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                strScanProfileName = VB6.GetItemString(Me.cboScanProfiles, cboScanProfiles.SelectedIndex)
                            End If
                        End If
                    End If
                End If
            End If

            ' Fallback when no target report was listed: the current report becomes the only
            ' target. For a ReportName such as "Share Access|rpt42", the text before the pipe
            ' ("Share Access") becomes the node text and the text after it ("rpt42") becomes the
            ' node key. Without a pipe, the whole name is used as the node text.
            If tvwApplyToReports.Nodes.Count = 0 Then
                Dim reportname, splitreportname As String
                If InStr(gobjReportInfo.ReportName, "|") <> 0 Then
                    reportname = Mid(gobjReportInfo.ReportName, 1, InStr(gobjReportInfo.ReportName, "|") - 1)
                    splitreportname = Mid(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
                    Me.tvwApplyToReports.Nodes.Add(splitreportname, reportname)
                Else
                    Me.tvwApplyToReports.Nodes.Add(gobjReportInfo.ReportName)
                End If

            End If

            ' Second network check, this time with a message that depends on AllowDomainSelection.
            ' It runs before PopulateSelectedTree so that tvwSelected is only built from a checked
            ' selection.
            If _hostInputOption = HostInputOption2.HostInputOptionFromNetwork Then
                If HasCheckedServerNode() = False Then
                    If gobjReportInfo.AllowDomainSelection = True Then
                        MsgBox("Select a domain/server", vbExclamation, "ARKWE")
                        Exit Sub
                    End If
                    MsgBox("Select a server", vbExclamation, "ARKWE")
                    Exit Sub
                End If
                ' Builds the selection from tvwEnterprise. It runs before the save calls below
                ' that take tvwSelected.
                PopulateSelectedTree(tvwEnterprise, gobjReportInfo.IsStandardReport)
            End If

            ' Branch order matters: a domain report takes the first branch even if it is also a
            ' permissions report. The final Else is reached only when IsPermissionsReport is True.
            If gobjReportInfo.IsDomainReport Then
                If _hostInputOption = HostInputOption2.HostInputOptionFromNetwork Then
                    ' Called here only when IsDomainReport is True. With a False second argument
                    ' the function would return its default value, False, and the handler would
                    ' stop.
                    If ValidateDomainTrustSelection(tvwApplyToReports, gobjReportInfo.IsDomainReport) = False Then
                        Exit Sub
                    End If
                    ' Network input has no profile, so an empty name and spTypeUnknown are stored
                    ' with the schedules.
                    SaveApplyToReportsSchedules(tvwApplyToReports, tvwSelected, gobjReportInfo.IsStandardReport, _hostInputOption, "", ScanProfileType2.spTypeUnknown)
                ElseIf _hostInputOption = HostInputOption2.HostInputOptionFromScanProfile Then

                    If ValidateScanProfileTargets(tvwApplyToReports, gobjReportInfo.IsDomainReport) = False Then
                        Exit Sub
                    End If

                    If Me.cboScanProfiles.Items.Count > 0 Then
                        If Me.cboScanProfiles.SelectedIndex > -1 Then
                            If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                strScanProfileName = VB6.GetItemString(Me.cboScanProfiles, cboScanProfiles.SelectedIndex)
                                ' Without a profile type the profile cannot be applied. The user
                                ' is told and the dialog stays open.
                                If DomainTreeBuilder.GetScanProfileType(strScanProfileName, scanprofiletype) = False Then
                                    MsgBox("Unable to retrive profile type for " & mGlob.Quotes(strScanProfileName) & ". The profile cannot be applied.", vbExclamation, "ARKWE")
                                    Exit Sub

                                End If

                                ' BackEndDatabase chooses between the two apply routines. For any
                                ' value other than 0 or 1, neither runs, yet the dialog still
                                ' closes with OK.
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    ApplyScanProfileToSelectedReports(tvwApplyToReports, _hostInputOption, strScanProfileName, scanprofiletype)
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    ApplyScanProfileToSelectedReports2(tvwApplyToReports, _hostInputOption, strScanProfileName, scanprofiletype)

                                End If

                            End If
                        End If
                    End If
                End If
            ElseIf gobjReportInfo.IsPermissionsReport = False Then
                If _hostInputOption = HostInputOption2.HostInputOptionFromNetwork Then
                    ' Non-permission reports with network input save schedules from tvwSelected,
                    ' again with no profile name and spTypeUnknown.
                    SaveEnterpriseSchedules(tvwApplyToReports, tvwSelected, gobjReportInfo.IsStandardReport, _hostInputOption, "", ScanProfileType2.spTypeUnknown)
                ElseIf _hostInputOption = HostInputOption2.HostInputOptionFromScanProfile Then
                    If Me.cboScanProfiles.Items.Count > 0 Then
                        If Me.cboScanProfiles.SelectedIndex > -1 Then
                            If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                strScanProfileName = VB6.GetItemString(Me.cboScanProfiles, cboScanProfiles.SelectedIndex)
                                If DomainTreeBuilder.GetScanProfileType(strScanProfileName, scanprofiletype) = False Then
                                    MsgBox("Unable to retrive profile type for " & mGlob.Quotes(strScanProfileName) & ". The profile cannot be applied.", vbExclamation, "ARKWE")
                                    Exit Sub
                                End If
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    ApplyScanProfileToSelectedReports(tvwApplyToReports, _hostInputOption, strScanProfileName, scanprofiletype)
                                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                                    ApplyScanProfileToSelectedReports2(tvwApplyToReports, _hostInputOption, strScanProfileName, scanprofiletype)


                                End If
                            End If
                        End If
                    End If
                End If
            Else
                ' Permissions reports split on OperationMode. False records hosts per target
                ' report node; True replaces the hosts of the single current report, or of its
                ' temporary copy for search reports.
                If gobjReportInfo.OperationMode = False Then
                    If _hostInputOption = HostInputOption2.HostInputOptionFromScanProfile Then
                        If Me.cboScanProfiles.Items.Count > 0 Then
                            If Me.cboScanProfiles.SelectedIndex > -1 Then
                                If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                    strScanProfileName = VB6.GetItemString(Me.cboScanProfiles, cboScanProfiles.SelectedIndex)
                                    If DomainTreeBuilder.GetScanProfileType(strScanProfileName, scanprofiletype) = False Then
                                        MsgBox("Unable to retrive profile type for " & mGlob.Quotes(strScanProfileName) & ". The profile cannot be applied.", vbExclamation, "ARKWE")
                                        Exit Sub
                                    End If

                                    ' Collects every computer of every domain in the profile as
                                    ' "D" & domain & "\" & computer. For example, domain "CORP"
                                    ' with computer "FS01" gives "DCORP\FS01". The Contains check
                                    ' keeps each pair only once.
                                    Dim lst As New List(Of String)

                                    Dim arrComp As Object = Nothing
                                    Dim arrDom As Object = Nothing
                                    Dim strdomain As Object = Nothing
                                    Dim strcomp As Object = Nothing

                                    ' arrDom is filled by the call and walked from 0 to UBound. A
                                    ' False result or Nothing leaves lst empty.
                                    If GetDomainListForScanProfile(strScanProfileName, arrDom, strdomain) = True Then
                                        If Not IsNothing(arrDom) Then
                                            For d = 0 To UBound(arrDom)

                                                If Me.GetComputerListForScanProfile(strScanProfileName, arrDom(d), arrComp, strcomp) = True Then
                                                    If Not IsNothing(arrComp) Then
                                                        For c = 0 To UBound(arrComp)
                                                            If Not lst.Contains("D" & arrDom(d) & "\" & arrComp(c)) Then
                                                                lst.Add("D" & arrDom(d) & "\" & arrComp(c))
                                                            End If
                                                        Next

                                                    End If

                                                End If
                                            Next
                                        End If
                                    End If

                                    ' An empty list skips the host save, but the input option
                                    ' below is still recorded.
                                    If lst.Count > 0 Then
                                        SaveHostListForReport(tvwApplyToReports, gobjReportInfo.EnumObjectType, lst)
                                    End If
                                    If gobjReportInfo.IsPermissionsReport = True Then
                                        Dim reportname As String = String.Empty
                                        ' Every target report node gets the input option.
                                        For i = 0 To tvwApplyToReports.Nodes.Count - 1
                                            ' The node Name is the key given when the node was
                                            ' added, and it identifies the report whose input
                                            ' option is saved.
                                            reportname = tvwApplyToReports.Nodes.Item(i).Name

                                            ' Each target report records scan-profile input
                                            ' together with the profile name and type, so the
                                            ' report can later resolve its hosts from the profile.
                                            DomainTreeBuilder.SaveReportHostInputOption(reportname, Nothing, True, _hostInputOption, strScanProfileName, scanprofiletype)
                                        Next
                                    End If

                                End If
                            End If
                        End If
                    Else
                        ' Network input in this mode rebuilds the host list of every target report
                        ' from the nodes in tvwSelected.
                        RebuildHostListFromNodes(tvwApplyToReports, tvwSelected, gobjReportInfo.EnumObjectType)
                    End If
                Else
                    If _hostInputOption = HostInputOption2.HostInputOptionFromScanProfile Then
                        If Me.cboScanProfiles.Items.Count > 0 Then
                            If Me.cboScanProfiles.SelectedIndex > -1 Then
                                If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                    strScanProfileName = VB6.GetItemString(Me.cboScanProfiles, cboScanProfiles.SelectedIndex)
                                    If DomainTreeBuilder.GetScanProfileType(strScanProfileName, scanprofiletype) = False Then
                                        MsgBox("Unable to retrive profile type for " & mGlob.Quotes(strScanProfileName) & ". The profile cannot be applied.", vbExclamation, "ARKWE")
                                        Exit Sub
                                    End If
                                    ' Same domain-and-computer expansion as in the branch above,
                                    ' producing "D"-prefixed, de-duplicated entries.
                                    Dim lst As New List(Of String)

                                    Dim arrComp As Object = Nothing
                                    Dim arrDom As Object = Nothing
                                    Dim strdomain As Object = Nothing
                                    Dim strcomp As Object = Nothing

                                    If GetDomainListForScanProfile(strScanProfileName, arrDom, strdomain) = True Then
                                        If Not IsNothing(arrDom) Then
                                            For d = 0 To UBound(arrDom)

                                                If Me.GetComputerListForScanProfile(strScanProfileName, arrDom(d), arrComp, strcomp) = True Then
                                                    If Not IsNothing(arrComp) Then
                                                        For c = 0 To UBound(arrComp)
                                                            If Not lst.Contains("D" & arrDom(d) & "\" & arrComp(c)) Then
                                                                lst.Add("D" & arrDom(d) & "\" & arrComp(c))
                                                            End If
                                                        Next
                                                    End If

                                                End If
                                            Next
                                        End If
                                    End If

                                    If lst.Count > 0 Then
                                        ' Search reports work on TempReportName, others on
                                        ' ReportName. The same rule applies to the network save
                                        ' further down.
                                        If gobjReportInfo.IsSearchReport Then
                                            ReplaceReportHosts(gobjReportInfo.EnumObjectType, lst, gobjReportInfo.TempReportName)
                                        Else
                                            ReplaceReportHosts(gobjReportInfo.EnumObjectType, lst, gobjReportInfo.ReportName)
                                        End If
                                    End If
                                    If gobjReportInfo.IsPermissionsReport = True Then
                                        Dim reportname As String = String.Empty
                                        For i = 0 To tvwApplyToReports.Nodes.Count - 1
                                            reportname = tvwApplyToReports.Nodes.Item(i).Name
                                        Next
                                        ' Saved once for the current report. The current step and
                                        ' search flag decide where the option is stored.
                                        DomainTreeBuilder.SavePermissionReportHostInputOption(gobjReportInfo.ReportName, _hostInputOption, strScanProfileName, scanprofiletype, gobjReportInfo.Currentstep, gobjReportInfo.IsSearchReport, gobjReportInfo.TempReportName)
                                    End If

                                End If
                            End If
                        End If
                    Else
                        ' Network input: hosts come from tvwSelected and go to the temporary
                        ' report for search reports, or to the report itself otherwise.
                        If gobjReportInfo.IsSearchReport = True Then
                            SavePermissionReportHosts(tvwSelected, gobjReportInfo.EnumObjectType, gobjReportInfo.TempReportName)

                        Else
                            SavePermissionReportHosts(tvwSelected, gobjReportInfo.EnumObjectType, gobjReportInfo.ReportName)
                        End If
                    End If
                End If

            End If



            ' Set before Close so that the caller's ShowDialog returns OK. Paths that exit early
            ' never reach this line, so the caller sees the dialog as not confirmed.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK

            Me.Close()
        Catch ex As Exception
            ' Any exception is logged through the VB Err object filled by the Catch. DialogResult
            ' is not set and the form is not closed, so the user can retry.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "CmdOKClick")
        End Try
    End Sub

    ''' <summary>
    ''' Warns when a trusted domain node is among the selection while the
    ''' trust has not been acknowledged.
    ''' </summary><remarks></remarks>
    Private Function ValidateDomainTrustSelection(ByRef e As Object, ByRef o As Boolean) As Boolean
        ' Only top-level nodes of the passed tree are examined, through late binding on Object.
        ' The Short counter limits the loop to 32767 nodes.
        Dim n As Short
        Dim lrettemp As Boolean
        ' Starts as True so that a tree with no trust node, or an acknowledged trust, passes.
        lrettemp = True
        If o = True Then

            For n = 0 To e.Nodes.Count - 1
                ' A "Domains-Trust" node blocks only while a trust is pending and not yet
                ' acknowledged. The message appears once for each such node.
                If e.Nodes(n).Text = "Domains-Trust" Then
                    If _domainTrustPending = True And _domainTrustAcknowledged = False Then
                        MsgBox("Selected server(s) may not be applicable for all the reports", vbInformation, "ARKWE")
                        lrettemp = False
                    End If
                End If
            Next n
            ' The result is assigned only inside the If. When o is False, the function returns
            ' False.
            ValidateDomainTrustSelection = lrettemp
        End If
    End Function
#End Region

End Class
End Namespace
