' Report form that pairs a tree of domains and computers (tvwEnterprise) with a data grid:
' selecting, expanding or collapsing a node, or switching tabs, calls NodeClicked for the selected
' node, and the grid's row count then decides whether the status panel shows. Load sets things up
' in order: it binds the data handler under the resource category, checks the back-end database
' tables, fills the tree with domains and then runs the tab handler once for the first tab. Shared
' module-level helpers reach this form through CommonForm, so handlers assign CommonForm = Me
' before RefreshData or scan-profile calls. All toolbar buttons and popup items go through one
' handler that branches on the item name. SetContextMenuFor decides which popup items the tree
' menu shows.
Option Strict Off
Option Explicit On

Imports SELLETOCommon

Namespace ReportSelection
Friend Class ServicesForm
    ''' <summary>
    ''' Holds PannelRes.Left as read during Load.
    ''' </summary>
    Public GSin_OldPannelPosition As Single
    ''' <summary>
    ''' Set to Now at the start of Load, then replaced by TreeLastRefreshed once the domain tree has
    ''' been filled.
    ''' </summary>
    Public GDt_TreeLastRefresh As Date
    ''' <summary>
    ''' Form name written to the log with each error, so log lines can be traced to this form.
    ''' </summary>
    Private Const FRM_NAME As String = "frmServices"
    ''' <summary>
    ''' Resource category passed to FormActivate, SetDataHandler and SetTabSel, and exposed through
    ''' ResourceCategoryName.
    ''' </summary>
    Private Const CReResourceName As String = "Services"
    Private mStr_ScanProfileName As String
    ''' <summary>
    ''' Set True in Load; Resize returns early while it is still False.
    ''' </summary>
    Private mblnIsAppActivated As Boolean
    Private _ReportStatus As String
    Private _ReportDate As String
#Region "Properties"
    ''' <summary>
    ''' Passed to NodeClicked along with ReportDate each time the grid is reloaded for a node.
    ''' </summary>
    Public Property ReportStatus() As String
        Get
            Return _ReportStatus
        End Get
        Set(ByVal value As String)
            _ReportStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to NodeClicked and used as the report date in export and email.
    ''' </summary>
    Public Property ReportDate() As String
        Get
            Return _ReportDate
        End Get
        Set(ByVal value As String)
            _ReportDate = value
        End Set
    End Property
    ''' <summary>
    ''' Used as the report name when exporting.
    ''' </summary>
    Public Property ReportHeaderName() As String
        Get
            Return _ReportHeaderName
        End Get
        Set(ByVal value As String)
            _ReportHeaderName = value
        End Set
    End Property
    ''' <summary>
    ''' Passed with ReportDBName to both the export and the email routines.
    ''' </summary>
    Public Property ReportViewerSQLQuery() As String
        Get
            Return _ReportViewerSQLQuery
        End Get
        Set(ByVal value As String)
            _ReportViewerSQLQuery = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes _RedortDBName, the field declared below.
    ''' </summary>
    Public Property ReportDBName() As String
        Get
            Return _RedortDBName
        End Get
        Set(ByVal value As String)
            _RedortDBName = value
        End Set
    End Property
    Private _ReportHeaderName As String
    Private _ReportViewerSQLQuery As String
    Private _RedortDBName As String
    ''' <summary>
    ''' Key of the tab page that Load selects after the initial tab load; an empty value leaves the
    ''' first tab selected.
    ''' </summary>
    Public Property SelectedTabNameFromAP() As String
        Get
            Return mStr_SelectedTab
        End Get
        Set(ByVal value As String)
            mStr_SelectedTab = value
        End Set
    End Property
    Private mStr_SelectedTab As String

    ''' <summary>
    ''' Nothing means no scan profile is applied: tree expansion then loads every computer, and
    ''' Clear Profile does nothing.
    ''' </summary>
    Public Property ScanProfileName() As String
        Get
            Return mStr_ScanProfileName
        End Get
        Set(ByVal Value As String)
            mStr_ScanProfileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Always returns the constant "Services".
    ''' </summary>
    Public ReadOnly Property ResourceCategoryName() As String
        Get
            Return CReResourceName
        End Get
    End Property
#End Region
#Region "Scan Profile Handling"
    ''' <summary>
    ''' Both profile menu items share this handler and branch on the item's Tag, not its Name.
    ''' </summary>
    Private Sub ApplyProfile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles clearprofile.Click, applyprofile.Click
        Dim lobjMenuItem As ToolStripItem = CType(sender, ToolStripMenuItem)
        Dim lblnSuccessfull As Boolean
        Dim lenuresult As AppConstants.ProfileDialogResult
        Dim lstrProfileDescription As String = ""
        Dim lstrButtonClicked As String = ""
        Select Case lobjMenuItem.Tag
            Case "apply profile"
                'show scan profile dialog
                lblnSuccessfull = InvokeScanProfileMgr(AppConstants.DialogStyle.spDialogStyleApplyCancel, lenuresult, cboScanProfiles, ScanProfileName, lstrProfileDescription)
                ' Uses Or, so the profile is applied when the dialog returns Apply or when
                ' InvokeScanProfileMgr reports success, whichever holds.
                If lenuresult = AppConstants.ProfileDialogResult.spDialogResultApply Or lblnSuccessfull = True Then
                    'apply profile
                    Me.Refresh()
                    ' Must be set before ApplyScanProfileToTree, which reaches the form through
                    ' CommonForm.
                    CommonForm = Me
                    ApplyScanProfileToTree(Me, tvwEnterprise, ScanProfileName, lstrProfileDescription, lblnSuccessfull, lstrButtonClicked)
                End If
            Case "clear profile"
                ' With no profile name there is nothing to clear, so the tree is left as it is.
                If Not IsNothing(ScanProfileName) Then
                    'clear scan profile
                    CommonForm = Me
                    ' Clearing reuses the apply routine with a Nothing description and True as the
                    ' success flag.
                    ApplyScanProfileToTree(Me, tvwEnterprise, ScanProfileName, Nothing, True, lstrButtonClicked)
                End If
        End Select
    End Sub
#End Region
    Private Sub frmServices_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        FormActivate(Me, CReResourceName)
    End Sub

    Private Sub frmServices_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        CommonForm = Me
        ' Every key press goes to RefreshData with no source control, so RefreshData itself
        ' decides which keys matter.
        RefreshData(KeyCode, AppConstants.SourceControl2.SourceControlNothing)
        ' Key code 13 is Enter; the search runs only while the find box has focus, which gives
        ' Enter in that box the same effect as FindButton.
        If KeyCode = 13 And (txtFind.Focused) Then
            Call SearchData(txtFind.Text.Trim, DataGrid)
        End If
    End Sub
    Private Sub frmServices_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        mblnIsAppActivated = True
        GDt_TreeLastRefresh = Now
        Dim lbitmImage As Bitmap
        InitializeDataGridView(DataGrid, False)

        ' The status panel shows at startup only when the selected node is a computer node (image
        ' key "greencomputer"); if no node is selected it stays hidden.
        If Not tvwEnterprise.SelectedNode Is Nothing Then
            If tvwEnterprise.SelectedNode.ImageKey = "greencomputer" Then
                pnlStatus.Visible = True
            Else
                pnlStatus.Visible = False
            End If
        Else
            pnlStatus.Visible = False
        End If
        ' The data handler has to be bound before GObj_DataHandler is used in the table check
        ' below.
        SetDataHandler(Me, CReResourceName, Nothing, Nothing)
        ' BackEndDatabase 0 picks the CheckDb path; any other value checks the SQL tables instead.
        If ADConnectionManager.BackEndDatabase = 0 Then
            GObj_DataHandler.CheckDb(".")
        Else
            GObj_DataHandler.CheckSQLDBTables(".")
        End If

        lbitmImage = CType(frmImageList.ImgToolBar.Images("services"), System.Drawing.Bitmap)
        GSin_OldPannelPosition = PannelRes.Left

        ' Appends "T" only if the tag has none yet, so repeated loads do not stack it: a tag of ""
        ' becomes "T", and "T" stays "T".
        If InStr(CStr(Me.Tag), "T", CompareMethod.Binary) = 0 Then
            Me.Tag = Me.Tag & "T"
        End If

        SetImages(Me, frmImageList.iml16by16BMP)
        SetToolBarButtonsImage(tbrTools, frmImageList.img16by16)
        DataGrid.ColumnCount = 0
        FillTreeWithDomains(tvwEnterprise, False, True, "computers", False)
        GDt_TreeLastRefresh = TreeLastRefreshed
        ' Called by hand so the grid and tab state are set up for the first tab before any user
        ' selection.
        tabMode_SelectedIndexChanged(tabMode, New System.EventArgs())

        ' Changing SelectedTab to a different page raises SelectedIndexChanged, so the requested
        ' tab loads through the same handler.
        If ISEmpty(mStr_SelectedTab) = False Then
            tabMode.SelectedTab = tabMode.TabPages.Item(mStr_SelectedTab)
        End If
        GI_ActiveWindows = GI_ActiveWindows + 1
        ' EnumerationMode 1 shows the add-domain button and its strip; any other mode hides them.
        If ADConnectionManager.EnumerationMode = 1 Then
            AddDomainButton.Visible = True
            TreeStripPanel.Visible = True
        Else
            AddDomainButton.Visible = False
            TreeStripPanel.Visible = False
        End If

    End Sub
    Private Sub frmServices_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim cancel As Boolean = eventArgs.Cancel
        Dim unloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        ' Closing is refused while Processing is set; otherwise the incoming Cancel value is kept.
        If Processing Then
            cancel = True
        End If
        eventArgs.Cancel = cancel
    End Sub
    Private Sub frmServices_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        If mblnIsAppActivated = False Then Exit Sub
    End Sub
    Private Sub frmServices_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        FormUnLoad()
    End Sub

    ''' <summary>
    ''' Reapplies tab selection state, then reloads the grid for the current node so it matches the
    ''' new tab; with no node selected only the tab state changes.
    ''' </summary>
    Private Sub tabMode_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tabMode.SelectedIndexChanged

        Cursor.Current = Cursors.WaitCursor
        SetTabSel(Me, CReResourceName, False)
        If Not tvwEnterprise.SelectedNode Is Nothing Then
            NodeClicked(Me, False, ReportDate, ReportStatus, False)
        End If
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub tvwEnterprise_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then
            tvwEnterprise.Focus()
            ' Sets up the popup items for the tree ("Tv"): refresh and refresh-domain items shown,
            ' grid-only items hidden.
            SetContextMenuFor("Tv", 0, 0)
            tvwEnterprise.ContextMenuStrip = ContextMenu
            tvwEnterprise.ContextMenuStrip.Show(tvwEnterprise, New Point(eventArgs.X, eventArgs.Y))
        End If
    End Sub
    Private Sub tvwEnterprise_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim lObjNode As System.Windows.Forms.TreeNode = eventArgs.Node
        ' Nodes keyed "net" are never loaded on expand.
        If lObjNode.ImageKey = "net" Then
            Exit Sub
        End If
        ' Computers are loaded only when the expanded node's first child has the "torch" image
        ' key; nodes already filled are left as they are.
        If lObjNode.FirstNode.ImageKey = "torch" Then
            ' Without a profile every computer is loaded; with one, only the computers for that
            ' profile are.
            If IsNothing(ScanProfileName) Then
                FillTreeWithComputers1(tvwEnterprise, lObjNode, True, "greencomputer", "", True)
            Else
                LoadComputersForProfile(ScanProfileName, tvwEnterprise, lObjNode, True, "greencomputer")
            End If
            ' Lets the tree repaint after a load that may take a while.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
    Private Sub tvwEnterprise_AfterCollapse(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterCollapse
        Dim lObjNode As System.Windows.Forms.TreeNode = eventArgs.Node
        ' Routes collapse through the click handler with no mouse button, so it gets past the
        ' right-click check and the collapsed node is selected and its data reloaded.
        tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(lObjNode, Windows.Forms.MouseButtons.None, 0, 0, 0))
    End Sub

    Private Sub tvwEnterprise_NodeMouseClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        Dim lObjNode As System.Windows.Forms.TreeNode

        ' Right clicks are left to the MouseDown handler, which shows the context menu without
        ' reloading data.
        If eventArgs.Button = MouseButtons.Right Then
            Exit Sub
        End If
        Cursor.Current = Cursors.WaitCursor
        lObjNode = eventArgs.Node
        tvwEnterprise.SelectedNode = lObjNode
        ' The node is made the selected node before NodeClicked runs.
        SetNodeSel(lObjNode)
        NodeClicked(Me, False, ReportDate, ReportStatus, False)
        If DataGrid.Rows.Count > 0 Then
            pnlStatus.Visible = True
        Else
            pnlStatus.Visible = False
        End If

        Cursor.Current = Cursors.Default
    End Sub


    Private Sub tbrTools_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles refreshex.Click, _tbrTools_Button2.Click, preview.Click, _tbrTools_Button4.Click, print.Click, _tbrTools_Button6.Click, export.Click, _tbrTools_Button8.Click, filter.Click, _tbrTools_Button10.Click, customize.Click, _tbrTools_Button12.Click, exportplus.Click, _tbrTools_Button14.Click, printplus.Click, _tbrTools_Button16.Click, favorites.Click, email.Click, MnuPopupRefresh.Click, MnuPopupCustomize.Click, MnuPopupFilter.Click, MnuPopupExport.Click, mnuRefreshDomain.Click, mnuRefreshData.Click, MnuPopupRefreshDomain.Click
        ' One handler serves toolbar buttons and popup menu items; it branches on the item's Name,
        ' so renaming a control changes which branch it takes.
        Dim ButtonName As System.Windows.Forms.ToolStripItem = eventSender
        Dim Keycode As Integer
        ' Any error in a branch is logged under this method's name, and control then leaves
        ' through ExitHandler.
        On Error GoTo ErrorHandler
        Dim lobjReference As Object
        Dim lstrDomainName As String = String.Empty
        Dim lstrServerName As String = String.Empty
        Select Case ButtonName.Name
            Case "mnuRefreshDomain", "MnuPopupRefreshDomain"
                CommonForm = Me
                ' F5 is passed as if pressed; the tree-view source refreshes the domain tree,
                ' while the data-refresh branch below passes no source control.
                Keycode = Keys.F5
                RefreshData(Keycode, AppConstants.SourceControl2.SourceControlTreeView)

                ' Toolbar icons are set from whether the grid has any rows after the refresh.
                DisableToolBarIcons(GObj_DataHandler.GStr_Resource, tbrTools, CBool(IIf(Me.DataGrid.Rows.Count > 0, True, False)))
                If DataGrid.Rows.Count > 0 Then
                    pnlStatus.Visible = True
                Else
                    pnlStatus.Visible = False
                End If
            Case "mnuRefreshData", "MnuPopupRefresh"
                CommonForm = Me
                Keycode = Keys.F5
                RefreshData(Keycode, AppConstants.SourceControl2.SourceControlNothing)

                DisableToolBarIcons(GObj_DataHandler.GStr_Resource, tbrTools, CBool(IIf(Me.DataGrid.Rows.Count > 0, True, False)))
            Case "export", "MnuPopupExport"
                ' GetDomainHost is passed the two empty strings, which are then copied into the
                ' export settings as domain and server.
                Call GetDomainHost(tvwEnterprise, GObj_DataHandler.GStr_Resource, lstrDomainName, lstrServerName)
                Dim ExportSettings As New ExportSettingsInfo
                ExportSettings.Grd = DataGrid
                ExportSettings.ParentForm = Me
                ExportSettings.DomainName = lstrDomainName
                ExportSettings.ServerName = lstrServerName
                ExportSettings.IsSQLExportSupported = True
                ExportSettings.ReportGenerateDate = ReportDate
                ExportSettings.ApplicationDirectoryPath = mGlob.CurrentPath("", True)
                ExportSettings.ReportName = ReportHeaderName
                ExportReportUsingReportServices(ExportSettings, ReportDBName, ReportViewerSQLQuery)
                ExportSettings = Nothing
            Case "preview", "MnuPopupPreview"
            Case "print"
            Case "filter", "MnuPopupFilter"
                Dim frmfl As New FilterForm
                frmfl.objFormFilter = Me
                ' Opened modally with this form as owner; FilterForm gets a reference to this form
                ' and is disposed once closed.
                frmfl.ShowDialog(Me)
                frmfl.Dispose()
                frmfl = Nothing
            Case "customize", "MnuPopupCustomize"
                ' Like the filter dialog, but ShowDialog is called without an owner.
                Dim fcfr As New CustomizeForm
                fcfr.objFormCustomize = Me
                fcfr.ShowDialog()
                fcfr.Dispose()
                fcfr = Nothing
            Case "email"
                ' Email reads the domain and server the same way export does before sending the
                ' grid with the report query, database and date.
                Call GetDomainHost(tvwEnterprise, GObj_DataHandler.GStr_Resource, lstrDomainName, lstrServerName)
                EmailReportViewerDataEXUpdated(DataGrid, Me, ReportViewerSQLQuery, ReportDBName, "", lstrDomainName, lstrServerName, False, False, ReportDate)
        End Select
ExitHandler:
        lobjReference = Nothing
        Exit Sub
ErrorHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, FRM_NAME, "tbrTools_ButtonClick")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' Runs for each painted cell: the row merge, then the last column is set to fill the remaining
    ''' width with a minimum of 100 pixels.
    ''' </summary>
    Private Sub Grd1_CellPainting(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles DataGrid.CellPainting
        MergeSelectedRow(eventSender, 0, eventArgs)
        DataGrid.Columns.Item(DataGrid.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        DataGrid.Columns.Item(DataGrid.Columns.Count - 1).MinimumWidth = 100
    End Sub

    Private Sub Grd1_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles DataGrid.MouseDown
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then
            DataGrid.Focus()
            ' The grid menu is prepared by SetMenuFor, not SetContextMenuFor.
            SetMenuFor("Grid", 0, 0)
            DataGrid.ContextMenuStrip.Show(DataGrid, New Point(eventArgs.X, eventArgs.Y))
            DataGrid.ContextMenuStrip.Close()
        End If
    End Sub

    Private Sub tvwEnterprise_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown
        If eventArgs.KeyData = Keys.Enter Then
            ' Enter acts as a single left click on the selected node, so the keyboard reloads the
            ' grid the same way the mouse does.
            tvwEnterprise_NodeMouseClick(eventSender, New TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, MouseButtons.Left, 1, 0, 0))
        End If
    End Sub

    Private Sub FindButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles FindButton.Click
        ' Same search that Enter starts in the find box.
        Call SearchData(txtFind.Text.Trim, DataGrid)
    End Sub

    Private Sub MnuPopupPowerExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MnuPopupPowerExport.Click
        frmSchedule.ShowDialog()
    End Sub

    ''' <summary>
    ''' AStr_Type is "Main", "Tv" or "Grid"; the x and Y arguments are not read here.
    ''' </summary>
    Public Sub SetContextMenuFor(ByVal AStr_Type As String, Optional ByVal x As Single = 0, Optional ByVal Y As Single = 0)
        'check if there is a grid available
        On Error Resume Next
        Dim lblnIsGridAvailable, lblnIsClusterEventsAvailable As Boolean
        ' Export needs at least one row, while customize and filter need only columns, so an empty
        ' grid that has columns can still be filtered.
        lblnIsGridAvailable = (DataGrid.RowCount >= 1)
        lblnIsClusterEventsAvailable = DataGrid.ColumnCount > 0

        ' Refresh is shown for every type except "Main", and enabled only when a computer node
        ' ("greencomputer") is selected.
        MnuPopupRefresh.Visible = (AStr_Type <> "Main")
        MnuPopupRefresh.Enabled = CBool(IIf(tvwEnterprise.SelectedNode.ImageKey = "greencomputer", True, False))
        MnuPopupSep1.Visible = (AStr_Type <> "Main")

        MnuPopupCustomize.Visible = (AStr_Type = "Grid")
        MnuPopupCustomize.Enabled = lblnIsClusterEventsAvailable
        MnuPopupFilter.Visible = (AStr_Type = "Grid")
        MnuPopupFilter.Enabled = lblnIsClusterEventsAvailable
        MnuPopupSep3.Visible = (AStr_Type = "Grid")

        MnuPopupExport.Visible = (AStr_Type = "Grid")
        MnuPopupExport.Enabled = lblnIsGridAvailable

        MnuPopupSep4.Visible = (AStr_Type = "Grid")
        ' Refresh Domain is shown and enabled for "Main" and "Tv", never for "Grid".
        MnuPopupRefreshDomain.Visible = (AStr_Type <> "Grid")
        MnuPopupRefreshDomain.Enabled = (AStr_Type <> "Grid")
        MnuPopupSep6.Visible = (AStr_Type <> "Grid")
    End Sub
    Private Sub AddDomainButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AddDomainButton.Click
        Dim llngResult As Integer
        Dim lstrText As String
        Try


            ' EnumerationMode 1 (directory enumeration) gets the binding options, then the domain
            ' tree is refreshed as an F5 from the tree view; other modes only show a message.
            If ADConnectionManager.EnumerationMode = 1 Then
                lstrText = ""
                ADConnectionManager.GetBindingOptions(lstrText, False, Nothing)
                CommonForm = Me
                llngResult = Keys.F5
                RefreshData(llngResult, AppConstants.SourceControl2.SourceControlTreeView)
            Else
                MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", mGlob.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' The status panel follows the grid's row count on both paths.
            If Me.DataGrid.Rows.Count > 0 Then
                pnlStatus.Visible = True
            Else
                pnlStatus.Visible = False
            End If
        Catch ex As Exception
            ' Logged under "cmdAddDomain_Click", not this method's name.
            mGlob.WriteToLog(Err.Number, Err.Description, FRM_NAME, "cmdAddDomain_Click")
        End Try
    End Sub
End Class
End Namespace
