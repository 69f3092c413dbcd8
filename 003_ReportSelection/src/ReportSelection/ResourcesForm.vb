' A window that shows a domain and computer tree beside a results grid, and hands most user
' actions to shared routines. Loading prepares the grid, the data handler and the back-end tables,
' fills the tree with domains, and then runs the tab-change handler so the grid matches the
' opening tab. Node clicks, expansion, collapse, tab changes and toolbar or popup commands all go
' through NodeClicked, RefreshData or the export and email helpers. Those helpers read this form's
' report properties, so the caller should set them before any such action. After most grid
' reloads, the status panel is shown only while the grid holds rows.
Option Strict Off
Option Explicit On
Imports WelraTor
Imports ARKWECommon
Imports WelraTor.DataHandler
Imports ARKWECommon.mGlob
Imports Pelvera.Win.Application.Scheduler
Imports ApplicationForm
Imports System.Data.SqlClient
Namespace ReportSelection
Friend Class ResourcesForm
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Cached result for ListWhat. It starts at 0 and keeps its last value whenever the selected tab
  ''' is neither Folders nor Files.
  ''' </summary>
  Private GI_ListWhat As Short
  Private GB_Enumerate As Boolean
  Private GStr_ListOfShares As String
  Private mStr_ListOption As String
  Private GB_IsCancelled As Boolean
  Private GSht_SubFolderLevel As Short
  Private GB_HideIdenticalPermissions As Boolean
  ''' <summary>
  ''' Holds PannelRes.Left as it was when the form loaded.
  ''' </summary>
  Public GSin_OldPannelPosition As Single
  ''' <summary>
  ''' Set to Now at the start of Load, then replaced by TreeLastRefreshed after each tree fill in
  ''' this form.
  ''' </summary>
  Public GDt_TreeLastRefresh As Date
  ''' <summary>
  ''' Module key passed to SetDataHandler, FormActivate and SetTabSel, and exposed unchanged through
  ''' ResourceCategoryName.
  ''' </summary>
  Const mCurrentModuleName As String = "Resources"
  Private mStr_ScanProfileName As String
  ''' <summary>
  ''' Set True at the start of Load; the Resize handler returns at once while it is True.
  ''' </summary>
  Dim mB_FormIsLoading As Boolean
  Private Const CurrentFormName = "frmResources"
  Private mStr_ReportHeaderName As String
  Private mStr_ReportViewerSQLQuery As String
  Private mStr_ReportDBName As String
  Private mStr_SelectedTabNameFromAP As String
  ''' <summary>
  ''' ReportDate and ReportStatus start as empty strings and are handed to NodeClicked, export and
  ''' email, so reports carry no date until a caller sets one.
  ''' </summary>
  Private MStr_ReportDate As String = String.Empty
  Private MStr_ReportStatus As String = String.Empty
#Region "New Properties Definitions"
  Public Property ReportStatus() As String
    Get
      ReportStatus = MStr_ReportStatus
    End Get
    Set(ByVal value As String)
      MStr_ReportStatus = value
    End Set
  End Property
  Public Property ReportDate() As String
    Get
      ReportDate = MStr_ReportDate
    End Get
    Set(ByVal value As String)
      MStr_ReportDate = value
    End Set
  End Property
  Public Property SelectedTabNameFromAP() As String
    Get
      SelectedTabNameFromAP = mStr_SelectedTabNameFromAP
    End Get
    Set(ByVal value As String)
      mStr_SelectedTabNameFromAP = value
    End Set
  End Property
  Public Property ReportHeaderName() As String
    Get
      ReportHeaderName = mStr_ReportHeaderName
    End Get
    Set(ByVal value As String)
      mStr_ReportHeaderName = value
    End Set
  End Property
  Public Property ReportViewerSQLQuery() As String
    Get
      ReportViewerSQLQuery = mStr_ReportViewerSQLQuery
    End Get
    Set(ByVal value As String)
      mStr_ReportViewerSQLQuery = value
    End Set
  End Property
  Public Property ReportDBName() As String
    Get
      ReportDBName = mStr_ReportDBName
    End Get
    Set(ByVal value As String)
      mStr_ReportDBName = value
    End Set
  End Property
  Public Property ScanProfileName() As String
    Get
      ScanProfileName = mStr_ScanProfileName
    End Get
    Set(ByVal value As String)
      mStr_ScanProfileName = value
    End Set
  End Property
  Public ReadOnly Property ResourceCategoryName() As String
    Get
      ResourceCategoryName = mCurrentModuleName
    End Get
  End Property
  Public Property ListOfShares() As String
    Get
      ListOfShares = GStr_ListOfShares
    End Get
    Set(ByVal value As String)
      GStr_ListOfShares = value
    End Set
  End Property
  Public Property ListOption() As String
    Get
      ListOption = mStr_ListOption
    End Get
    Set(ByVal value As String)
      mStr_ListOption = value
    End Set
  End Property
  ''' <summary>
  ''' Derived from the selected tab's trimmed caption: "Folders" gives 1 and "Files" gives 2. Any
  ''' other tab, or no selection, returns the cached value. For example, moving from Files to a
  ''' Shares tab still returns 2.
  ''' </summary>
  Public ReadOnly Property ListWhat() As Short
    Get
      If Not tabMode.SelectedTab Is Nothing Then
        If Trim(tabMode.SelectedTab.Text) = "Folders" Then
          GI_ListWhat = 1
        ElseIf Trim(tabMode.SelectedTab.Text) = "Files" Then
          GI_ListWhat = 2
        End If
      End If
      ListWhat = GI_ListWhat
    End Get
  End Property
  Public Property Enumerate() As Boolean
    Get
      '*****************************************************
      'Name	                  : GB_Enumerate
      'Global/Public Variable	: Global
      'Data Type	            : Boolean
      'Owner/User	            : Server Resource Manager
      'Access Type	          : Read and Write
      'Scope	                : Form
      'Purpose	              : Set and get the value for enumerateing data
      '*****************************************************
      Enumerate = GB_Enumerate
    End Get
    Set(ByVal value As Boolean)
      GB_Enumerate = value
    End Set
  End Property
  Public Property IsCancelled() As Boolean
    Get
      '*****************************************************
      'Name	                  : GB_IsCancelled
      'Global/Public Variable	: Global
      'Data Type	            : Boolean
      'Owner/User	            : Server Resource Manager
      'Access Type	          : Read and Write
      'Scope	                : Form
      'Purpose	              : Set and get the value of cancel value
      '*****************************************************
      IsCancelled = GB_IsCancelled
    End Get
    Set(ByVal value As Boolean)
      GB_IsCancelled = value
    End Set
  End Property
  Public Property SubFolderLevel() As Short
    Get
      '*****************************************************
      'Name	                  : GSht_SubFolderLevel
      'Global/Public Variable	: Global
      'Data Type	            : Short
      'Owner/User	            : Server Resource Manager
      'Access Type	          : Read and Write
      'Scope	                : Form
      'Purpose	              : Set and get the sub folder level for enumerating files and folders
      '*****************************************************
      SubFolderLevel = GSht_SubFolderLevel
    End Get
    Set(ByVal value As Short)
      GSht_SubFolderLevel = value
    End Set
  End Property

  Public Property HideIdenticalPermissions() As Boolean
    Get
      '*****************************************************
      'Name	                  : GB_HideIdenticalPermissions
      'Global/Public Variable	: Global
      'Data Type	            : Boolean
      'Owner/User	            : Server Resource Manager
      'Access Type	          : Read and Write
      'Scope	                : Form
      'Purpose	              : Set flag value to hide or display the identican permission report
      '*****************************************************
      HideIdenticalPermissions = GB_HideIdenticalPermissions
    End Get
    Set(ByVal value As Boolean)
      GB_HideIdenticalPermissions = value
    End Set
  End Property
#End Region

#Region "Form Event Methods"
  ''' <summary>
  ''' Handles both the apply and clear profile menu items and picks the branch by the item's Name.
  ''' The sender is cast to ToolStripMenuItem, so only menu items may be wired here.
  ''' </summary>
  Private Sub applyprofile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles clearprofile.Click, _
  applyprofile.Click
    'This module handles the applyprofile and clearprofile click event. 
    Dim ClickedItem As System.Windows.Forms.ToolStripItem
    ClickedItem = CType(eventSender, System.Windows.Forms.ToolStripMenuItem)
    Dim sel_profile As New AppConstants.ProfileDialogResult
    Dim Result As Boolean
    Dim strScopeName As String = ""
    Dim ErrorMsg As String = ""
    Dim StrName As String
    StrName = ClickedItem.Name
    Select Case StrName
      Case "applyprofile"

        ' The dialog outcome comes back in sel_profile and the chosen scope in strScopeName. The
        ' tree is re-filtered if either the dialog reports Apply or the call returns True.
        Result = InvokeScanProfileMgr(AppConstants.DialogStyle.spDialogStyleApplyCancel, sel_profile, cboScanProfiles, ScanProfileName, strScopeName)
        If sel_profile = AppConstants.ProfileDialogResult.spDialogResultApply Or Result = True Then
          ' Repaints the form before the tree is rebuilt, so the closed dialog does not stay drawn
          ' over it.
          Refresh()
          ApplyScanProfileToTree(Me, tvwEnterprise, ScanProfileName, strScopeName, Result, ErrorMsg)
        End If
      Case "clearprofile"
        ' Clearing happens only when a profile name is set. It reapplies that profile with Nothing
        ' as the scope.
        If Not IsNothing(ScanProfileName) Then
          ApplyScanProfileToTree(Me, tvwEnterprise, ScanProfileName, Nothing, True, ErrorMsg)
        End If
    End Select
  End Sub
  Private Sub FrmResouces_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
    FormActivate(Me, mCurrentModuleName)
  End Sub
  ''' <summary>
  ''' Every key pressed on the form goes to RefreshData with no source control. Enter pressed while
  ''' the find box has focus also runs a grid search with the trimmed text.
  ''' </summary>
  Private Sub frmResources_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    Dim KeyCode As Short = eventArgs.KeyCode
    Dim Shift As Short = eventArgs.KeyData \ &H10000
    RefreshData(KeyCode, AppConstants.SourceControl2.SourceControlNothing)
    If KeyCode = System.Windows.Forms.Keys.Enter And txtFind.Focused = True Then
      SearchData(txtFind.Text.Trim(), Grd1)
    End If
  End Sub
  Private Sub FrmResources_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    ' Any failing statement below is skipped and loading goes on with the next one, so one failed
    ' setup step does not stop the form from opening.
    On Error Resume Next

    mB_FormIsLoading = True
    GDt_TreeLastRefresh = Now()
    Dim sImage As Bitmap
    InitializeDataGridView(Grd1, False)
    ' The status panel starts visible only if a node is already selected and carries the
    ' "greencomputer" image key.
    If tvwEnterprise.SelectedNode IsNot Nothing Then
      If tvwEnterprise.SelectedNode.ImageKey = "greencomputer" Then
        StatusLayout.Visible = True
      Else
        StatusLayout.Visible = False
      End If
    Else
      StatusLayout.Visible = False
    End If
    SetDataHandler(Me, mCurrentModuleName, Nothing, Nothing)
    ' A BackEndDatabase of 0 checks the local database and 1 checks the SQL tables; any other
    ' value checks neither.
    If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
      GObj_DataHandler.CheckDb(".")
    ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
      GObj_DataHandler.CheckSQLDBTables(".")
    End If


    sImage = CType(frmImageList.ImgToolBar.Images("resources"), Bitmap)
    GSin_OldPannelPosition = PannelRes.Left


    ' InStr returns 0 when "T" is absent, so the marker is appended to Tag at most once, however
    ' often Load runs.
    If InStr(CStr(Me.Tag), "T") = 0 Then Me.Tag = Me.Tag & "T"


    SetImages(Me, frmImageList.iml16by16BMP)

    SetToolBarButtonsImage(tbrTools, frmImageList.img16by16)

    ' Removes all grid columns, so no columns from an earlier view remain before the tab handler
    ' fills the grid.
    Grd1.ColumnCount = 0


    ' The tree refill is followed at once by copying TreeLastRefreshed, so the timestamp matches
    ' the fill just done.
    FillTreeWithDomains(tvwEnterprise, False, True, "computers", False)
    GDt_TreeLastRefresh = TreeLastRefreshed

    ' Called directly so the grid is loaded for the opening tab. If SelectedTabNameFromAP names a
    ' different tab page, selecting it raises SelectedIndexChanged and the grid loads a second
    ' time.
    tabMode_SelectedIndexChanged(tabMode, New System.EventArgs())
    If Not ISEmpty(mStr_SelectedTabNameFromAP) Then
      tabMode.SelectedTab = tabMode.TabPages.Item(mStr_SelectedTabNameFromAP)
    End If

    ' Counts this window in the shared active-window total.
    GI_ActiveWindows = GI_ActiveWindows + 1

    ' Sets the height to two thirds of the parent's display area; for example, 900 - 900/3 = 600.
    ' With no parent the error is skipped and the height stays as designed.
    Me.Height = Me.Parent.DisplayRectangle.Height - (Me.Parent.DisplayRectangle.Height / 3)
    ' An EnumerationMode of 1 shows the add-domain button and tree footer; every other mode hides
    ' both.
    If ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then
      AddDomainButton.Visible = True
      TreeFooterPanel.Visible = True
    Else
      AddDomainButton.Visible = False

      TreeFooterPanel.Visible = False
    End If
  End Sub
  ''' <summary>
  ''' Closing is refused while Processing is True. Otherwise the Cancel value passed in by earlier
  ''' handlers is kept.
  ''' </summary>
  Private Sub Resources_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    Dim Cancel As Boolean = eventArgs.Cancel
    Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
    If Processing = True Then

      Cancel = True
    End If
    eventArgs.Cancel = Cancel

  End Sub
  Private Sub frmResources_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
    If mB_FormIsLoading = True Then
      Exit Sub
    End If
  End Sub

  ''' <summary>
  ''' Hands off to FormUnLoad once the form has actually closed, after FormClosing has let it go.
  ''' </summary>
  Private Sub Resources_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
    FormUnLoad()

  End Sub
#End Region

#Region "Control Event Methods"
  Private Sub Grd1_CellDoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    On Error Resume Next
    If (GObj_DataHandler.GStr_Tab = "Resources-Folders" _
     Or GObj_DataHandler.GStr_Tab = "Resources-Files") Then
    End If
  End Sub
  Private Sub cboScanProfiles_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    On Error Resume Next
  End Sub
#End Region

#Region "Placements"
  Private Sub GetUserProperty(ByRef SourceControl As System.Windows.Forms.Control, ByRef ATop As Single, ByRef ALeft As Single)
  End Sub

  ''' <summary>
  ''' Shows a wait cursor, releases mouse capture and records the tab selection through SetTabSel.
  ''' It then reloads the grid for the selected node, if there is one. Because errors are skipped,
  ''' the cursor is still reset when a step fails.
  ''' </summary>
  Private Sub tabMode_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tabMode.SelectedIndexChanged
    On Error Resume Next
    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor 'set the mouse pointer to hourglass
    ReleaseCapture()

    SetTabSel(Me, mCurrentModuleName, False)


    If Not tvwEnterprise.SelectedNode Is Nothing Then
      NodeClicked(Me, False, ReportDate, ReportStatus, False)
    End If

    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
  End Sub

  Private Sub SetPropertyDialog(ByRef SourceControl As System.Windows.Forms.Control, ByRef ALeft As Single, ByRef ATop As Single)
  End Sub

  Private Sub SetSearchFilter(ByRef SourceControl As System.Windows.Forms.Control, ByRef AHeight As Single, ByRef AWidth As Single)
  End Sub
  ''' <summary>
  ''' Wired to MouseDown, so the tree menu opens on the right-button press, at the pointer position
  ''' relative to the tree.
  ''' </summary>
  Private Sub tvwEnterprise_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown
    If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
      Me.tvwEnterprise.Focus()
      ' Item visibility is set for the tree before the shared PopupMenu is attached and shown.
      SetContextMenuFor("Tv")

      Me.tvwEnterprise.ContextMenuStrip = PopupMenu
      Me.tvwEnterprise.ContextMenuStrip.Show(Me.tvwEnterprise, New System.Drawing.Point(eventArgs.X, eventArgs.Y))
    End If
  End Sub
  ''' <summary>
  ''' Loads computers on first expansion of a node. Nodes with the "net" image key are left alone. A
  ''' first child keyed "torch" marks a node whose computers are not loaded yet. Those computers
  ''' come from the full list when no scan profile is set, or from the profile otherwise.
  ''' </summary>
  Private Sub tvwEnterprise_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
    Dim Node As System.Windows.Forms.TreeNode

    Node = eventArgs.Node
    If Node.ImageKey = "net" Then Exit Sub 'condition added as we dont want to LoadOUList in case of generic domains.

    If Node.FirstNode.ImageKey = "torch" Then
      If IsNothing(ScanProfileName) Then
        FillTreeWithComputers1(tvwEnterprise, Node, True, "greencomputer", "", True)
      Else
        LoadComputersForProfile(ScanProfileName, tvwEnterprise, Node, True, "greencomputer")
      End If

      ' Lets the tree repaint with the newly added computer nodes before the handler returns.
      System.Windows.Forms.Application.DoEvents()

    End If

  End Sub

  ''' <summary>
  ''' Collapsing behaves like a plain click on the collapsed node. Button None is passed so the
  ''' right-click filter in NodeClick does not drop it.
  ''' </summary>
  Private Sub tvwEnterprise_AfterCollapse(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterCollapse
    Dim TempTree As System.Windows.Forms.TreeNode

    TempTree = eventArgs.Node
    tvwEnterprise_NodeClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(TempTree, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
    If Me.Grd1.Rows.Count > 0 Then
      StatusLayout.Visible = True
    Else
      StatusLayout.Visible = False
    End If
  End Sub

  ''' <summary>
  ''' Right clicks are ignored here because the MouseDown handler already shows the menu for them.
  ''' </summary>
  Private Sub tvwEnterprise_NodeClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
    If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
      Exit Sub
    End If


    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
    Dim Node As System.Windows.Forms.TreeNode
    Node = eventArgs.Node
    ' The node is selected and marked through SetNodeSel before NodeClicked reads the selection to
    ' load the grid.
    tvwEnterprise.SelectedNode = Node
    SetNodeSel(Node)
    NodeClicked(Me, False, ReportDate, ReportStatus, False)

    If Me.Grd1.Rows.Count > 0 Then
      StatusLayout.Visible = True
    Else
      StatusLayout.Visible = False
    End If
    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
  End Sub
  ''' <summary>
  ''' One handler for toolbar buttons and menu items, dispatched by the clicked item's Name. A
  ''' runtime error jumps to ErrorHandler, which logs it and leaves through ExitHandler.
  ''' </summary>
  Private Sub ToolBarTools_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles preview.Click, _
  exportplus.Click, printplus.Click, _
  export.Click, print.Click, filter.Click, MnuPopupFilter.Click, _
  customize.Click, MnuPopupCustomize.Click, email.Click, refreshex.Click, MnuPopupRefresh.Click, MnuPopupExport.Click, _
  mnuRefreshDomain.Click, mnuRefreshData.Click, MnuPopupRefreshDomain.Click, favorites.Click, _
  _tbrTools_Button2.Click, _tbrTools_Button4.Click, _tbrTools_Button6.Click, _tbrTools_Button8.Click, _
  _tbrTools_Button10.Click, _tbrTools_Button12.Click, _tbrTools_Button14.Click, _tbrTools_Button16.Click
    'Return     : None
    'Scope      : Private
    'Purpose    : This procedure (Click event for ToolBar Button) opens the relevant form depending on the button clicked.
    Dim ClckedItem As System.Windows.Forms.ToolStripItem
    Dim setting As ExportSettingsInfo
    Dim Frm_CustomizeAspect As CustomizeForm
    Dim FrmFilter As FilterForm
    ClckedItem = eventSender
    On Error GoTo ErrorHandler

    Dim udtName As String = String.Empty
    Dim udtDomain As String = String.Empty
    Dim strName As String = ClckedItem.Name
    Select Case strName
      ' F5 with the tree as source refreshes the domain tree. Toolbar icons are then enabled
      ' according to whether the grid has rows.
      Case "mnuRefreshDomain", "MnuPopupRefreshDomain"
        RefreshData(CShort(Keys.F5), AppConstants.SourceControl2.SourceControlTreeView)
        DisableToolBarIcons(GObj_DataHandler.GStr_Resource, tbrTools, IIf(Grd1.Rows.Count > 0, True, False))
        If Me.Grd1.Rows.Count > 0 Then
          StatusLayout.Visible = True
        Else
          StatusLayout.Visible = False
        End If

      ' F5 with no source control refreshes only the data, then resets the toolbar icons by row
      ' count.
      Case "mnuRefreshData", "MnuPopupRefresh"
        RefreshData(CShort(Keys.F5), AppConstants.SourceControl2.SourceControlNothing)
        DisableToolBarIcons(GObj_DataHandler.GStr_Resource, tbrTools, IIf(Grd1.Rows.Count > 0, True, False))

      Case "export", "MnuPopupExport"
        ' Reads the domain and host for the current resource from the tree into udtDomain and
        ' udtName.
        GetDomainHost(tvwEnterprise, GObj_DataHandler.GStr_Resource, udtDomain, udtName)

        setting = New ExportSettingsInfo
        setting.Grd = Grd1
        setting.ParentForm = Me
        setting.DomainName = udtDomain
        setting.ServerName = udtName
        setting.ReportGenerateDate = ReportDate
        setting.ApplicationDirectoryPath = CurrentPath("", True)


        setting.ReportName = ReportHeaderName
        ' The export depends on ReportDBName, ReportViewerSQLQuery and ReportHeaderName, which the
        ' caller must set beforehand.
        ExportReportUsingReportServices(setting, ReportDBName, ReportViewerSQLQuery)
        setting = Nothing
      Case "preview"
      Case "MnuPopupPreview"
      Case "print"
      Case "filter", "MnuPopupFilter"
        ' The filter dialog receives this form as its target and runs modally with this form as
        ' owner; it is disposed once it closes.
        FrmFilter = New FilterForm

        FrmFilter.objFormFilter = Me 'pass the column and form name
        FrmFilter.ShowDialog(Me)
        FrmFilter.Dispose()
        FrmFilter = Nothing
      Case "customize", "MnuPopupCustomize"
        ' The customize dialog works on this form's grid through objFormCustomize and is disposed
        ' once it closes.
        Frm_CustomizeAspect = New CustomizeForm

        Frm_CustomizeAspect.objFormCustomize = Me

        Frm_CustomizeAspect.ShowDialog()
        Frm_CustomizeAspect.Dispose()
        Frm_CustomizeAspect = Nothing
      Case "email"

        ' Email uses the same domain and host lookup as export, plus the report query, database
        ' and date.
        GetDomainHost(tvwEnterprise, GObj_DataHandler.GStr_Resource, udtDomain, udtName)

        EmailReportViewerDataEXUpdated(Grd1, Me, ReportViewerSQLQuery, ReportDBName, "", udtDomain, udtName, False, False, ReportDate)

    End Select
ExitHandler:
    ClckedItem = Nothing
    Exit Sub
ErrorHandler:
    ' Logs the error number and text under the form name, then resumes at ExitHandler so the
    ' handler still exits normally.
    WriteToLog(Err.Number, Err.Description, "frmResources", "tbrTools_ButtonClick")
    Resume ExitHandler
  End Sub


  ''' <summary>
  ''' Runs for every painted cell. Column 0 is always merged across identical rows. Column 1 is also
  ''' merged on the Folders, Files and Shares tabs when the resource is not Reports. The last column
  ''' fills the remaining width, but never narrower than 100.
  ''' </summary>
  Private Sub Grd1_CellPainting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles Grd1.CellPainting
    MergeSelectedRow(sender, 0, e)
    If Me.Grd1.Rows.Count > 0 Then
      StatusLayout.Visible = True
    Else
      StatusLayout.Visible = False
    End If
    ' sender is late-bound (Option Strict Off), so ColumnCount is looked up at run time on the
    ' grid.
    If sender.ColumnCount > 1 Then
      If GObj_DataHandler.GStr_Resource = "Reports" Then
        If sender.ColumnCount >= 1 Then
        End If
      Else
        If sender.ColumnCount > 1 Then
          If GObj_DataHandler.GStr_Tab = "Resources-Folders" _
        Or GObj_DataHandler.GStr_Tab = "Resources-Files" _
        Or GObj_DataHandler.GStr_Tab = "Resources-Shares" Then
            MergeSelectedRow(sender, 1, e)
          End If


        End If
      End If
    End If
    'Set the Size of the Last Columns Automatically
    Me.Grd1.Columns(Me.Grd1.Columns.Count - 1).AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.Grd1.Columns(Me.Grd1.Columns.Count - 1).MinimumWidth = 100
  End Sub


  ''' <summary>
  ''' Wired to MouseDown: a right press focuses the grid, sets the menu items for the grid and shows
  ''' the popup at the pointer.
  ''' </summary>
  Private Sub grd1_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Grd1.MouseDown
    If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then      'User clicked the right mouse button
      Grd1.Focus()
      SetContextMenuFor("Grid")
      Grd1.ContextMenuStrip = PopupMenu
      Grd1.ContextMenuStrip.Show(Me.Grd1, New System.Drawing.Point(eventArgs.X, eventArgs.Y))
      Grd1.ContextMenuStrip.Close()
    End If
  End Sub

  ''' <summary>
  ''' KeyData includes modifier keys, so only a bare Enter matches. It is treated as a left click on
  ''' the selected node.
  ''' </summary>
  Private Sub tvwEnterprise_KeyDown(ByVal eventSender As Object, ByVal eventArgs As KeyEventArgs) Handles tvwEnterprise.KeyDown
    Dim KeyCode As System.Windows.Forms.Keys = eventArgs.KeyData

    If KeyCode = System.Windows.Forms.Keys.Enter Then
      tvwEnterprise_NodeClick(eventSender, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, System.Windows.Forms.MouseButtons.Left, 1, 0, 0))
    End If
  End Sub

  Private Sub txtFind_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles find.Click
    SearchData(txtFind.Text.Trim(), Grd1)
  End Sub


  ''' <summary>
  ''' Sets which popup items show for the "Grid", "Tv" or "Main" context. Refresh shows outside Main
  ''' but is enabled only on a "greencomputer" node. Filter, customize and export show only for
  ''' Grid: the first two need columns and export needs rows. Refresh-domain shows everywhere except
  ''' Grid. With no selected node, the ImageKey read fails and is skipped, so Refresh keeps its
  ''' previous Enabled state.
  ''' </summary>
  Public Sub SetContextMenuFor(ByVal AStr_Type As String, Optional ByVal x As Single = 0, Optional ByVal Y As Single = 0)
    On Error Resume Next
    Dim datarows As Boolean
    Dim datacolumns As Boolean
    datarows = Grd1.RowCount >= 1
    datacolumns = Grd1.ColumnCount > 0
    Me.MnuPopupRefresh.Visible = (AStr_Type <> "Main")
    Me.MnuPopupRefresh.Enabled = IIf(Me.tvwEnterprise.SelectedNode.ImageKey = "greencomputer", True, False)
    Me.MnuPopupSep1.Visible = (AStr_Type <> "Main")
    Me.MnuPopupCustomize.Visible = (AStr_Type = "Grid")
    Me.MnuPopupCustomize.Enabled = datacolumns
    Me.MnuPopupFilter.Visible = (AStr_Type = "Grid")
    Me.MnuPopupFilter.Enabled = datacolumns
    Me.MnuPopupSep3.Visible = (AStr_Type = "Grid")
    Me.MnuPopupExport.Visible = (AStr_Type = "Grid")
    Me.MnuPopupExport.Enabled = datarows
    Me.MnuPopupSep4.Visible = (AStr_Type = "Grid")
    Me.MnuPopupRefreshDomain.Visible = (AStr_Type <> "Grid")
    Me.MnuPopupRefreshDomain.Enabled = (AStr_Type <> "Grid")
    Me.MnuPopupSep6.Visible = (AStr_Type <> "Grid")
  End Sub
  'Added for scheduling option
  Private Sub MnuPopupPowerExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MnuPopupPowerExport.Click
    ' Opens the scheduling dialog modally.
    frmSchedule.ShowDialog()

  End Sub
#End Region

  Private Sub tsbmnuAddForests_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    'Parameters : None
    'Return     : None
    'Scope      : Private
    'Purpose    : Shows the formSelect form

    Try
      ' The tree is refilled only when domain enumeration returns True; any exception is written
      ' to the log instead of being raised.
      If Not ADConnectionManager.EnumerateDomainsInForest() Then Exit Sub
      FillTreeWithDomains(tvwEnterprise, False, True, "computers", False)
      GDt_TreeLastRefresh = TreeLastRefreshed
    Catch ex As System.Exception
      WriteToLog(Err.Number, Err.Description, "frmResources", "tsbmnuAddForest_Click")
    End Try
  End Sub

  Private Sub tsbAddDomain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    'Parameters : None
    'Return     : None
    'Scope      : Private
    'Purpose    : Shows the formSelect form

    Try
      If Not ADConnectionManager.EnumerateDomainsInForest() Then Exit Sub
      ' Same as the forest handler, except that FillTreeWithDomains gets True as its second
      ' argument.
      FillTreeWithDomains(tvwEnterprise, True, True, "computers", False)
      GDt_TreeLastRefresh = TreeLastRefreshed
    Catch ex As System.Exception
      WriteToLog(Err.Number, Err.Description, "frmResources", "tsbAddDomain_Click")
    End Try
  End Sub

  Private Sub SetToolBarMode(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    Dim strToolMode As String = String.Empty

  End Sub

  Private Sub mnuClearDomainProfile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    ' Passes False to the shared ClearDomainProfile routine.
    ClearDomainProfile(False)
  End Sub

  Private Sub mnuRefreshDomainTree_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    ' Rebuilds the domain tree and copies its refresh timestamp into this form.
    FillTreeWithDomains(tvwEnterprise, False, True, "computers", False)
    GDt_TreeLastRefresh = TreeLastRefreshed
  End Sub
#Region "Refresh Options"
  Private Sub mnuRefreshAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    'Parameters : None
    'Return     : None
    'Scope      : Private
    'Purpose    : Executes just after the Refresh All Data is clicked

    Dim udtOption As String = ""

    Dim blnConnectionFlag As Boolean = False

    ' Binding options are read first, and then the data is refreshed with the tree as its source.
    ADConnectionManager.GetBindingOptions(udtOption, blnConnectionFlag, Nothing)
    RefreshData(CShort(Keys.F5), AppConstants.SourceControl2.SourceControlTreeView)

  End Sub
#End Region
  Private Sub cmdAddDomain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AddDomainButton.Click
    'Purpose      : Allow to add computers from the selected domain 
    'Date         : 8 Jan 2007
    Try
      ' Adding a domain applies only in EnumerationMode 1. Other modes show an information message
      ' and change nothing.
      If ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then
        Dim udtOption As String = ""

        Dim blnConnectionFlag As Boolean = False

        ADConnectionManager.GetBindingOptions(udtOption, blnConnectionFlag, Nothing)

        'Refresh the source data grid
        RefreshData(CShort(Keys.F5), AppConstants.SourceControl2.SourceControlTreeView)
      Else
        MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
      End If
      ' Runs in both branches, so the status panel follows the grid's row count after either
      ' outcome.
      If Me.Grd1.Rows.Count > 0 Then
        StatusLayout.Visible = True
      Else
        StatusLayout.Visible = False
      End If


    Catch ex As System.Exception
      ' Errors are logged under the form's constant name rather than raised.
      mGlob.WriteToLog(Err.Number, Err.Description, CurrentFormName, "cmdAddDomain_Click")

    End Try

  End Sub
End Class
End Namespace
