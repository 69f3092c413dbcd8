' Runs when the user confirms the report selection form: it checks the host input choice, makes
' sure the report tree has at least one entry, then saves hosts or a scan profile for the chosen
' reports. The work splits three ways: domain reports, other non-permission reports, and
' permission reports, which split again on OperationMode. Scan profile paths all read the selected
' combo entry and look up its profile type before saving anything. The form closes only when no
' check fails; every failed check exits early and leaves the form open so the user can fix the
' choice.
Imports Microsoft.VisualBasic.Compatibility
Imports ARKWECommon
Namespace ReportSelection
Partial Friend Class EnterpriseForm
    Inherits Form
#Region " Attribute "
#End Region
#Region " Commands "
    ''' <summary>
    ''' Every branch below depends on _hostInputOption and the flags on gobjReportInfo. Checks come
    ''' first so nothing is saved while the choice is incomplete.
    ''' </summary>
    Private Sub ApplyReportSelection(ByVal e As Object, ByVal o As EventArgs) Handles cmdOK.Click
        Dim strCurProfile As String
        ' In network mode at least one server must be checked. The message mentions domains only
        ' when the report allows domain selection.
        If _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
            If HasCheckedServer() = False Then
                If gobjReportInfo.AllowDomainSelection Then
                    MsgBox("Select a domain/server", MsgBoxStyle.Exclamation, "ARKWE")
                Else
                    MsgBox("Select a server", MsgBoxStyle.Exclamation, "ARKWE")
                End If
                Exit Sub
            End If
        End If
        ' In the limited version both arms read the selected profile name the same way. Entries
        ' whose item data is -1 are skipped, so they never count as a profile.
        If mGlob.GB_FullVersion = False Then
            If gobjReportInfo.IsPermissionsReport = False Then
                If _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                    If cboScanProfiles.Items.Count > 0 Then
                        If cboScanProfiles.SelectedIndex > -1 Then
                            If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                strCurProfile = VB6.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
                            End If
                        End If
                    End If
                End If
            Else
                If _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                    If cboScanProfiles.Items.Count > 0 Then
                        If cboScanProfiles.SelectedIndex > -1 Then
                            If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                strCurProfile = VB6.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' An empty apply-to tree is seeded with the current report so the save steps below always
        ' have at least one node to work on.
        If tvwApplyToReports.Nodes.Count = 0 Then
            ' A name such as "Logons|My Logons" is split at its first "|". InStr gives 7, so
            ' Mid(...,1,6) is "Logons" and Mid(...,8) is "My Logons". Any later "|" stays in the
            ' custom part.
            If InStr(gobjReportInfo.ReportName, "|") <> 0 Then
                Dim strBuiltinName As String = Mid(gobjReportInfo.ReportName, 1, InStr(gobjReportInfo.ReportName, "|") - 1)
                Dim ReportCustomName As String = Mid(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
                ' Nodes.Add(key, text) sets the node Name to the custom name and its Text to the
                ' built-in name. The permission branch later reads Name before it reads Text.
                tvwApplyToReports.Nodes.Add(ReportCustomName, strBuiltinName)
            Else
                ' A node added by text alone has an empty Name. The permission save loop below
                ' then falls back to its Text.
                tvwApplyToReports.Nodes.Add(gobjReportInfo.ReportName)
            End If
        End If
        ' The server check runs again here, after seeding, and PopulateSelectedTree is called only
        ' once it passes.
        If _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
            If HasCheckedServer() = False Then
                If gobjReportInfo.AllowDomainSelection Then
                    MsgBox("Select a domain/server", MsgBoxStyle.Exclamation, "ARKWE")
                Else
                    MsgBox("Select a server", MsgBoxStyle.Exclamation, "ARKWE")
                End If
                Exit Sub
            End If
            PopulateSelectedTree(tvwEnterprise, gobjReportInfo.IsStandardReport)
        End If
        ' Domain reports either check trust nodes (network) or validate profile targets (scan
        ' profile) before saving. Any other input option saves nothing here, and the form still
        ' closes.
        If gobjReportInfo.IsDomainReport = True Then
            If _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
                ' A False result means the user has already been warned about Domains-Trust nodes,
                ' and the form stays open.
                If CheckTrustNodes(tvwApplyToReports, gobjReportInfo.IsDomainReport) = False Then Exit Sub
                ' In network mode no profile applies, so an empty profile name and spTypeUnknown
                ' are passed.
                SaveSelectedNodeSchedules(tvwApplyToReports, tvwSelected, gobjReportInfo.IsStandardReport, _hostInputOption, "", AppConstants.ScanProfileType2.spTypeUnknown)
            ElseIf _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                ' If validation fails, the sub exits before any profile data is read or copied.
                If ValidateScanProfileTargets(tvwApplyToReports, gobjReportInfo.IsDomainReport) = False Then Exit Sub
                If cboScanProfiles.Items.Count > 0 Then
                    If cboScanProfiles.SelectedIndex > -1 Then
                        If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                            strCurProfile = VB6.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)

                            'KW:18068 starts
                            Dim xsProfileType As AppConstants.ScanProfileType2
                            ' For the "Users and Groups" and "Domains" reports the backend is
                            ' first switched from MDB to the saved backup value, so the profile
                            ' type is read from that store.
                            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB And (SelectedBuiltinReportName = "Users and Groups" Or SelectedBuiltinReportName = "Domains") Then
                                ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                            End If

                            ' The profile type is needed by both apply calls below. If it can't be
                            ' read, the sub exits and BackEndDatabase keeps the value set just
                            ' above.
                            If DomainTreeBuilder.GetScanProfileType(strCurProfile, xsProfileType) = False Then
                                MsgBox("Unable to retrive profile type for " & mGlob.Quotes(strCurProfile) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "ARKWE")
                                Exit Sub
                            End If
                            ' For these two reports the profile details and the profile list are
                            ' copied across, and the backend is then set to MDB. That makes the
                            ' next test choose the MDB apply path.
                            If SelectedBuiltinReportName = "Users and Groups" Or SelectedBuiltinReportName = "Domains" Then
                                DomainTreeBuilder.CopyComputerSavedProfileDetails(strCurProfile)
                                DomainTreeBuilder.CopyComputerSavedProfiles(strCurProfile)
                                ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                            End If 'Task : 32293
                            'KW:18068 Ends

                            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                                ApplyScanProfileToSelectedReports(tvwApplyToReports, _hostInputOption, strCurProfile, xsProfileType)
                            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                                ApplyScanProfileToSelectedReportsSQL(tvwApplyToReports, _hostInputOption, strCurProfile, xsProfileType)
                            End If
                        End If
                    End If
                End If
            End If
        Else 'no domain report reports reports
            ' Reports that are neither domain nor permission reports save node schedules in
            ' network mode, or apply a profile in scan profile mode.
            If gobjReportInfo.IsPermissionsReport = False Then
                If _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork Then
                    ' This works like the domain network path but uses SaveNodeSchedulesFromTrees,
                    ' again with no profile name or type.
                    SaveNodeSchedulesFromTrees(tvwApplyToReports, tvwSelected, gobjReportInfo.IsStandardReport, _hostInputOption, "", AppConstants.ScanProfileType2.spTypeUnknown)
                ElseIf _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                    If cboScanProfiles.Items.Count > 0 Then
                        If cboScanProfiles.SelectedIndex > -1 Then
                            If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                strCurProfile = VB6.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)

                                'KW:18068 starts
                                Dim xsProfileType As AppConstants.ScanProfileType2
                                ' This is the same backend switch as in the domain branch: use the
                                ' backup store for the two named reports, copy the profile data,
                                ' then return to MDB before applying.
                                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB And (SelectedBuiltinReportName = "Users and Groups" Or SelectedBuiltinReportName = "Domains") Then
                                    ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                                End If

                                If DomainTreeBuilder.GetScanProfileType(strCurProfile, xsProfileType) = False Then
                                    MsgBox("Unable to retrive profile type for " & mGlob.Quotes(strCurProfile) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "ARKWE")
                                    Exit Sub
                                End If
                                If SelectedBuiltinReportName = "Users and Groups" Or SelectedBuiltinReportName = "Domains" Then
                                    DomainTreeBuilder.CopyComputerSavedProfileDetails(strCurProfile)
                                    DomainTreeBuilder.CopyComputerSavedProfiles(strCurProfile)
                                    ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                                End If 'Task : 32293
                                'KW:18068 Ends

                                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                                    ApplyScanProfileToSelectedReports(tvwApplyToReports, _hostInputOption, strCurProfile, xsProfileType)
                                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                                    ApplyScanProfileToSelectedReportsSQL(tvwApplyToReports, _hostInputOption, strCurProfile, xsProfileType)
                                End If
                            End If
                        End If
                    End If
                End If
            Else 'Permission reports
                ' Permission reports with OperationMode False save per node of tvwApplyToReports.
                ' Those with OperationMode True save per report name through tvwSelected.
                If gobjReportInfo.OperationMode = False Then
                    If _hostInputOption <> AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                        ' Every input option except scan profile saves the checked hosts for the
                        ' report's object type straight from the trees.
                        SaveHostInputOptions(tvwApplyToReports, tvwSelected, gobjReportInfo.EnumObjectType)
                    ElseIf _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                        If cboScanProfiles.Items.Count > 0 Then
                            If cboScanProfiles.SelectedIndex > -1 Then
                                If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                    strCurProfile = VB6.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)

                                    'KW:18068 starts
                                    Dim xsProfileType As AppConstants.ScanProfileType2
                                    ' Permission reports read the profile type without any backend
                                    ' switch.
                                    If DomainTreeBuilder.GetScanProfileType(strCurProfile, xsProfileType) = False Then
                                        MsgBox("Unable to retrive profile type for " & mGlob.Quotes(strCurProfile) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "ARKWE")
                                        Exit Sub
                                    End If
                                    Dim cllTmpDirectoryComputers As List(Of String)
                                    cllTmpDirectoryComputers = New List(Of String)
                                    Dim objADScanProfileNames As Object
                                    objADScanProfileNames = Nothing
                                    Dim objADDomainNames As Object
                                    objADDomainNames = Nothing
                                    Dim objNetbiosDomainNames As Object
                                    objNetbiosDomainNames = Nothing
                                    Dim objNetbiosScanProfileNames As Object
                                    objNetbiosScanProfileNames = Nothing


                                    ' Computers in the profile are gathered domain by domain into
                                    ' keys of the form "D" & domain & "\" & computer. For domain
                                    ' "CORP" and computer "PC1" this gives "DCORP\PC1". The domain
                                    ' and computer arrays are late-bound Objects walked with
                                    ' UBound.
                                    If GetDomainListForScanProfile(strCurProfile, objADDomainNames, objNetbiosDomainNames) = True Then
                                        If IsNothing(objADDomainNames) = False Then
                                            For nlThisDomain As Integer = 0 To UBound(objADDomainNames)
                                                ' For each domain the computer list is requested
                                                ' again into the same variables. A failed request or
                                                ' a Nothing list skips that domain.
                                                If GetComputerListForScanProfile(strCurProfile, objADDomainNames(nlThisDomain), objADScanProfileNames, objNetbiosScanProfileNames) = True Then
                                                    If IsNothing(objADScanProfileNames) = False Then
                                                        For nlThisComputer As Integer = 0 To UBound(objADScanProfileNames)
                                                            ' Contains skips a key that is already present, so a
                                                            ' computer reported twice for the same domain is
                                                            ' stored once.
                                                            If cllTmpDirectoryComputers.Contains("D" & objADDomainNames(nlThisDomain) & "\" & objADScanProfileNames(nlThisComputer)) = False Then
                                                                cllTmpDirectoryComputers.Add("D" & objADDomainNames(nlThisDomain) & "\" & objADScanProfileNames(nlThisComputer))
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' The host list is saved only when at least one computer was
                                    ' found. A profile with no resolvable computers still saves
                                    ' the input option below.
                                    If cllTmpDirectoryComputers.Count > 0 Then
                                        SaveHostList(tvwApplyToReports, gobjReportInfo.EnumObjectType, cllTmpDirectoryComputers)
                                    End If
                                    If gobjReportInfo.IsPermissionsReport Then
                                        Dim strSelected As String
                                        strSelected = String.Empty
                                        ' The option is saved for every node, under its Name, or
                                        ' under its text when the node has no key.
                                        For i As Integer = 0 To tvwApplyToReports.Nodes.Count - 1
                                            strSelected = tvwApplyToReports.Nodes(i).Name
                                            If strSelected = String.Empty Then strSelected = tvwApplyToReports.Nodes(i).Text
                                            ' Every node gets the same profile name and profile
                                            ' type. Only the key (Name or Text) differs from node
                                            ' to node.
                                            DomainTreeBuilder.SaveReportHostInputOption(strSelected, Nothing, True, _hostInputOption, strCurProfile, xsProfileType)
                                        Next
                                    End If
                                    'KW:18068 Ends
                                End If
                            End If
                        End If
                    End If
                Else 'reports with Usersview flavour and the only report with Computerview Flavour
                    ' Here hosts come from tvwSelected and are saved under a report name. Search
                    ' reports use TempReportName and all others use ReportName.
                    If _hostInputOption <> AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                        If gobjReportInfo.IsSearchReport = True Then
                            SaveHostListForReport(tvwSelected, gobjReportInfo.EnumObjectType, gobjReportInfo.TempReportName)
                        Else
                            SaveHostListForReport(tvwSelected, gobjReportInfo.EnumObjectType, gobjReportInfo.ReportName)
                        End If
                    ElseIf _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                        If cboScanProfiles.Items.Count > 0 Then
                            If cboScanProfiles.SelectedIndex > -1 Then
                                If VB6.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
                                    strCurProfile = VB6.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)

                                    'KW:18068 starts
                                    Dim xsProfileType As AppConstants.ScanProfileType2
                                    ' This path and the one above handle a failed type lookup the
                                    ' same way: exit with the form still open.
                                    If DomainTreeBuilder.GetScanProfileType(strCurProfile, xsProfileType) = False Then
                                        MsgBox("Unable to retrive profile type for " & mGlob.Quotes(strCurProfile) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, "ARKWE")
                                        Exit Sub
                                    End If
                                    Dim cllTmpDirectoryComputers As List(Of String)
                                    cllTmpDirectoryComputers = New List(Of String)
                                    Dim objADScanProfileNames As Object
                                    objADScanProfileNames = Nothing
                                    Dim objADDomainNames As Object
                                    objADDomainNames = Nothing
                                    Dim objNetbiosDomainNames As Object
                                    objNetbiosDomainNames = Nothing
                                    Dim objNetbiosScanProfileNames As Object
                                    objNetbiosScanProfileNames = Nothing


                                    ' The computer keys are built the same way as in the
                                    ' OperationMode False path, "D" & domain & "\" & computer,
                                    ' with repeats skipped.
                                    If GetDomainListForScanProfile(strCurProfile, objADDomainNames, objNetbiosDomainNames) = True Then
                                        If IsNothing(objADDomainNames) = False Then
                                            For nlThisDomain As Integer = 0 To UBound(objADDomainNames)
                                                If GetComputerListForScanProfile(strCurProfile, objADDomainNames(nlThisDomain), objADScanProfileNames, objNetbiosScanProfileNames) = True Then
                                                    If IsNothing(objADScanProfileNames) = False Then
                                                        For nlThisComputer As Integer = 0 To UBound(objADScanProfileNames)
                                                            If cllTmpDirectoryComputers.Contains("D" & objADDomainNames(nlThisDomain) & "\" & objADScanProfileNames(nlThisComputer)) = False Then
                                                                cllTmpDirectoryComputers.Add("D" & objADDomainNames(nlThisDomain) & "\" & objADScanProfileNames(nlThisComputer))
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' Entries are saved under TempReportName for search reports
                                    ' and ReportName otherwise, and only when at least one
                                    ' computer was found.
                                    If cllTmpDirectoryComputers.Count > 0 Then
                                        If gobjReportInfo.IsSearchReport = True Then
                                            SaveHostListEntries(gobjReportInfo.EnumObjectType, cllTmpDirectoryComputers, gobjReportInfo.TempReportName)
                                        Else
                                            SaveHostListEntries(gobjReportInfo.EnumObjectType, cllTmpDirectoryComputers, gobjReportInfo.ReportName)
                                        End If
                                    End If

                                    ' This branch only runs for permission reports, so the test
                                    ' always passes here.
                                    If gobjReportInfo.IsPermissionsReport Then
                                        Dim strSelected As String
                                        strSelected = String.Empty
                                        For i As Integer = 0 To tvwApplyToReports.Nodes.Count - 1
                                            strSelected = tvwApplyToReports.Nodes(i).Name
                                        Next
                                        ' The input option is saved once for the report, not per
                                        ' node. ReportName, Currentstep, the search flag and
                                        ' TempReportName all go with the profile and its type.
                                        DomainTreeBuilder.SavePermissionReportHostInputOption(gobjReportInfo.ReportName, _hostInputOption, strCurProfile, xsProfileType, gobjReportInfo.Currentstep, gobjReportInfo.IsSearchReport, gobjReportInfo.TempReportName)
                                    End If
                                    'KW:18068 Ends
                                End If
                            End If
                        End If
                    End If


                End If
            End If
        End If
        ' Only reached when no check above exited early. Closing the form ends the selection.
        Me.Close()
    End Sub
#End Region
#Region " TreeView Operations "
    ''' <summary>
    ''' Goes through the apply-to tree of a domain report and warns when a "Domains-Trust" node is
    ''' present while a child node is selected and apply-to-all is off. When blnIsDomainReport is
    ''' False it leaves before assigning a result, so it returns False. The only caller in this form
    ''' passes True.
    ''' </summary>
    Private Function CheckTrustNodes(ByRef tvwApplyToReports As Object, ByRef blnIsDomainReport As Boolean) As Boolean
        Dim blnHasDomainAdded As Boolean
        ' Starts as True, so the function passes unless a matching node sets it to False.
        blnHasDomainAdded = True
        If blnIsDomainReport = False Then Exit Function
        Dim lnsCount As Int16
        ' The tree is late-bound (Object), so Nodes, Count and Text are resolved at run time.
        For lnsCount = 0 To tvwApplyToReports.Nodes.Count - 1
            ' Only an exact Text match counts. The warning shows once for each matching node, and
            ' the result stays False after the first match.
            If tvwApplyToReports.Nodes(lnsCount).Text = "Domains-Trust" Then
                If _childNodeSelected And Not _applyToAll Then
                    MsgBox("Selected server(s) may not be applicable for all the reports", MsgBoxStyle.Information, "ARKWE")
                    blnHasDomainAdded = False
                End If
            End If
        Next
        ' A False result makes ApplyReportSelection exit before any schedules are saved.
        CheckTrustNodes = blnHasDomainAdded
    End Function
#End Region
End Class
End Namespace
