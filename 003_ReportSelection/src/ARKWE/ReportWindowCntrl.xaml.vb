' Hosts a WPF report pane with a domain tree on one side and a report list with filter, customize,
' export and email buttons. On first load, domain names are enumerated on a background task, using
' either the browser service or Active Directory depending on EnumerationMode, and the tree is
' then built on the UI thread. Selecting a node resolves the domain and host from the node headers
' and publishes them, with this control's tab and resource, to GObj_DataHandler. DomainTreeBuilder
' then loads the report into the shared ReportViews. The query and database captured by that load
' are what export and email use later, so a tree selection must come before those buttons mean
' anything.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports ReportSelection

Namespace ARKWE
''' <summary>
''' Code-behind for the report control. The handlers work through elements declared in the control's
''' XAML, such as EnterpriseTree, DisplayListView, BackPanel and the toolbar buttons.
''' </summary>
Public Class ReportWindowCntrl
    ''' <summary>
    ''' Module label that most handlers pass to WriteToLog, so log entries can be traced back to
    ''' this control.
    ''' </summary>
    Private _moduleName As String = "ReportWindowCntrl"
    ''' <summary>
    ''' Domain of the current tree selection. The selection handler writes it, and the saved filter
    ''' and custom view lookups match it against the DomainName column.
    ''' </summary>
    Private _Selected_Domain As String
    ''' <summary>
    ''' Report list item chosen outside this control. It is deselected at the end of a tree
    ''' selection that produced a report, so the owner must set it before the tree is used.
    ''' </summary>
    Private _Selected_Report As ListBoxItem
    ''' <summary>
    ''' Host of the current tree selection. An empty value means a domain-level selection, and the
    ''' [Host Name] condition is then left out of the lookups.
    ''' </summary>
    Private _Selected_Host As String

    Public Property Selected_Domain() As String
        Get
            Return _Selected_Domain
        End Get
        Set(ByVal Value As String)
            _Selected_Domain = Value
        End Set
    End Property

    Public Property Selected_Report() As ListBoxItem
        Get
            Return _Selected_Report
        End Get
        Set(ByVal Value As ListBoxItem)
            _Selected_Report = Value
        End Set
    End Property

    Public Property Selected_Host() As String
        Get
            Return _Selected_Host
        End Get
        Set(ByVal Value As String)
            _Selected_Host = Value
        End Set
    End Property
    Public IsDomainOnly As Boolean = False
    ''' <summary>
    ''' Resource key copied into GObj_DataHandler.GStr_Resource before each report load. Through
    ''' that global it also decides which branch GetDomainHostInformation takes and whether
    ''' expanding a domain loads computers.
    ''' </summary>
    Private _ResourceName As String = String.Empty
    Public Property ResourceName() As String
        Get
            Return _ResourceName
        End Get
        Set(ByVal Value As String)
            _ResourceName = Value
        End Set
    End Property
    ''' <summary>
    ''' Public field that also backs SelectedView, so both names reach the same list view object.
    ''' </summary>
    Public _lstView As ListView
    Public Property SelectedView() As ListView
        Get
            Return _lstView
        End Get
        Set(ByVal Value As ListView)
            _lstView = Value
        End Set
    End Property

    ''' <summary>
    ''' SQL text of the report currently shown. It is recaptured from DomainTreeBuilder after each
    ''' load, filter or customize, and passed on by export and email.
    ''' </summary>
    Private _Selected_ReportQuery As String
    Public Property Selected_ReportQuery() As String
        Get
            Return _Selected_ReportQuery
        End Get
        Set(ByVal Value As String)
            _Selected_ReportQuery = Value
        End Set
    End Property

    ''' <summary>
    ''' Database name paired with Selected_ReportQuery. It is captured at the same points and used
    ''' by the same callers.
    ''' </summary>
    Private _Selected_ReportDB As String
    Public Property Selected_ReportDB() As String
        Get
            Return _Selected_ReportDB
        End Get
        Set(ByVal Value As String)
            _Selected_ReportDB = Value
        End Set
    End Property

    ''' <summary>
    ''' Copied into GStr_Tab before each load. Export and email use GStr_Tab as the report name, and
    ''' the saved filter lookups compare it with the STab column.
    ''' </summary>
    Private _TabName As String
    Public Property TabName() As String
        Get
            Return _TabName
        End Get
        Set(ByVal Value As String)
            _TabName = Value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the shape of the tree. False builds plain domain leaves. True builds expandable
    ''' domain nodes and shows the scan menu.
    ''' </summary>
    Private _IsServerReport As Boolean = False
    Public Property IsServerReport() As Boolean
        Get
            Return _IsServerReport
        End Get
        Set(ByVal Value As Boolean)
            _IsServerReport = Value
        End Set
    End Property
    Private _ReportName As String
    Public Property ReportName() As String
        Get
            Return _ReportName
        End Get
        Set(ByVal Value As String)
            _ReportName = Value
        End Set
    End Property
    ''' <summary>
    ''' Set once the first Loaded event has started domain enumeration. Later Loaded events only
    ''' rebind the shared report views.
    ''' </summary>
    Public blnFrmLoaded As Boolean = False

    ''' <summary>
    ''' Shared by every instance of the control, so it holds the node last selected in whichever
    ''' instance raised SelectedItemChanged.
    ''' </summary>
    Public Shared tempTreeItem As TreeViewItem
    ''' <summary>
    ''' Header and direction of the last column sort. A repeat click on this header flips the
    ''' direction instead of restarting at ascending.
    ''' </summary>
    Dim _sortCol As GridViewColumnHeader = Nothing
    Dim _sortDir As ListSortDirection = ListSortDirection.Ascending
    ''' <summary>
    ''' Profile name handed to ApplyScanProfileToTree1 when a scan profile is applied from the scan
    ''' menu.
    ''' </summary>
    Public ScanProfileName As String

    ''' <summary>
    ''' Builds the domain tree on the first load and only rebinds on later loads. The enumeration
    ''' method comes from EnumerationMode, and the node layout comes from IsServerReport.
    ''' </summary>
    Private Sub ReportWindowCntrl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' WPF can raise Loaded again when the control re-enters the visual tree. The flag keeps
        ' the expensive domain enumeration to the first occurrence.
        If blnFrmLoaded = False Then
            Dim ListOfDomains As New Dictionary(Of String, Boolean)
            Dim DomainList As New List(Of String)
            Try
                If GObj_DataHandler.GStr_Resource = "" And GObj_DataHandler.GStr_Tab = "" Then
                End If
                ' Enumeration runs on a thread-pool task that fills DomainList. The list is read
                ' only in the continuation, after the task has finished.
                Dim tRefresh As Task
                ' Report kind picks the builder. Domain-only leaves are built here, while the Else
                ' branch builds expandable host nodes and shows the scan menu.
                If Not IsServerReport = True Then
                    ScanMenu.Visibility = Visibility.Hidden
                    ' The refresh button is hidden in browser-service mode because
                    ' btnDomainRefresh_Click only does work in Active Directory mode.
                    If ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                        DomainRefreshButton.Visibility = Visibility.Hidden
                        tRefresh = Task.Factory.StartNew(Sub()
                                                             DomainTreeBuilder.GetDomainsForBrowserService(DomainList, "computers", False)
                                                         End Sub)
                        ' ContinueWith runs whether the task completed or faulted. A failed
                        ' enumeration can leave DomainList empty, and the fill method then returns
                        ' without clearing the tree.
                        tRefresh.ContinueWith(Sub()
                                                  ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService
                                                  ' Tree items belong to the UI thread, so the fill is
                                                  ' queued through the Dispatcher rather than run on
                                                  ' the continuation's pool thread.
                                                  Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                           FillTreeViewNodesForDomains(DomainList, ListOfDomains)
                                                                                           EnterpriseTree.Visibility = Visibility.Visible
                                                                                       End Sub))
                                              End Sub)
                    ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                        DomainRefreshButton.Visibility = Visibility.Visible
                        tRefresh = Task.Factory.StartNew(Sub()
                                                             DomainTreeBuilder.GetDomainsAD(DomainList, "computers", False)
                                                         End Sub)
                        tRefresh.ContinueWith(Sub()
                                                  ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
                                                  Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                           FillTreeViewNodesForDomains(DomainList, ListOfDomains)
                                                                                           EnterpriseTree.Visibility = Visibility.Visible
                                                                                       End Sub))
                                              End Sub)
                    End If
                Else
                    ScanMenu.Visibility = Visibility.Visible
                    If ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                        DomainRefreshButton.Visibility = Visibility.Hidden
                        tRefresh = Task.Factory.StartNew(Sub()
                                                             DomainTreeBuilder.GetDomainsForBrowserService(DomainList, "computers", False)
                                                         End Sub)
                        tRefresh.ContinueWith(Sub()
                                                  ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService
                                                  Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                           FillTreeViewNodesForHosts(DomainList, ListOfDomains)
                                                                                           EnterpriseTree.Visibility = Visibility.Visible
                                                                                       End Sub))
                                              End Sub)
                    ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                        DomainRefreshButton.Visibility = Visibility.Visible
                        tRefresh = Task.Factory.StartNew(Sub()
                                                             DomainTreeBuilder.GetDomainsAD(DomainList, "computers", False)
                                                         End Sub)
                        tRefresh.ContinueWith(Sub()
                                                  ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
                                                  Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                           FillTreeViewNodesForHosts(DomainList, ListOfDomains)
                                                                                           EnterpriseTree.Visibility = Visibility.Visible
                                                                                       End Sub))
                                              End Sub)
                    End If
                End If
                ' Set before the background enumeration completes, so a second Loaded during that
                ' time takes the rebind path and starts no new task. If EnumerationMode is neither
                ' value, no task starts and the tree stays unfilled.
                blnFrmLoaded = True

            Catch ex As Exception
                ' Only the synchronous setup is covered by this Catch. An exception raised inside
                ' the background enumeration does not reach it.
                ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "ReportWindowCntrl_Loaded")
            End Try
        Else
            ' Later loads hand this control and its current selections to DomainTreeBuilder. They
            ' also point the shared ReportViews at this instance's list and grid, so report output
            ' lands in this control again.
            DomainTreeBuilder.SetDataHandler(Me, ResourceName, SelectedView, Selected_Report)
            ReportViews.lstView = DisplayListView
            ReportViews.grdView = ReportGridView
            ReportViews.lstView.Visibility = Visibility.Visible
        End If
    End Sub
    Private Sub mnuOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Exports the current report. Domain and host are read back from the selected tree node, while
    ''' the query and database are the values captured at the last load, filter or customize.
    ''' </summary>
    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ExportSettingsInfo As New ARKWECommon.ExportSettingsInfo
        Dim Domainname As String = String.Empty
        Dim HostName As String = String.Empty
        Try
            ' Domainname and HostName are filled by reference. They stay empty when the tree is
            ' Nothing.
            GetDomainHostInformation(EnterpriseTree, GObj_DataHandler.GStr_Resource, Domainname, HostName)
            ExportSettingsInfo.DomainName = Domainname
            ExportSettingsInfo.ServerName = HostName
            ExportSettingsInfo.ReportGenerateDate = DomainTreeBuilder.ReportDate
            ExportSettingsInfo.ApplicationDirectoryPath = ARKWECommon.mGlob.CurrentPath("", True)
            ExportSettingsInfo.ReportName = GObj_DataHandler.GStr_Tab
            DomainTreeBuilder.ExportReportUsingReportServices(ExportSettingsInfo, Selected_ReportDB, Selected_ReportQuery)
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "btnExport_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the filter dialog modally, then uses BuiltinReportForm.CollectedRecordCount to decide
    ''' whether the filtered report has any rows.
    ''' </summary>
    Private Sub btnFilter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim frm As New FilterForm
        Try
            frm.ShowDialog()
            frm.Dispose()
            frm = Nothing
            ' Rows remain, so the list is shown and the query and database are recaptured, which
            ' makes export and email use the filtered query.
            If BuiltinReportForm.CollectedRecordCount > 0 Then
                ReportViews.lstView = DisplayListView
                SelectedView = ReportViews.lstView
                Selected_ReportQuery = DomainTreeBuilder.ReportViewerSQLQuery
                Selected_ReportDB = DomainTreeBuilder.ReportDBName
                ToolbarVisibility()
                ReportViews.lstView.Visibility = Windows.Visibility.Visible
                BackPanel.Visibility = Visibility.Collapsed
                ' Coral marks an active filter. Setting the background to Nothing returns the
                ' button to its default look.
                If FilterForm.blnFilterApplied = True Then
                    Dim i As System.Windows.Media.SolidColorBrush
                    Dim brushConverter As New System.Windows.Media.BrushConverter()
                    ' BrushConverter turns the colour name into a SolidColorBrush. The same three
                    ' steps recur wherever a button is highlighted.
                    i = brushConverter.ConvertFromString("Coral")
                    FilterButton.Background = DirectCast(i, Brush)
                Else
                    FilterButton.Background = Nothing
                End If
            Else
                ' No rows, so BackPanel replaces the list. The filter button stays enabled only
                ' while a filter is applied, letting the user change the filter that emptied the
                ' list. Customize, export and email have nothing to act on and are disabled.
                DisplayListView.Visibility = Visibility.Collapsed
                BackPanel.Visibility = Visibility.Visible
                If FilterForm.blnFilterApplied = False Then
                    FilterButton.IsEnabled = False
                    FilterButton.Background = Nothing
                Else
                    FilterButton.IsEnabled = True
                    Dim i As System.Windows.Media.SolidColorBrush
                    Dim brushConverter As New System.Windows.Media.BrushConverter()
                    i = brushConverter.ConvertFromString("Coral")
                    FilterButton.Background = DirectCast(i, Brush)
                End If
                CustomizeButton.IsEnabled = False
                ExportButton.IsEnabled = False
                EmailButton.IsEnabled = False
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "btnFilter_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the customize dialog, then puts the list held by ReportViews into DisplayListView. It
    ''' recaptures the query and database so later export and email match the view left by the
    ''' dialog.
    ''' </summary>
    Private Sub btnCustomize_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            CustomizeForm.ShowDialog()
            CustomizeForm = Nothing
            DisplayListView = New System.Windows.Controls.ListView()
            DisplayListView = ReportViews.lstView
            DisplayListView.Visibility = Visibility.Visible
            Selected_ReportQuery = DomainTreeBuilder.ReportViewerSQLQuery
            Selected_ReportDB = DomainTreeBuilder.ReportDBName

            ' Coral marks a customized view. This matches the highlight the selection handler
            ' gives the button when a saved custom view exists.
            If CustomizeForm.ViewCustomized = True Then
                Dim i As System.Windows.Media.SolidColorBrush
                Dim brushConverter As New System.Windows.Media.BrushConverter()
                i = brushConverter.ConvertFromString("Coral")
                CustomizeButton.Background = DirectCast(i, Brush)
            Else
                CustomizeButton.Background = Nothing
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "btnCustomize_Click")
        End Try
    End Sub

    Private Sub tvwEnterprise_Selected(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ParentDomainItem.Selected

    End Sub

    ''' <summary>
    ''' Emails the current report. Domain and host are resolved the same way as for export, the
    ''' report name comes from GStr_Tab, and the captured query, database and report date are passed
    ''' to DomainTreeBuilder.
    ''' </summary>
    Private Sub btnEmail_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim Domainname As String = String.Empty
        Dim HostName As String = String.Empty
        Try
            GetDomainHostInformation(EnterpriseTree, GObj_DataHandler.GStr_Resource, Domainname, HostName)
            ReportName = GObj_DataHandler.GStr_Tab
            DomainTreeBuilder.EmailReportViewerDataUpdated(Me, Selected_ReportQuery,
                                                              Selected_ReportDB, "", Domainname, HostName, False, False, DomainTreeBuilder.ReportDate)
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "btnEmail_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Only in Active Directory mode, re-reads the binding options and asks DomainTreeBuilder to
    ''' refresh the tree. Other enumeration modes get an information box and nothing is refreshed.
    ''' </summary>
    Private Sub btnDomainRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                Dim strUsername As String = ""
                Dim isCanceled As Boolean = False
                ARKWECommon.ADConnectionManager.GetBindingOptions(strUsername, isCanceled, Nothing)
                DomainTreeBuilder.RefreshData1(116, AppConstants.SourceControl2.SourceControlTreeView)
            Else
                System.Windows.MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", ARKWECommon.mGlob.PRODUCT_NAME, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, _moduleName, "cmdAddDomain_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the children of the first root item with one leaf node per domain name. Each node
    ''' is headed by an icon and a TextBlock, which the selection handler and HeaderText read back
    ''' later. The root item must be a TreeViewItem, because that cast runs before the Try and a
    ''' failure leaves the method unlogged.
    ''' </summary>
    Public Sub FillTreeViewNodesForDomains(ByVal lstDomains As List(Of String), ByVal Domainlst As Dictionary(Of String, Boolean))
        Dim domainNode As TreeViewItem = Nothing
        Dim ComputerNode As TreeViewItem = Nothing
        Dim parent As TreeViewItem = CType(EnterpriseTree.Items(0), TreeViewItem)
        Try
            ' An empty list returns before Clear, so an empty or failed enumeration keeps whatever
            ' domain nodes the tree already shows.
            If lstDomains.Count = 0 Then Return

            parent.Items.Clear()

            For Each sdomainname As String In lstDomains
                ' Header layout is a horizontal StackPanel with the image first and the TextBlock
                ' last. Code that reads headers takes the last TextBlock as the node text, so
                ' adding another TextBlock after the name would change what it reads.
                Dim stackpanel As New StackPanel()
                stackpanel.Orientation = Orientation.Horizontal
                stackpanel.Height = 15
                stackpanel.Width = 150
                Dim displayName As New TextBlock()
                Dim tmpImgSrc As New BitmapImage
                tmpImgSrc.UriSource = New Uri("/Image/domain.png", UriKind.Relative)
                Dim img1 As New Image()
                img1.Source = New BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                img1.Height = 15
                stackpanel.Children.Add(img1)
                displayName.Text = sdomainname
                stackpanel.Children.Add(displayName)
                domainNode = New TreeViewItem()

                ComputerNode = New TreeViewItem()
                domainNode.Header = stackpanel
                domainNode.Visibility = Windows.Visibility.Visible
                ' The "Domain" tag is what the selection handler, mnuRefreshData_Click's logic and
                ' ParentDomain_Expanded test to recognise a domain node.
                domainNode.Tag = "Domain"
                domainNode.Margin = New Thickness(3)
                parent.Items.Add(domainNode)
                stackpanel = Nothing
            Next

        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, "", "FillTreeViewNodesForDomains")
        End Try
    End Sub
    Private Sub GetComputers(ByVal e As Object, ByVal o As RoutedEventArgs)
        Dim displayName As New TextBlock()
        Dim stackpanel As New StackPanel()
        Dim Domain As String = ""
        Dim Host As String = ""
        Try

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds the same domain nodes as FillTreeViewNodesForDomains but gives each one a placeholder
    ''' child. WPF then draws an expander, and opening a domain can load its computers.
    ''' </summary>
    Public Sub FillTreeViewNodesForHosts(ByVal lstDomains As List(Of String), ByVal Domainlst As Dictionary(Of String, Boolean))
        Dim domainNode As TreeViewItem = Nothing
        Dim ComputerNode As TreeViewItem = Nothing
        Dim parent As TreeViewItem = CType(EnterpriseTree.Items(0), TreeViewItem)
        Dim ComputerList As New List(Of String)
        Try
            If lstDomains.Count = 0 Then Return
            ' Removing before adding keeps a single GetComputers registration on the tree's
            ' Expanded route, however often the tree is refilled. Delegates for the same method on
            ' the same instance compare equal, so the removal matches the earlier registration.
            EnterpriseTree.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf GetComputers))
            EnterpriseTree.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf GetComputers))
            parent.Items.Clear()

            For Each sdomainname As String In lstDomains
                Dim stackpanel As New StackPanel()
                stackpanel.Orientation = Orientation.Horizontal
                stackpanel.Height = 15
                stackpanel.Width = 150
                Dim displayName As New TextBlock()
                Dim tmpImgSrc As New BitmapImage
                tmpImgSrc.UriSource = New Uri("/Image/domain.png", UriKind.Relative)
                Dim img1 As New Image()
                img1.Source = New BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                img1.Height = 15
                stackpanel.Children.Add(img1)
                displayName.Text = sdomainname
                stackpanel.Children.Add(displayName)
                domainNode = New TreeViewItem()

                ComputerNode = New TreeViewItem()
                domainNode.Header = stackpanel

                domainNode.Visibility = Windows.Visibility.Visible
                domainNode.Tag = "Domain"
                ' This empty item only makes the node expandable. ParentDomain_Expanded clears a
                ' domain's children before filling in computer nodes.
                domainNode.Items.Add(ComputerNode)
                domainNode.Margin = New Thickness(3)
                parent.Items.Add(domainNode)
                stackpanel = Nothing
            Next
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "FillTreeViewNodesForDomains")
        End Try
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal. For
    ''' example, a'b becomes a''b, which the database reads back as a'b.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Returns the text of the last TextBlock in a node's StackPanel header.
    ''' </summary>
    Private Shared Function HeaderText(ByVal node As TreeViewItem) As String
        Dim text As String = String.Empty
        ' Throws InvalidCastException when the header is not a StackPanel. With no TextBlock among
        ' the children, the result is the empty string.
        For Each child In CType(node.Header, StackPanel).Children
            If TypeOf child Is TextBlock Then text = CType(child, TextBlock).Text
        Next
        Return text
    End Function

    ''' <summary>
    ''' Runs on every tree selection. It resolves domain and host from node headers according to the
    ''' node's Tag, then loads the report through NodeClicked1 and recaptures the query and
    ''' database. Last, it colours the filter and customize buttons when saved rows exist for this
    ''' domain, host, tab and resource.
    ''' </summary>
    Private Sub tvwEnterprise_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles EnterpriseTree.SelectedItemChanged
        Dim Domain As String = String.Empty
        Dim displayName As New TextBlock()
        Dim stackpanel As New StackPanel()
        Dim stackpanel1 As New StackPanel()
        Dim Domainname As String = String.Empty
        Dim Host As String = String.Empty
        Dim HostName As String = String.Empty
        Try
            Dim tempTree As TreeViewItem = e.NewValue
            Dim ExpanderHeaderItem As TreeViewItem
            Dim ExpderItem As TreeViewItem
            Dim icount As Integer = 0
            If EnterpriseTree.Items.Count >= 0 Then

                ' The selected item must be a TreeViewItem whose header is a StackPanel. Anything
                ' else throws, and the Catch only logs it.
                tempTreeItem = EnterpriseTree.SelectedItem

                ' Tags DC, Servers and WKC mark host nodes. Their domain is read from the
                ' grandparent, so such nodes must sit two levels below their domain node, under a
                ' grouping node.
                If tempTreeItem.Tag = "DC" Or tempTreeItem.Tag = "Servers" Or tempTreeItem.Tag = "WKC" Then 'Only for host

                    stackpanel = CType(tempTreeItem.Header, StackPanel)
                    For Each item In stackpanel.Children
                        If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                            displayName = CType(item, TextBlock)
                            ' A header reading Domain Controllers is treated as a grouping node
                            ' rather than a host, and the handler stops without loading a report.
                            If displayName.Text <> "Domain Controllers" Then
                                HostName = displayName.Text
                                Selected_Host = HostName
                            Else
                                Exit Sub
                            End If
                            If Domainname = "Domains" Then
                                Exit Sub
                            End If
                        End If
                    Next

                    ExpderItem = tempTreeItem.Parent
                    ' When the parent node is itself selected, the handler stops here before any
                    ' report is loaded.
                    If ExpderItem.IsSelected = True Then Exit Sub
                    ExpanderHeaderItem = ExpderItem.Parent
                    stackpanel1 = CType(ExpanderHeaderItem.Header, StackPanel)
                    For Each item In stackpanel1.Children
                        If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                            displayName = CType(item, TextBlock)
                            Domainname = displayName.Text
                            Selected_Domain = Domainname
                            If Domainname = "Domains" Then
                                Exit Sub
                            End If
                        End If
                    Next
                ElseIf tempTreeItem.Tag = "Domain" Then
                    Selected_Host = String.Empty
                    stackpanel = CType(tempTreeItem.Header, StackPanel)
                    For Each item In stackpanel.Children
                        If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                            displayName = CType(item, TextBlock)
                            Domainname = displayName.Text
                            Selected_Domain = Domainname
                            If Domainname = "Domains" Then
                                Exit Sub
                            End If
                        End If
                    Next
                Else
                    stackpanel = CType(tempTreeItem.Header, StackPanel)
                    For Each item In stackpanel.Children
                        If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                            displayName = CType(item, TextBlock)
                            HostName = displayName.Text
                            GObj_DataHandler.GStr_Host = displayName.Text
                            tempTreeItem.IsSelected = True
                            Selected_Host = GObj_DataHandler.GStr_Host
                            If Domainname = "Domains" Then
                                Exit Sub
                            End If
                        End If
                    Next
                    ExpderItem = tempTreeItem.Parent
                    ExpderItem.IsSelected = False
                    ExpanderHeaderItem = ExpderItem.Parent
                    stackpanel1 = CType(ExpanderHeaderItem.Header, StackPanel)
                    For Each item In stackpanel1.Children
                        If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                            displayName = CType(item, TextBlock)
                            Domainname = displayName.Text
                            GObj_DataHandler.GStr_Domain = displayName.Text
                            GObj_DataHandler.GstrCustomDomainName = displayName.Text
                            Selected_Domain = GObj_DataHandler.GStr_Domain
                            If Domainname = "Domains" Then
                                Exit Sub
                            End If
                        End If
                    Next
                End If
            End If


            ' o and Domain start empty and are passed to NodeClicked1 with the resolved names. An
            ' empty Domain afterwards is treated as a report that was not generated.
            Dim o As Object = Nothing
            ' This control's resource, tab and views are published just before the load, so the
            ' shared state reflects this instance rather than another report control.
            GObj_DataHandler.GStr_Resource = ResourceName
            GObj_DataHandler.GStr_Tab = TabName
            ReportViews.lstView = DisplayListView
            ReportViews.grdView = ReportGridView
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            ReportViews.lstView.Visibility = Visibility.Visible
            BackPanel.Visibility = Visibility.Collapsed
            DomainTreeBuilder.NodeClicked1(o, False, Domain, Host, False, Domainname, HostName)
            ' Failure path: the list is hidden behind BackPanel, and the filter and customize
            ' highlights keep their previous state because the lookups below are skipped.
            If String.IsNullOrWhiteSpace(Domain) Then
                ARKWECommon.mGlob.WriteToLog(Err.Number, "Report not generated", _moduleName, "tvwEnterprise_SelectedItemChanged")
                ReportViews.lstView.Visibility = Visibility.Collapsed
                BackPanel.Visibility = Visibility.Visible
                Exit Sub
            End If

            Selected_ReportQuery = DomainTreeBuilder.ReportViewerSQLQuery
            Selected_ReportDB = DomainTreeBuilder.ReportDBName

            Dim sQueryAll As String = String.Empty
            ' Saved filters live in tblFilter for the MDB back end, and in a table prefixed with
            ' GetSQLTablesName for the SQL back end. Custom views follow the same split below.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                sQueryAll = "Select * from [" & "tblFilter" & "]"
            ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                sQueryAll = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & "InfotblFilter" & "]"
            End If

            Dim sQueryFiltered As String = String.Empty
            ' The host condition is added only for host selections. For domain CORP, tab T,
            ' resource R and no host, the predicate is DomainName='CORP' AND STab='T' AND
            ' Rlevel='R'. With host PC1, [Host Name]='PC1' is inserted after the domain condition.
            If String.IsNullOrWhiteSpace(Selected_Host) Then
                sQueryFiltered = sQueryAll & "where DomainName='" & SqlText(Selected_Domain) & "' " & "AND STab ='" & SqlText(GObj_DataHandler.GStr_Tab) & "'AND Rlevel = '" & SqlText(GObj_DataHandler.GStr_Resource) & "'"
            Else
                sQueryFiltered = sQueryAll & "where DomainName='" & SqlText(Selected_Domain) & "' " & "AND [Host Name]='" & SqlText(Selected_Host) & "' and STab ='" & SqlText(GObj_DataHandler.GStr_Tab) & "'AND Rlevel = '" & SqlText(GObj_DataHandler.GStr_Resource) & "'"
            End If

            ' HasData gets the SQL database name for the SQL back end and the local data file path
            ' otherwise. A True result means a saved filter matches, and the button turns coral.
            If mGlob.HasData(sQueryFiltered, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL, ARKWECommon.ADConnectionManager.GetSQLDBName, ARKWECommon.mGlob.CurrentPath("ARKInfo.src", True))) = True Then
                Dim i As System.Windows.Media.SolidColorBrush
                Dim brushConverter As New System.Windows.Media.BrushConverter()
                i = brushConverter.ConvertFromString("Coral")
                FilterButton.Background = DirectCast(i, Brush)
            Else
                FilterButton.Background = Nothing
            End If

            sQueryAll = String.Empty
            If ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB Then
                sQueryAll = "Select * from [" & "tblCustomView" & "]"
            ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                sQueryAll = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & "InfotblCustomView" & "]"
            End If

            sQueryFiltered = String.Empty

            ' Custom views are matched with the same domain, host, tab and resource predicate as
            ' filters.
            If String.IsNullOrWhiteSpace(Selected_Host) Then
                sQueryFiltered = sQueryAll & "where DomainName='" & SqlText(Selected_Domain) & "' " & "AND STab ='" & SqlText(GObj_DataHandler.GStr_Tab) & "'" & " AND RLevel = '" & SqlText(GObj_DataHandler.GStr_Resource) & "'"
            Else
                sQueryFiltered = sQueryAll & "where DomainName='" & SqlText(Selected_Domain) & "' " & "AND [Host Name]='" & SqlText(Selected_Host) & "' and STab ='" & SqlText(GObj_DataHandler.GStr_Tab) & "'AND RLevel = '" & SqlText(GObj_DataHandler.GStr_Resource) & "'"
            End If
            If mGlob.HasData(sQueryFiltered, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL, ARKWECommon.ADConnectionManager.GetSQLDBName, ARKWECommon.mGlob.CurrentPath("ARKInfo.src", True))) = True Then
                Dim i As System.Windows.Media.SolidColorBrush
                Dim brushConverter As New System.Windows.Media.BrushConverter()
                i = brushConverter.ConvertFromString("Coral")
                CustomizeButton.Background = DirectCast(i, Brush)
            Else
                CustomizeButton.Background = Nothing
            End If
            ' Rows present, so the toolbar is enabled and this list is recorded as both
            ' SelectedView and ReportViews.Selected_listView.
            If ReportViews.lstView.Items.Count > 0 Then
                SelectedView = ReportViews.lstView
                ReportViews.Selected_listView = ReportViews.lstView
                ToolbarVisibility()
            Else

                ' Empty report: the filter button stays usable only if it was highlighted above,
                ' meaning a saved filter exists and may be what emptied the list. Export and email
                ' are disabled.
                ReportViews.lstView.Visibility = Visibility.Collapsed
                BackPanel.Visibility = Visibility.Visible
                If FilterButton.Background Is Nothing Then
                    FilterButton.IsEnabled = False
                Else
                    FilterButton.IsEnabled = True
                End If
                ExportButton.IsEnabled = False
                EmailButton.IsEnabled = False
            End If
            ' Selected_Report must have been set by the owner. If it is Nothing, the
            ' NullReferenceException lands in the Catch and is only logged.
            Selected_Report.IsSelected = False
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "tvwEnterprise_SelectedItemChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Sorts the list when a column header is clicked. A new column starts ascending and repeated
    ''' clicks on the same column alternate, so clicking Name, Name, Size gives Name ascending, then
    ''' Name descending, then Size ascending.
    ''' </summary>
    Private Sub GridViewColumnHeaderClickedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
        Dim direction As ListSortDirection
        Try
            ' Padding-role headers fill the space to the right of the last column and are ignored.
            If Not headerClicked Is Nothing AndAlso headerClicked.Role <> GridViewColumnHeaderRole.Padding Then
                If headerClicked IsNot _sortCol Then
                    direction = ListSortDirection.Ascending
                ElseIf _sortDir = ListSortDirection.Ascending Then
                    direction = ListSortDirection.Descending
                Else
                    direction = ListSortDirection.Ascending
                End If
                ' The header text becomes the sort property path, so it must equal a property name
                ' on the bound items for the sort to take effect.
                Dim header As String = TryCast(headerClicked.Column.Header, String)
                Sort(header, direction)
                _sortCol = headerClicked
                _sortDir = direction
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "GridViewColumnHeaderClickedHandler")
        End Try
    End Sub
    ''' <summary>
    ''' Replaces any existing sort on the default view of DisplayListView.ItemsSource with a single
    ''' key and refreshes it. The default view is shared for that source, so other controls bound to
    ''' the same collection show the same order.
    ''' </summary>
    Private Sub Sort(ByVal sortBy As String, ByVal direction As ListSortDirection)
        Try

            Dim dataView As ComponentModel.ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(DisplayListView.ItemsSource)
            dataView.SortDescriptions.Clear()
            Dim _sortdesc As New System.ComponentModel.SortDescription(sortBy, direction)
            dataView.SortDescriptions.Add(_sortdesc)
            dataView.Refresh()
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "Sort")
        End Try
    End Sub
    ''' <summary>
    ''' Derives domain and host for export and email from the selected node, using a rule chosen by
    ''' the resource string. Results go out through the ByRef parameters, which are left untouched
    ''' when the tree is Nothing. On any error the handler logs and returns with whatever had
    ''' already been assigned.
    ''' </summary>
    Public Sub GetDomainHostInformation(ByRef ATree As System.Windows.Controls.TreeView, ByRef AStr_Resource As String, ByRef strDomainName As String, ByRef strHostName As String)
        On Error GoTo ErrHandler

        If ATree Is Nothing = True Then
            Exit Sub
        Else
            Dim stackpanel As New StackPanel()
            Dim displayName As New TextBlock()
            Dim Domainname As String = String.Empty
            With ATree
                ' The Registrys branch reads late-bound Text, Name and ImageKey members of the
                ' selected item. For a greencomputer item with Text CORP\PC1, the host is PC1.
                ' With Name xCORP\PC1, the backslash is at position 6, so Mid(Name, 2, 4) gives
                ' CORP.
                If AStr_Resource = "Registrys" Then
                    strDomainName = .SelectedItem.Text
                    strHostName = ""
                    If .SelectedItem.Name = "" And .SelectedItem.ImageKey = "computers" Then
                        strDomainName = .SelectedItem.Text
                        strHostName = ""
                    ElseIf .SelectedItem.ImageKey = "greencomputer" Then
                        strHostName = IIf(InStr(.SelectedItem.Text, "\") = 0, .SelectedItem.Text, Mid(.SelectedItem.Text, InStr(.SelectedItem.Text, "\") + 1))
                        strDomainName = Mid(.SelectedItem.Name, 2, InStr(.SelectedItem.Name, "\") - 2)
                    End If
                ElseIf AStr_Resource = "Domains" Or AStr_Resource = "EnvironmentInfos" Then
                    If .Items.Count >= 0 Then
                        Dim ExpanderHeaderItem As TreeViewItem = CType(.SelectedItem, TreeViewItem)
                        stackpanel = CType(ExpanderHeaderItem.Header, StackPanel)
                        For Each item In stackpanel.Children
                            If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                                displayName = CType(item, TextBlock)
                                Domainname = displayName.Text
                            End If
                        Next
                    End If
                    strDomainName = Domainname
                    strHostName = ""
                ElseIf AStr_Resource = "Policies" Then
                    strDomainName = ""
                    strHostName = HeaderText(CType(.SelectedItem, TreeViewItem))
                Else
                    Dim sNodeText As String = HeaderText(CType(.SelectedItem, TreeViewItem))
                    strHostName = IIf(InStr(sNodeText, "\") = 0, sNodeText, Mid(sNodeText, InStr(sNodeText, "\") + 1))
                    strDomainName = ""
                End If
            End With
        End If
        Exit Sub
ErrHandler:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomain_Host")
    End Sub
    ''' <summary>
    ''' Enables, rather than shows, the refresh item and the export, email, customize and filter
    ''' buttons. It is called once a report has rows.
    ''' </summary>
    Private Sub ToolbarVisibility()
        Try

            If RefreshDataMenuItem.IsEnabled = False Then
                RefreshDataMenuItem.IsEnabled = True
            End If
            If ExportButton.IsEnabled = False Then
                ExportButton.IsEnabled = True
            End If
            If EmailButton.IsEnabled = False Then
                EmailButton.IsEnabled = True
            End If
            If CustomizeButton.IsEnabled = False Then
                CustomizeButton.IsEnabled = True
            End If
            If FilterButton.IsEnabled = False Then
                FilterButton.IsEnabled = True
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "ToolbarVisibility")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the scan profile manager. The chosen profile is applied to the tree when the dialog
    ''' returns Apply or InvokeScanProfileMgr returns True. currentProfile and bIsModified start
    ''' empty and are passed along with ScanProfileName.
    ''' </summary>
    Private Sub ScanProfileName_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim badded As Boolean
        Dim ScanProfileReturnedValue As AppConstants.ProfileDialogResult
        Dim currentProfile As String = ""
        Dim bIsModified As String = ""
        Try
            Dim FormMode As Integer = 0
            Dim cmbBox As System.Windows.Forms.ComboBox = Nothing
            badded = DomainTreeBuilder.InvokeScanProfileMgr(FormMode, ScanProfileReturnedValue, cmbBox, "IsMissing", "IsMissing")
            If ScanProfileReturnedValue = AppConstants.ProfileDialogResult.spDialogResultApply Or badded = True Then
                DomainTreeBuilder.ApplyScanProfileToTree1(Me, EnterpriseTree, ScanProfileName, currentProfile, badded, bIsModified)
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "mnuApplyProfile_Click")
        End Try
    End Sub

    Private Sub mnuClearProfile_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Loads computers under a domain node when it is expanded. Expanded bubbles, so
    ''' e.OriginalSource is the node that actually opened, which may be nested; the Tag test limits
    ''' the work to domain nodes.
    ''' </summary>
    Private Sub ParentDomain_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim item As TreeViewItem = TryCast(e.OriginalSource, TreeViewItem)
        Dim domainname As String = String.Empty
        Dim displayName As New TextBlock()
        Dim stackpanel As New StackPanel()
        Dim containerName As String
        Try
            containerName = item.Tag
            ' For the listed resources the tree stays at domain level and expanding loads nothing.
            ' Otherwise the placeholder and any earlier children are cleared and refilled on each
            ' expansion. The tag comparison ignores case, and a Nothing tag fails it.
            If Not ((GObj_DataHandler.GStr_Resource = "NetworkConfigurations") Or (GObj_DataHandler.GStr_Resource = "OSInfos") Or (GObj_DataHandler.GStr_Resource = "PrinterInfos") Or (GObj_DataHandler.GStr_Resource = "HardwareInfos") Or (GObj_DataHandler.GStr_Resource = "IEConfigurations") Or (GObj_DataHandler.GStr_Resource = "DisplayConfigurations") Or (GObj_DataHandler.GStr_Resource = "ComputerStatusInfos") Or (GObj_DataHandler.GStr_Resource = "EnvironmentInfos") Or (GObj_DataHandler.GStr_Resource = "Domains")) AndAlso String.Equals(containerName, "Domain", StringComparison.InvariantCultureIgnoreCase) Then
                item.Items.Clear()
                DomainTreeBuilder.FillTreeWithComputers(EnterpriseTree, item, True, "greencomputer", "", True)
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "ParentDomain_Expanded")
        End Try
    End Sub

    ''' <summary>
    ''' Re-enumerates domains with the same mode and report-kind choices as the first load. It first
    ''' clears ParentDomainItem so the old list disappears while the task runs. Unlike the first
    ''' load, it leaves the scan menu and refresh button visibility alone.
    ''' </summary>
    Private Sub mnuRefreshDomains_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ListOfDomains As New Dictionary(Of String, Boolean)
        Dim DomainList As New List(Of String)

        Try
            ParentDomainItem.Items.Clear()
            Dim tRefresh As Task
            If Not IsServerReport = True Then

                If ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                    tRefresh = Task.Factory.StartNew(Sub()
                                                         DomainTreeBuilder.GetDomainsForBrowserService(DomainList, "computers", False)
                                                     End Sub)
                    tRefresh.ContinueWith(Sub()
                                              ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService
                                              Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                       FillTreeViewNodesForDomains(DomainList, ListOfDomains)
                                                                                       EnterpriseTree.Visibility = Visibility.Visible
                                                                                   End Sub))
                                          End Sub)

                ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                    tRefresh = Task.Factory.StartNew(Sub()
                                                         DomainTreeBuilder.GetDomainsAD(DomainList, "computers", False)
                                                     End Sub)
                    tRefresh.ContinueWith(Sub()
                                              ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
                                              Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                       FillTreeViewNodesForDomains(DomainList, ListOfDomains)
                                                                                       EnterpriseTree.Visibility = Visibility.Visible
                                                                                   End Sub))
                                          End Sub)
                End If
            Else


                If ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                    tRefresh = Task.Factory.StartNew(Sub()
                                                         DomainTreeBuilder.GetDomainsForBrowserService(DomainList, "computers", False)
                                                     End Sub)
                    tRefresh.ContinueWith(Sub()
                                              ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService
                                              Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                       FillTreeViewNodesForHosts(DomainList, ListOfDomains)
                                                                                       EnterpriseTree.Visibility = Visibility.Visible
                                                                                   End Sub))
                                          End Sub)
                ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                    tRefresh = Task.Factory.StartNew(Sub()
                                                         DomainTreeBuilder.GetDomainsAD(DomainList, "computers", False)
                                                     End Sub)
                    tRefresh.ContinueWith(Sub()
                                              ARKWECommon.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
                                              Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                       FillTreeViewNodesForHosts(DomainList, ListOfDomains)
                                                                                       EnterpriseTree.Visibility = Visibility.Visible
                                                                                   End Sub))
                                          End Sub)
                End If
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "mnuRefreshDomains_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the report for the selected node, passing True flags to NodeClicked1 where the
    ''' selection handler passes False. Domain-level tabs and resources take the domain from the
    ''' selected header. All others take the host from the header and the domain from the
    ''' grandparent, as the selection handler does.
    ''' </summary>
    Public Sub mnuRefreshData_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim sHostName As String = String.Empty
            Dim sDomain As String = String.Empty
            Dim displayName As New TextBlock()
            Dim stackpanel As New StackPanel()
            Dim stackpanel1 As New StackPanel()
            Dim Domainname As String = String.Empty
            Dim HostName As String = String.Empty
            Dim Host As String = String.Empty
            Try
                Dim tempTree As TreeViewItem
                Dim ExpanderHeaderItem As TreeViewItem
                Dim ExpderItem As TreeViewItem
                Dim icount As Integer = 0
                If EnterpriseTree.Items.Count >= 0 Then
                    tempTree = EnterpriseTree.SelectedItem
                    stackpanel = CType(tempTree.Header, StackPanel)
                    ' This list decides which reports refresh at domain level. A domain-level
                    ' report missing from it would have its domain node treated as a host, with
                    ' the domain read from a grandparent that is not a domain node.
                    If GObj_DataHandler.GStr_Tab = "Domains-Summary" Or GObj_DataHandler.GStr_Tab = "Domains-Shares" Or GObj_DataHandler.GStr_Tab = "Domains-Applications" Or GObj_DataHandler.GStr_Tab = "Domains-Trust" Or (GObj_DataHandler.GStr_Resource = "NetworkConfigurations") Or (GObj_DataHandler.GStr_Resource = "OSInfos") Or (GObj_DataHandler.GStr_Resource = "PrinterInfos") Or (GObj_DataHandler.GStr_Resource = "HardwareInfos") Or (GObj_DataHandler.GStr_Resource = "IEConfigurations") Or (GObj_DataHandler.GStr_Resource = "DisplayConfigurations") Or (GObj_DataHandler.GStr_Resource = "ComputerStatusInfos") Or (GObj_DataHandler.GStr_Resource = "EnvironmentInfos") Or (GObj_DataHandler.GStr_Tab = "Inventory Summary-System software info") Or (GObj_DataHandler.GStr_Tab = "Inventory Summary-System hardware info") Or (GObj_DataHandler.GStr_Tab = "Events-Saved Logs") Then
                        For Each item In stackpanel.Children
                            If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                                displayName = CType(item, TextBlock)
                                Domainname = displayName.Text
                                GObj_DataHandler.GStr_Domain = displayName.Text
                                If Domainname = "Domains" Then
                                    Exit Sub
                                End If
                            End If
                        Next
                    Else
                        For Each item In stackpanel.Children
                            If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                                displayName = CType(item, TextBlock)
                                Host = displayName.Text
                                GObj_DataHandler.GStr_Host = displayName.Text
                                Selected_Host = GObj_DataHandler.GStr_Host
                                If Domainname = "Domains" Then
                                    Exit Sub
                                End If
                            End If
                        Next
                        ExpderItem = tempTree.Parent
                        ExpanderHeaderItem = ExpderItem.Parent
                        stackpanel1 = CType(ExpanderHeaderItem.Header, StackPanel)
                        For Each item In stackpanel1.Children
                            If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                                displayName = CType(item, TextBlock)
                                Domainname = displayName.Text
                                GObj_DataHandler.GStr_Domain = displayName.Text
                                GObj_DataHandler.GstrCustomDomainName = displayName.Text
                                Selected_Domain = GObj_DataHandler.GStr_Domain
                                If Domainname = "Domains" Then
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If
                End If
                ' Resource, tab and views are republished before the reload, in the same order as
                ' in the selection handler.
                Dim o As Object = Nothing
                GObj_DataHandler.GStr_Resource = ResourceName
                GObj_DataHandler.GStr_Tab = TabName
                ReportViews.lstView = DisplayListView
                ReportViews.grdView = ReportGridView
                ' An empty Host marks a domain-level refresh, so an empty host name is passed
                ' instead.
                If String.IsNullOrWhiteSpace(Host) Then
                    DomainTreeBuilder.NodeClicked1(o, True, sHostName, HostName, True, Domainname, "")
                Else
                    DomainTreeBuilder.NodeClicked1(o, True, sHostName, HostName, True, Domainname, Host)
                End If
                ' Only a non-empty result re-shows the list and enables the toolbar. An empty
                ' refresh leaves the current visibility and button states unchanged.
                If DisplayListView.Items.Count > 0 Then
                    DisplayListView.Visibility = Visibility.Visible
                    BackPanel.Visibility = Visibility.Collapsed
                    ToolbarVisibility()
                End If
            Catch ex As Exception
                ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "mnuRefreshData_Click1")
            End Try
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, _moduleName, "mnuRefreshData_Click")
        End Try
    End Sub

End Class
End Namespace
