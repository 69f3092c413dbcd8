' Shows a tree of domains (tvwEnterprise) next to a results grid (ResultGrid) for the "Domains"
' resource category, and hands most of the work to shared routines such as FillTreeWithDomains,
' NodeClicked, SetDataHandler, SetTabSel and RefreshData. The usual order is: fill the tree,
' register the form with SetDataHandler, pick a tab, then generate results for the selected node
' with NodeClicked. Results are regenerated on tab change, node click, Enter in the tree and
' toolbar or context-menu commands, which share one dispatcher keyed on the item's Name.
' GDt_TreeLastRefresh is compared against TreeLastRefreshed on activation, so a tree refreshed
' while the form was in the background is rebuilt when the user returns. Many handlers also read
' GObj_DataHandler.GStr_Resource and GStr_Tab, so they depend on SetDataHandler and SetTabSel
' having run first.
Imports ARKWECommon
Imports WelraTor
Imports ReportSelection.DomainTreeBuilder

Namespace ReportSelection
Friend Class DomainsForm

    ''' <summary>
    ''' Form name written to every WriteToLog entry from this form, so log lines can be traced back
    ''' to it.
    ''' </summary>
    Private Const CStr_FormName As String = "frmDomains"
    ''' <summary>
    ''' Left position of PannelRes, captured once during Load as the panel's default position.
    ''' </summary>
    Public GSin_OldPannelPosition As Single
    ''' <summary>
    ''' Timestamp of the tree contents currently shown. After each FillTreeWithDomains it is set to
    ''' TreeLastRefreshed, and Activated rebuilds the tree whenever the two differ.
    ''' </summary>
    Public GDt_TreeLastRefresh As Date
    ''' <summary>
    ''' Backing flag for IsCancelled; True means a refresh process was cancelled.
    ''' </summary>
    Dim GBln_CancelProcess As Boolean
    ''' <summary>
    ''' Backing value for ScanOption; it is only stored and returned here.
    ''' </summary>
    Dim GInt_ScanOption As Short
    ''' <summary>
    ''' Set to True at the start of Load; the Resize handler only reads it.
    ''' </summary>
    Dim GBln_FormLoading As Boolean


#Region "Initialize Report Properties"
    'Report Form Properties
    Const CStr_ResourceCategoryName As String = "Domains"
    ''' <summary>
    ''' Backing fields for the report properties below; each one is a plain get/set pair with no
    ''' validation.
    ''' </summary>
    Dim GStr_ScanProfileName As String
    Dim GStr_ReportHeaderName As String
    Dim GStr_ReportViewerSQLQuery As String
    Dim GStr_ReportDBName As String
    Dim GStr_SelectedTabNameFromAP As String
    '@Get the report generate status
    '@Set the report generate status
    '@Get the report generate date
    '@Set the report generate date

    '@Get Resource Category Name
    '@Get Scan Profile Name
    '@Set Scan Profile Name
    '@Get Scan Option for active profile
    '@Set Scan Option for active profile
    '@Put Cancel Property procedure
    '@Get Report Header Name
    '@Set Report Header Name
    '@Get report view Sql query
    '@Set report view Sql query
    '@Get report view db name
    '@Set report view db name
    '@Get selected tab form automated profile
    '@Set selected tab form automated profile

    'Common Implementation in All Forms m_DataHandler class
    Dim _ReportStatus As String


    ''' <summary>
    ''' Report date kept as a string, not a Date. It is passed with ReportStatus to NodeClicked and
    ''' also used for export and email.
    ''' </summary>
    Dim _ReportDate As String

    ''' <summary>
    ''' Passed to NodeClicked along with ReportDate each time results are generated.
    ''' </summary>
    Public Property ReportStatus() As String
        Get
            Return _ReportStatus
        End Get
        Set(ByVal Value As String)
            _ReportStatus = Value
        End Set
    End Property

    Public Property ReportDate() As String
        Get
            Return _ReportDate
        End Get
        Set(ByVal Value As String)
            _ReportDate = Value
        End Set
    End Property


    Property ScanProfileName() As String
        Get
            ScanProfileName = GStr_ScanProfileName
        End Get
        Set(ByVal Value As String)
            GStr_ScanProfileName = Value
        End Set
    End Property

    Public ReadOnly Property ResourceCategoryName() As String
        Get
            ResourceCategoryName = CStr_ResourceCategoryName
        End Get
    End Property


    Property ScanOption() As Short
        Get
            ScanOption = GInt_ScanOption
        End Get
        Set(ByVal Value As Short)
            GInt_ScanOption = Value
        End Set
    End Property

    Property IsCancelled() As Boolean
        Get
            'When true refresh process cancelled
            IsCancelled = GBln_CancelProcess
        End Get
        Set(ByVal Value As Boolean)
            GBln_CancelProcess = Value
        End Set
    End Property

    Property ReportHeaderName() As String
        Get
            ReportHeaderName = GStr_ReportHeaderName
        End Get
        Set(ByVal Value As String)
            GStr_ReportHeaderName = Value
        End Set
    End Property
    Property ReportViewerSQLQuery() As String
        Get
            ReportViewerSQLQuery = GStr_ReportViewerSQLQuery
        End Get
        Set(ByVal Value As String)
            GStr_ReportViewerSQLQuery = Value
        End Set
    End Property

    Property ReportDBName() As String
        Get
            ReportDBName = GStr_ReportDBName
        End Get
        Set(ByVal Value As String)
            GStr_ReportDBName = Value
        End Set
    End Property

    Property SelectedTabNameFromAP() As String
        Get
            SelectedTabNameFromAP = GStr_SelectedTabNameFromAP
        End Get
        Set(ByVal Value As String)
            GStr_SelectedTabNameFromAP = Value
        End Set
    End Property
#End Region


    Dim GBln_IsDomainController As Boolean

    Dim GBln_IsServer As Boolean
    ''' <summary>
    ''' Plain accessor over GBln_IsDomainController; nothing else in this form reads it.
    ''' </summary>
    Public Property IsDomainController() As Boolean
        Get
            IsDomainController = GBln_IsDomainController
        End Get
        Set(ByVal Value As Boolean)
            GBln_IsDomainController = Value
        End Set
    End Property

    ''' <summary>
    ''' Note that this property is named Servers but stores GBln_IsServer.
    ''' </summary>
    Public Property Servers() As Boolean
        Get
            Servers = GBln_IsServer
        End Get
        Set(ByVal Value As Boolean)
            GBln_IsServer = Value
        End Set
    End Property

    Dim GBln_IsComputers As Boolean

    Public Property Computers() As Boolean
        Get
            Computers = GBln_IsComputers
        End Get
        Set(ByVal Value As Boolean)
            GBln_IsComputers = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs each time the form becomes active, not only the first time.
    ''' </summary>
    Private Sub frmDomains_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        ' DateTime.Compare is nonzero when the stamps differ in either direction, so any newer or
        ' older TreeLastRefreshed value forces a full tree rebuild, a new stamp and regenerated
        ' results. Equal stamps skip the rebuild.
        If DateTime.Compare(GDt_TreeLastRefresh, TreeLastRefreshed) <> 0 Then
            FillTreeWithDomains(Me.tvwEnterprise, True, True, "computers", False)
            GDt_TreeLastRefresh = TreeLastRefreshed
            NodeClicked(Me, True, ReportDate, ReportStatus, True)
        End If
        ' Called on every activation, even without a rebuild, so the data handler is pointed back
        ' at this form and the "Domains" category after another form was active.
        SetDataHandler(Me, CStr_ResourceCategoryName, Nothing, Nothing)
        SetStatus()
    End Sub

    Private Sub frmDomains_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim Keycode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        ' CommonForm must be this form before RefreshData runs, because the refresh is not given
        ' the form directly.
        CommonForm = Me
        If Keycode = System.Windows.Forms.Keys.F5 Then
            ' F5 refreshes only the data (SourceControlNothing), while the Refresh Domain menu
            ' passes SourceControlTreeView instead.
            RefreshData(Keycode, AppConstants.SourceControl2.SourceControlNothing)
        End If
        ' Enter starts a search only when the find box has focus; Enter elsewhere on the form does
        ' nothing here.
        If (Keycode = System.Windows.Forms.Keys.Enter) And txtFind.Focused Then
            SearchData(Me.txtFind.Text.Trim(), Me.ResultGrid)

        End If
    End Sub

    Private Sub frmDomains_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        GBln_FormLoading = True


        ' Provisional stamp that is overwritten with TreeLastRefreshed once the tree is filled
        ' further down.
        GDt_TreeLastRefresh = Now

        'Initialize the heading text
        Me.lblBanner.Text = "Generated on:"
        Me.StatusLabel.Text = "Status:"
        Me.FilterLabel.Text = "Filter:"
        Dim Orby_Image As System.Drawing.Bitmap

        'Set the datagridview properties
        InitializeDataGridView(Me.ResultGrid, False)

        'Set Resource Name in the data handler object
        SetDataHandler(Me, CStr_ResourceCategoryName, Nothing, Nothing)


        ' Only the MDB and SQL back ends get a table check; any other BackEndDatabase value skips
        ' it.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then

            'Check Access DB Tables Exists or not..if not then Create
            GObj_DataHandler.CheckDb(".")
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            'Check SQL DB Tables Exists or not..if not then Create
            GObj_DataHandler.CheckSQLDBTables(".")
            GObj_DataHandler.CheckSQLDBTables(".")
        End If

        Orby_Image = frmImageList.ImgToolBar.Images.Item("domains")

        'Saving default position of pnlres panel to original pos variable
        GSin_OldPannelPosition = Me.PannelRes.Left

        'Checks form tag has "T" that indicate tab. If tab is in form tag list view will not be loaded.
        If InStr(CStr(Me.Tag), "T") = 0 Then
            Me.Tag = Me.Tag & "T"
        End If

        SetImages(Me, frmImageList.iml16by16BMP)

        SetToolBarButtonsImage(Me.tbrTools, frmImageList.img16by16)
        ' Clearing the columns removes any previous grid layout before the tree fill and the first
        ' NodeClicked rebuild it.
        Me.ResultGrid.ColumnCount = 0
        FillTreeWithDomains(Me.tvwEnterprise, True, True, "computers", False)
        GDt_TreeLastRefresh = TreeLastRefreshed
        ' A tab name supplied from an automated profile selects that tab page by its key. An empty
        ' name leaves the designer's default tab.
        If Not ISEmpty(GStr_SelectedTabNameFromAP) Then
            Me.tabMode.SelectedTab = Me.tabMode.TabPages.Item(GStr_SelectedTabNameFromAP)
        End If
        ' Called directly so the tab's data-handler state is set and results are generated even
        ' when no tab change happened, for example when the name was empty or named the tab
        ' already selected.
        tabMode_SelectedIndexChanged(Me.tabMode, New System.EventArgs())
        ' Open-window counter; FormClosed calls FormUnLoad, which the comment there ties to the
        ' window count.
        GI_ActiveWindows = GI_ActiveWindows + 1

        'Set the visibility of datagrid view based on user selection
        If (Me.tvwEnterprise.SelectedNode.ImageKey = "computers") Or (Me.tvwEnterprise.SelectedNode.ImageKey = "domainerror") Then
            Me.StatusLayout.Visible = True
        Else
            Me.StatusLayout.Visible = False
        End If
        Me.Refresh()

        ' Adding domains only applies when computers are enumerated through Active Directory, so
        ' the button and its strip panel are hidden in every other enumeration mode.
        If ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            Me.AddDomainButton.Visible = True
            StripPanel.Visible = True
        Else
            Me.AddDomainButton.Visible = False
            StripPanel.Visible = False
        End If

    End Sub


    Private Sub frmDomains_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' The incoming Cancel value is kept unless Processing reports work in progress. In that
        ' case the close is always refused, whatever the CloseReason.
        Dim cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        Dim bln_Processing As Boolean

        bln_Processing = Processing
        If bln_Processing Then
            cancel = True
        End If
        eventArgs.Cancel = cancel
    End Sub

    Private Sub frmDomains_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim bln_FromLoading As Boolean
        bln_FromLoading = GBln_FormLoading

    End Sub

    Private Sub frmDomains_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        'Mark window count in application information manager
        FormUnLoad()


    End Sub

    Private Sub lblLegends_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    Private Sub FraBack_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    Private Sub arrangecontrols(ByRef ControlObject As System.Windows.Forms.Control, ByRef Prop_Hight As Single, ByRef Prop_Width As Single)
    End Sub

    ''' <summary>
    ''' Tab changes set the data handler's tab state first, then regenerate results. Reversing the
    ''' order would generate data for the previous tab.
    ''' </summary>
    Private Sub tabMode_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tabMode.SelectedIndexChanged
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' Releases any mouse capture before the possibly long regeneration under the wait cursor.
        ReleaseCapture()

        'Set the resource, tab and grid properties in the data handler class
        SetTabSel(Me, CStr_ResourceCategoryName, False)
        ' With no node selected there is nothing to report on, so only the tab state is updated.
        If Not Me.tvwEnterprise.SelectedNode Is Nothing Then
            'Generate the results 
            NodeClicked(Me, False, ReportDate, ReportStatus, False)
        End If
        Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub fraDescription_Resize(ByRef ControlObject As System.Windows.Forms.Control, ByRef Prop_Hight As Single, ByRef Prop_Width As Single)
    End Sub

    Private Sub fraBanner_Resize(ByRef ControlObject As System.Windows.Forms.Control, ByRef Prop_Hight As Single, ByRef Prop_Width As Single)
    End Sub

    Private Sub tvwEnterprise_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown
        ' MouseButtons values are bit flags, so integer division by &H100000 maps Left (&H100000)
        ' to 1, Right (&H200000) to 2 and Middle (&H400000) to 4. The check below therefore
        ' matches a right click only.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000

        'If right key is pressed
        If Button = 2 Then
            Me.tvwEnterprise.Focus()

            ' "Tv" is neither "Main" nor "Grid", so the refresh items and the refresh-domain item
            ' are visible while the grid-only items are hidden.
            SetContextMenuFor("Tv")
            Me.tvwEnterprise.ContextMenuStrip = Me.ContextMenu
            Me.tvwEnterprise.ContextMenuStrip.Show(Me.tvwEnterprise, New System.Drawing.Point(eventArgs.X, eventArgs.Y))

        End If
    End Sub

    Private Sub tvwEnterprise_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick

        ' Right clicks are ignored here because the MouseDown handler already shows the context
        ' menu. This avoids regenerating data just to open a menu.
        If (e.Button = Windows.Forms.MouseButtons.Right) Then
            Exit Sub
        End If
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim objSelectedNode As System.Windows.Forms.TreeNode
        'Find the selected node and sets it as the current Node
        objSelectedNode = e.Node
        ' The node is selected explicitly before SetNodeSel and NodeClicked, because a click can
        ' arrive before the tree has moved its own selection.
        Me.tvwEnterprise.SelectedNode = objSelectedNode
        SetNodeSel(objSelectedNode)

        'Call node clicked procedure to generate result
        NodeClicked(Me, False, ReportDate, ReportStatus, False)


        'Set the visibility of datagrid view based on result data
        If (Me.ResultGrid.Rows.Count > 0) Then
            Me.StatusLayout.Visible = True
        Else
            Me.StatusLayout.Visible = False
        End If
        Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    'Main Command button  ---Remember to use the same name for all MAIN toolbars

    Private Sub tbrTools_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles refreshex.Click, preview.Click, print.Click, _tbrTools_Button6.Click, export.Click, _tbrTools_Button8.Click, filter.Click, _tbrTools_Button10.Click, customize.Click, email.Click, ToolStripSeparator4.Click, ToolStripSeparator3.Click, ToolStripButton2.Click, ToolStripSeparator2.Click, ToolStripButton1.Click, MnuPopupRefresh.Click, MnuPopupCustomize.Click, MnuPopupFilter.Click, MnuPopupExport.Click, ContextRefreshDomainItem.Click, mnuRefreshDomain.Click, mnuRefreshData.Click

        ' Toolbar buttons, separators and popup menu items all share this handler, and the Select
        ' Case dispatches on each item's Name. Renaming a control in the designer silently drops
        ' it out of its case.
        Dim ButtonObject As System.Windows.Forms.ToolStripItem = CType((eventSender), System.Windows.Forms.ToolStripItem)
        ' Any runtime error jumps to ErrorHandler, is logged under this method's name and then
        ' resumes at ExitSub, so a failed command never reaches the user as an exception.
        On Error GoTo ErrorHandler
        Dim objTemp As Object

        Dim strDomain As String = String.Empty
        Dim strServer As String = String.Empty
        Select Case ButtonObject.Name
            Case "mnuRefreshDomain", "MnuPopupRefreshDomain"
                CommonForm = Me
                ' Refresh Domain passes SourceControlTreeView, unlike data refresh, and then
                ' re-enables toolbar icons according to whether the grid has any rows.
                RefreshData(System.Windows.Forms.Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)
                DisableToolBarIcons(GObj_DataHandler.GStr_Resource, Me.tbrTools, IIf(Me.ResultGrid.Rows.Count > 0, True, False))
                If (Me.ResultGrid.Rows.Count > 0) Then
                    Me.StatusLayout.Visible = True
                Else
                    Me.StatusLayout.Visible = False
                End If
            Case "mnuRefreshData", "MnuPopupRefresh"
                CommonForm = Me
                RefreshData(System.Windows.Forms.Keys.F5, AppConstants.SourceControl2.SourceControlNothing)
                DisableToolBarIcons(GObj_DataHandler.GStr_Resource, Me.tbrTools, IIf(Me.ResultGrid.Rows.Count > 0, True, False))
            Case "export", "MnuPopupExport"
                Dim objExportSetting As New ExportSettingsInfo()
                ' strDomain and strServer start empty and are passed to GetDomainHost with the
                ' tree and current resource before being copied into the export settings.
                GetDomainHost(Me.tvwEnterprise, GObj_DataHandler.GStr_Resource, strDomain, strServer)
                objExportSetting.Grd = Me.ResultGrid
                objExportSetting.ParentForm = Me
                objExportSetting.DomainName = strDomain
                objExportSetting.ServerName = strServer
                objExportSetting.ReportGenerateDate = Me.ReportDate
                ' The report name is trimmed, and the report database name and SQL query set on
                ' this form's properties go with the export request.
                objExportSetting.ApplicationDirectoryPath = CurrentPath("", True)
                objExportSetting.ReportName = Trim(Me.ReportHeaderName)
                Call ExportReportUsingReportServices(objExportSetting, Me.ReportDBName, Me.ReportViewerSQLQuery)
                objExportSetting = Nothing
            ' Preview and print are listed so they match a case, but they perform no action.
            Case "preview", "MnuPopupPreview", "print"
            Case "filter", "MnuPopupFilter"
                ' The filter dialog is modal and owned by this form, and it receives the form
                ' through objFormFilter. It is disposed as soon as it closes.
                Dim fFilter As New FilterForm
                fFilter.objFormFilter = Me
                fFilter.ShowDialog(Me)
                fFilter.Dispose()
                fFilter = Nothing
            Case "customize", "MnuPopupCustomize"
                ' Unlike the filter dialog, the customize dialog is shown without an owner form.
                Dim fReset As New CustomizeForm
                fReset.objFormCustomize = Me
                fReset.ShowDialog()
                fReset.Dispose()
                fReset = Nothing
            Case "email"
                GetDomainHost(Me.tvwEnterprise, GObj_DataHandler.GStr_Resource, strDomain, strServer)
                ' Email uses the same domain/host lookup as export and sends the grid together
                ' with the report query, database name and report date.
                EmailReportViewerDataEXUpdated(Me.ResultGrid, Me, ReportViewerSQLQuery, ReportDBName, "", strDomain, strServer, False, False, ReportDate)

        End Select
ExitSub:
        objTemp = Nothing
        Exit Sub
ErrorHandler:
        Call WriteToLog(Err.Number, Err.Description, CStr_FormName, "tbrTools_ButtonClick")
        Resume ExitSub
    End Sub

    Private Sub Grd1_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles ResultGrid.CellPainting
        ' This runs for every painted cell, so the status strip follows the row count
        ' continuously, including after filtering or searching.
        If Me.ResultGrid.Rows.Count > 0 Then
            Me.StatusLayout.Visible = True
        Else
            Me.StatusLayout.Visible = False
        End If
        ' Column 0 is always passed to MergeSelectedRow.
        MergeSelectedRow(sender, 0, e)

        If sender.ColumnCount > 1 Then
            ' Columns 1 and 2 are merged only for the "Domains-Shares" tab and only when the
            ' resource is not "Reports". For example, a three-column share grid merges columns 0,
            ' 1 and 2, while any other tab merges column 0 only.
            If GObj_DataHandler.GStr_Resource <> "Reports" Then
                If sender.ColumnCount > 1 Then

                    If GObj_DataHandler.GStr_Tab = "Domains-Shares" Then
                        MergeSelectedRow(sender, 1, e)
                    End If

                End If
                If sender.ColumnCount > 2 Then

                    If GObj_DataHandler.GStr_Tab = "Domains-Shares" Then
                        MergeSelectedRow(sender, 2, e)
                    End If
                End If
            Else
                If sender.ColumnCount >= 1 Then

                End If
            End If
        End If
        ' The last column fills the remaining width but never shrinks below 100 pixels. This is
        ' reapplied on each cell paint.
        Me.ResultGrid.Columns(Me.ResultGrid.Columns.Count - 1).AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ResultGrid.Columns(Me.ResultGrid.Columns.Count - 1).MinimumWidth = 100

    End Sub


    Private Sub Grd1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ResultGrid.MouseDown
        'If right key is pressed
        If (e.Button = Windows.Forms.MouseButtons.Right) Then
            Me.ResultGrid.Focus()

            ' "Grid" shows customize, filter and export, each enabled according to whether the
            ' grid has columns or rows, and hides the refresh-domain item.
            SetContextMenuFor("Grid")
            Me.ResultGrid.ContextMenuStrip = Me.ContextMenu
            Me.ResultGrid.ContextMenuStrip.Show(Me.ResultGrid, New System.Drawing.Point(e.X, e.Y))

            Me.ResultGrid.ContextMenuStrip.Close()

        End If
    End Sub

    Private Sub SplitContainer1_Panel1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown

        ' KeyData equality matches Enter with no modifier keys. It replays a left click on the
        ' current selection so the keyboard takes the same path as the mouse.
        If e.KeyData = Windows.Forms.Keys.Enter Then
            'Call node clicked procedure to generate result
            tvwEnterprise_NodeMouseClick(sender, New System.Windows.Forms.TreeNodeMouseClickEventArgs(Me.tvwEnterprise.SelectedNode, Windows.Forms.MouseButtons.Left, 1, 0, 0))
        End If
    End Sub


    Private Sub find_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles FindButton.Click
        SearchData(Me.txtFind.Text.Trim(), Me.ResultGrid)
    End Sub


    Private Sub tsbAddDomain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    Private Sub frmDomains_GotFocus(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim boolIsTreeView As Boolean
        Dim strProfileName As String = String.Empty
        boolIsTreeView = False

        ' The form is in tree mode when the shared handler's resource is this form's "Domains"
        ' category. Otherwise a scan profile name is consulted.
        If GObj_DataHandler.GStr_Resource = CStr_ResourceCategoryName Then
            boolIsTreeView = True
        Else
            boolIsTreeView = False
        End If

        ' Because the name is reset to Nothing, tree mode always falls through to the full domain
        ' fill below.
        strProfileName = Nothing
        If boolIsTreeView = False Then
            strProfileName = ScanProfileName
        End If
        ' No profile name fills every domain, with the final argument True. A named profile loads
        ' only that profile's domains.
        If ISEmpty(strProfileName) Then
            FillTreeWithDomains(Me.tvwEnterprise, boolIsTreeView, True, "computers", True)
        Else
            LoadDomainsForProfile(strProfileName, Me.tvwEnterprise, boolIsTreeView, True, "computers")
        End If

    End Sub
#Region "Set ContextMenu for the properties viewer to show based on user selection"
    'Procedure to Set ContextMenu for the scan profile to show based on User Selection
    'in the scan profile screen
    'Input Parameter Control/ Node type
    Sub SetContextMenuFor(ByVal AStr_Type As String, Optional ByVal x As Single = 0, Optional ByVal Y As Single = 0)
        ' On Error Resume Next lets the method continue past failures. For example, with no tree
        ' node selected the ImageKey check below fails, that statement is skipped and the refresh
        ' item keeps its previous Enabled state.
        On Error Resume Next
        Dim bln_DataExits As Boolean
        Dim bln_ColumnExists As Boolean

        ' Export needs at least one row, while customize and filter only need columns to exist.
        bln_DataExits = (Me.ResultGrid.RowCount >= 1)
        bln_ColumnExists = (Me.ResultGrid.ColumnCount > 0)
        ' Callers pass "Main", "Grid" or "Tv". Any type other than "Main" shows refresh, and
        ' refresh is enabled only when the selected node's image key is "computers".
        Me.MnuPopupRefresh.Visible = IIf(AStr_Type = "Main", False, True)
        Me.MnuPopupRefresh.Enabled = IIf(Me.tvwEnterprise.SelectedNode.ImageKey = "computers", True, False)
        Me.MnuPopupSep1.Visible = IIf(AStr_Type = "Main", False, True)

        Me.MnuPopupCustomize.Visible = IIf(AStr_Type = "Grid", True, False)
        Me.MnuPopupCustomize.Enabled = bln_ColumnExists
        Me.MnuPopupFilter.Visible = IIf(AStr_Type = "Grid", True, False)
        Me.MnuPopupFilter.Enabled = bln_ColumnExists
        Me.MnuPopupSep3.Visible = IIf(AStr_Type = "Grid", True, False)

        Me.MnuPopupExport.Visible = IIf(AStr_Type = "Grid", True, False)
        Me.MnuPopupExport.Enabled = bln_DataExits
        Me.MnuPopupSep4.Visible = IIf(AStr_Type = "Grid", True, False)

        ' The refresh-domain item and its separator are the inverse of the grid items: shown and
        ' enabled for every type except "Grid".
        Me.ContextRefreshDomainItem.Visible = IIf(AStr_Type = "Grid", False, True)
        Me.ContextRefreshDomainItem.Enabled = IIf(AStr_Type = "Grid", False, True)
        Me.ContextSeparator6.Visible = IIf(AStr_Type = "Grid", False, True)


    End Sub

#End Region

    Private Sub MnuPopupPowerExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MnuPopupPowerExport.Click
        ' Opens frmSchedule modally through its default instance.
        frmSchedule.ShowDialog()
    End Sub

    Private Sub ToolStripMenuItem2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

#Region "Assign Computers From Domain Control"
    'Add Computers From DomainController(S)
    Private Sub ToolStripButton2_Click_1(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Try

            ' The tree is rebuilt and restamped only when forest enumeration reports success.
            ' Exceptions are logged under the "tsbAddDomain.Click" name.
            If (ADConnectionManager.EnumerateDomainsInForest() = True) Then
                FillTreeWithDomains(Me.tvwEnterprise, True, True, "computers", False)
                GDt_TreeLastRefresh = TreeLastRefreshed
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, CStr_FormName, "tsbAddDomain.Click")
        End Try
    End Sub

#End Region

#Region "Assign Computers From GPO(S)"
    'Add Computers From GPOS
    Private Sub ToolStripButton1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Try

            Dim strDomainName As String = String.Empty

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, CStr_FormName, "ApplyProfileToolStripMenuItem_Click")
        End Try
    End Sub

#End Region

    Private Sub ToolStripButton3_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Try

            ' Passes False to ClearDomainProfile; any exception is logged under the clear-profile
            ' menu name.
            ClearDomainProfile(False)

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, CStr_FormName, "ClearProfileToolStripMenuItem_Click")
        End Try
    End Sub

    Private Sub mnuRefreshDomain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        ' Every tree rebuild in this form is followed by restamping, so Activated does not rebuild
        ' the same tree again.
        FillTreeWithDomains(Me.tvwEnterprise, True, True, "computers", False)
        GDt_TreeLastRefresh = TreeLastRefreshed
    End Sub

    Private Sub mnuRefreshData_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim strDomainName As String
        Dim strServerName As String
        strDomainName = ""
        strServerName = ""
        ' The domain and server found for the selected node decide which domain GetBindingOptions
        ' is called for before the tree-view refresh.
        GetDomainHost(Me.tvwEnterprise, GObj_DataHandler.GStr_Resource, strDomainName, strServerName)

        ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing)
        CommonForm = Me
        RefreshData(System.Windows.Forms.Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)
    End Sub

    Private Sub cmdAddDomain_Click_1(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AddDomainButton.Click
        Try
            ' Outside Active Directory enumeration the refresh is skipped and only an
            ' informational message is shown.
            If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then
                Dim strDomainName As String
                Dim strServerName As String
                strDomainName = ""
                strServerName = ""
                GetDomainHost(Me.tvwEnterprise, GObj_DataHandler.GStr_Resource, strDomainName, strServerName)
                ' GetBindingOptions is called for the node's domain, then CommonForm is set before
                ' RefreshData, which is the same order mnuRefreshData_Click uses.
                ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing)
                CommonForm = Me
                RefreshData(System.Windows.Forms.Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)
            Else
                MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", ARKWECommon.mGlob.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

            End If
            ' The status strip is updated in both branches, so it matches the grid even when only
            ' the message was shown.
            If (Me.ResultGrid.Rows.Count > 0) Then
                Me.StatusLayout.Visible = True
            Else
                Me.StatusLayout.Visible = False
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, CStr_FormName, "cmdAddDomain_Click")
        End Try
    End Sub
End Class
End Namespace
