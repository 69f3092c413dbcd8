' Builds and drives the domain and host trees of the VM settings report. Choosing an enumeration
' option reads the current forest's domains on a background task, then fills tvwEnterprise on the
' UI thread. Expanding a domain node either opens ConnectPopup for credentials or starts host
' enumeration on another task. Configured hosts are listed in tvwConfiguredHost from the
' `_DomainStore` dictionary. Deleting a host removes it from the tree, the shared store and
' `_DomainStore`, and clears the open report's list view when that host is the selected one.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.DirectoryServices.ActiveDirectory
Imports Pelvera.Hyper_V.UI.JobPanel
Imports Hyper_V_Suite_Common


Partial Public Class VMSettingsReport
    Inherits System.Windows.Controls.UserControl

#Region "Global Declaration"

    ''' <summary>
    ''' Host name to value map that FillTreeviewNodes draws from; btnDeleteHost_Click removes
    ''' entries so that rebuilding the tree matches what is left.
    ''' </summary>
    Private _DomainStore As Dictionary(Of String, String)
    ''' <summary>
    ''' Per-domain string array of credential details; only the first set stored for a domain is
    ''' kept, because later enumerations check ContainsKey before adding.
    ''' </summary>
    Private DomainsCredential As New Dictionary(Of String, String())
    ''' <summary>
    ''' The tree item whose expansion was handled most recently in DomainTreeViewItem_Expanded.
    ''' </summary>
    Private _SelectedTreeViewItem As TreeViewItem
    ''' <summary>
    ''' Set when the add-domain popup is opened by btnAddDomain_Click.
    ''' </summary>
    Private IsDomainSelectionInProgress As Boolean
#End Region

    ''' <summary>
    ''' Handles Checked for both option buttons. The loading control replaces the enterprise tree
    ''' until the background read finishes, and the continuation swaps them back.
    ''' </summary>
    Private Sub EnumerationOption_Checked(sender As Object, e As RoutedEventArgs) Handles optNetBrowser.Checked, optAD.Checked
        Dim domainStatus As New Dictionary(Of String, Boolean)
        Dim domainNames As New List(Of String)
        Dim loadTask As Task
        Dim loadingControl As Hyper_V_Suite_Controls.Loading
        Try
            loadingControl = New Hyper_V_Suite_Controls.Loading()
            LoadingPanel.Children.Clear()
            LoadingPanel.Children.Insert(0, loadingControl)
            tvwEnterprise.Visibility = Visibility.Collapsed
            LoadingPanel.Visibility = Visibility.Visible
            If optNetBrowser.IsChecked = True Then
                ' Forest.GetCurrentForest contacts the directory, so the domain read runs on a
                ' thread-pool task rather than blocking the UI thread.
                loadTask = Task.Factory.StartNew(Sub()
                                                     For Each forestDomain As Domain In Forest.GetCurrentForest().Domains
                                                         domainNames.Add(forestDomain.Name)
                                                     Next
                                                 End Sub)
                ' ContinueWith runs whether the task completes or faults, so the tree is always
                ' restored and filled from whatever names were collected before any failure.
                loadTask.ContinueWith(Sub(t)
                                          ' The continuation runs off the UI thread, and WPF
                                          ' elements may only be touched on their dispatcher, so
                                          ' all panel and tree updates go through
                                          ' Dispatcher.Invoke.
                                          Dispatcher.Invoke(New Action(Sub()
                                                                           LoadingPanel.Children.Clear()
                                                                           LoadingPanel.Visibility = Visibility.Collapsed
                                                                           tvwEnterprise.Visibility = Visibility.Visible
                                                                           ' This branch fills only domainNames;
                                                                           ' FillDomainTreeViewNodes picks which collection to
                                                                           ' use from ADConnectionManager.EnumerationMode, not
                                                                           ' from which option is checked.
                                                                           FillDomainTreeViewNodes(domainNames, domainStatus)
                                                                       End Sub))
                                      End Sub)
                ' Skips the optAD branch so that only one enumeration starts per event.
                Exit Sub
            End If
            If optAD.IsChecked = True Then
                loadTask = Task.Factory.StartNew(Sub()
                                                     For Each forestDomain As Domain In Forest.GetCurrentForest().Domains
                                                         ' Every forest domain is stored with False, so in
                                                         ' enumeration mode 1 each of them becomes an
                                                         ' expandable domain node rather than a host check
                                                         ' box.
                                                         domainStatus(forestDomain.Name) = False
                                                     Next
                                                 End Sub)
                loadTask.ContinueWith(Sub(t)
                                          Dispatcher.Invoke(New Action(Sub()
                                                                           LoadingPanel.Children.Clear()
                                                                           LoadingPanel.Visibility = Visibility.Collapsed
                                                                           tvwEnterprise.Visibility = Visibility.Visible
                                                                           FillDomainTreeViewNodes(domainNames, domainStatus)
                                                                       End Sub))
                                      End Sub)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ShowOptionsPopup_Click(sender As Object, e As RoutedEventArgs)
        esx.IsOpen = True
    End Sub

    Private Sub ShowDetailsPopup_Click(sender As Object, e As RoutedEventArgs)
        ADPopUp.IsOpen = True
    End Sub

    ''' <summary>
    ''' Resets the add-domain popup to a blank name and password with the connect-as box checked,
    ''' and loads the saved profiles into cbodomainUserName before showing it.
    ''' </summary>
    Private Sub btnAddDomain_Click(sender As Object, e As RoutedEventArgs)
        Try
            IsDomainSelectionInProgress = True
            txtAddDomainName.Clear()
            panelLoadin.Visibility = Visibility.Collapsed
            chkDomainConnectas.IsChecked = True
            txtdomainPassword.Clear()
            txtAddDomainName.Focus()
            ' esk stays disabled while the popup is up; DomainTreeViewItem_Expanded also disables
            ' it when it opens ConnectPopup.
            esk.IsEnabled = False
            LoadExistingProfiles(cbodomainUserName)
            PopUpAddDomain.IsOpen = True
            ' StaysOpen keeps the popup from closing when the user clicks elsewhere, so it stays
            ' until closed in code.
            PopUpAddDomain.StaysOpen = True
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "btnAddDomain_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the i8y2U panel. The arrow texts show "&lt;" while it is open and "&gt;" while it is
    ''' closed.
    ''' </summary>
    Private Sub ToggleAddHostPanel_Click(sender As Object, e As RoutedEventArgs)
        Try
            If i8y2U.Visibility = Visibility.Collapsed Then
                i8y2U.Visibility = Visibility.Visible
                eso.Focus()
                esg.Text = "<"
                esi.Text = "<"
                ' Opening always resets esp and esk to their first state and reloads the profiles
                ' into esr, so earlier input is not carried over.
                esp.IsChecked = True
                esk.SelectedIndex = 0
                LoadExistingProfiles(esr)
                i8y2U.Visibility = Visibility.Visible
            ElseIf i8y2U.Visibility = Visibility.Visible Then
                i8y2U.Visibility = Visibility.Collapsed
                esg.Text = ">"
                esi.Text = ">"
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the children of the first item in tvwEnterprise, which must already exist. Mode 0
    ''' reads only domainList, and mode 1 reads only domainItems. For example, a mode 0 call with
    ''' two names gives two "Domain" nodes, each with an empty placeholder child.
    ''' </summary>
    Private Sub FillDomainTreeViewNodes(domainList As List(Of String), domainItems As Dictionary(Of String, Boolean))
        Dim isHost As Boolean
        Dim rootNode, childNode As TreeViewItem
        Dim domainNode As TreeViewItem = Nothing
        childNode = Nothing
        rootNode = CType(tvwEnterprise.Items(0), TreeViewItem)
        Dim domainBitmap As BitmapImage
        Dim domainImage As Image
        Dim headerPanel As StackPanel
        Dim domainName As String
        Dim domainText As TextBlock
        Dim itemPanel As StackPanel
        Dim domainEntry As KeyValuePair(Of String, Boolean)
        Dim hostCheckBox As CheckBox
        Dim itemBitmap As BitmapImage
        Dim itemImage As Image
        Dim itemText As TextBlock
        Try
            ' When the collection for the current mode is empty, nothing is cleared or added, so
            ' any nodes already under the root stay as they were.
            If ADConnectionManager.EnumerationMode = 0 Then
                If domainList.Count <> 0 Then
                    ' Expanded bubbles from every nested TreeViewItem, so a single handler on the
                    ' tree serves every domain node.
                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf DomainTreeViewItem_Expanded))
                    rootNode.Items.Clear()
                    For Each domainName In domainList
                        headerPanel = New StackPanel()
                        headerPanel.Orientation = Orientation.Horizontal
                        headerPanel.Height = 15
                        headerPanel.Width = 150
                        domainText = New TextBlock()
                        domainBitmap = New BitmapImage()
                        domainBitmap.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        domainImage = New Image()
                        domainImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        domainImage.Height = 15
                        headerPanel.Children.Add(domainImage)
                        domainText.Text = domainName
                        headerPanel.Children.Add(domainText)
                        domainNode = New TreeViewItem()
                        childNode = New TreeViewItem()
                        domainNode.Header = headerPanel
                        domainNode.Visibility = Visibility.Visible
                        domainNode.Tag = "Domain"
                        ' The empty child gives the node an expander. DomainTreeViewItem_Expanded
                        ' clears it before hosts are loaded.
                        domainNode.Items.Add(childNode)
                        domainNode.Margin = New Thickness(4)
                        rootNode.Items.Add(domainNode)
                        headerPanel = Nothing
                    Next
                    Exit Sub
                End If
            ElseIf ADConnectionManager.EnumerationMode = 1 AndAlso domainItems.Count <> 0 Then
                tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf DomainTreeViewItem_Expanded))
                rootNode.Items.Clear()
                For Each domainEntry In domainItems
                    isHost = domainEntry.Value
                    itemPanel = New StackPanel()
                    ' A True value marks a host: it becomes a check box wired to Host_Checked and
                    ' Host_Unchecked, with the key in Tag, and is added without a placeholder
                    ' child, so it has no expander.
                    If isHost Then
                        hostCheckBox = New CheckBox()
                        AddHandler hostCheckBox.Checked, AddressOf Host_Checked
                        AddHandler hostCheckBox.Unchecked, AddressOf Host_Unchecked
                        hostCheckBox.Height = 15
                        hostCheckBox.Content = domainEntry.Key
                        hostCheckBox.Margin = New Thickness(5, 0, 0, 0)
                        hostCheckBox.Tag = domainEntry.Key
                        itemPanel.Children.Add(hostCheckBox)
                        domainNode = New TreeViewItem()
                        childNode = New TreeViewItem()
                        domainNode.Header = itemPanel
                        domainNode.Tag = "HOST"
                        domainNode.Margin = New Thickness(4)
                        rootNode.Items.Add(domainNode)
                    Else
                        itemPanel.Orientation = Orientation.Horizontal
                        itemPanel.Height = 15
                        itemPanel.Width = 150
                        itemText = New TextBlock()
                        itemBitmap = New BitmapImage()
                        itemBitmap.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        itemImage = New Image()
                        itemImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        itemImage.Height = 15
                        itemPanel.Children.Add(itemImage)
                        itemText.Text = domainEntry.Key
                        itemPanel.Children.Add(itemText)
                        domainNode = New TreeViewItem()
                        childNode = New TreeViewItem()
                        domainNode.Header = itemPanel
                        domainNode.Visibility = Visibility.Visible
                        domainNode.Tag = "Domain"
                        domainNode.Items.Add(childNode)
                        domainNode.Margin = New Thickness(4)
                        rootNode.Items.Add(domainNode)
                    End If
                    itemPanel = Nothing
                Next
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "FillTreeViewNodes")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the first item of tvwConfiguredHost and adds one "HOST" node per entry, or a single
    ''' add-host link when the dictionary is empty. Either way the tree is then published as
    ''' mGlob.ReportTreeView.
    ''' </summary>
    Private Sub FillTreeviewNodes(hostList As Dictionary(Of String, String))
        Dim isNodeAdded As Boolean
        Dim rootNode As TreeViewItem
        Dim headerPanel As StackPanel
        Dim childNode As TreeViewItem
        Dim hostNode As TreeViewItem = Nothing
        childNode = Nothing
        rootNode = CType(tvwConfiguredHost.Items(0), TreeViewItem)
        headerPanel = New StackPanel()
        isNodeAdded = False
        Dim deleteIcon As Path
        Dim deleteButton As Button
        Dim hostImage As Image
        Dim hostEntry As KeyValuePair(Of String, String)
        Dim hostText As TextBlock
        Dim addHostButton As Button
        Dim addHostText As TextBlock
        Try
            rootNode.Items.Clear()
            If hostList.Count > 0 Then
                ' ParentNode_Expanded receives bubbled Expanded events from every host node under
                ' this tree.
                tvwConfiguredHost.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                For Each hostEntry In hostList
                    headerPanel = New StackPanel()
                    headerPanel.Orientation = Orientation.Horizontal
                    headerPanel.HorizontalAlignment = HorizontalAlignment.Left
                    headerPanel.Height = 15
                    hostText = New TextBlock()
                    hostImage = New Image()
                    hostImage.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                    hostImage.Height = 15
                    deleteButton = New Button()
                    deleteIcon = New Path()
                    ' Vector data for the red delete icon; Stretch.Uniform scales it down to the
                    ' 10-unit width set below.
                    deleteIcon.Data = Geometry.Parse("F1M54.0573,47.8776L38.1771,31.9974 54.0547,16.1198C55.7604,14.4141 55.7604,11.6511 54.0573,9.94531 52.3516,8.23962 49.5859,8.23962 47.8802,9.94531L32.0026,25.8229 16.1224,9.94531C14.4167,8.23962 11.6511,8.23962 9.94794,9.94531 8.24219,11.6511 8.24219,14.4141 9.94794,16.1198L25.8255,32 9.94794,47.8776C8.24219,49.5834 8.24219,52.3477 9.94794,54.0534 11.6511,55.7572 14.4167,55.7585 16.1224,54.0534L32.0026,38.1745 47.8802,54.0534C49.5859,55.7585 52.3516,55.7572 54.0573,54.0534 55.7604,52.3477 55.763,49.5834 54.0573,47.8776z")
                    deleteIcon.Stretch = Stretch.Uniform
                    deleteIcon.Fill = Brushes.Red
                    deleteIcon.Width = 10
                    deleteButton.Cursor = Cursors.Hand
                    deleteButton.Background = Brushes.Transparent
                    deleteButton.BorderBrush = Brushes.Transparent
                    ' The delete button starts collapsed. Its Tag holds the host key that
                    ' btnDeleteHost_Click reads back.
                    deleteButton.Visibility = Visibility.Collapsed
                    headerPanel.Children.Add(hostImage)
                    hostText.Text = hostEntry.Key
                    deleteButton.Content = deleteIcon
                    deleteButton.Tag = hostEntry.Key
                    hostText.Width = 100
                    ' The host's dictionary value rides on the name TextBlock's Tag, and the key
                    ' is its text.
                    hostText.Tag = hostEntry.Value
                    ' The name TextBlock must stay at index 1 of the header, after the image.
                    ' btnDeleteHost_Click finds hosts by reading Children(1).
                    headerPanel.Children.Add(hostText)
                    headerPanel.Children.Add(deleteButton)
                    AddHandler deleteButton.Click, AddressOf btnDeleteHost_Click
                    hostNode = New TreeViewItem()
                    childNode = New TreeViewItem()
                    hostNode.Header = headerPanel
                    ' Hover handlers go on the whole header panel, so they fire anywhere on the
                    ' row, not only on the text.
                    AddHandler headerPanel.MouseEnter, AddressOf ctl_MouseEnter
                    AddHandler headerPanel.MouseLeave, AddressOf ctl_MouseLeave
                    hostNode.Visibility = Visibility.Visible
                    hostNode.Tag = "HOST"
                    ' This placeholder child makes the host node show an expander; ParentNode_Expanded handles the
                    ' expansion.
                    hostNode.Items.Add(childNode)
                    hostNode.Margin = New Thickness(4)
                    ' Each node is inserted at index 0, so the tree shows entries in reverse
                    ' order: keys A, B, C are displayed as C, B, A.
                    rootNode.Items.Insert(0, hostNode)
                    headerPanel = Nothing
                Next
            Else
                ' Empty store: a single "NoHost" node holding an underlined link button, with the
                ' root expanded so the link is visible at once.
                headerPanel = New StackPanel()
                headerPanel.Orientation = Orientation.Horizontal
                addHostButton = New Button()
                addHostButton.Style = CType(FindResource("PlainButtonStyle"), Style)
                addHostButton.Background = Brushes.Transparent
                addHostButton.Cursor = Cursors.Hand
                addHostButton.BorderBrush = Brushes.Transparent
                addHostText = New TextBlock()
                addHostText.Text = "Click here to Add Host..."
                addHostText.TextDecorations = TextDecorations.Underline
                addHostText.Foreground = Brushes.Blue
                addHostButton.Content = addHostText
                AddHandler addHostButton.Click, AddressOf AddHostLink_Click
                headerPanel.Children.Add(addHostButton)
                childNode = New TreeViewItem()
                childNode.Header = headerPanel
                childNode.Tag = "NoHost"
                childNode.Margin = New Thickness(4)
                rootNode.Items.Add(childNode)
                rootNode.IsExpanded = True
            End If
            mGlob.ReportTreeView = tvwConfiguredHost
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "FillTreeviewNodes")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the add-host panel from the empty-tree link with the same esp and esr defaults that
    ''' ToggleAddHostPanel_Click applies, but leaves the arrow texts and esk as they are.
    ''' </summary>
    Private Sub AddHostLink_Click(sender As Object, e As RoutedEventArgs)
        Try
            i8y2U.Visibility = Visibility.Visible
            esp.IsChecked = True
            LoadExistingProfiles(esr)
            eso.Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds the host named by the clicked button's Tag among the root's nodes, asks for
    ''' confirmation, then removes it from the tree, from mGlob's stored entries and from
    ''' `_DomainStore`.
    ''' </summary>
    Private Sub btnDeleteHost_Click(sender As Object, e As RoutedEventArgs)
        Dim isDeleted As Boolean
        Dim selectedNode As TreeViewItem = Nothing
        isDeleted = False
        Dim hostGridView As GridView
        Dim hostListView As ListView = Nothing
        hostGridView = Nothing
        Try
            Dim rootNode As TreeViewItem
            Dim hostName As String
            Dim deleteButton As Button = CType(sender, Button)
            hostName = CStr(deleteButton.Tag)
            rootNode = CType(tvwConfiguredHost.Items(0), TreeViewItem)
            For Each hostItem As Object In rootNode.Items
                Dim headerPanel As StackPanel
                ' Header, Content and Children are reached through late binding on Object, which
                ' resolves at run time.
                headerPanel = CType(hostItem.Header, StackPanel)
                Dim hostText As TextBlock = CType(headerPanel.Children(1), TextBlock)
                ' AndAlso means the confirmation box appears only for a node whose text matches
                ' the name case-insensitively. If several nodes match and are confirmed, the last
                ' one is the one removed.
                If String.Equals(hostName, hostText.Text, StringComparison.InvariantCultureIgnoreCase) AndAlso MessageBox.Show("Do you want to delete '" & hostName & "' from the list?", "ARKWE", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                    isDeleted = True
                    selectedNode = CType(hostItem, TreeViewItem)
                End If
            Next
            If isDeleted Then
                rootNode.Items.Remove(selectedNode)
                mGlob.DeleteHostEntry(hostName)
                _DomainStore.Remove(hostName)
                ' When the deleted host is the selected host, the report shown in the selected tab
                ' is emptied: its ListView loses its ItemsSource and its GridView loses all
                ' columns.
                If String.Equals(SelectedHost, hostName, StringComparison.InvariantCultureIgnoreCase) Then
                    ' A JobPanel tab wraps its layout one Content level deeper, so the children
                    ' are read from content.content instead of content.
                    If TypeOf ReportTabControl.SelectedItem.content Is JobPanel Then
                        Dim jobPanelControl As JobPanel = CType(mGlob.ReportTab.SelectedItem.Content, JobPanel)
                        For Each panelChild As Object In ReportTabControl.SelectedItem.content.content.children
                            If panelChild.GetType().ToString() = "System.Windows.Controls.ListView" Then
                                hostListView = CType(panelChild, ListView)
                                hostGridView = TryCast(panelChild.view, GridView)
                            End If
                        Next
                    Else
                        For Each panelChild As Object In ReportTabControl.SelectedItem.content.children
                            If panelChild.GetType().ToString() = "System.Windows.Controls.ListView" Then
                                hostListView = CType(panelChild, ListView)
                                hostGridView = TryCast(panelChild.view, GridView)
                            End If
                        Next
                    End If
                    hostListView.ItemsSource = Nothing
                    hostGridView.Columns.Clear()
                    hostListView = Nothing
                End If
                ' Once the last host node is gone, the tree is rebuilt from `_DomainStore`. With
                ' that also empty, this brings back the add-host link.
                If rootNode.Items.Count = 0 Then
                    FillTreeviewNodes(_DomainStore)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "CollectorTask", "btnDeleteHost_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Loads hosts for a domain node the first time it expands. AlreadyExpandedList makes later
    ''' expansions of the same item return at once. "HOST" items and other tags fall through without
    ''' any work.
    ''' </summary>
    Private Sub DomainTreeViewItem_Expanded(sender As Object, e As RoutedEventArgs)
        Dim domainText As New TextBlock()
        Dim headerPanel As New StackPanel()
        Dim password As String
        Dim userName As String = ""
        password = ""
        Dim enumerationTask As Task
        Dim headerChild As Object
        Try
            Mouse.OverrideCursor = Cursors.Wait
            ' ExpandedEvent bubbles, so this one handler on tvwEnterprise sees every item that expands.
            ' OriginalSource is the expanded item itself, not tvwEnterprise.
            _SelectedTreeViewItem = CType(e.OriginalSource, TreeViewItem)
            If AlreadyExpandedList.Contains(_SelectedTreeViewItem) Then
                Exit Sub
            End If
            AlreadyExpandedList.Add(_SelectedTreeViewItem)
            If _SelectedTreeViewItem.Tag = "Domain" Then
                headerPanel = CType(_SelectedTreeViewItem.Header, StackPanel)
                ' Removes the placeholder child before hosts are loaded under this node.
                _SelectedTreeViewItem.Items.Clear()
                ' SelectedDomain comes from the header's TextBlock; the image child is skipped by
                ' its type name.
                For Each headerChild In headerPanel.Children
                    If headerChild.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        domainText = CType(headerChild, TextBlock)
                        SelectedDomain = domainText.Text
                    End If
                Next
                If ADConnectionManager.EnumerationMode = 0 Then
                    Mouse.OverrideCursor = Cursors.Wait
                    ' When GetBindingOptions returns True, credentials are requested through
                    ' ConnectPopup and no enumeration starts here. Otherwise the enumeration for
                    ' the current mode runs on a background task.
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                        Mouse.OverrideCursor = Nothing
                        txtDomainName.Text = SelectedDomain
                        esk.IsEnabled = False
                        ConnectPopup.IsOpen = True
                        ConnectPopup.StaysOpen = True
                        Exit Sub
                    End If
                    Mouse.OverrideCursor = Nothing
                    ' The task is not awaited. The handler returns at once and the enumeration
                    ' continues on its own thread.
                    enumerationTask = Task.Factory.StartNew(New Action(AddressOf StartHostEnumerationInBrowserService))
                ElseIf ADConnectionManager.EnumerationMode = 1 Then
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                        Mouse.OverrideCursor = Nothing
                        txtDomainName.Text = SelectedDomain
                        esk.IsEnabled = False
                        ConnectPopup.IsOpen = True
                        ConnectPopup.StaysOpen = True
                        Exit Sub
                    End If
                    Mouse.OverrideCursor = Nothing
                    enumerationTask = Task.Factory.StartNew(New Action(AddressOf StartHostEnumerationInActiveDirectory))
                End If
            End If
        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
        Finally
            ' Finally resets the cursor on every path, including the early Exit Sub returns and
            ' exceptions.
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Enumerates hosts of a domain through the browser-service path, marking the node expanded and
    ''' recording the domain's credentials before calling GetHostsinDomainForBrowserService.
    ''' </summary>
    Private Sub HostEnumerationInBrowserService(domainNode As TreeViewItem, domainName As String)
        Dim isLocal As Boolean
        Dim password As String
        Dim userName As String = ""
        password = ""
        Try
            ' BeginInvoke only queues the UI update and does not wait. The expansion and
            ' SelectedDomain change may therefore land after the credential lookup below has
            ' started.
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  domainNode.IsExpanded = True
                                                  SelectedDomain = domainName
                                              End Sub))
            ' userName, password and isLocal are filled through ByRef arguments by
            ' GetBindingCredentials.
            ADConnectionManager.GetBindingCredentials(domainName, userName, password, isLocal)
            ADConnectionManager.IsLocalBinding = CBool(IsLocalCredential)
            If Not DomainsCredential.ContainsKey(domainName) Then
                ' CStr on a Boolean yields "True" or "False", so the third element holds the local
                ' flag as text.
                DomainsCredential.Add(domainName, New String() {userName, userName, CStr(isLocal)})
            End If
            GetHostsinDomainForBrowserService(domainName, domainNode, userName, password, isLocal)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "HostEnumerationInBrowserService")
        End Try
    End Sub

    ''' <summary>
    ''' Active Directory counterpart of HostEnumerationInBrowserService. It follows the same steps
    ''' but hands the credentials to LoadServersInAD.
    ''' </summary>
    Private Sub HostEnumerationInActiveDirectory(domainNode As TreeViewItem, domainName As String)
        Dim isLocal As Boolean
        Dim password As String
        Dim userName As String = ""
        password = ""
        Try
            ' The node update is queued on the dispatcher without waiting, just as in the
            ' browser-service path.
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  domainNode.IsExpanded = True
                                                  SelectedDomain = domainName
                                              End Sub))
            ADConnectionManager.GetBindingCredentials(domainName, userName, password, isLocal)
            ADConnectionManager.IsLocalBinding = CBool(IsLocalCredential)
            ' As in the browser-service path, the first credentials recorded for a domain are
            ' kept, and repeat enumerations do not replace them.
            If Not DomainsCredential.ContainsKey(domainName) Then
                DomainsCredential.Add(domainName, New String() {userName, userName, CStr(isLocal)})
            End If
            LoadServersInAD(domainNode, domainName, userName, password, isLocal)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "HostEnumerationInActiveDirectory")
        End Try
    End Sub

End Class
