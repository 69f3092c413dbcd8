' Shows report data for the "Users" category against a domain tree of computers. Load must run in
' a set order: it sets up the grid, registers the data handler, checks the database for the
' configured back end, fills the tree with domains, and then calls the tab handler directly. Tree
' clicks, collapses and the Enter key all go through the node-click handler, which calls
' NodeClicked with ReportDate and ReportStatus and then shows or hides StatusLayout based on how
' many grid rows there are. Toolbar buttons and popup menu items share one handler that branches
' on the item's Name. Shared helpers such as RefreshData and ApplyScanProfileToTree expect
' CommonForm to be set to this form before they are called.
Option Strict Off
Option Explicit On

Imports SELLETOCommon
Imports WelraTor
Namespace ReportSelection
Friend Partial Class UserManagementForm
	Inherits System.Windows.Forms.Form
	
    ''' <summary>
    ''' Set from PannelRes.Left during Load.
    ''' </summary>
    Public GSin_OldPannelPosition As Single

	''' <summary>
	''' Set to Now at the start of Load, then replaced with TreeLastRefreshed once the tree has been
	''' filled.
	''' </summary>
	Public GDt_TreeLastRefresh As Date

    ''' <summary>
    ''' Category key passed to FormActivate, SetDataHandler and SetTabSel, and returned by
    ''' ResourceCategoryName.
    ''' </summary>
    Private Const GStr_MainCategory As String = "Users"
    ''' <summary>
    ''' Form name written with each log entry from this form's error handlers.
    ''' </summary>
    Private Const GStr_FrmName As String = "frmUser"
    Private GStr_ScanProfileName As String
    ''' <summary>
    ''' Set True at the start of Load; Resize returns at once while it is True.
    ''' </summary>
    Private m_FormLoading As Boolean
    Private GStr_ReportName As String
    Private GStr_SQLQuery As String
    Private GStr_DBName As String
    Private GStr_DefaultTab As String
    ''' <summary>
    ''' Key of the tab page that Load selects after setup; an empty value leaves the current tab as
    ''' it is.
    ''' </summary>
    Public Property SelectedTabNameFromAP() As String
        Get
            Return GStr_DefaultTab
        End Get
        Set(ByVal value As String)
            GStr_DefaultTab = value
        End Set
    End Property
    ''' <summary>
    ''' Report title that export copies into ExportSettingsInfo.ReportName.
    ''' </summary>
    Public Property ReportHeaderName() As String
        Get
            Return GStr_ReportName

        End Get
        Set(ByVal value As String)
            GStr_ReportName = value

        End Set
    End Property
    ''' <summary>
    ''' Query text that export and email pass along with ReportDBName.
    ''' </summary>
    Public Property ReportViewerSQLQuery() As String
        Get
            Return GStr_SQLQuery

        End Get
        Set(ByVal value As String)
            GStr_SQLQuery = value
        End Set
    End Property
    Public Property ReportDBName() As String
        Get
            Return GStr_DBName
        End Get
        Set(ByVal value As String)
            GStr_DBName = value

        End Set
    End Property
    ''' <summary>
    ''' When this is empty, expanding a domain lists all of its computers; otherwise the computers
    ''' are loaded for this profile only.
    ''' </summary>
    Public Property ScanProfileName() As String
        Get
            Return GStr_ScanProfileName
        End Get
        Set(ByVal value As String)
            GStr_ScanProfileName = value
        End Set
    End Property
    Private mStr_ReportStatus As String
    Private mStr_ReportDate As String
    ''' <summary>
    ''' ReportStatus and ReportDate are passed to NodeClicked on every node click and tab change;
    ''' ReportDate also goes into export and email.
    ''' </summary>
    Public Property ReportStatus() As String
        Get
            Return mStr_ReportStatus
        End Get
        Set(ByVal value As String)
            mStr_ReportStatus = value
        End Set
    End Property
    Public Property ReportDate() As String
        Get
            Return mStr_ReportDate
        End Get
        Set(ByVal value As String)
            mStr_ReportDate = value
        End Set
    End Property
    Public ReadOnly Property ResourceCategoryName() As String
        Get
            Return GStr_MainCategory
        End Get
    End Property
#Region "Menu clicks"
    ''' <summary>
    ''' Handles both the Apply and Clear profile items and chooses the branch by the sender's Name.
    ''' </summary>
    Private Sub applyprofile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles applyprofile.Click, clearprofile.Click
        Dim UserOK As Boolean
        Dim TmpItem As System.Windows.Forms.ToolStripItem

        Dim ARslt As AppConstants.ProfileDialogResult, AExcludReportName As String = ""
        Dim TmpResTypeName As String = ""
        ' The cast requires both wired items to be ToolStripMenuItems; any other sender type
        ' throws here.
        TmpItem = CType(eventSender, System.Windows.Forms.ToolStripMenuItem)
        Select Case TmpItem.Name
            Case "applyprofile"
                UserOK = InvokeScanProfileMgr(AppConstants.DialogStyle.spDialogStyleApplyCancel, ARslt, cboScanProfiles, ScanProfileName, TmpResTypeName)
                ' Or does not short-circuit, so the tree is re-filtered when the dialog returned
                ' Apply or when the call itself returned True.
                If ARslt = AppConstants.ProfileDialogResult.spDialogResultApply Or UserOK = True Then
                    Me.Refresh()
                    CommonForm = Me
                    ApplyScanProfileToTree(Me, tvwEnterprise, ScanProfileName, TmpResTypeName, UserOK, AExcludReportName)
                End If
            Case "clearprofile"
                ' Only a Nothing profile name skips this; an empty string still re-applies,
                ' passing Nothing as the resource type and True as the flag.
                If IsNothing(ScanProfileName) = False Then
                    CommonForm = Me
                    ApplyScanProfileToTree(Me, tvwEnterprise, ScanProfileName, Nothing, True, AExcludReportName)
                End If
        End Select
    End Sub
#End Region

    Private Sub frmuser_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
		FormActivate(Me, GStr_MainCategory)
	End Sub
	
	''' <summary>
	''' Every key press is passed to RefreshData with no source control, and RefreshData decides
	''' what that key does.
	''' </summary>
	Private Sub frmuser_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
		Dim KeyCode As Short = eventArgs.KeyCode
		' Integer division by &H10000 moves the modifier flags into the low bits, so Shift gives
		' 1, Control 2 and Alt 4; Ctrl+Shift gives 3.
		Dim Shift As Short = eventArgs.KeyData \ &H10000
		
		CommonForm = Me
		RefreshData(KeyCode, AppConstants.SourceControl2.SourceControlNothing)
		' Enter also runs a search, but only while the find box has focus; the text is trimmed
		' first.
		If KeyCode = System.Windows.Forms.Keys.Enter And txtFind.Focused Then SearchData(txtFind.Text.Trim, ResultsGrid)
	End Sub
	
	Private Sub frmuser_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim TmpImg As System.Drawing.Bitmap

        m_FormLoading = True

        GDt_TreeLastRefresh = Now
        Call InitializeDataGridView(ResultsGrid, False)
        ' StatusLayout starts visible only when the selected node is a computer node with the
        ' "greencomputer" image key. The tree is filled later in this method, so this checks
        ' whatever node was selected before that.
        If Not tvwEnterprise.SelectedNode Is Nothing Then
            If tvwEnterprise.SelectedNode.ImageKey = "greencomputer" Then
                StatusLayout.Visible = True
            Else
                StatusLayout.Visible = False
            End If

        Else
            StatusLayout.Visible = False

        End If


        ' Must come before the next lines, which use GObj_DataHandler.
        SetDataHandler(Me, GStr_MainCategory, Nothing, Nothing)

        ' Calls the MDB check or the SQL table check depending on the back-end type, passing "."
        ' in both cases.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Call GObj_DataHandler.CheckDb(".")
        Else
            GObj_DataHandler.CheckSQLDBTables(".")
        End If

        TmpImg = frmImageList.ImgToolBar.Images("users")

        GSin_OldPannelPosition = PannelRes.Left

        ' InStr returns 0 only when "T" is absent, so loading again never adds a second "T".
        If InStr(Me.Tag, "T") = 0 Then Me.Tag = Me.Tag & "T"

        SetImages(Me, frmImageList.iml16by16BMP)
        SetToolBarButtonsImage(tbrTools, frmImageList.img16by16)
        ' Removes any grid columns before the tree is filled and a node is clicked.
        Me.ResultsGrid.ColumnCount = 0
        FillTreeWithDomains(tvwEnterprise, False, True, "computers", False)
        Me.GDt_TreeLastRefresh = TreeLastRefreshed

        ' Called directly so that tab setup and the node refresh run once even if no tab change
        ' event fires.
        Call tabMode_SelectedIndexChanged(tabMode, New System.EventArgs())

        If Not ISEmpty(GStr_DefaultTab) Then
            ' Selecting the tab by key raises SelectedIndexChanged again when it differs from the
            ' current tab.
            Me.tabMode.SelectedTab = Me.tabMode.TabPages.Item(GStr_DefaultTab)
        End If

        ' Counts this window in the global count of open windows.
        GI_ActiveWindows = GI_ActiveWindows + 1

        ' The Add Domains button and its strip panel are shown only in Active Directory
        ' enumeration mode.
        If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            Me.AddDomainsButton.Visible = True
            Me.StripPanel.Visible = True
        Else
            Me.AddDomainsButton.Visible = False
            Me.StripPanel.Visible = False
        End If
    End Sub
	
	Private Sub frmuser_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
		Dim Cancel As Boolean = eventArgs.Cancel
		Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
		
		' Closing is cancelled while the global Processing flag is set, so the window stays open
		' during an operation.
		If Processing Then Cancel = True
		
		eventArgs.Cancel = Cancel
	End Sub
	
	Private Sub frmuser_Resize(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        If m_FormLoading = True Then Exit Sub
	End Sub
	
	Private Sub frmuser_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		' Runs the shared unload routine once the form has closed.
		Call FormUnLoad()

	End Sub

    ''' <summary>
    ''' Every tab uses the main category, so changing tabs re-runs the selection logic and reloads
    ''' the current node if there is one.
    ''' </summary>
    Private Sub tabMode_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tabMode.SelectedIndexChanged
        Dim CurrentTab As String

        Cursor.Current = Cursors.WaitCursor



        CurrentTab = GStr_MainCategory

        Call SetTabSel(Me, CurrentTab, False)
        If Not tvwEnterprise.SelectedNode Is Nothing Then

            NodeClicked(Me, False, ReportDate, ReportStatus, False)
        End If
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub tvwEnterprise_AfterCollapse(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterCollapse
        Dim Node As System.Windows.Forms.TreeNode = eventArgs.Node
        ' A collapse acts like a click on that node; MouseButtons.None gets past the right-button
        ' check in the click handler.
        tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(Node, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
    End Sub

    Private Sub tvwEnterprise_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown

        ' A right-click points the shared popup at the tree ("Tv" layout), attaches it, and opens
        ' it at the mouse position.
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then

            tvwEnterprise.Focus()
            SetContextMenuFor("Tv")
            tvwEnterprise.ContextMenuStrip = Me.ContextMenu
            tvwEnterprise.ContextMenuStrip.Show(tvwEnterprise, New Point(eventArgs.X, eventArgs.Y))
        End If
    End Sub

    Private Sub tvwEnterprise_AfterExpand(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim node As System.Windows.Forms.TreeNode = eventArgs.Node
        ' Nodes with the "net" image key are skipped.
        If node.ImageKey = "net" Then Exit Sub
        ' A first child with the "torch" image key is a placeholder, so the computers are loaded
        ' only on the first expand of each domain.
        If node.FirstNode.ImageKey = "torch" Then

            If ISEmpty(ScanProfileName) Then
                FillTreeWithComputers1(tvwEnterprise, node, True, "greencomputer", "", True)
            Else

                LoadComputersForProfile(ScanProfileName, tvwEnterprise, node, True, "greencomputer")
            End If
            ' Lets the UI repaint after the children have been added.
            System.Windows.Forms.Application.DoEvents()

        End If

    End Sub

    Private Sub tvwEnterprise_NodeMouseClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        ' Right-clicks are left to MouseDown, which opens the context menu.
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then Exit Sub

        Cursor.Current = Cursors.WaitCursor
        Dim Node As System.Windows.Forms.TreeNode = eventArgs.Node
        ' The node is selected here because the collapse and Enter-key paths call this method with
        ' made-up arguments.
        tvwEnterprise.SelectedNode = Node
        SetNodeSel(Node)
        NodeClicked(Me, False, ReportDate, ReportStatus, False)
        If ResultsGrid.Rows.Count > 0 Then
            StatusLayout.Visible = True
        Else
            StatusLayout.Visible = False
        End If
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' One handler for toolbar buttons and popup items. It branches on the item's Name, and names
    ''' with no matching Case do nothing.
    ''' </summary>
    Private Sub tbrTools_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles refreshex.Click, _tbrTools_Button2.Click, _tbrTools_Button4.Click, _tbrTools_Button6.Click, export.Click, _tbrTools_Button8.Click, filter.Click, _tbrTools_Button10.Click, customize.Click, _tbrTools_Button12.Click, exportplus.Click, _tbrTools_Button14.Click, printplus.Click, _tbrTools_Button16.Click, favorites.Click, email.Click, MnuPopupRefresh.Click, MnuPopupCustomize.Click, MnuPopupFilter.Click, MnuPopupExport.Click, mnuRefreshDomain.Click, mnuRefreshData.Click, PopupRefreshDomainsItem.Click, preview.Click, print.Click
        Dim TmpItem As System.Windows.Forms.ToolStripItem = CType(eventSender, System.Windows.Forms.ToolStripItem)
        ' Any error is logged with the form name and this method's name, and then the method exits
        ' through ExitHandler.
        On Error GoTo ErrorHandler
        Dim TmpObj As Object
        Dim DomainName As String = String.Empty
        Dim ServerName As String = String.Empty
        Dim ExportInfo As SELLETOCommon.ExportSettingsInfo
        Dim FilterDialog As FilterForm
        Dim CustomizeDialog As CustomizeForm

        Select Case TmpItem.Name
            Case "mnuRefreshDomain", "MnuPopupRefreshDomain"
                CommonForm = Me
                ' Using the tree view as the source reloads the domain tree. The toolbar icons are
                ' then enabled only if the grid has rows.
                RefreshData(Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)
                DisableToolBarIcons(GObj_DataHandler.GStr_Resource, tbrTools, IIf(ResultsGrid.Rows.Count > 0, True, False))
                If ResultsGrid.Rows.Count > 0 Then
                    StatusLayout.Visible = True
                Else
                    StatusLayout.Visible = False
                End If
            Case "mnuRefreshData", "MnuPopupRefresh"
                CommonForm = Me
                ' Using no source control refreshes only the grid data for the current selection.
                RefreshData(Keys.F5, AppConstants.SourceControl2.SourceControlNothing)
                DisableToolBarIcons(GObj_DataHandler.GStr_Resource, tbrTools, IIf(ResultsGrid.Rows.Count > 0, True, False))
            Case "export", "MnuPopupExport"
                ' DomainName and ServerName start empty and are passed to GetDomainHost before
                ' being copied into the export settings.
                GetDomainHost(tvwEnterprise, GObj_DataHandler.GStr_Resource, DomainName, ServerName)
                ExportInfo = New SELLETOCommon.ExportSettingsInfo
                ExportInfo.Grd = ResultsGrid
                ExportInfo.ParentForm = Me
                ExportInfo.DomainName = DomainName
                ExportInfo.ServerName = ServerName
                ExportInfo.ReportGenerateDate = ReportDate
                ExportInfo.ApplicationDirectoryPath = SELLETOCommon.mGlob.CurrentPath("", True)
                ExportInfo.ReportName = ReportHeaderName
                ExportReportUsingReportServices(ExportInfo, ReportDBName, ReportViewerSQLQuery)
            Case "filter", "MnuPopupFilter"
                ' The filter dialog gets this form through objFormFilter, opens modally with this
                ' form as owner, and is disposed when it closes.
                FilterDialog = New FilterForm
                FilterDialog.objFormFilter = Me
                FilterDialog.ShowDialog(Me)
                FilterDialog.Dispose()
                FilterDialog = Nothing
            Case "customize", "MnuPopupCustomize"
                ' The customize dialog gets this form through objFormCustomize and opens modally
                ' with no owner.
                CustomizeDialog = New CustomizeForm
                CustomizeDialog.objFormCustomize = Me
                CustomizeDialog.ShowDialog()
                CustomizeDialog.Dispose()
                CustomizeDialog = Nothing
            Case "email"
                GetDomainHost(tvwEnterprise, GObj_DataHandler.GStr_Resource, DomainName, ServerName)
                ' Sends the grid, query, database name and domain/host pair to the email helper.
                EmailReportViewerDataEXUpdated(ResultsGrid, Me, ReportViewerSQLQuery, ReportDBName, "", DomainName, ServerName, False, False, ReportDate)
        End Select

ExitHandler:
        TmpObj = Nothing
        Exit Sub
ErrorHandler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, GStr_FrmName, "tbrTools_ButtonClick")
        Resume ExitHandler
    End Sub

#Region "propsGridEvent"

    ''' <summary>
    ''' Runs for every cell that is painted. It merges cells by column 0, and on the
    ''' "Users-Group-Members" tab also by the Description column when that column exists.
    ''' </summary>
    Private Sub ResultsGrid_CellPainting(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles ResultsGrid.CellPainting
        Dim DescriptionIndex As Short

        MergeSelectedRow(eventSender, 0, eventArgs)
        If ResultsGrid.Rows.Count > 0 Then
            StatusLayout.Visible = True
        Else
            StatusLayout.Visible = False
        End If
        ' With Option Strict Off, ColumnCount is read late-bound from the sender.
        If eventSender.ColumnCount > 1 Then
            If GObj_DataHandler.GStr_Resource <> "Reports" Then
                If GObj_DataHandler.GStr_Tab = "Users-Group-Members" Then
                    ' IsFieldPresentInGrid returns -1 when the column is missing, and then no
                    ' second merge takes place.
                    DescriptionIndex = IsFieldPresentInGrid(ResultsGrid, "[Description]")
                    If DescriptionIndex <> -1 Then
                        MergeSelectedRow(eventSender, DescriptionIndex, eventArgs)
                    End If
                End If
            End If
        End If
        ' On every paint the last column is set to fill the remaining width, with a 100-pixel
        ' minimum.
        ResultsGrid.Columns(ResultsGrid.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        ResultsGrid.Columns(ResultsGrid.Columns.Count - 1).MinimumWidth = 100
    End Sub

    Private Sub propsGrid_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles ResultsGrid.MouseDown

        ' A right-click on the grid sets up the "Grid" popup layout and opens it at the mouse
        ' position.
        If eventArgs.Button = Windows.Forms.MouseButtons.Right Then

            ResultsGrid.Focus()
            SetContextMenuFor("Grid")
            ResultsGrid.ContextMenuStrip = Me.ContextMenu
            ResultsGrid.ContextMenuStrip.Show(ResultsGrid, New Point(eventArgs.X, eventArgs.Y))
            Me.ResultsGrid.ContextMenuStrip.Close()
        End If
    End Sub

#End Region

    Private Sub tvwEnterprise_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown

        If eventArgs.KeyData = Keys.Enter Then
            ' Enter acts as a left click on the selected node and goes through the same selection
            ' and refresh path.
            tvwEnterprise_NodeMouseClick(eventSender, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, MouseButtons.Left, 1, 0, 0))

        End If

    End Sub

    Private Sub txtFind_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles find.Click
        ' Searches the grid for the trimmed find-box text.
        Call SearchData(txtFind.Text.Trim(), ResultsGrid)
    End Sub

    Private Sub MnuPopupPowerExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MnuPopupPowerExport.Click

        ' Opens the schedule dialog modally.
        Call frmSchedule.ShowDialog()

    End Sub

    Private Sub MnuPopupRefreshData_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        ' Refreshes with the tree view as the source, like the Refresh Domain menu item.
        Call RefreshData(Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)
    End Sub

    ''' <summary>
    ''' AStr_Type chooses the popup layout. "Grid" shows Customize, Filter and Export and hides
    ''' Refresh Domains. "Tv" shows Refresh and Refresh Domains. "Main" also hides Refresh and the
    ''' first separator.
    ''' </summary>
    Public Sub SetContextMenuFor(ByVal AStr_Type As String, Optional ByVal x As Single = 0, Optional ByVal Y As Single = 0)
        ' If no node is selected, the ImageKey read below raises an error, that one assignment is
        ' skipped, and the remaining lines still run.
        On Error Resume Next
        Dim TmpResult As Boolean, HasColumn As Boolean

        ' Export needs at least one row, while Customize and Filter need only at least one column.
        TmpResult = ResultsGrid.RowCount >= 1
        HasColumn = ResultsGrid.ColumnCount > 0

        MnuPopupRefresh.Visible = IIf(AStr_Type = "Main", False, True)
        ' Refresh is enabled only when the selected node has the "greencomputer" image key.
        MnuPopupRefresh.Enabled = IIf(tvwEnterprise.SelectedNode.ImageKey = "greencomputer", True, False)
        MnuPopupSep1.Visible = IIf(AStr_Type = "Main", False, True)
        MnuPopupCustomize.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupCustomize.Enabled = HasColumn
        MnuPopupFilter.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupFilter.Enabled = HasColumn
        MnuPopupSep3.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupExport.Visible = IIf(AStr_Type = "Grid", True, False)
        MnuPopupExport.Enabled = TmpResult
        MnuPopupSep4.Visible = IIf(AStr_Type = "Grid", True, False)
        PopupRefreshDomainsItem.Visible = IIf(AStr_Type = "Grid", False, True)
        PopupRefreshDomainsItem.Enabled = IIf(AStr_Type = "Grid", False, True)
        SeparatorAfterRefreshDomains.Visible = IIf(AStr_Type = "Grid", False, True)
    End Sub
   

    Private Sub cmdAddDomain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AddDomainsButton.Click
        Try
            ' In Active Directory mode, this asks for binding options with this form as the parent
            ' and then reloads the domain tree. In any other mode it only shows an information
            ' message.
            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                Dim DomainName As String = String.Empty
                Dim ConnectionStatus As Boolean = False
                ADConnectionManager.GetBindingOptions(DomainName, ConnectionStatus, Me)
                CommonForm = Me
                RefreshData(Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)

            Else
                MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", SELLETOCommon.mGlob.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' StatusLayout visibility is updated on both branches.
            If ResultsGrid.Rows.Count > 0 Then
                StatusLayout.Visible = True
            Else
                StatusLayout.Visible = False
            End If
        Catch ex As Exception
            ' In a Catch block the Err object holds the caught exception, so its number and
            ' description are logged.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, GStr_FrmName, "cmdAddDomain_Click") ' Logs the error
        End Try
    End Sub

End Class
End Namespace
