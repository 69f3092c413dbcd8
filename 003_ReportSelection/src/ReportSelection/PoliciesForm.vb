' Shows policy data for computers picked from an enterprise tree of domains, with the results in a
' grid. On load it prepares the grid, checks the database tables for the configured back end,
' fills the tree with domains and runs the tab-change handler once, so the view matches the
' current tab. Tree clicks, collapses and the Enter key all lead into NodX_NodeClick. That method
' hands the form to DomainTreeBuilder.NodeClicked and then shows the status panel only when the
' grid has rows. Toolbar buttons and context-menu items share one handler that dispatches on the
' item's Name. Several paths set DomainTreeBuilder.CommonForm to this form before calling the
' shared tree routines, and export and email read the report properties held here.
#Region "Imports"
Imports ReportSelection.AppConstants
Imports ReportSelection.MainModule
Imports ReportSelection.DomainTreeBuilder
Imports SELLETOCommon
#End Region

Namespace ReportSelection
Friend Class PoliciesForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Module name passed to WriteToLog by the error handlers, so log entries from this form can be
    ''' told apart.
    ''' </summary>
    Private Const mstr_ModuleName As String = "frmPolicies"
    ''' <summary>
    ''' Filled in Form_Load from PannelRes.Left and kept public so other code can read the panel's
    ''' starting position.
    ''' </summary>
    Public GSin_OldPannelPosition As Single
    ''' <summary>
    ''' Set to Now at the start of Form_Load, then replaced by DomainTreeBuilder.TreeLastRefreshed
    ''' once the tree has been filled.
    ''' </summary>
    Public GDt_TreeLastRefresh As Date
    ''' <summary>
    ''' Category key handed to FormActivate, SetDataHandler and SetTabSel, so the shared routines
    ''' know which resource this form shows.
    ''' </summary>
    Private Const mResourceCategoryName As String = "Policies"
    ''' <summary>
    ''' Nothing means no scan profile is applied. ProfileMenu_Click and tvwEnterprise_AfterExpand
    ''' test it to choose between profile-based loading and plain enumeration.
    ''' </summary>
    Private mScanProfileName As String
    ''' <summary>
    ''' Set True in Form_Load; Form_Resize returns at once while it is True.
    ''' </summary>
    Private mflgFormLoad As Boolean

#Region "Properties"

    ''' <summary>
    ''' When this is non-empty at load time, the tab with this name is selected after the first tab
    ''' refresh.
    ''' </summary>
    Private mSelectedTabNameFromAP As String
    Public Property SelectedTabNameFromAP() As String
        Get
            Return mSelectedTabNameFromAP
        End Get
        Set(ByVal value As String)
            mSelectedTabNameFromAP = value
        End Set
    End Property

    Private mHeaderReportName As String
    Public Property ReportHeaderName() As String
        Get
            Return mHeaderReportName
        End Get
        Set(ByVal value As String)
            mHeaderReportName = value
        End Set
    End Property

    ''' <summary>
    ''' Passed together with ReportDBName to both the export and the email routines.
    ''' </summary>
    Private strReportViewerSQLQuery As String
    Public Property ReportViewerSQLQuery() As String
        Get
            Return strReportViewerSQLQuery
        End Get
        Set(ByVal value As String)
            strReportViewerSQLQuery = value
        End Set
    End Property

    Private mstr_DbName As String
    Public Property ReportDBName() As String
        Get
            Return mstr_DbName
        End Get
        Set(ByVal value As String)
            mstr_DbName = value
        End Set
    End Property

    Private _ReportStatus As String
    Public Property ReportStatus() As String
        Get
            Return _ReportStatus
        End Get
        Set(ByVal value As String)
            _ReportStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to NodeClicked on every node or tab change, and copied into the export settings and
    ''' the email call.
    ''' </summary>
    Private mReportDate As String
    Public Property ReportDate() As String
        Get
            Return mReportDate
        End Get
        Set(ByVal value As String)
            mReportDate = value
        End Set
    End Property

    Public Property ScanProfileName() As String
        Get
            Return mScanProfileName
        End Get
        Set(ByVal value As String)
            mScanProfileName = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of the fixed "Policies" category.
    ''' </summary>
    Public ReadOnly Property ResourceCategoryName() As String
        Get
            Return mResourceCategoryName
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Event raised when an item of the dropdownButton, favorites, is clicked.
    ''' Applies the selected scan profile, or clears the current scan profile if one is set.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub ProfileMenu_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles clearprofile.Click, applyprofile.Click
        ' Filled by InvokeScanProfileMgr and then passed on unchanged to ApplyScanProfileToTree.
        Dim cancel As Boolean
        Dim mnuToolStripMenuItem As System.Windows.Forms.ToolStripItem = CType(eventSender, System.Windows.Forms.ToolStripMenuItem)
        Dim resultbutton As ProfileDialogResult
        Dim s_strComputer As String = ""
        Dim s_strStatus As String = ""
        ' Both menu items share this handler, so the item's Name decides the action.
        Select Case mnuToolStripMenuItem.Name
            Case "applyprofile"
                ' Opens the profile dialog with apply/cancel buttons; resultbutton and
                ' s_strComputer are handed to the call and then read below.
                cancel = DomainTreeBuilder.InvokeScanProfileMgr(DialogStyle.spDialogStyleApplyCancel, resultbutton, Me.cboScanProfiles, Me.ScanProfileName, s_strComputer)
                ' The tree is re-applied when the dialog reports Apply or when the call itself
                ' returned True.
                If resultbutton = ProfileDialogResult.spDialogResultApply Or cancel = True Then
                    Me.Refresh()
                    ' CommonForm is pointed at this form before the shared apply routine runs
                    ' against it.
                    DomainTreeBuilder.CommonForm = Me
                    Call DomainTreeBuilder.ApplyScanProfileToTree(Me, Me.tvwEnterprise, ScanProfileName, s_strComputer, cancel, s_strStatus)
                End If
            Case "clearprofile"
                ' Clearing only happens when a profile is set; it passes Nothing for the computer
                ' and True as the cancel flag.
                If Not IsNothing(ScanProfileName) Then
                    DomainTreeBuilder.CommonForm = Me
                    Call DomainTreeBuilder.ApplyScanProfileToTree(Me, Me.tvwEnterprise, ScanProfileName, Nothing, True, s_strStatus)
                End If
        End Select
    End Sub

#Region "Load , Activated , Key_event , Resize and Form Closing event"

    ''' <summary>
    ''' Event raised when form is Activated.Sets the main form and the image list.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub Form_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        Dim obj As Object = Me
        ' Passes the form as an Object together with the category key, so the shared activation
        ' routine can serve any form.
        FormActivate(obj, mResourceCategoryName)
    End Sub

    ''' <summary>
    ''' Refreshes the data on the refresh key and searches the grid when Enter is pressed in the find box.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub Form_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim KeyCode As Short = CShort(eventArgs.KeyCode)
        ' Dividing KeyData by &H10000 moves the modifier bits down. For example, Ctrl+F5 is
        ' &H20000 or &H74, which gives 2.
        Dim Shift As Short = CShort(eventArgs.KeyData \ &H10000)

        ' Every key press goes to RefreshData with its key code, and that routine decides whether
        ' the key triggers a refresh.
        RefreshData(KeyCode, SourceControl2.SourceControlNothing)

        ' Enter searches the grid only while the find box has focus; elsewhere Enter does nothing
        ' here.
        If KeyCode = System.Windows.Forms.Keys.Return And txtFind.Focused Then SearchData(txtFind.Text.Trim, ResultsGrid)
    End Sub

    Private Sub Form_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        mflgFormLoad = True
        GDt_TreeLastRefresh = Now
        Dim bmpPolicies As System.Drawing.Bitmap
        ' The grid is initialised before any data handler or tree work, because later steps fill
        ' it.
        InitializeDataGridView(ResultsGrid, False)

        ' The status panel starts visible only when a node is already selected and carries the
        ' "greencomputer" image key.
        If tvwEnterprise.SelectedNode IsNot Nothing Then
            If tvwEnterprise.SelectedNode.ImageKey = "greencomputer" Then
                StatusPanel.Visible = True
            Else
                StatusPanel.Visible = False
            End If
        Else
            StatusPanel.Visible = False
        End If

        ' Called before the GObj_DataHandler table checks below.
        SetDataHandler(Me, mResourceCategoryName, Nothing, Nothing)
        ' An MDB back end gets CheckDb; any other back end gets CheckSQLDBTables. Both receive
        ' ".".
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            MainModule.GObj_DataHandler.CheckDb(".")
        Else
            MainModule.GObj_DataHandler.CheckSQLDBTables(".")
        End If

        bmpPolicies = CType(My.Forms.frmImageList.ImgToolBar.Images.Item("policies"), System.Drawing.Bitmap)
        GSin_OldPannelPosition = PannelRes.Left

        ' InStr returns 0 when "T" is absent, so the marker is appended only once, even if the
        ' form loads again.
        If InStr(CType(Me.Tag, String), "T") = 0 Then
            Me.Tag = Me.Tag & "T"
        End If
        SetImages(Me, My.Forms.frmImageList.iml16by16BMP)
        SetToolBarButtonsImage(tbrTools, My.Forms.frmImageList.img16by16)

        'Now fill the tree
        ResultsGrid.ColumnCount = 0

        ' Fills the tree with domains using the "computers" setting. The last-refresh time is then
        ' taken from DomainTreeBuilder.
        FillTreeWithDomains(tvwEnterprise, False, True, "computers", False)
        GDt_TreeLastRefresh = DomainTreeBuilder.TreeLastRefreshed
        ' The handler is called directly so the tab-dependent setup runs at load, even though no
        ' tab change happened.
        tabMode_SelectedIndexChanged(tabMode, New System.EventArgs())

        'If it is called from other window
        If Not ISEmpty(SelectedTabNameFromAP) Then
            ' Selecting a different tab here raises SelectedIndexChanged again, which reloads data
            ' for that tab.
            tabMode.SelectedTab = tabMode.TabPages.Item(SelectedTabNameFromAP)
        End If

        ' Counts this window among the active windows kept by DomainTreeBuilder.
        DomainTreeBuilder.GI_ActiveWindows = CShort(DomainTreeBuilder.GI_ActiveWindows + 1)

        'Add Domain button and Panel should be visible only if Enumeration Mode is set to ActiveDirectory
        If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            AddDomainsButton.Visible = True
            TreeStripPanel.Visible = True
        Else
            AddDomainsButton.Visible = False
            TreeStripPanel.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Event raised when Form is being closed. 
    ''' If processing, cancel the event.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub Form_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Starts from the incoming Cancel value, so a cancel set earlier is kept. A running
        ' DomainTreeBuilder job forces it to True.
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        If DomainTreeBuilder.Processing Then
            Cancel = True
        End If
        eventArgs.Cancel = Cancel
    End Sub

    Private Sub Form_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        If mflgFormLoad = True Then Exit Sub

    End Sub

    Private Sub Form_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Runs the shared unload routine once the form has actually closed.
        FormUnLoad()
    End Sub

    Private Sub Form_Maximize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    Private Sub Form_Minimize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    Private Sub PositionControl(ByRef ctl As System.Windows.Forms.Control, ByRef FromTop As Single, ByRef vWid As Single)

    End Sub

#End Region

#Region "Tab Selection and Resize"

    ''' <summary>
    ''' Event fired when tab is changed. Sets the selected tab and reloads the data
    ''' of the selected node of the tree.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub tabMode_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tabMode.SelectedIndexChanged
        ' Wait cursor for the whole tab switch, reset at the end.
        Cursor.Current = Cursors.WaitCursor

        Dim obj As Object = Me
        ' Applies the tab selection first, then reloads the grid for the selected node. With no
        ' node selected, only the tab state changes.
        DomainTreeBuilder.SetTabSel(obj, mResourceCategoryName, False)
        If Not tvwEnterprise.SelectedNode Is Nothing Then
            obj = Me
            DomainTreeBuilder.NodeClicked(obj, False, ReportDate, ReportStatus, False)
        End If
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub PositionFrame(ByRef ctl As System.Windows.Forms.Control, ByRef FromTop As Single, ByRef vWid As Single)

    End Sub

    Private Sub PositionTab(ByRef ctl As System.Windows.Forms.Control, ByRef FromTop As Single, ByRef vWid As Single)

    End Sub
#End Region

    ''' <summary>
    ''' Event fired when right mouse button is clicked
    ''' and sets popup context menu for tree view.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub tvwEnterprise_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown
        ' Right-click focuses the tree, sets up the menu items for the tree ("Tv"), attaches the
        ' shared menu and shows it at the mouse point relative to the tree.
        If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
            tvwEnterprise.Focus()
            SetContextMenuFor("Tv")
            tvwEnterprise.ContextMenuStrip = GridContextMenu
            tvwEnterprise.ContextMenuStrip.Show(tvwEnterprise, New System.Drawing.Point(eventArgs.X, eventArgs.Y))
        End If
    End Sub

    ''' <summary>
    ''' Fills the expanded node with its computers, from the scan profile if one is applied.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub tvwEnterprise_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim nodX As System.Windows.Forms.TreeNode = eventArgs.Node
        ' Nodes with the "net" image key are never filled here.
        If nodX.ImageKey = "net" Then Exit Sub
        ' Filling happens only when the first child carries the "torch" image key. A profile, when
        ' set, limits which computers are loaded.
        If nodX.FirstNode.ImageKey = "torch" Then
            If IsNothing(ScanProfileName) = True Then
                FillTreeWithComputers1(tvwEnterprise, nodX, True, "greencomputer", "", True)
            Else
                LoadComputersForProfile(ScanProfileName, tvwEnterprise, nodX, True, "greencomputer")
            End If
            ' Lets the UI repaint after the computers have been added.
            System.Windows.Forms.Application.DoEvents()
        End If

    End Sub

    ''' <summary>
    ''' Event fired when the tree is collapsed.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub tvwEnterprise_AfterCollapse(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterCollapse
        Dim Node As System.Windows.Forms.TreeNode = eventArgs.Node
        ' A collapse is treated like a click on the collapsed node. Nothing for the button becomes
        ' MouseButtons.None, so the right-button check in NodX_NodeClick does not stop it.
        NodX_NodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(Node, Nothing, Nothing, Nothing, Nothing))
    End Sub

    ''' <summary>
    ''' Event fired when node on the tree is clicked and provides data to be displayed on the grid.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub NodX_NodeClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        ' Right-clicks are left to tvwEnterprise_MouseDown, which shows the context menu.
        If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
            Exit Sub
        End If

        ' Show the progress on the click of the node
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Dim c_objNode As System.Windows.Forms.TreeNode
        c_objNode = eventArgs.Node
        ' NodeClicked gets only the form, not the node, so the clicked node is made the tree's
        ' selection first.
        tvwEnterprise.SelectedNode = c_objNode
        SetNodeSel(c_objNode)

        Dim obj As Object = Me
        DomainTreeBuilder.NodeClicked(obj, False, ReportDate, ReportStatus, False)

        ' Display the header only if the grid is populated.
        If ResultsGrid.Rows.Count > 0 Then
            StatusPanel.Visible = True
        Else
            StatusPanel.Visible = False
        End If

        Cursor.Current = System.Windows.Forms.Cursors.Default

    End Sub

    ''' <summary>
    ''' Event fired when toolbar is clicked.Handles all toolbar/
    ''' add on menu buttons click.
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <remarks></remarks>
    Private Sub tbrTools_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) _
    Handles _
    _tbrTools_Button2.Click, _
    preview.Click, _
    _tbrTools_Button4.Click, _
    print.Click, _
    _tbrTools_Button6.Click, _
    export.Click, _
    _tbrTools_Button8.Click, _
    filter.Click, _
    _tbrTools_Button10.Click, _
    customize.Click, _
    _tbrTools_Button12.Click, _
    exportplus.Click, _
    _tbrTools_Button14.Click, _
    printplus.Click, _
    _tbrTools_Button16.Click, _
    favorites.Click, _
    refreshex.Click, _
    MnuPopupFilter.Click, _
    MnuPopupCustomize.Click, _
    MnuPopupExport.Click, _
    MnuPopupRefresh.Click, _
    mnuRefreshDomain.Click, _
    mnuRefreshData.Click, _
    MnuPopupRefreshDomain.Click, _
    email.Click

        ' Toolbar buttons and menu items both derive from ToolStripItem, so one cast covers every
        ' handled sender.
        Dim Button As System.Windows.Forms.ToolStripItem = CType(eventSender, System.Windows.Forms.ToolStripItem)
        ' Any error is logged through WriteToLog and then resumes at ExitHandler.
        On Error GoTo ErrorHandler
        Dim buttonMore As System.Object
        Dim ServerName As String = String.Empty
        Dim DomainName As String = String.Empty
        Select Case Button.Name
            Case "mnuRefreshDomain", "MnuPopupRefreshDomain"
                DomainTreeBuilder.CommonForm = Me
                ' Refreshing the domain passes SourceControlTreeView, while the data refresh below
                ' passes SourceControlNothing. The status panel is then updated from the row
                ' count.
                Call DomainTreeBuilder.RefreshData(System.Windows.Forms.Keys.F5, SourceControl2.SourceControlTreeView)
                ' Toolbar icons are enabled only when the grid has at least one row.
                DisableToolBarIcons(MainModule.GObj_DataHandler.GStr_Resource, tbrTools, IIf(ResultsGrid.Rows.Count > 0, True, False))
                If ResultsGrid.Rows.Count > 0 Then
                    StatusPanel.Visible = True
                Else
                    StatusPanel.Visible = False
                End If

            Case "mnuRefreshData", "MnuPopupRefresh"
                DomainTreeBuilder.CommonForm = Me
                Call DomainTreeBuilder.RefreshData(System.Windows.Forms.Keys.F5, SourceControl2.SourceControlNothing)
                ' If there are no computers under the selected domain or there is no data then disable the toolbars
                DisableToolBarIcons(MainModule.GObj_DataHandler.GStr_Resource, tbrTools, IIf(ResultsGrid.Rows.Count > 0, True, False))


            Case "export", "MnuPopupExport"
                ' DomainName and ServerName start empty and are handed to GetDomainHost before
                ' being copied into the export settings.
                GetDomainHost(tvwEnterprise, MainModule.GObj_DataHandler.GStr_Resource, DomainName, ServerName)
                Dim funcExportSettingsInfo As New ExportSettingsInfo
                funcExportSettingsInfo.Grd = ResultsGrid
                funcExportSettingsInfo.ParentForm = Me
                funcExportSettingsInfo.DomainName = DomainName
                funcExportSettingsInfo.ServerName = ServerName
                ' The export settings bundle the grid, this form, the host names, the report date,
                ' the application path and the header name for the report export.
                funcExportSettingsInfo.IsSQLExportSupported = True
                funcExportSettingsInfo.ReportGenerateDate = ReportDate
                funcExportSettingsInfo.ApplicationDirectoryPath = SELLETOCommon.mGlob.CurrentPath("", True)
                funcExportSettingsInfo.ReportName = ReportHeaderName
                Call DomainTreeBuilder.ExportReportUsingReportServices(funcExportSettingsInfo, ReportDBName, ReportViewerSQLQuery)

            Case "preview", "MnuPopupPreview"

            Case "print"

            Case "filter", "MnuPopupFilter"
                'Filter Button
                Dim filterDialog As FilterForm
                ' Shown modally with this form as owner, then disposed. The dialog works on this
                ' form through objFormFilter.
                filterDialog = New FilterForm
                filterDialog.objFormFilter = Me
                filterDialog.ShowDialog(Me)
                filterDialog.Dispose()
                filterDialog = Nothing

            Case "customize", "MnuPopupCustomize"
                'Customize Button
                Dim customizeDialog As CustomizeForm
                ' Shown modally and disposed like the filter dialog, but without an owner; it
                ' reaches this form through objFormCustomize.
                customizeDialog = New CustomizeForm
                customizeDialog.objFormCustomize = Me
                customizeDialog.ShowDialog()
                customizeDialog.Dispose()
                customizeDialog = Nothing

            Case "email"
                DomainTreeBuilder.GetDomainHost(tvwEnterprise, MainModule.GObj_DataHandler.GStr_Resource, DomainName, ServerName)
                ' Emails the report using the same query, database name and report date as export,
                ' plus the domain and server from GetDomainHost.
                DomainTreeBuilder.EmailReportViewerDataEXUpdated(ResultsGrid, Me, ReportViewerSQLQuery, ReportDBName, "", DomainName, ServerName, False, False, ReportDate)
        End Select
' Shared exit for both the normal path and the error path.
ExitHandler:
        buttonMore = Nothing
        Exit Sub
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, mstr_ModuleName, "tbrTools_ButtonClick")
        Resume ExitHandler
    End Sub

    Private Sub ResultsGrid_CellPainting(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles ResultsGrid.CellPainting
        ' Runs for every painted cell and merges by column 0. The last column is then set to fill
        ' the remaining width, with a minimum of 100 pixels.
        DomainTreeBuilder.MergeSelectedRow(eventSender, 0, eventArgs)

        ResultsGrid.Columns(ResultsGrid.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        ResultsGrid.Columns(ResultsGrid.Columns.Count - 1).MinimumWidth = 100
    End Sub

    Private Sub ResultsGrid_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles ResultsGrid.MouseDown
        ' Right-click focuses the grid, sets up the grid menu items and shows the shared menu at
        ' the mouse point.
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then
            ResultsGrid.Focus()
            SetContextMenuFor("Grid")
            ResultsGrid.ContextMenuStrip = GridContextMenu
            ResultsGrid.ContextMenuStrip.Show(ResultsGrid, New System.Drawing.Point(eventArgs.X, eventArgs.Y))
            ResultsGrid.ContextMenuStrip.Close()
        End If
    End Sub

    Private Sub tvwEnterprise_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown
        ' Enter on the tree acts as a left single click on the selected node, so NodX_NodeClick
        ' does not exit on its right-button check.
        If eventArgs.KeyData = Windows.Forms.Keys.Enter Then
            'key_down to handle selecting open/close of node in the treeview
            NodX_NodeClick(eventSender, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, _
                                                                                             Windows.Forms.MouseButtons.Left, 1, 0, 0))
        End If
    End Sub

    ''' <summary>
    ''' Event fired when find button is clicked in toolbar and matches the user passed string with the corresponding data in grid. 
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    ''' <remarks></remarks>
    Private Sub find_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles find.Click
        SearchData(txtFind.Text.Trim, ResultsGrid)
    End Sub

    Private Sub MnuPopupPowerExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MnuPopupPowerExport.Click
        ' Opens the schedule form modally.
        frmSchedule.ShowDialog()
    End Sub


    ''' <summary>
    ''' Shows and enables the shared context menu items for "Grid", "Tv" or "Main". "Grid" shows
    ''' refresh, customize, filter, export and separators 1, 3 and 4, and hides refresh-domain and
    ''' separator 6. "Tv" shows refresh, refresh-domain and separators 1 and 6, and hides the grid
    ''' items. "Main" hides refresh and separator 1 but keeps refresh-domain.
    ''' </summary>
    Public Sub SetContextMenuFor(ByVal AStr_Type As String, Optional ByVal x As Single = 0, Optional ByVal Y As Single = 0)
        ' With Resume Next, a statement that fails is skipped and the remaining menu items are
        ' still set.
        On Error Resume Next

        ' Export needs at least one row, while customize and filter need only columns.
        Dim AGrid_HasRows As Boolean = IIf(ResultsGrid.RowCount >= 1, True, False)
        Dim AGrid_HasColumns As Boolean = IIf(ResultsGrid.ColumnCount > 0, True, False)

        If Not AStr_Type = "Main" Then
            MnuPopupRefresh.Visible = True
        Else
            MnuPopupRefresh.Visible = False
        End If

        ' Refresh is enabled only when the selected node carries the "greencomputer" image key.
        MnuPopupRefresh.Enabled = IIf(tvwEnterprise.SelectedNode.ImageKey = "greencomputer", True, False)

        If Not AStr_Type = "Main" Then
            MnuPopupSep1.Visible = True
        Else
            MnuPopupSep1.Visible = False
        End If


        If AStr_Type = "Grid" Then
            MnuPopupCustomize.Visible = True
        Else
            MnuPopupCustomize.Visible = False
        End If

        MnuPopupCustomize.Enabled = AGrid_HasColumns

        If AStr_Type = "Grid" Then
            MnuPopupFilter.Visible = True
        Else
            MnuPopupFilter.Visible = False
        End If

        MnuPopupFilter.Enabled = AGrid_HasColumns

        If AStr_Type = "Grid" Then
            MnuPopupSep3.Visible = True
        Else
            MnuPopupSep3.Visible = False
        End If

        If AStr_Type = "Grid" Then
            MnuPopupExport.Visible = True
        Else
            MnuPopupExport.Visible = False
        End If

        MnuPopupExport.Enabled = AGrid_HasRows


        If AStr_Type = "Grid" Then
            MnuPopupSep4.Visible = True
        Else
            MnuPopupSep4.Visible = False
        End If

        If Not AStr_Type = "Grid" Then
            MnuPopupRefreshDomain.Visible = True
        Else
            MnuPopupRefreshDomain.Visible = False
        End If

        ' Refresh-domain is enabled exactly when it is visible, that is for every type except
        ' "Grid".
        MnuPopupRefreshDomain.Enabled = Not AStr_Type = "Grid"


        If Not AStr_Type = "Grid" Then
            MnuPopupSep6.Visible = True
        Else
            MnuPopupSep6.Visible = False
        End If


    End Sub

    Private Sub AddDomainsButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AddDomainsButton.Click
        'call resource to enumerate computers
        Try
            ' Binding options are gathered first, then the tree is rebuilt with a
            ' SourceControlTreeView refresh.
            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                Call ADConnectionManager.GetBindingOptions("", False, Nothing)
                Call DomainTreeBuilder.RefreshData(System.Windows.Forms.Keys.F5, SourceControl2.SourceControlTreeView)
            Else
                MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", _
                                PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            If ResultsGrid.Rows.Count > 0 Then
                StatusPanel.Visible = True
            Else
                StatusPanel.Visible = False
            End If
        Catch ex As Exception
            ' Inside Catch, Visual Basic fills the Err object, so its number and description
            ' describe the caught exception.
            WriteToLog(Err.Number, Err.Description, mstr_ModuleName, "cmdAddDomain_Click")
        End Try
    End Sub

End Class
End Namespace
