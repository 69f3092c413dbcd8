' Runs the wizard for choosing and setting up built-in reports, driven by a selection-info object
' that the caller must assign before the form loads. On Load it runs Zap on the domain and server
' tables of the list file and checks for an installed printer. It then makes sure the report and
' enumerator tables exist in the active MDB or SQL back end, fills the domain/server tree and sets
' the step counters. If a report was already chosen, the selection panels are hidden, the step
' count comes from the report key's number and the wizard jumps straight to its Next step;
' otherwise the category's report tree is shown. On close, the dialog's cancelled flag is written
' back into the same selection object.
#Region "Imports Directives..."
#Region "System Imports"
Imports System
Imports system.Drawing.Printing
#End Region
Imports ARKWECommon
Imports ARKWECommon.mGlob
#End Region
Namespace ReportSelection
Partial Friend Class ReportWizardForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents HeaderPictureBox As System.Windows.Forms.PictureBox
    Public WithEvents CriteriaGroupBox As System.Windows.Forms.GroupBox
    Public WithEvents Frame2 As System.Windows.Forms.Panel
    Public WithEvents txtDomName As System.Windows.Forms.TextBox
    Public WithEvents optDom0 As System.Windows.Forms.RadioButton
    Public WithEvents optDom1 As System.Windows.Forms.RadioButton
    Public WithEvents lblName As System.Windows.Forms.Label
    Public WithEvents Frame3 As System.Windows.Forms.GroupBox
    Public WithEvents txtAcctName As System.Windows.Forms.TextBox
    Public WithEvents optAcctType2 As System.Windows.Forms.RadioButton
    Public WithEvents optAcctType1 As System.Windows.Forms.RadioButton
    Public WithEvents optAcctType0 As System.Windows.Forms.RadioButton
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents cmdRemove As System.Windows.Forms.Button
    Public WithEvents optInput1 As System.Windows.Forms.RadioButton
    Public WithEvents fraGroupsList As System.Windows.Forms.Panel
    Public WithEvents cmdAdd As System.Windows.Forms.Button
    Public WithEvents tvwAccounts As System.Windows.Forms.TreeView
    Public WithEvents fraReportSelection As System.Windows.Forms.Panel
    Public WithEvents tvwBuiltinReports As System.Windows.Forms.TreeView
    Public WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents HelpToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ReportButton As System.Windows.Forms.Button
    Friend WithEvents FinishButton As System.Windows.Forms.Button
    Public WithEvents optInput2 As System.Windows.Forms.RadioButton
    Public WithEvents frCriteria2 As System.Windows.Forms.GroupBox
    Public WithEvents txtInput As System.Windows.Forms.TextBox
    Public WithEvents cboInput As System.Windows.Forms.ComboBox
    Public WithEvents optInput0 As System.Windows.Forms.RadioButton
    Public WithEvents tvwCriteria2 As System.Windows.Forms.TreeView
    Public WithEvents lblInput As System.Windows.Forms.Label
    Public WithEvents tvwCriteria1 As System.Windows.Forms.TreeView
    Public WithEvents fraServer As System.Windows.Forms.Panel
    Friend WithEvents RefreshButton As System.Windows.Forms.Button
    Friend WithEvents EnumerateButton As System.Windows.Forms.Button
    Friend WithEvents SavedProfilesComboBox As System.Windows.Forms.ComboBox
    Public WithEvents optDomServers0 As System.Windows.Forms.RadioButton
    Public WithEvents optDomServers2 As System.Windows.Forms.RadioButton
    Public WithEvents optDomServers1 As System.Windows.Forms.RadioButton
    Public WithEvents tvwDomServers As System.Windows.Forms.TreeView
    Public WithEvents cmdClose As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents ButtonsLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ContentLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents FooterPictureBox As System.Windows.Forms.PictureBox
    Public WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents DefaultOption As System.Windows.Forms.RadioButton
    Public WithEvents frCriteria1 As System.Windows.Forms.GroupBox
    Friend WithEvents CriteriaOption As System.Windows.Forms.RadioButton
    Public WithEvents fraCriteria As System.Windows.Forms.Panel
    Friend WithEvents FieldToolTip As System.Windows.Forms.ToolTip
    Private WithEvents mobjProcessingDialog As ProgressDialogController

    ''' <summary>
    ''' Input from action pane
    ''' </summary>
    Public WriteOnly Property BRSelectionInfoObject() As ARKWE.BuiltinReportSelectionInfo
        Set(ByVal Value As ARKWE.BuiltinReportSelectionInfo)
            ' Load reads ReportKey, ReportName and ReportCategory from this object, and FormClosed
            ' writes IsDialogCancelled to it, so it must be set before the form is shown; if it is
            ' Nothing, the close handler will throw.
            _selectionInfo = Value
        End Set
    End Property
    ''' <summary>
    ''' gets or sets the status of the dialog <br></br>
    ''' </summary>
    Public Property IsInputFromActionPane() As Boolean
        Get
            ' Backed by the _isEditing field, so anything else in the class that sets _isEditing
            ' also changes this value.
            IsInputFromActionPane = _isEditing
        End Get
        Set(ByVal Value As Boolean)
            _isEditing = Value
        End Set
    End Property

    Private Sub HandleNoOp(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated

    End Sub

    Private Sub HandleFormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' The dialog counts as not cancelled only when _isCancelled is False and _isBusy is True;
        ' any other combination, such as closing before processing began, reports it as cancelled.
        If _isCancelled = False And _isBusy = True Then
            Me._selectionInfo.IsDialogCancelled = False
        Else
            Me._selectionInfo.IsDialogCancelled = True
        End If

    End Sub

    Private Sub LoadWizard(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim intrNum As Integer
        Try
            ' The image list is cleared before the tree is refilled further down.
            tvwDomServers.ImageList = Nothing
            Cursor.Current = Cursors.WaitCursor
            WriteToLog(Err.Number, "Zap Started tblDomains", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            ' Both tables in ARKMain.lst are run through Zap before FillTreeWithDomainsEX rebuilds
            ' the domain/server tree.
            DomainTreeBuilder.Zap("tblDomains", CurrentPath("ARKMain.lst", True), "")
            WriteToLog(Err.Number, "Zap Ended tblDomains", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            WriteToLog(Err.Number, "Zap Started tblServers", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            DomainTreeBuilder.Zap("tblServers", CurrentPath("ARKMain.lst", True), "")
            WriteToLog(Err.Number, "Zap Ended tblServers", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            ' Reset here so that HasPrinter alone decides the flag: it becomes True only if at
            ' least one installed printer is found.
            _isValid = False
            Call HasPrinter()
            _domainIndex = 0
            _childCheckedCount = 0
            _domainCheckedCount = 0
            ' The wizard starts at step 1 of 3; the action-pane path below may change the total.
            _currentStep = 1
            _totalSteps = 3
            _isCancelled2 = False
            optDomServers0.Checked = True
            WriteToLog(Err.Number, "", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            ' Only the MDB and SQL back ends are checked; any other back-end value skips the
            ' Reports table check.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                WriteToLog(Err.Number, "", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
                MainModule.GObj_DataHandler.CheckDb("Reports")
                WriteToLog(Err.Number, "", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("Reports")
            End If
            WriteToLog(Err.Number, "", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            WriteToLog(Err.Number, "", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            DomainTreeBuilder.FillTreeWithDomainsEX(tvwDomServers, _isOnlyDomainReport, False, "unchecked", True)
            WriteToLog(Err.Number, "", "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
            If IsInputFromActionPane = True Then
                ' With an empty key, intrNum stays 0 and falls into the first branch, giving 3
                ' steps; a key whose text is not numeric once "Report" is removed makes CInt
                ' throw, and the Catch logs it and skips the rest of the load.
                If Me._selectionInfo.ReportKey <> "" Then
                    intrNum = CInt(Replace(Me._selectionInfo.ReportKey, "Report", "", 1, -1, CompareMethod.Binary))
                End If
                ' Worked examples: Report150 gives 4 steps, Report215 gives 3 and Report230 gives
                ' 5; exactly 100, 200 or anything from 300 up matches no range and gets 2.
                If intrNum < 100 Then
                    _totalSteps = 3
                ElseIf intrNum > 100 And intrNum < 200 Then
                    _totalSteps = 4
                ElseIf intrNum > 200 And intrNum < 300 Then
                    If intrNum > 220 Then
                        _totalSteps = 5
                    Else
                        _totalSteps = 3
                    End If
                Else
                    _totalSteps = 2
                End If
                ' The report-selection step is skipped on this path, so both numbers are shown one
                ' lower; with _currentStep at 1 and Report230 this reads "Step 0 of 4" until the
                ' Next handler below runs.
                lblInfo.Text = "Step " & _currentStep - 1 & " of " & _totalSteps - 1
                UpdateStepDescription()
            Else
                lblInfo.Text = "Step " & _currentStep & " of " & _totalSteps
                UpdateStepDescription()
            End If
            cmdOK.Text = "&Back"
            ' The buttons named OK and Cancel serve as Back and Next; both start disabled.
            cmdCancel.Text = "&Next"
            cmdOK.Enabled = False
            cmdCancel.Enabled = False
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                MainModule.GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
            _currentDomain = "."
            If IsInputFromActionPane = True Then
                fraServer.Visible = False
                fraCriteria.Visible = False
                fraReportSelection.Visible = False
                Me.Text = "Built-in Reports Wizard" & " (" & _selectionInfo.ReportName & ")"
                ' For these two categories on MDB, the backup back end is restored while saved
                ' profiles are loaded; afterwards the back end is forced to MDB for these
                ' categories, whatever it was before.
                If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) And (_selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains") Then
                    ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                End If
                DomainTreeBuilder.LoadSavedProfiles(SavedProfilesComboBox)
                If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                    ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                End If
                ' Simulates a click on the Next button (cmdCancel), so the wizard moves past
                ' report selection without user input.
                Call HandleNextStep(cmdCancel, New System.EventArgs())
            Else
                fraServer.Visible = False
                fraGroupsList.Visible = False
                fraCriteria.Visible = False
                fraReportSelection.Visible = True
                ' The parentheses group the two category tests, so this behaves the same as the
                ' action-pane branch above.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB And (_selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains") Then
                    ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                End If
                DomainTreeBuilder.LoadSavedProfiles(SavedProfilesComboBox)
                If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                    ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                End If
                LoadReportsForCategory(_selectionInfo.ReportCategory)
                tvwBuiltinReports.ExpandAll()
                ' If the category loads no reports, Nodes.Item(0) throws, and the exception is
                ' logged by the Catch below.
                tvwBuiltinReports.SelectedNode = tvwBuiltinReports.Nodes.Item(0)
                UpdateStepDescription()
            End If
            ' The Enumerate button appears only in enumeration mode 1 and is enabled only while
            ' optDomServers1 is checked.
            If ADConnectionManager.EnumerationMode = 1 Then
                EnumerateButton.Visible = True
                If optDomServers1.Checked = True Then
                    EnumerateButton.Enabled = True
                Else
                    EnumerateButton.Enabled = False
                End If
            Else
                EnumerateButton.Visible = False
            End If
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            'Info:Log the errors
            WriteToLog(Err.Number, ex.Message, "ARKWE-Main-frmBRWizard", "frmBRWizard_Load")
        End Try
    End Sub

    ''' <summary>
    ''' Sets _isValid to True when the installed-printer list has at least one entry; with no
    ''' printers, or if enumeration fails under Resume Next, _isValid keeps the value it had before
    ''' the call.
    ''' </summary>
    Public Sub HasPrinter()
        On Error Resume Next
        Dim Printers As System.Drawing.Printing.PrinterSettings.StringCollection
        Printers = PrinterSettings.InstalledPrinters
        Dim Item As Object
        ' The loop body only sets a flag, so the loop simply detects a non-empty collection.
        For Each Item In Printers
            _isValid = True
        Next
    End Sub
End Class
End Namespace
