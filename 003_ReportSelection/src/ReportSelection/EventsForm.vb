' Shows event report data for computers picked from a domain tree: the tree is filled with domains
' at load, computers are added when a domain is expanded, and each node click asks
' DomainTreeBuilder to load that node's rows into DataGrid. Nearly all work is delegated to
' DomainTreeBuilder, which is handed this form through CommonForm before refresh and scan profile
' calls, so that assignment must come first. Caller-set properties (header, SQL query, database
' name, date, status) flow into node loading, export and email. Load sets up the grid, data
' handler, images and tree, then runs tabMode_Click once to fill the first tab. Toolbar buttons
' and popup items share one handler keyed on the item's Name.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.visualBasic
Namespace ReportSelection
Partial Friend Class EventsForm
#Region "Initialization"
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Form identifier written into every log entry from this form's error paths.
    ''' </summary>
    Const gFrmID As String = "frmEvents"
    ''' <summary>
    ''' Passed to FormActivate, SetDataHandler and SetTabSel, and returned unchanged by
    ''' ResourceCategoryName.
    ''' </summary>
    Const ResourceName = "Events"
    Private mstrScanProfileName As String
    ''' <summary>
    ''' Set to True as the first step of Load; Resize returns at once while it is False.
    ''' </summary>
    Private mblnFormLoaded As Boolean

    Private mReportHeaderName As String 'Report Header
    Private mReportViewerSQLQuery As String
    Private mDBName As String
    ''' <summary>
    ''' Key of the tab page to select after load; when it is empty Load leaves the tab selection
    ''' alone.
    ''' </summary>
    Private mstrScanProfileNameFromAP As String
    Private mstrReportStatus As String
    Private mstrReportDate As String


    ''' <summary>
    ''' The value is used in Load as a key into tabMode.TabPages, so it must match a tab page name
    ''' to select that tab.
    ''' </summary>
    Public Property SelectedTabNameFromAP() As String
        Get
            SelectedTabNameFromAP = mstrScanProfileNameFromAP
        End Get
        Set(ByVal Value As String)
            mstrScanProfileNameFromAP = Value
        End Set
    End Property

    Public Property ReportHeaderName() As String
        Get
            ReportHeaderName = mReportHeaderName
        End Get
        Set(ByVal Value As String)
            mReportHeaderName = Value
        End Set
    End Property

    Public Property ReportViewerSQLQuery() As String
        Get
            ReportViewerSQLQuery = mReportViewerSQLQuery
        End Get
        Set(ByVal Value As String)
            mReportViewerSQLQuery = Value
        End Set
    End Property

    Public Property ReportDBName() As String
        Get
            ReportDBName = mDBName
        End Get
        Set(ByVal Value As String)
            mDBName = Value
        End Set
    End Property

    Public Property ScanProfileName() As String
        Get
            ScanProfileName = mstrScanProfileName
        End Get
        Set(ByVal Value As String)
            mstrScanProfileName = Value
        End Set
    End Property

    Public Property ReportStatus() As String
        Get
            ReportStatus = mstrReportStatus
        End Get
        Set(ByVal Value As String)
            mstrReportStatus = Value
        End Set
    End Property

    Public Property ReportDate() As String
        Get
            ReportDate = mstrReportDate
        End Get
        Set(ByVal Value As String)
            mstrReportDate = Value
        End Set
    End Property


    Public ReadOnly Property ResourceCategoryName() As String
        Get
            ResourceCategoryName = ResourceName
        End Get
    End Property


    ''' <summary>
    ''' Captures PannelRes.Left during Load.
    ''' </summary>
    Public GSin_OldPannelPosition As Single
    ''' <summary>
    ''' Set to Now at the start of Load, then replaced by DomainTreeBuilder.TreeLastRefreshed once
    ''' the tree has been filled.
    ''' </summary>
    Public GDt_TreeLastRefresh As Date

#End Region

#Region "Scan Profiles - Code"

    ''' <summary>
    ''' Serves both scan profile menu items and dispatches on the item Name; any other item does
    ''' nothing.
    ''' </summary>
    Private Sub mnuProfile_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) _
    Handles applyprofile.Click, clearprofile.Click
        ' The sender must be a ToolStripMenuItem, or this cast throws before any branch runs.
        Dim item As ToolStripItem = CType(eventSender, ToolStripMenuItem)
        Dim result As Boolean
        Dim newscanprofiledata As AppConstants.ProfileDialogResult
        Dim strDomainName As String = ""
        Dim strScanProfileDescription As String = ""

        Select Case item.Name
            Case "applyprofile"
                result = DomainTreeBuilder.InvokeScanProfileMgr(AppConstants.DialogStyle.spDialogStyleApplyCancel, _
                newscanprofiledata, Me.cboScanProfiles, Me.ScanProfileName, strScanProfileDescription)
                ' The profile is applied when the manager reports Apply or when the call itself
                ' returned True; Or evaluates both sides, which has no side effects here.
                If newscanprofiledata = AppConstants.ProfileDialogResult.spDialogResultApply _
                        Or result = True Then
                    ' Repaints the form so the closed dialog is cleared before the tree is
                    ' rebuilt.
                    Me.Refresh()
                    DomainTreeBuilder.CommonForm = Me
                    DomainTreeBuilder.ApplyScanProfileToTree(Me, Me.tvwEnterprise, Me.ScanProfileName, strScanProfileDescription, result, strDomainName)
                End If
            Case "clearprofile"
                ' Clearing reapplies the current profile with no description and True, and is
                ' skipped when no profile name is set.
                If Not IsNothing(Me.ScanProfileName) Then
                    DomainTreeBuilder.CommonForm = Me
                    DomainTreeBuilder.ApplyScanProfileToTree(Me, Me.tvwEnterprise, Me.ScanProfileName, Nothing, True, strDomainName)
                End If
            Case Else
        End Select
    End Sub

#End Region

    Private Sub frmEvents_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        ' Reports activation to DomainTreeBuilder together with this form's resource name.
        DomainTreeBuilder.FormActivate(Me, ResourceName)
    End Sub

    Private Sub frmEvents_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        ' Integer division by &H10000 moves the modifier bits down, so Shift alone gives 1 and
        ' Control alone gives 2.
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        DomainTreeBuilder.CommonForm = Me
        ' Every key press is passed to RefreshData with no source control; RefreshData decides
        ' which key codes act.
        Call DomainTreeBuilder.RefreshData(KeyCode, AppConstants.SourceControl2.SourceControlNothing)

        ' Enter in the find box runs the same trimmed search as the find button.
        If KeyCode = System.Windows.Forms.Keys.Enter And Me.txtFind.Focused = True Then
            DomainTreeBuilder.SearchData(Me.txtFind.Text.Trim(), Me.DataGrid)
        End If
    End Sub

    Private Sub frmEvents_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        mblnFormLoaded = True

        GDt_TreeLastRefresh = Now
        DomainTreeBuilder.InitializeDataGridView(DataGrid, False)
        ' The status panel is shown only when a node is already selected and carries the
        ' "greencomputer" image key.
        If tvwEnterprise.SelectedNode IsNot Nothing Then
            If tvwEnterprise.SelectedNode.ImageKey = "greencomputer" Then
                Me.StatusPanel.Visible = True
            Else
                Me.StatusPanel.Visible = False
            End If
        Else
            Me.StatusPanel.Visible = False
        End If
        ' Registers this form's resource with the data handler before the database checks below.
        DomainTreeBuilder.SetDataHandler(Me, ResourceName, Nothing, Nothing)

        'Database object used for this form
        If (SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            MainModule.GObj_DataHandler.CheckDb(".")
        Else
            MainModule.GObj_DataHandler.CheckSQLDBTables(".")
        End If


        Const cImageKey As String = "events"
        Dim lsrc As Bitmap = frmImageList.ImgToolBar.Images(cImageKey)

        GSin_OldPannelPosition = PannelRes.Left

        ' InStr returns 0 when "T" is absent, so the marker is appended only once even if Load
        ' runs again.
        If InStr(Me.Tag, "T") = 0 Then Me.Tag = Me.Tag & "T"

        DomainTreeBuilder.SetImages(Me, frmImageList.ImgEvent)
        DomainTreeBuilder.SetToolBarButtonsImage(Me.tbrTools, frmImageList.img16by16)
        ' Removes any columns so the grid starts empty until a node is clicked.
        Me.DataGrid.ColumnCount = 0
        DomainTreeBuilder.FillTreeWithDomains(Me.tvwEnterprise, False, True, "computers", False)
        Me.GDt_TreeLastRefresh = DomainTreeBuilder.TreeLastRefreshed
        ' Called directly because SelectedIndexChanged has not fired yet, so the first tab would
        ' otherwise get no initial load.
        tabMode_Click(tabMode, New System.EventArgs())
        ' Selecting a different tab raises SelectedIndexChanged, which runs tabMode_Click a second
        ' time for that tab.
        If Not mGlob.ISEmpty(mstrScanProfileNameFromAP) Then
            tabMode.SelectedTab = tabMode.TabPages(mstrScanProfileNameFromAP)
        End If

        ' Counts this form among the open report windows.
        DomainTreeBuilder.GI_ActiveWindows = DomainTreeBuilder.GI_ActiveWindows + 1


        'If Directory Service OFF - don't show this option
        If SELLETOCommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            Me.AddDomainsButton.Visible = True
            Me.StripPanel.Visible = True
        Else
            Me.AddDomainsButton.Visible = False
            Me.StripPanel.Visible = False
        End If
    End Sub

    Private Sub frmEvents_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

        ' Closing is refused while DomainTreeBuilder is busy; otherwise the incoming Cancel value
        ' is written back unchanged.
        If DomainTreeBuilder.Processing = True Then
            Cancel = True
        End If

        eventArgs.Cancel = Cancel
    End Sub

    Private Sub frmEvents_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        If mblnFormLoaded = False Then Exit Sub
    End Sub

    Private Sub frmEvents_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' All cleanup on close is handed to DomainTreeBuilder.FormUnLoad.
        DomainTreeBuilder.FormUnLoad()
    End Sub

    Private Sub tabMode_DockLayout(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Private Sub tabMode_DockSizeChange(ByVal sender As Object, ByVal e As EventArgs)
    End Sub


    Private Sub Resize_Renamed(ByRef objctrl As System.Windows.Forms.Control, ByRef ew As Single, ByRef eh As Single)
    End Sub


    ''' <summary>
    ''' Handles tab changes: SetTabSel switches the tab, then the grid is reloaded for the selected
    ''' node with the current ReportDate and ReportStatus; nothing is reloaded when no node is
    ''' selected.
    ''' </summary>
    Private Sub tabMode_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tabMode.SelectedIndexChanged
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
        DomainTreeBuilder.SetTabSel(Me, ResourceName, False)

        If Me.tvwEnterprise.SelectedNode IsNot Nothing Then
            DomainTreeBuilder.NodeClicked(Me, False, ReportDate, ReportStatus, False)
        End If
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
    End Sub

    Private Sub tabMode_DockSizeChange1(ByRef objctrl As System.Windows.Forms.Control, ByRef ew As Single, ByRef eh As Single)
    End Sub

    Private Sub tabMode_DockSizeChange_Renamed(ByRef objctrl As System.Windows.Forms.Control, ByRef ew As Single, ByRef eh As Single)
    End Sub

    Private Sub tvwEnterprise_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterCollapse
        Dim selnode As System.Windows.Forms.TreeNode = e.Node
        ' MouseButtons.None gets past the right-button check in tvwEnterprise_MouseUp, so
        ' collapsing a node selects it and reloads the grid as a click would.
        tvwEnterprise_MouseUp(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(selnode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
    End Sub

    Private Sub tvwEnterprise_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown
        ' A right click focuses the tree, builds the tree variant of the popup menu and shows it
        ' at the mouse point.
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then
            tvwEnterprise.Focus()
            SetContextMenuFor("Tv")
            tvwEnterprise.ContextMenuStrip = ContextMenu
            tvwEnterprise.ContextMenuStrip.Show(tvwEnterprise, New System.Drawing.Point(eventArgs.X, eventArgs.Y))
        End If
    End Sub


    ''' <summary>
    ''' Wired to AfterExpand. "net" nodes are skipped; any other expanded node must have a child,
    ''' since FirstNode is read without a check.
    ''' </summary>
    Private Sub tvwEnterprise_AfterSelect(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim selnode As System.Windows.Forms.TreeNode = eventArgs.Node
        If selnode.ImageKey = "net" Then
            Exit Sub
        End If
        ' Computers are loaded only when the first child has the "torch" image key: all computers
        ' without a scan profile, or only the profile's computers when one is set.
        If selnode.FirstNode.ImageKey = "torch" Then

            If IsNothing(ScanProfileName) Then
                DomainTreeBuilder.FillTreeWithComputers1(Me.tvwEnterprise, selnode, True, "greencomputer", "", True)
            Else
                DomainTreeBuilder.LoadComputersForProfile(ScanProfileName, Me.tvwEnterprise, selnode, True, "greencomputer")
            End If
            ' Lets the tree repaint after its new nodes are added.
            System.Windows.Forms.Application.DoEvents()
        End If

    End Sub

    ''' <summary>
    ''' Right clicks are ignored here because MouseDown already shows the popup menu.
    ''' </summary>
    Private Sub tvwEnterprise_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then Exit Sub
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
        Dim node As System.Windows.Forms.TreeNode = eventArgs.Node
        Me.tvwEnterprise.SelectedNode = node
        DomainTreeBuilder.SetNodeSel(node)
        ' Loads the clicked node's report rows; the status panel then follows whether any rows
        ' arrived.
        DomainTreeBuilder.NodeClicked(Me, False, ReportDate, ReportStatus, False)
        If Me.DataGrid.Rows.Count > 0 Then
            Me.StatusPanel.Visible = True
        Else
            Me.StatusPanel.Visible = False
        End If
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' One handler for toolbar buttons and popup items, dispatched on Name; unmatched names, and
    ''' the preview and print names, do nothing. Any runtime error is logged with this routine's
    ''' name and control resumes at ProcessExit.
    ''' </summary>
    Private Sub tbrTools_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles refreshex.Click, _tbrTools_Button2.Click, preview.Click, _tbrTools_Button4.Click, print.Click, _tbrTools_Button6.Click, export.Click, _tbrTools_Button8.Click, filter.Click, _tbrTools_Button10.Click, customize.Click, _tbrTools_Button12.Click, exportplus.Click, _tbrTools_Button14.Click, printplus.Click, _tbrTools_Button16.Click, favorites.Click, email.Click, MnuPopupRefresh.Click, MnuPopupCustomize.Click, MnuPopupFilter.Click, MnuPopupExport.Click, mnuRefreshDomain.Click, mnuRefreshData.Click, MnuPopupRefreshDomain.Click

        ' With Option Strict Off the sender is converted implicitly, so it must be a
        ' ToolStripItem.
        Dim Button As System.Windows.Forms.ToolStripItem = eventSender
        On Error GoTo ProcessErr
        Dim objTemp As Object
        Dim mstrServerName As String = String.Empty
        Dim mstrDomainName As String = String.Empty

        Select Case Button.Name

            Case "mnuRefreshDomain", "MnuPopupRefreshDomain"
                DomainTreeBuilder.CommonForm = Me
                ' Refreshes with the tree view as source, then enables toolbar icons and the
                ' status panel only when the grid has rows.
                Call DomainTreeBuilder.RefreshData(116, AppConstants.SourceControl2.SourceControlTreeView)
                DomainTreeBuilder.DisableToolBarIcons(MainModule.GObj_DataHandler.GStr_Resource, Me.tbrTools, IIf(Me.DataGrid.Rows.Count > 0, True, False))
                If (Me.DataGrid.Rows.Count > 0) Then
                    Me.StatusPanel.Visible = True
                Else
                    Me.StatusPanel.Visible = False
                End If
            Case "mnuRefreshData", "MnuPopupRefresh"
                DomainTreeBuilder.CommonForm = Me
                ' Refreshes data only; unlike the domain refresh, the status panel is left as it
                ' is.
                DomainTreeBuilder.RefreshData(116, AppConstants.SourceControl2.SourceControlNothing)
                DomainTreeBuilder.DisableToolBarIcons(MainModule.GObj_DataHandler.GStr_Resource, Me.tbrTools, IIf(Me.DataGrid.Rows.Count > 0, True, False))
            Case "export", "MnuPopupExport"
                ' The domain and server names start empty and are passed to GetDomainHost before
                ' being copied into the export settings.
                DomainTreeBuilder.GetDomainHost(Me.tvwEnterprise, MainModule.GObj_DataHandler.GStr_Resource, mstrDomainName, mstrServerName)
                Dim StructExportSettingsInfo As New SELLETOCommon.ExportSettingsInfo
                StructExportSettingsInfo.Grd = DataGrid
                StructExportSettingsInfo.ParentForm = Me
                StructExportSettingsInfo.DomainName = mstrDomainName
                StructExportSettingsInfo.ServerName = mstrServerName
                StructExportSettingsInfo.ReportGenerateDate = ReportDate
                StructExportSettingsInfo.ApplicationDirectoryPath = SELLETOCommon.mGlob.CurrentPath("", True)
                StructExportSettingsInfo.ReportName = ReportHeaderName
                ' Export uses the grid, this form, the report date and header, plus the database
                ' name and SQL query properties.
                DomainTreeBuilder.ExportReportUsingReportServices(StructExportSettingsInfo, ReportDBName, ReportViewerSQLQuery)

            Case "preview", "MnuPopupPreview", "print"
            Case "filter", "MnuPopupFilter"
                ' The filter dialog gets this form through objFormFilter, runs modally with this
                ' form as owner, and is disposed when it closes.
                Dim frmsetup As New FilterForm
                frmsetup.objFormFilter = Me
                frmsetup.ShowDialog(Me)
                frmsetup.Dispose()
                frmsetup = Nothing
            Case "customize", "MnuPopupCustomize"
                ' Unlike the filter dialog, the customize dialog is shown modally without an
                ' owner.
                Dim frmsetup As New CustomizeForm
                frmsetup.objFormCustomize = Me
                frmsetup.ShowDialog()
                frmsetup.Dispose()
                frmsetup = Nothing
            Case "email"
                DomainTreeBuilder.GetDomainHost(Me.tvwEnterprise, MainModule.GObj_DataHandler.GStr_Resource, mstrDomainName, mstrServerName)
                ' Emails the report from the grid and query, using the domain and server names
                ' resolved from the tree just before.
                DomainTreeBuilder.EmailReportViewerDataEXUpdated(Me.DataGrid, Me, ReportViewerSQLQuery, ReportDBName, "", mstrDomainName, mstrServerName, False, False, ReportDate)
        End Select

ProcessExit:
        objTemp = Nothing
        Exit Sub

ProcessErr:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, gFrmID, "tbrTools_ButtonClick")
        Resume ProcessExit
    End Sub

    Private Sub Grd1_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles DataGrid.CellPainting
        ' Runs for every painted cell: rows are merged on column 0, then the last column fills the
        ' remaining width but never drops below 100 pixels. Painting implies at least one column,
        ' so Count - 1 is a valid index.
        DomainTreeBuilder.MergeSelectedRow(sender, 0, e)
        DataGrid.Columns(DataGrid.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        DataGrid.Columns(DataGrid.Columns.Count - 1).MinimumWidth = 100
    End Sub

    Private Sub Grd1_MouseDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles DataGrid.MouseDown
        ' A right click focuses the grid and shows the grid variant of the popup menu at the mouse
        ' point.
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then
            DataGrid.Focus()
            SetContextMenuFor("Grid")
            Me.DataGrid.ContextMenuStrip = ContextMenu
            Me.DataGrid.ContextMenuStrip.Show(DataGrid, New System.Drawing.Point(eventArgs.X, eventArgs.Y))
            DataGrid.ContextMenuStrip.Close()
        End If
    End Sub

    Private Sub tvwEnterprise_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown
        If eventArgs.KeyData = Windows.Forms.Keys.Enter Then
            ' Enter on the tree acts as a left single click on the selected node.
            tvwEnterprise_MouseUp(eventSender, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, System.Windows.Forms.MouseButtons.Left, 1, 0, 0))
        End If
    End Sub

    Private Sub find_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles find.Click
        ' Runs the same trimmed search as Enter in the find box.
        DomainTreeBuilder.SearchData(Me.txtFind.Text.Trim(), Me.DataGrid)
    End Sub

    Private Sub MnuPopupPowerExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) _
          Handles MnuPopupPowerExport.Click
        ' Opens the schedule dialog modally.
        frmSchedule.ShowDialog()
    End Sub

    ''' <summary>
    ''' Configures the shared popup menu for "Tv", "Grid" or "Main": the grid gets customize, filter
    ''' and export, other types get refresh domain, and "Main" hides refresh. On Error Resume Next
    ''' lets the remaining lines run when no tree node is selected and the image key read fails.
    ''' </summary>
    Public Sub SetContextMenuFor(ByVal AStr_Type As String, Optional ByVal x As Single = 0, Optional ByVal Y As Single = 0)
        Dim blnData As Boolean  'checks whether data exists in reportviewer
        Dim blnColData As Boolean   'checks whether data columns exists if data exists
        On Error Resume Next

        ' Export needs at least one row, while customize and filter need only at least one column.
        blnData = DataGrid.RowCount >= 1
        blnColData = DataGrid.ColumnCount > 0

        MnuPopupRefresh.Visible = IIf(AStr_Type = "Main", False, True)
        ' Refresh is enabled only for a selected "greencomputer" node; with no selection this line
        ' fails and Refresh keeps its previous Enabled value.
        MnuPopupRefresh.Enabled = IIf(tvwEnterprise.SelectedNode.ImageKey = "greencomputer", True, False)
        MnuPopupSep1.Visible = IIf(AStr_Type = "Main", False, True)
        MnuPopupCustomize.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupCustomize.Enabled = blnColData
        MnuPopupFilter.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupFilter.Enabled = blnColData
        MnuPopupSep3.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupExport.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupExport.Enabled = blnData
        MnuPopupSep4.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupRefreshDomain.Visible = IIf(AStr_Type = "Grid", False, True)
        MnuPopupRefreshDomain.Enabled = IIf(AStr_Type = "Grid", False, True)
        MnuPopupSep6.Visible = IIf(AStr_Type = "Grid", False, True)

    End Sub

    Private Sub cmdAddDomain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AddDomainsButton.Click
        Try
            ' In Active Directory mode the binding options are requested first, then the tree is
            ' refreshed; other modes only get a message.
            If SELLETOCommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                SELLETOCommon.ADConnectionManager.GetBindingOptions("", False, Nothing)
                DomainTreeBuilder.CommonForm = Me
                Call DomainTreeBuilder.RefreshData(116, AppConstants.SourceControl2.SourceControlTreeView)
            Else
                MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", _
                SELLETOCommon.mGlob.PRODUCT_NAME, _
                 MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' The status panel follows whether the grid has rows, in either mode.
            If (Me.DataGrid.Rows.Count > 0) Then
                Me.StatusPanel.Visible = True
            Else
                Me.StatusPanel.Visible = False
            End If
        Catch ex As Exception
            ' Err is filled by the caught exception, so its number and description are logged
            ' under this routine's name.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, gFrmID, "cmdAddDomain_Click")
        End Try
    End Sub

End Class
End Namespace
