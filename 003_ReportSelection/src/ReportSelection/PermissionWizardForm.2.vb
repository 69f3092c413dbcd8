' Drives a multi-step wizard for built-in permission reports. The caller first passes in the
' chosen report through BRSelectionInfoObject, and says whether input came from the action pane.
' The load handler prepares the back-end tables and sets the last step from the report number. It
' then configures the lists and either opens the report tree or jumps straight to step 2. The Next
' button (cmdCancel) checks the current step, advances CurrentStep up to InitialStep and calls
' ToggleFrames, while the step-text helpers set the banner and hint from CurrentStep and the
' report number. The shared flag DomainTreeBuilder.IsInputAlreadyGiven is set on activation and
' cleared when the form closes.
Imports System.Drawing.Printing
Imports ARKWECommon

Imports VB = Microsoft.VisualBasic

Namespace ReportSelection
    Partial Friend Class PermissionWizardForm
        Inherits System.Windows.Forms.Form

#Region "Variable declarations"
        '------------------------------------------------------------
        ' Variable(s) declaration
        '------------------------------------------------------------
        Public WithEvents tvwSharedFolderListServers As System.Windows.Forms.TreeView
        ''' <summary>
        ''' OnNextClicked checks this panel's visibility to tell that the share-server step is
        ''' showing, which is when evaluation copies get their host selection checked.
        ''' </summary>
        Public WithEvents frShareListServerSelection As System.Windows.Forms.Panel
        Friend WithEvents AddServer As System.Windows.Forms.Button
        ''' <summary>
        ''' Each load starts this box from the saved My.Settings.ReuseEnumeration value.
        ''' </summary>
        Friend WithEvents ReuseEnumerationCheckBox As System.Windows.Forms.CheckBox
        ''' <summary>
        ''' DomainTreeBuilder.LoadSavedProfiles fills this box in both load paths, whether the
        ''' wizard opens at report selection or from the action pane.
        ''' </summary>
        Friend WithEvents SavedProfilesComboBox As System.Windows.Forms.ComboBox

        ''Variable that holds whether printer is available or not

        Private WithEvents mobjProcessingDialog As ProgressDialogController

        ''Variable used to set the Report to be selected

        Private WithEvents objStatusUpdater As Pelvera.Windows.Application.UI.ProcessStatusUpdater

#End Region

#Region "Properties"

        ''' <summary>
        ''' Reads and writes PendingLoadCount directly, with no checks or conversion.
        ''' </summary>
        Public Property DCOption() As Integer
            Get
                Return PendingLoadCount
            End Get
            Set(ByVal value As Integer)
                PendingLoadCount = value
            End Set
        End Property

        ' WS property to store build in DC in edit domain
        Public Property SelectedDC() As Dictionary(Of String, String)
            Get
                ' The getter returns the ProfileMap dictionary object itself, so a caller who
                ' changes its entries changes what the form holds.
                Return ProfileMap
            End Get
            Set(ByVal value As Dictionary(Of String, String))
                ProfileMap = value
            End Set
        End Property

        ' WS property to store build in wk in edit domain
        Public Property SelectedWk() As Dictionary(Of String, String)
            Get
                ' Like SelectedDC, this exposes the AccountMap dictionary object itself rather
                ' than a copy.
                Return AccountMap
            End Get
            Set(ByVal value As Dictionary(Of String, String))
                AccountMap = value
            End Set
        End Property

        ''' <summary>
        ''' SelectedReport, set here, supplies ReportKey, ReportName, ReportCategory and
        ''' IspermissionReport to the load, step-text, Next and Close handlers, so it has to be set
        ''' before the form loads.
        ''' </summary>
        Public WriteOnly Property BRSelectionInfoObject() As ARKWE.BuiltinReportSelectionInfo
            Set(ByVal value As ARKWE.BuiltinReportSelectionInfo)
                SelectedReport = value
            End Set
        End Property

        ''' <summary>
        ''' Backs IsRunning. When True, the load skips the report-selection step, and lblInfo shows
        ''' step numbers one lower than CurrentStep.
        ''' </summary>
        Public Property IsInputFromActionPane() As Boolean
            Get
                Return IsRunning
            End Get
            Set(ByVal value As Boolean)
                IsRunning = value
            End Set
        End Property

        Public Property IsInputFromProgram() As Object
            Get
                Return IsValid
            End Get
            Set(ByVal value As Object)
                ' CBool converts the value on every set, so a value with no Boolean meaning raises
                ' a cast error; the getter returns the stored Boolean boxed as Object.
                IsValid = CBool(value)
            End Set
        End Property
#End Region

#Region "Form Events"
        '-----------------------------------------------------------
        ' Purpose : Activated Event
        ' Inputs  : Sender obj and eventArgs
        ' Output  :
        '-----------------------------------------------------------
        Private Sub CheckFoldersListEmpty(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
            ' Keys Report222 to Report225 are excluded by exact string match, so the check below
            ' never runs for them.
            If Not SelectedReport.ReportKey = "Report222" And Not SelectedReport.ReportKey = "Report223" And Not SelectedReport.ReportKey = "Report224" And Not SelectedReport.ReportKey = "Report225" Then
                ' The check runs only while the shared flag is False; OnFormClosed clears it
                ' again.
                If Not DomainTreeBuilder.IsInputAlreadyGiven Then
                    If IsInputFromActionPane Then
                        If Me.Visible Then
                            ' From here on, any runtime error is ignored and execution continues
                            ' with the next line.
                            On Error Resume Next
                            If CurrentStep = 2 Then
                                Dim ctlCollection As New Object
                                ' An empty folder list while the action-pane wizard is visible at
                                ' step 2 sets the shared flag, so later activations skip this
                                ' check.
                                If lvwFolders.Items.Count = 0 Then
                                    DomainTreeBuilder.IsInputAlreadyGiven = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        ' On form close
        Private Sub OnFormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
            ' Clears the flag that CheckFoldersListEmpty sets, so the next opening of the wizard
            ' starts with it False.
            DomainTreeBuilder.IsInputAlreadyGiven = False
        End Sub

        ''-----------------------------------------------------------
        '' Purpose : Closing Event
        '' Inputs  : Sender obj and eventArgs
        '' Output  :
        ''-----------------------------------------------------------
        Private Sub OnFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        End Sub

        '-----------------------------------------------------------
        ' Purpose : Load Event
        ' Inputs  : Sender obj and eventArgs
        ' Outputs :
        '-----------------------------------------------------------
        Private Sub OnFormLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' The wait cursor stays until the end of this handler, where the default cursor is
            ' restored.
            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
            Dim nreportcheck As Integer
            ' Only with an MDB back end and browser-service enumeration, Zap is run on tblDomains
            ' and tblServers of the file that CurrentPath returns for ARKMain.lst, before anything
            ' else loads.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                    Zap("tblDomains", mGlob.CurrentPath("ARKMain.lst", True), "")
                    Zap("tblServers", mGlob.CurrentPath("ARKMain.lst", True), "")
                End If
            End If

            ' IsSharesMode is reset first because HasPrinter only ever sets it to True.
            IsSharesMode = False
            HasPrinter()

            '' Setting the index of current selected dialog and sub-dialog
            ProfileIndex = 0
            DomainIndex = 0
            ReportTypeIndex = 0

            '' Variable Initialization
            CurrentStep = 1
            ' InitialStep holds the last step number; Next stops advancing once CurrentStep
            ' reaches it.
            InitialStep = 2

            'Loading defaults
            AllowEdits = False
            ' The Reports tables are checked with the routine for the current back end; any other
            ' back-end type skips the check.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                MainModule.GObj_DataHandler.CheckDb("Reports")
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("Reports")
            End If

            If IsInputFromActionPane Then
                If Not SelectedReport.ReportKey = "" Then
                    ' The text after "Report" becomes the report number, e.g. Report223 gives 223
                    ' through implicit conversion; with an empty key the number stays 0.
                    nreportcheck = Replace(SelectedReport.ReportKey, "Report", "")
                End If
                ' Report number ranges choose the last step: below 100 gives 2, 101 to 199 gives
                ' 3, 201 to 220 gives 2, and 221 to 299 gives 3; exactly 100, exactly 200 and
                ' anything from 300 up fall through to 2. For example, Report150 and Report223
                ' give 3, and Report210 gives 2.
                If nreportcheck < 100 Then
                    InitialStep = 2
                ElseIf nreportcheck > 100 And nreportcheck < 200 Then
                    InitialStep = 3
                ElseIf nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then
                        InitialStep = 3
                    Else
                        InitialStep = 2
                    End If
                Else
                    InitialStep = 2
                End If
                ' Because CurrentStep is 1 here, UpdatePermissionStepText then writes lblBanner
                ' again with the step-1 title.
                lblBanner.Text = "Step " & CurrentStep & " of " & InitialStep
                Call UpdatePermissionStepText()
            Else
                lblInfo.Text = "Step " & CurrentStep & " of " & InitialStep
                Call UpdatePermissionStepText()

            End If
            ' cmdOK is labelled Back and cmdCancel Next; cmdCancel.Click runs OnNextClicked, and
            ' both buttons start disabled.
            cmdOK.Text = "&Back"
            cmdCancel.Text = "&Next"
            cmdOK.Enabled = False
            cmdCancel.Enabled = False
            ' The Enumerator tables are checked the same way, by back-end type.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                MainModule.GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
            ' Keeps the selected server highlighted when the tree loses focus.
            tvwUserListServers.HideSelection = False
            ' The user, local group and global group filters all start checked.
            chkUser.CheckState = CheckState.Checked
            chkLocalGroup.CheckState = CheckState.Checked
            chkGlobalGroup.CheckState = CheckState.Checked

            ReuseEnumerationCheckBox.Checked = My.Settings.ReuseEnumeration

            ' The folder list, the account lists and the two-root tree in tvwSelected are set up
            ' on every load.
            Call ConfigureFoldersList(lvwFolders)
            Call ConfigureAccountsLists()
            Call PopulateServerTree(tvwSelected)

            ''Disable cmdAdd button
            cmdAddFolder.Enabled = False
            ' LastReportKey starts as ".", which matches no key of the form Report plus a number.
            LastReportKey = "."
            ' From the action pane the report is already known, so the report-selection frame
            ' stays hidden and a step-2 frame is shown directly.
            If IsInputFromActionPane Then
                fraReportSelection.Visible = False
                frUserListServerSelection.Visible = False
                frSelectAccounts.Visible = False
                frShareListServerSelection.Visible = False
                ' Keys 222 to 225 open on account selection; every other key opens on the folder
                ' list.
                If SelectedReport.ReportKey = "Report222" Or SelectedReport.ReportKey = "Report223" Or SelectedReport.ReportKey = "Report224" Or SelectedReport.ReportKey = "Report225" Then
                    frSelectAccounts.Visible = True
                    frSelectAccounts.BringToFront()
                Else
                    frFolders.Visible = True
                    frFolders.BringToFront()

                End If

                Me.Text = "Built-in Reports Wizard" & " (" & SelectedReport.ReportName & ")"

                ' In this path, SavedProfilesComboBox and DomainCombo get saved profiles, while
                ' ReportCombo is filled only in the other path.
                DomainTreeBuilder.LoadSavedProfiles(SavedProfilesComboBox)
                DomainTreeBuilder.LoadSavedAccountProfiles(DomainCombo)

                ' The caller's report counts as newly chosen, so step 2 starts from fresh choices.
                IsBusy = True
                ''Has eliminated the case of reloading the frames
                On Error Resume Next
                ' Simulates a Next click to move from step 1 to step 2. At step 1 the account
                ' check in OnNextClicked is skipped, CurrentStep becomes 2, and lblInfo subtracts
                ' one on each side; for example, Report223 with InitialStep 3 shows "Step 1 of 2".
                ' Errors here are ignored because of the Resume Next above.
                OnNextClicked(cmdCancel, New System.EventArgs)
            Else
                fraReportSelection.Visible = True
                fraReportSelection.BringToFront()
                frUserListServerSelection.Visible = False
                frShareListServerSelection.Visible = False
                frFolders.Visible = False


                ' The report tree gets one category node holding the reports, and its root node is
                ' selected while the wizard stays on step 1.
                Call LoadBuiltinReports(SelectedReport.ReportCategory)
                tvwBuiltinReport.ExpandAll()
                tvwBuiltinReport.SelectedNode = tvwBuiltinReport.Nodes(0)
                Call UpdatePermissionStepText()

                ' In this path all three combo boxes are filled.
                DomainTreeBuilder.LoadSavedProfiles(SavedProfilesComboBox)
                DomainTreeBuilder.LoadSavedAccountProfiles(ReportCombo)
                DomainTreeBuilder.LoadSavedAccountProfiles(DomainCombo)
            End If
            ' The toolbar button shows only with Active Directory enumeration and the group option
            ' chosen; And evaluates both sides.
            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory And GroupRadio.Checked Then
                ToolbarButton.Visible = True
            Else
                ToolbarButton.Visible = False
            End If
            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
            ' Reset starts enabled only when folders are already listed.
            ResetButton.Enabled = (lvwFolders.Items.Count > 0)
        End Sub

        ''' <summary>
        ''' Sets IsSharesMode to True if at least one installed printer is enumerated. With none,
        ''' the field keeps its earlier value, which OnFormLoad sets to False first. Errors while
        ''' enumerating are ignored.
        ''' </summary>
        Public Sub HasPrinter()
            On Error Resume Next
            Dim objInstalledPrinter As Object
            For Each objInstalledPrinter In PrinterSettings.InstalledPrinters
                IsSharesMode = True
            Next
        End Sub

        '-----------------------------------------------------------
        ' Purpose : Load the Report Tree Node
        ' Inputs  : strReportCategory
        ' Output  :
        '-----------------------------------------------------------
        Private Sub LoadBuiltinReports(ByVal strReportCategory As String)
            Dim intLoop As Short
            ' objReports gets the form's shared data handler, so the GStr_Tab value set below on
            ' that same handler is in place when GetReportTitles runs.
            Dim objReports As New WelraTor.Reports
            objReports.GObj_DataHandler = MainModule.GObj_DataHandler
            Dim strReportsDetail() As String
            Dim strtitle As String
            Dim strDescription As String
            Dim vntReportTitlesList As Object

            ''Add Node for selected report category
            Dim tvwNode As System.Windows.Forms.TreeNode = tvwBuiltinReport.Nodes.Add("", strReportCategory, strReportCategory, strReportCategory)

            ''Set the ListView tab for which columns has to be displayed
            MainModule.GObj_DataHandler.GStr_Tab = "Reports" & "-" & strReportCategory

            ' Each returned entry is read as a description, a semicolon, then the report key.
            vntReportTitlesList = objReports.GetReportTitles

            ''Displays the Report list and respective description in the tree
            Dim tvwReportNode As System.Windows.Forms.TreeNode
            ' For an entry "A;B", the text before the first semicolon (A) becomes the node text,
            ' the rest (B) becomes the node key, and the node's Tag holds GetReportDescription(B).
            For intLoop = 0 To UBound(vntReportTitlesList)
                strDescription = Mid(vntReportTitlesList(intLoop), 1, InStr(vntReportTitlesList(intLoop), ";") - 1)
                strtitle = Mid(vntReportTitlesList(intLoop), InStr(vntReportTitlesList(intLoop), ";") + 1)
                tvwReportNode = tvwNode.Nodes.Add(strtitle, strDescription, "Report", "Report")
                tvwReportNode.Tag = objReports.GetReportDescription(strtitle)
            Next intLoop

            ''Release the objects.
            objReports = Nothing
            vntReportTitlesList = Nothing
            strReportsDetail = Nothing
        End Sub

        '-----------------------------------------------------------
        ' Purpose : Changes the banner and message of the current step
        ' Inputs  : none
        ' Output  :
        '-----------------------------------------------------------
        Private Sub UpdatePermissionStepText()
            ' nreportcheck stays 0 at step 1, so none of the ranges below match there and only the
            ' step-1 text is set.
            Dim nreportcheck As Short

            If CurrentStep > 1 Then
                Dim strReportKey As String = SelectedReport.ReportKey
                ' CShort raises an error if what remains after removing "Report" is not a number.
                nreportcheck = CShort(Replace(strReportKey, "Report", ""))
            End If

            If CurrentStep = 1 Then  'Selects reports


                lblBanner.Text = ":  " & "Select Report"

                ProgressLabel.Text = "Select a report from the available Built-in Reports."
            ElseIf CurrentStep = 2 Then
                ' For steps 2 to 5, text is set only for reports 201 to 299; other reports leave
                ' the banner and hint as they were. Above 220, step 2 is account selection;
                ' otherwise it is server selection for shares.
                If nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then
                        lblBanner.Text = ":  " & "Select User/Group Account(s)"

                        ProgressLabel.Text = "Select user and/or group accounts for which you would like to view the permissions on files/folders."
                    Else
                        lblBanner.Text = ":  " & "Select server(s) for Shared Folders-list"
                        ProgressLabel.Text = FolderPathHint
                    End If
                End If
            ElseIf CurrentStep = 3 Then
                ' Step 3 shows the shared-folder title for both ranges, while steps 4 and 5 set
                ' text only above 220.
                If nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then

                        lblBanner.Text = "" & ": " & "Select Shared Folder(s)"

                        ProgressLabel.Text = FolderPathHint
                    Else
                        lblBanner.Text = "" & ": " & "Select Shared Folder(s)"


                        ProgressLabel.Text = FolderPathHint
                    End If
                End If
            ElseIf CurrentStep = 4 Then
                If nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then

                        lblBanner.Text = ":  " & "Select Shared Folder(s)"


                        ProgressLabel.Text = FolderPathHint

                    End If
                End If
            ElseIf CurrentStep = 5 Then
                If nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then

                        lblBanner.Text = ":  " & "Select Shared Folder(s)"


                        ProgressLabel.Text = "Select the list of shared folders, for which you want the report to be generated, from the enumerated list using the checkboxes. You may also type the UNC path of a folder that is not in the list, such as a folder that is not shared, and then click Add, to add it to the list."
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Gives alternative step texts for a longer route. Reports above 220 get a server for
        ''' users and groups at step 2, accounts at step 3, share servers at step 4 and shared
        ''' folders at step 5, while reports 201 to 220 get a server and then folders.
        ''' </summary>
        Private Sub UpdateEnumerationStepText()
            Dim nreportcheck As Short

            If CurrentStep > 1 Then
                Dim strReportKey As String = SelectedReport.ReportKey
                ' As in UpdatePermissionStepText, the number is parsed only after step 1, and a
                ' non-numeric remainder makes CShort fail.
                nreportcheck = CShort(Replace(strReportKey, "Report", ""))
            End If

            If CurrentStep = 1 Then  'Selects reports

                lblBanner.Text = ":  " & "Select Report"

                ProgressLabel.Text = "Select a report from the available Built-in Reports."
            ElseIf CurrentStep = 2 Then
                If nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then
                        lblBanner.Text = ":  " & "Select a server  to view users and groups"

                        ProgressLabel.Text = "Select a server, to retrieve available users and groups from."
                    Else
                        lblBanner.Text = ":  " & "Select server(s) for Shared Folders-list"
                        ProgressLabel.Text = "Select a server, to retrieve available Shared Folders-list from."
                    End If
                End If
            ElseIf CurrentStep = 3 Then
                If nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then
                        lblBanner.Text = ":  " & "Select User/Group Account(s)"
                        ProgressLabel.Text = "Select user and/or group accounts for which you would like to view the permissions on files/folders."
                    Else
                        lblBanner.Text = ": " & "Select Shared Folder(s)"
                        ProgressLabel.Text = "Select the list of shared folders, for which you want the report to be generated, from the enumerated list using the checkboxes. You may also type the UNC path of a folder that is not in the list, such as a folder that is not shared, and then click Add, to add it to the list."
                    End If
                End If
            ElseIf CurrentStep = 4 Then
                If nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then
                        lblBanner.Text = ":  " & "Select server(s) for Shared Folders-list"
                        ProgressLabel.Text = "Select one or more servers to retrieve available shares."
                    End If
                End If
            ElseIf CurrentStep = 5 Then
                If nreportcheck > 200 And nreportcheck < 300 Then
                    If nreportcheck > 220 Then
                        lblBanner.Text = ":  " & "Select Shared Folder(s)"
                        ProgressLabel.Text = "Select the list of shared folders, for which you want the report to be generated, from the enumerated list using the checkboxes. You may also type the UNC path of a folder that is not in the list, such as a folder that is not shared, and then click Add, to add it to the list."
                    End If
                End If


            End If
        End Sub

        ''-----------------------------------------------------------
        '' Purpose : Initializes the given listview
        '' Inputs  : Ctrl
        '' Outputs :
        ''-----------------------------------------------------------
        Private Sub ConfigureFoldersList(ByRef ctlListView As ListView)
            'Set basic properties
            ctlListView.Refresh()
            ''Sort the ListViewItemsCollection in ascending order.
            ctlListView.Sorting = System.Windows.Forms.SortOrder.Ascending
            ''Sort the items in Ascending order and re-arrange them.
            ctlListView.Sort()
            ''Stop the user from being able to change the
            ''Text of the ListView Items.
            ctlListView.LabelEdit = False
            ''Ensure that the whole line is highlighted.
            ctlListView.FullRowSelect = True
            ''Stop the listview from hiding a selected item,
            ''When the control does not have the "focus".
            ctlListView.HideSelection = False
            ''Display items as a report (columns with
            ''Headers across the top with detailed items)
            ctlListView.View = View.Details
            ''Clear the ListView and add the three columns.
            ctlListView.Items.Clear()
            ' Columns are cleared before new ones are added, so configuring the same list again
            ' does not duplicate them.
            ctlListView.Columns.Clear()
            ctlListView.Columns.Add("Folder Path")
            ctlListView.Columns.Add("Include sub-folders")
            ctlListView.Columns.Add("Folder level")
            ' Widths are fixed 60/20/20 fractions of the control width at this moment; e.g. a
            ' 500-pixel list gives 300, 100 and 100, and later resizing does not change them.
            ctlListView.Columns(0).Width = ctlListView.Width * 0.6
            ctlListView.Columns(1).Width = ctlListView.Width * 0.2
            ctlListView.Columns(2).Width = ctlListView.Width * 0.2
        End Sub
        ''' <summary>
        ''' Unlike ConfigureFoldersList, this clears neither items nor columns, so each call adds
        ''' two more columns to both lists; OnFormLoad calls it once.
        ''' </summary>
        Private Sub ConfigureAccountsLists()

            lvwAccountsList.HideSelection = False
            lvwAccountsList.Sorting = System.Windows.Forms.SortOrder.Ascending
            lvwAccountsList.Sort()
            lvwAccountsList.LabelEdit = False
            lvwAccountsList.View = View.Details
            lvwAccountsList.FullRowSelect = True
            lvwAccountsList.Columns.Add("Account Name")
            lvwAccountsList.Columns.Add("Account Type")
            ' The two columns split the width 60/40 as measured when this runs.
            lvwAccountsList.Columns(0).Width = lvwAccountsList.Width * 0.6
            lvwAccountsList.Columns(1).Width = lvwAccountsList.Width * 0.4
            lvwSelectedAccounts.Sorting = System.Windows.Forms.SortOrder.Ascending
            ' ''Sort the items in Ascending order and re-arrange them.
            lvwSelectedAccounts.Sort()
            lvwSelectedAccounts.HideSelection = False
            lvwSelectedAccounts.LabelEdit = False
            lvwSelectedAccounts.FullRowSelect = True
            lvwSelectedAccounts.View = View.Details
            lvwSelectedAccounts.Columns.Add("Account Name")
            lvwSelectedAccounts.Columns.Add("Account Type")
            lvwSelectedAccounts.Columns(0).Width = lvwSelectedAccounts.Width * 0.6
            lvwSelectedAccounts.Columns(1).Width = lvwSelectedAccounts.Width * 0.4

        End Sub
        '-----------------------------------------------------------
        ' Purpose : Event Triggered on clicking the close button
        ' Inputs  : Sender obj and eventArgs
        '-----------------------------------------------------------
        Private Sub ConfirmClose(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
            ' Confirmation is asked only from step 2 on, and No is the default button.
            If CurrentStep >= 2 Then
                If MsgBox("Are you sure you want to close the Built-in Reports Wizard?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, MsgBoxStyle), "ARKWE") = MsgBoxResult.Yes Then
                    Me.Close()
                Else
                    ' Answering No leaves the wizard open and its scan settings untouched.
                    Exit Sub
                End If
            Else
                Me.Close()
            End If

            'To reset the scanprofile objects when the Permission Report creation is cancelled/exited.
            'This is necessary to avoid the existing scan profile settings getting reused, when the wizard is
            'displayed next time
            If SelectedReport.IspermissionReport Then
                ' This reset runs after the close above, and not when the user answers No.
                ResetPermissionreportScanprofileSettings(SelectedReport.ReportKey)
                ResetPermissionreportServerSettings(SelectedReport.ReportKey)
            End If
        End Sub

        ''-----------------------------------------------------------
        '' Purpose : Initializes the given TreeView
        '' Inputs  : TreeView
        '' Outputs :
        ''-----------------------------------------------------------
        Private Sub PopulateServerTree(ByRef tvwTree As System.Windows.Forms.TreeView)
            ' Rebuilds the tree with two roots, keyed and labelled "shares" and "dc", dropping any
            ' earlier nodes.
            tvwTree.Nodes.Clear()
            tvwTree.Nodes.Add("shares", "shares")
            tvwTree.Nodes.Add("dc", "dc")
        End Sub

        '-----------------------------------------
        'Purpose: Changes the current dialog of the wizard
        'Inputs: = sender, ea
        'Outputs: 
        '-----------------------------------------
        Private Sub OnNextClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
            ' Any runtime error jumps to L0, which logs it; the steps after the failing line are
            ' skipped.
            On Error GoTo L0
            Dim nreportcheck As Short
            ' Tooltips from the current step are removed before moving on.
            FolderToolTip.RemoveAll()
            ' Evaluation copies have to pass the host check on the share-server step before
            ' leaving it. On failure the restriction message shows and the step stays.
            If Not mGlob.GB_FullVersion Then
                ' Check for Evaluation copy restrictions
                If frShareListServerSelection.Visible Then
                    If Not EnumerateAndValidateHostSelection(tvwSharedFolderListServers, False) Then
                        DomainTreeBuilder.ShowAppEvalDomainRestrictionMessage()
                        Exit Sub
                    End If
                End If
            End If


            ' At step 2, account reports (number above 220) need at least one selected account,
            ' and AndAlso skips the count when the number is lower. A key that is not "Report"
            ' plus a number makes CShort fail, and L0 logs it.
            If CurrentStep = 2 Then
                nreportcheck = CShort(Replace(SelectedReport.ReportKey, "Report", ""))
                If ((nreportcheck > 220) AndAlso (lvwSelectedAccounts.Items.Count = 0)) Then
                    MsgBox("Select at least one user/group account.", MsgBoxStyle.Exclamation, "ARKWE")


                    Exit Sub
                End If
            End If


            ' Pressing Next while the folder-path box has focus and holds non-blank text adds that
            ' folder instead of advancing; Len used as a condition is True for any non-zero
            ' length.
            If Not Me.ActiveControl Is Nothing Then
                If LCase(Me.ActiveControl.Name) = "txtfolderpath" Then
                    If Len(Trim(txtFolderPath.Text)) Then
                        OnAddFolderClicked(cmdAddFolder, New System.EventArgs)
                        Exit Sub
                    End If
                End If
            End If

            '' 1. Increase the counter by 1 which reflects the index of dialog to be displayed
            If CurrentStep < InitialStep Then       ' To chk whether the current dialog is the last dialog or not
                ' CurrentStep never passes InitialStep, so at the last step Next only refreshes
                ' the label and calls ToggleFrames.
                CurrentStep = CurrentStep + 1
            End If
            '' 2. Update the Info Label to be displayed
            If IsInputFromActionPane Then
                ' From the action pane the skipped report-selection step is not counted; e.g. step
                ' 3 of 3 shows as "Step 2 of 2".
                lblInfo.Text = "Step " & CurrentStep - 1 & " of " & InitialStep - 1
            Else
                lblInfo.Text = "Step " & CurrentStep & " of " & InitialStep
            End If

            ''3. Show the next dialog and change other controls state
            cmdOK.Enabled = True
            ' Back is enabled once Next gets this far, and ToggleFrames runs after CurrentStep and
            ' the label are updated.
            Call ToggleFrames()

            Exit Sub
L0:
            ' Errors are only logged; the user sees no message.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdCancel_Click")
        End Sub

        '-----------------------------------------------------------
        ' Purpose : Adds the given share/folder to the folder list
        ' Inputs  : Sender obj and eventArgs
        ' Outputs : value in the list view
        '-----------------------------------------------------------
        Private Sub OnAddFolderClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddFolder.Click
            ' Any unexpected error goes to L1 and is logged without a message to the user.
            On Error GoTo L1

            Dim strComputerName As String
            Dim strDomainCodeDefault As String
            Dim strDerivedChecklistEntry As String
            Dim strErrorNumber As String
            Dim strSidDefault As String
            Dim strFolderPath As String
            strComputerName = ""
            strDomainCodeDefault = ""
            strSidDefault = ""
            Dim memErrorNum As Object = Nothing
            strErrorNumber = ""
            strFolderPath = Trim(txtFolderPath.Text)
            ' One trailing backslash is removed, so \\srv\share\ becomes \\srv\share before the
            ' validity and duplicate checks.
            If VB.Right(strFolderPath, 1) = "\" Then
                strFolderPath = Mid(strFolderPath, 1, Len(strFolderPath) - 1)
            End If

            ' The path has to pass IsValidUNCPath and must not already be listed before any host
            ' lookup is tried.
            If Not IsValidUNCPath(strFolderPath) Then
                MsgBox("The share/folder UNC path is incorrect.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "ARKWE")
                Exit Sub
            End If

            If ListItemPresent(lvwFolders, strFolderPath) Then
                MsgBox("The specified share/folder UNC path already exists in the list.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "ARKWE")
                Exit Sub

            End If

            'Resolve the host to get the domain name and the NT code when the edition is other than full
            If Not mGlob.GB_FullVersion Then
                ' For evaluation copies, a path yielding no computer name skips these checks and
                ' is added below. A failed domain lookup shows memErrorNum(1), or a generic text
                ' when memErrorNum is Nothing, and an empty domain code blocks the add.
                If Not GetComputerNameFromUncPath(strFolderPath, strComputerName) Then
                    GoTo ValidateScanComputerAccount
                ElseIf Not GetComputerDomainName(strComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, strDomainCodeDefault, strSidDefault, memErrorNum) Then
                    strErrorNumber = "An unknown error occurred."
                    If Not IsNothing(memErrorNum) Then
                        strErrorNumber = memErrorNum(1)
                        memErrorNum = Nothing
                    End If
                    MsgBox("Unable to determine domain name to which the computer belongs." & vbCrLf & vbCrLf & "The following error occurred while connecting to " & Trim(strComputerName) & ":" & vbCrLf & strErrorNumber, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "ARKWE")
                    Exit Sub
                ElseIf ISEmpty(strDomainCodeDefault) Then
                    MsgBox("Unable to determine the domain to which the computer belongs.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "ARKWE")
                    Exit Sub
                End If
            End If
ValidateScanComputerAccount:
            'Resolve the host to get the domain name and the NT code.
            GetComputerNameFromUncPath(strFolderPath, strComputerName)
            ' Both editions resolve the host here, so evaluation copies that passed above look it
            ' up a second time. The outcome is judged only by whether the domain code and SID come
            ' back non-empty.
            GetComputerDomainName(strComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, strDomainCodeDefault, strSidDefault, memErrorNum)

            ' Found domain name and SID
            If Not ISEmpty(strDomainCodeDefault) And Not ISEmpty(strSidDefault) Then
                strDerivedChecklistEntry = String.Empty

                strDerivedChecklistEntry = "D" & strDomainCodeDefault & "\" & strSidDefault
                Call AddFolderToList(lvwFolders, strFolderPath, FolderSelections, strDomainCodeDefault)
            Else
                Call AddFolderToList(lvwFolders, strFolderPath, FolderSelections, "")
            End If

            ''Check the select all option by default
            lvwFolders.Items(LCase(strFolderPath)).Checked = True
            ' Before this, the new item is looked up by its lowercased path as key and checked;
            ' the action buttons are then refreshed for the longer list.
            Call UpdateActionButtonStates()

            ' Clearing the box means a later Next press advances instead of adding the same path
            ' again.
            txtFolderPath.Text = Nothing
            If Not IsNothing(memErrorNum) Then
                memErrorNum = Nothing
            End If
            Exit Sub
L1:         ' Executed if a general error occurs.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdAddFolder_Click")
        End Sub
#End Region


    End Class
End Namespace
