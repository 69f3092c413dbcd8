' Shows system-information reports for computers: a domain tree, one tab per report kind in the
' chosen resource category, and a grid of results. The caller sets ResourceCategoryName and the
' other report properties before the form loads. Load then builds the tabs, prepares the data
' handler and its database, fills the tree and runs the tab handler once so the first view loads.
' Tab changes, node clicks, Enter on a node and the refresh commands all end in shared module
' routines (NodeClicked, RefreshData) that receive this form, often after CommonForm is pointed at
' it. Toolbar buttons and popup menu items share one click handler keyed on the item name, and the
' grid's row count drives the status panel, the toolbar icons and which menu items are enabled.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports SELLETOCommon
Imports WelraTor


Namespace ReportSelection
Partial Friend Class SystemInfoForm
    Inherits System.Windows.Forms.Form

#Region "Variables"
    ''' <summary>
    ''' Passed to WriteToLog as the module part of each error entry, so log lines from this form can
    ''' be told apart.
    ''' </summary>
    Const Module_Name As String = "frmSystemInfo"
    ''' <summary>
    ''' Trimmed text of the last selected tab. Load starts it at ".", which never equals a trimmed
    ''' tab title, so the first tab change always counts as new.
    ''' </summary>
    Dim mSelected_NodeName As String
    ''' <summary>
    ''' Backing field for ScanOption; nothing else in this form reads it.
    ''' </summary>
    Dim SCAN_OPTION As Short
    Dim m_isCancelled As Boolean
    Dim m_ScanProfileName As String
    Dim m_ResourceCategoryName As String
    ''' <summary>
    ''' Set True in Load to mark the form's first load.
    ''' </summary>
    Dim mFirstLoadOfForm As Boolean
    Dim m_ReportHeaderName As String
    Dim m_ViewerSQLQuery As String
    Dim m_ReportDBName As String
    Dim m_SelectedTabNameFromAP As String
    Dim m_ReportStatus As String
    Dim m_ReportDate As String
    Dim m_DC As Boolean
    Dim m_Servers As Boolean
    Dim m_Computers As Boolean

    ''' <summary>
    ''' Left edge of PannelRes as captured during Load.
    ''' </summary>
    Public GSin_OldPannelPosition As Single

    ''' <summary>
    ''' Time the domain tree was last filled: first the moment Load starts, then the
    ''' TreeLastRefreshed value after FillTreeWithDomains.
    ''' </summary>
    Public GDt_TreeLastRefresh As Date


#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Must hold a tab page key, which AddTabsForSystemInfoResourceCategory makes from the
    ''' lower-cased title (for example "hot fixes"), not the displayed text " Hot Fixes". Load looks
    ''' the page up by this key.
    ''' </summary>
    Public Property SelectedTabNameFromAP() As String
        Get
            SelectedTabNameFromAP = m_SelectedTabNameFromAP
        End Get
        Set(ByVal Value As String)
            m_SelectedTabNameFromAP = Value
        End Set
    End Property

    Public Property ReportHeaderName() As String
        Get
            ReportHeaderName = m_ReportHeaderName
        End Get
        Set(ByVal Value As String)
            m_ReportHeaderName = Value
        End Set
    End Property

    Public Property ReportViewerSQLQuery() As String
        Get
            ReportViewerSQLQuery = m_ViewerSQLQuery
        End Get
        Set(ByVal Value As String)
            m_ViewerSQLQuery = Value
        End Set
    End Property

    Public Property ReportDBName() As String
        Get
            ReportDBName = m_ReportDBName
        End Get
        Set(ByVal Value As String)
            m_ReportDBName = Value
        End Set
    End Property

    Public Property ScanProfileName() As String
        Get
            ScanProfileName = m_ScanProfileName
        End Get
        Set(ByVal Value As String)
            m_ScanProfileName = Value
        End Set
    End Property

    Public Property ScanOption() As Short
        Get
            ScanOption = SCAN_OPTION
        End Get
        Set(ByVal Value As Short)
            SCAN_OPTION = Value
        End Set
    End Property

    Public Property IsCancelled() As Boolean
        Get
            IsCancelled = m_isCancelled
        End Get
        Set(ByVal Value As Boolean)
            m_isCancelled = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses which tabs are built and which category the data handler and database checks use.
    ''' Load reads it, so it must be assigned before the form is shown; an empty or unknown value
    ''' leaves the form with no tabs.
    ''' </summary>
    Public Property ResourceCategoryName() As String
        Get
            ResourceCategoryName = m_ResourceCategoryName
        End Get
        Set(ByVal Value As String)
            m_ResourceCategoryName = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to NodeClicked on every tab change and node click.
    ''' </summary>
    Public Property ReportStatus() As String
        Get
            Return m_ReportStatus
        End Get
        Set(ByVal value As String)
            m_ReportStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to NodeClicked and copied into the export settings and the e-mail call as the
    ''' report's generation date.
    ''' </summary>
    Public Property ReportDate() As String
        Get
            Return m_ReportDate
        End Get
        Set(ByVal value As String)
            m_ReportDate = value
        End Set
    End Property

    Public Property DC() As Boolean
        Get
            DC = m_DC
        End Get
        Set(ByVal Value As Boolean)
            m_DC = Value
        End Set
    End Property

    Public Property Servers() As Boolean
        Get
            Servers = m_Servers
        End Get
        Set(ByVal Value As Boolean)
            m_Servers = Value
        End Set
    End Property

    Public Property Computers() As Boolean
        Get
            Computers = m_Computers
        End Get
        Set(ByVal Value As Boolean)
            m_Computers = Value
        End Set
    End Property
#End Region

#Region " Form Events "

    Private Sub frmSystemInfo_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        ' Hands the form and its category to FormActivate each time the window gains focus.
        FormActivate(Me, m_ResourceCategoryName)
    End Sub

    Private Sub frmSystemInfo_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Integer division by &H10000 shifts the modifier bits of KeyData down: Ctrl+F5 is
        ' &H20074, giving 2, and Shift+Ctrl gives 3.
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        ' CommonForm is pointed at this form before RefreshData runs, and every key press goes
        ' through RefreshData before the search check.
        CommonForm = Me
        RefreshData(KeyCode, AppConstants.SourceControl2.SourceControlNothing)
        ' Enter starts a grid search only while the find box has focus, the same search the find
        ' button runs.
        If KeyCode = System.Windows.Forms.Keys.Return And txtFind.Focused Then
            SearchData(txtFind.Text.Trim, Grd1)
        End If
    End Sub

    Private Sub frmSystemInfo_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        'Indicator Of The Form's First Load
        mFirstLoadOfForm = True

        ' Tabs from the designer are removed so that only the pages for the current category
        ' remain.
        tabMode.TabPages.Clear()
        lblBanner.Text = "Note: All System Info reports require WMI to be installed and enabled. Click here for more information..."
        lblBanner.AutoSize = True
        lblBanner.Font = Microsoft.VisualBasic.Compatibility.VB6.Support.FontChangeUnderline(lblBanner.Font, True)
        lblBanner.Cursor = Cursors.Hand
        lblBanner.ForeColor = System.Drawing.Color.Blue

        InitializeDataGridView(Me.Grd1, False)
        ' The tab pages must exist before SelectedTabNameFromAP is applied and before the tab
        ' handler is called further down.
        AddTabsForSystemInfoResourceCategory(ResourceCategoryName, Me.tabMode)
        mSelected_NodeName = "."

        ' Setting variables to refresh the tree every time the form loads.

        GDt_TreeLastRefresh = VB.Now

        ' The database check that follows uses GObj_DataHandler, so it stays after SetDataHandler.
        ' The backend type decides between an MDB file check and a SQL table check.
        SetDataHandler(Me, m_ResourceCategoryName, Nothing, Nothing)
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            GObj_DataHandler.CheckDb(m_ResourceCategoryName)
        Else
            GObj_DataHandler.CheckSQLDBTables(m_ResourceCategoryName)
        End If

        Dim Img As Bitmap = frmImageList.ImgToolBar.Images.Item("resources")
        GSin_OldPannelPosition = PannelRes.Left

        ' InStr returns 0 only when "T" is absent, so repeated loads add the marker once; an empty
        ' or Nothing Tag becomes "T".
        If InStr(Me.Tag, "T", CompareMethod.Binary) = 0 Then
            'only top level
            Me.Tag = Me.Tag & "T"
        End If

        SetImages(Me, frmImageList.iml16by16BMP)

        SetToolBarButtonsImage(Me.tbrTools, frmImageList.img16by16)

        ' The grid starts with no columns so nothing is shown until a tab and node load data.
        Grd1.ColumnCount = 0
        FillTreeWithDomains(tvwEnterprise, True, True, "computers", False)
        ' Replaces the start time set above with the tree's own refresh time once the tree is
        ' filled.
        GDt_TreeLastRefresh = TreeLastRefreshed

        If Not ISEmpty(m_SelectedTabNameFromAP) Then
            ' Lookup is by page key, for example "hot fixes", so the value must be the lower-cased
            ' title.
            Me.tabMode.SelectedTab = Me.tabMode.TabPages.Item(m_SelectedTabNameFromAP)
        End If

        If Me.tabMode.TabPages.Count > 0 Then

            ' Called directly because selecting the already-selected tab raises no
            ' SelectedIndexChanged, and the first view would otherwise stay empty.
            tabMode_SelectedIndexChanged(tabMode, New System.EventArgs())

        End If

        GI_ActiveWindows = GI_ActiveWindows + 1

        'Hides the status panel at the top of the report when the selected node is not a computer node
        If tvwEnterprise.SelectedNode.ImageKey = "computers" Or tvwEnterprise.SelectedNode.ImageKey = "domainerror" Then
            ' The panel shows only when the selected tree node has the "computers" or
            ' "domainerror" image key.
            Me.StatusLayoutPanel.Visible = True
        Else
            Me.StatusLayoutPanel.Visible = False
        End If
        Me.Refresh()

        'To enable or disable Add Domain button
        If SELLETOCommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            ' The Add Domain button and its strip appear only when computers are enumerated
            ' through Active Directory; cmdAddDomain_Click checks the same mode again.
            Me.AddDomainButton.Visible = True
            Me.StripPanel.Visible = True
        Else
            Me.AddDomainButton.Visible = False
            Me.StripPanel.Visible = False
        End If
    End Sub
    Private Sub frmSystemInfo_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        ' While Processing is True the close is cancelled, so the form stays open until the work
        ' ends.
        If Processing Then
            Cancel = True
        End If
        eventArgs.Cancel = Cancel
    End Sub

    Private Sub frmSystemInfo_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
    End Sub
    Private Sub frmSystemInfo_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Cleanup on close is left to FormUnLoad.
        FormUnLoad()
    End Sub

    Private Sub lblBanner_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblBanner.Click
        'Opens a child page in the same .chm file.
        Dim s As String
        s = "hh.exe"
        Dim strpath As String = ""
        ' Starts the Windows HTML Help viewer on a page inside the compiled help file found under
        ' the program path; the part after "::" names the page and its anchor inside that file.
        System.Diagnostics.Process.Start(s, ProgramFilePath(strpath, False) & "\SELLETO.chm::/how-do-i/standard-reports/about-system-info-reports.html#Prerequisites")
    End Sub


#End Region

#Region " Tab Selection Changed "

    ''' <summary>
    ''' Runs on user tab changes and once from Load. It does nothing when no tab is selected, which
    ''' also covers a category that produced no tabs.
    ''' </summary>
    Private Sub tabMode_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tabMode.SelectedIndexChanged
        If Me.tabMode.SelectedTab Is Nothing Then
            Exit Sub
        End If
        Cursor.Current = Cursors.WaitCursor
        ReleaseCapture()

        SetTabSel(Me, ResourceCategoryName, False)

        ' Tab text has a leading space, so it is trimmed before comparing; for example " Printers"
        ' is stored as "Printers". The sub-tab control is hidden only when the tab really changes.
        If mSelected_NodeName <> VB.Trim(Me.tabMode.SelectedTab.Text) Then
            mSelected_NodeName = VB.Trim(Me.tabMode.SelectedTab.Text)
            tabSub.Visible = False
        End If

        ' Report data loads only when a tree node is selected; without one the caption and
        ' settings still change through SetTabSel.
        If Not tvwEnterprise.SelectedNode Is Nothing Then
            NodeClicked(Me, False, ReportDate, ReportStatus, False)
        End If

        Cursor.Current = Cursors.Default

    End Sub

#End Region

#Region " Other Events "

    Private Sub tvwEnterprise_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwEnterprise.MouseDown

        ' A right-click focuses the tree and shows the "Tv" variant of the shared context menu at
        ' the mouse position.
        If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then

            tvwEnterprise.Focus()
            SetContextMenuFor("Tv")
            Me.tvwEnterprise.ContextMenuStrip = Me.ContextMenu
            tvwEnterprise.ContextMenuStrip.Show(tvwEnterprise, New System.Drawing.Point(eventArgs.X, eventArgs.Y))

        End If

    End Sub

    Private Sub tvwEnterprise_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick

        ' Right-clicks are left to the MouseDown handler's context menu, so no data reload happens
        ' for them.
        If e.Button = System.Windows.Forms.MouseButtons.Right Then

            Exit Sub

        End If

        Dim ObjNode As System.Windows.Forms.TreeNode
        Cursor.Current = Cursors.WaitCursor
        ObjNode = e.Node
        ' The clicked node is made the selected node before NodeClicked runs, because
        ' NodeMouseClick can fire before the tree moves its own selection.
        tvwEnterprise.SelectedNode = ObjNode
        SetNodeSel(ObjNode)

        NodeClicked(Me, False, ReportDate, ReportStatus, False)

        'Checks available row is greater than zero or less.

        If Grd1.Rows.Count > 0 Then
            ' After loading, the status panel shows only when the grid has rows.
            Me.StatusLayoutPanel.Visible = True
        Else
            Me.StatusLayoutPanel.Visible = False
        End If


        Cursor.Current = Cursors.Default
    End Sub

#End Region

#Region " ToolBar Buttons "

    ''' <summary>
    ''' Builds a title such as "SystemInfo - Printers (host)", with the host part added only when a
    ''' tree node is selected. The host name is read from GObj_DataHandler after SetDomain_Host
    ''' runs.
    ''' </summary>
    Public Sub SetCaption()
        '------------------------------------------------------------------
        'Module Name    :   SetCaption
        'Calling Form   :   None
        'Parameters     :   None
        'Returns        :   None
        'Function       :   Sets The Caption Of The Resource Properties Window
        '------------------------------------------------------------------
        Dim SelectedTabText As String

        If tabMode.SelectedTab Is Nothing Then
            ' Falls back to the first tab when none is selected, so the title always has a tab
            ' name.
            tabMode.SelectedTab = tabMode.TabPages.Item(0)
        End If
        SelectedTabText = VB.Trim(tabMode.SelectedTab.Text)
        Me.Text = "SystemInfo" & " - " & SelectedTabText
        If Not tvwEnterprise.SelectedNode Is Nothing Then
            SetDomain_Host(tvwEnterprise, m_ResourceCategoryName)
            Me.Text = Me.Text & " (" & GObj_DataHandler.GStr_Host & ")"
        End If

    End Sub

    Private Sub tbrTools_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MnuPopupRefresh.Click, email.Click, export.Click, preview.Click, customize.Click, filter.Click, refreshex.Click, exportplus.Click, print.Click, printplus.Click, mnuRefreshDomain.Click, mnuRefreshData.Click, MnuPopupExport.Click, MnuPopupCustomize.Click, MnuPopupFilter.Click, MnuPopupRefreshDomain.Click, _tbrTools_Button2.Click, _tbrTools_Button4.Click, _tbrTools_Button6.Click, _tbrTools_Button8.Click, _tbrTools_Button10.Click, _tbrTools_Button12.Click, _tbrTools_Button14.Click, _tbrTools_Button16.Click, favorites.Click
        Dim Button As System.Windows.Forms.ToolStripItem = CType(eventSender, System.Windows.Forms.ToolStripItem)
        On Error GoTo ErrHandler
        Dim ObjNode As System.Windows.Forms.TreeNode
        Dim BLN_ActiveDirectorypath As String
        Dim BLN_hostDomain As String
        Dim FilterWindow As FilterForm
        Dim CustomizeWindow As CustomizeForm
        Dim objExprtParams As ExportSettingsInfo
        ' Dispatch is by item Name, so a toolbar button and a popup item with matching names run
        ' the same branch.
        Select Case Button.Name
            ' The tree-view refresh also updates the toolbar icons and the status panel from the
            ' new row count.
            Case "mnuRefreshDomain", "MnuPopupRefreshDomain"
                CommonForm = Me
                RefreshData(Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)
                Call DisableToolBarIcons(GObj_DataHandler.GStr_Resource, tbrTools, IIf(Grd1.Rows.Count > 0, True, False))
                If Grd1.Rows.Count > 0 Then
                    Me.StatusLayoutPanel.Visible = True
                Else
                    Me.StatusLayoutPanel.Visible = False
                End If
            ' Refreshes the data with no control source; the toolbar icons follow the row count
            ' but the status panel is left as it was.
            Case "mnuRefreshData", "MnuPopupRefresh"
                CommonForm = Me
                RefreshData(Keys.F5, AppConstants.SourceControl2.SourceControlNothing)
                Call DisableToolBarIcons(GObj_DataHandler.GStr_Resource, tbrTools, IIf(Grd1.Rows.Count > 0, True, False))

            Case "export", "MnuPopupExport"
                ' Domain path and host come back through GetDomainHost and are copied into the
                ' export settings alongside this form, the grid, the report date and the report
                ' name.
                GetDomainHost(tvwEnterprise, GObj_DataHandler.GStr_Resource, BLN_ActiveDirectorypath, BLN_hostDomain)
                objExprtParams = New ExportSettingsInfo
                objExprtParams.Grd = Me.Grd1
                objExprtParams.ParentForm = Me
                objExprtParams.DomainName = BLN_ActiveDirectorypath
                objExprtParams.ServerName = BLN_hostDomain
                objExprtParams.ReportGenerateDate = ReportDate
                objExprtParams.ApplicationDirectoryPath = CurrentPath("", True)
                objExprtParams.ReportName = ReportHeaderName

                ExportReportUsingReportServices(objExprtParams, ReportDBName, ReportViewerSQLQuery)
            Case "preview", "MnuPopupPreview", "print"
            Case "filter", _
                 "MnuPopupFilter"
                ' The filter dialog gets this form as its target and as its owner window, and is
                ' disposed as soon as it closes.
                FilterWindow = New FilterForm
                FilterWindow.objFormFilter = Me
                FilterWindow.ShowDialog(Me)
                FilterWindow.Dispose()
                FilterWindow = Nothing
            Case "customize", "MnuPopupCustomize"
                ' Same pattern as the filter dialog: shown modally with this form as target, then
                ' disposed.
                CustomizeWindow = New CustomizeForm
                CustomizeWindow.objFormCustomize = Me
                CustomizeWindow.ShowDialog()
                CustomizeWindow.Dispose()
                CustomizeWindow = Nothing
            Case "email"
                ' E-mail uses the same domain and host lookup as export, plus the viewer query,
                ' database name and report date.
                GetDomainHost(tvwEnterprise, GObj_DataHandler.GStr_Resource, BLN_ActiveDirectorypath, BLN_hostDomain)
                EmailReportViewerDataEXUpdated(Grd1, Me, Me.ReportViewerSQLQuery, ReportDBName, , BLN_ActiveDirectorypath, BLN_hostDomain, False, False, ReportDate)

        End Select
        Exit Sub

' Logs the error with this procedure's name, then Resume Next carries on at the statement after
' the failing one.
ErrHandler:
        WriteToLog(Err.Number, Err.Description, Module_Name, "tbrTools_ButtonClick")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds the tab set for one resource category. Each page's key and Tag are the lower-cased
    ''' title and its text is the title with a leading space, for example key "bios info" and text "
    ''' BIOS Info". The Item index after each Add must follow the add order, which holds because the
    ''' pages are cleared first.
    ''' </summary>
    Private Sub AddTabsForSystemInfoResourceCategory(ByVal categoryName As String, ByRef cTabMode As System.Windows.Forms.TabControl)
        On Error GoTo ErrHandler
        ' An empty category or a missing tab control leaves the tabs unchanged; a category not
        ' listed below leaves none at all.
        If Not ISEmpty(categoryName) And Not cTabMode Is Nothing Then
            cTabMode.TabPages.Clear()
            Select Case categoryName
                Case "NetworkConfigurations"

                    cTabMode.TabPages.Add(LCase("IP Configuration"), Space(1) & "IP Configuration")
                    cTabMode.TabPages.Item(0).Tag = LCase("IP Configuration")

                    cTabMode.TabPages.Add(LCase("Login Profiles"), Space(1) & "Login Profiles")
                    cTabMode.TabPages.Item(1).Tag = LCase("Login Profiles")

                    cTabMode.TabPages.Add(LCase("Network Adapters"), Space(1) & "Network Adapters")
                    cTabMode.TabPages.Item(2).Tag = LCase("Network Adapters")

                    cTabMode.TabPages.Add(LCase("Network Protocols"), Space(1) & "Network Protocols")
                    cTabMode.TabPages.Item(3).Tag = LCase("Network Protocols")

                Case "OSInfos"

                    cTabMode.TabPages.Add(LCase("Operating System Configuration"), Space(1) & "Operating System Configuration")
                    cTabMode.TabPages.Item(0).Tag = LCase("Operating System Configuration")

                    cTabMode.TabPages.Add(LCase("Hot Fixes"), Space(1) & "Hot Fixes")
                    cTabMode.TabPages.Item(1).Tag = LCase("Hot Fixes")
                Case "PrinterInfos"

                    cTabMode.TabPages.Add(LCase("Printers"), Space(1) & "Printers")
                    cTabMode.TabPages.Item(0).Tag = LCase("Printers")

                Case "HardwareInfos"

                    cTabMode.TabPages.Add(LCase("Summary"), Space(1) & "Summary")
                    cTabMode.TabPages.Item(0).Tag = LCase("Summary")

                    cTabMode.TabPages.Add(LCase("BIOS Info"), Space(1) & "BIOS Info")
                    cTabMode.TabPages.Item(1).Tag = LCase("BIOS Info")

                    cTabMode.TabPages.Add(LCase("Processors"), Space(1) & "Processors")
                    cTabMode.TabPages.Item(2).Tag = LCase("Processors")

                    cTabMode.TabPages.Add(LCase("Physical Memory"), Space(1) & "Physical Memory")
                    cTabMode.TabPages.Item(3).Tag = LCase("Physical Memory")

                    cTabMode.TabPages.Add(LCase("Disk Drives"), Space(1) & "Disk Drives")
                    cTabMode.TabPages.Item(4).Tag = LCase("Disk Drives")

                Case "IEConfigurations"
                    cTabMode.TabPages.Add(LCase("Summary"), Space(1) & "Summary")
                    cTabMode.TabPages.Item(0).Tag = LCase("Summary")

                Case "DisplayConfigurations"
                    cTabMode.TabPages.Add(LCase("Monitor Info"), Space(1) & "Monitor Info")
                    cTabMode.TabPages.Item(0).Tag = LCase("Monitor Info")

                    cTabMode.TabPages.Add(LCase("Video Adapter Info"), Space(1) & "Video Adapter Info")
                    cTabMode.TabPages.Item(1).Tag = LCase("Video Adapter Info")
                Case "ComputerStatusInfos"
                    cTabMode.TabPages.Add(LCase("Summary"), Space(1) & "Summary")
                    cTabMode.TabPages.Item(0).Tag = LCase("Summary")

                Case "EnvironmentInfos"
                    cTabMode.TabPages.Add(LCase("Summary"), Space(1) & "Summary")
                    cTabMode.TabPages.Item(0).Tag = LCase("Summary")


            End Select
        End If
        Exit Sub
' Logs and exits without resuming, so tabs added before the error stay.
ErrHandler:
        WriteToLog(Err.Number, Err.Description, Module_Name, "AddTabsForSystemInfoResourceCategory")
    End Sub

    ''' <summary>
    ''' Runs for every painted cell, so MergeSelectedRow is called once per column per cell; a grid
    ''' of 4 columns painting 30 cells makes 120 calls.
    ''' </summary>
    Private Sub Grd1_CellPainting(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles Grd1.CellPainting

        Dim HeaderCount As Integer
        HeaderCount = Grd1.ColumnCount - 1
        For i As Integer = 0 To HeaderCount Step 1
            MergeSelectedRow(eventSender, i, eventArgs)
        Next
        'Hide the status panel if no rows exist in the grid

        If Grd1.Rows.Count > 0 Then
            Me.StatusLayoutPanel.Visible = True
        Else
            Me.StatusLayoutPanel.Visible = False
        End If

        ' The last column fills the remaining width but never drops below 100 pixels.
        Grd1.Columns.Item(Grd1.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Grd1.Columns.Item(Grd1.Columns.Count - 1).MinimumWidth = 100


    End Sub

    Private Sub Grd1_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Grd1.MouseDown
        ' A right-click shows the "Grid" variant of the context menu, with customize, filter and
        ' export items, at the mouse position.
        If eventArgs.Button = System.Windows.Forms.MouseButtons.Right Then
            Grd1.Focus()
            SetContextMenuFor("Grid")
            Me.Grd1.ContextMenuStrip = Me.ContextMenu
            Grd1.ContextMenuStrip.Show(Grd1, New System.Drawing.Point(eventArgs.X, eventArgs.Y))
            Grd1.ContextMenuStrip.Close()
        End If
    End Sub

#End Region

#Region " TreeView Events "


    Private Sub tvwEnterprise_KeyDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown

        ' Enter on the tree acts as a left click on the selected node, so keyboard navigation
        ' loads the same data a mouse click does.
        If eventArgs.KeyData = Keys.Enter Then
            tvwEnterprise_NodeMouseClick(eventSender, New TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, MouseButtons.Left, 1, 0, 0))
        End If


    End Sub


#End Region

#Region " Search data "

    Private Sub find_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles find.Click
        ' Same search as pressing Enter in the find box, on the trimmed text.
        SearchData(txtFind.Text.Trim, Grd1)
    End Sub

#End Region

#Region "Clear Domain Profile"

    Private Sub ClearProfile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        ClearDomainProfile(False)
    End Sub

#End Region

#Region "Schedule Tasks"

    Private Sub mnuMenuScheduledTasks_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MnuPopupPowerExport.Click
        ' Shows the schedule window modally.
        frmSchedule.ShowDialog()
    End Sub

#End Region

#Region "Refresh Button Click Event"
    Private Sub RefreshButtonEX_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        CommonForm = Me
        ' Same tree-view refresh as the Refresh Domain menu item, without the toolbar icon and
        ' status panel updates.
        RefreshData(Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)

    End Sub

#End Region

#Region "Set Context Menu"

    ''' <summary>
    ''' set context menu properties based on context.
    ''' </summary>
    Public Sub SetContextMenuFor(ByVal AStr_Type As String, Optional ByVal x As Single = 0, Optional ByVal Y As Single = 0)

        'Purpose : Check the grid availability
        On Error Resume Next
        ' On Error Resume Next lets each remaining assignment run even if one fails, for example
        ' when no tree node is selected.
        Dim IsGridAvailable As Boolean = False
        Dim IsHeaderAvailable As Boolean = False

        ' Export needs at least one row; customize and filter only need column headers.
        IsGridAvailable = IIf(Grd1.RowCount >= 1, True, False)
        IsHeaderAvailable = IIf(Grd1.ColumnCount > 0, True, False)


        ' AStr_Type is "Main", "Tv" or "Grid". "Tv" shows Refresh and Refresh Domain, "Grid" shows
        ' Refresh, Customize, Filter and Export, and "Main" hides Refresh.
        Me.MnuPopupRefresh.Visible = IIf(AStr_Type <> "Main", True, False)

        ' Refresh is enabled only when the selected node's image key is "computers".
        Me.MnuPopupRefresh.Enabled = IIf(tvwEnterprise.SelectedNode.ImageKey = "computers", True, False)
        Me.MnuPopupSep1.Visible = IIf(AStr_Type <> "Main", True, False)

        Me.MnuPopupCustomize.Visible = IIf(AStr_Type = "Grid", True, False)
        Me.MnuPopupCustomize.Enabled = IsHeaderAvailable

        Me.MnuPopupFilter.Visible = IIf(AStr_Type = "Grid", True, False)
        Me.MnuPopupFilter.Enabled = IsHeaderAvailable

        Me.MnuPopupSep3.Visible = IIf(AStr_Type = "Grid", True, False)
        Me.MnuPopupExport.Visible = IIf(AStr_Type = "Grid", True, False)
        Me.MnuPopupExport.Enabled = IsGridAvailable
        Me.MnuPopupSep4.Visible = IIf(AStr_Type = "Grid", True, False)
        ' Refresh Domain and its separator appear for every type except "Grid".
        Me.MnuPopupRefreshDomain.Visible = IIf(AStr_Type = "Grid", False, True)
        Me.MnuPopupRefreshDomain.Enabled = IIf(AStr_Type = "Grid", False, True)
        Me.MnuPopupSep6.Visible = IIf(AStr_Type = "Grid", False, True)
    End Sub

#End Region

#Region " Add Domain to the Treeview "

    Private Sub cmdAddDomain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AddDomainButton.Click

        Try

            ' Only Active Directory enumeration adds domains; any other mode gets an information
            ' message and the tree is not refreshed.
            If SELLETOCommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then

                'Refresh if the Filter criteria changed
                Dim objCredential As Boolean
                ' Binding options are fetched with an empty argument before the tree refresh
                ' below.
                objCredential = ADConnectionManager.GetBindingOptions("")

                CommonForm = Me

                RefreshData(Keys.F5, AppConstants.SourceControl2.SourceControlTreeView)
            Else
                System.Windows.Forms.MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", SELLETOCommon.mGlob.PRODUCT_NAME, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If


            ' The status panel follows the grid's row count whichever branch ran.
            If Grd1.Rows.Count > 0 Then
                Me.StatusLayoutPanel.Visible = True
            Else
                Me.StatusLayoutPanel.Visible = False

            End If
        Catch ex As Exception
            ' Exceptions are logged with this procedure's name and not rethrown.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, Module_Name, "cmdAddDomain_Click")
        End Try
    End Sub

#End Region

End Class
End Namespace
