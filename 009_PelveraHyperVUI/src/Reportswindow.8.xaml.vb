' Builds and maintains the two selection trees of the reports window: a domain tree whose nodes
' load their hosts when expanded, and a configured-host tree with a delete button per host and an
' add-host link. The domain tree's shape depends on ADConnectionManager.EnumerationMode. Expanding
' a domain either opens the credential popup or starts host enumeration on a background task. Host
' edits go through the AddHost dialog or the delete button, after which the host tree is rebuilt
' from the host dictionary. The fields below, plus SelectedDomain and AlreadyExpandedList, carry
' state between these handlers; Option Strict Off lets the late-bound Header, Content and Children
' accesses compile.
Option Strict Off

Imports System.IO
Imports System.ComponentModel
Imports System.Security
Imports Microsoft.Win32
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.DirectoryServices
Imports Hyper_V_Suite_Common
Imports Pelvera.Hyper_V.ReportAnalyzer
Imports System.Data
Imports System.Data.SqlClient
Imports system
Imports System.Management
Imports Pelvera.Hyper_V.MonitorAnalyzer
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports ComboBox = System.Windows.Controls.ComboBox
Imports ComboBoxItem = System.Windows.Controls.ComboBoxItem
Imports MenuItem = System.Windows.Controls.MenuItem
Imports TreeView = System.Windows.Controls.TreeView
Imports TreeViewItem = System.Windows.Controls.TreeViewItem
Imports UserControl = System.Windows.Controls.UserControl
Imports MessageBox = System.Windows.MessageBox
Imports System.Resources
Imports System.Reflection.Assembly
Imports DataSet = System.Data.DataSet
Imports System.Globalization.CultureInfo
Imports System.Threading.Tasks

Partial Public Class Reportswindow
    Inherits UserControl
    Implements IActions
    '   Declaration start
#Region "Class level  variables"
    ''' <summary>
    ''' Configured hosts keyed by host name. They are handed to the AddHost dialog, trimmed by the
    ''' delete handler, and used to rebuild the host tree when it empties.
    ''' </summary>
    Dim lstHostConfig As Dictionary(Of String, String)
    ''' <summary>
    ''' Per-domain cache, filled on the first enumeration of each domain. The key is the domain or
    ''' workgroup, and the array holds the user name twice followed by the credential flag as text.
    ''' Later enumerations of the same domain leave the first entry in place.
    ''' </summary>
    Dim userList As New Dictionary(Of String, String())
    ''' <summary>
    ''' The domain node most recently expanded. DomainNodeExpand sets it and the parameterless
    ''' Emptyhost overload reads it.
    ''' </summary>
    Dim mActiveDirNode As TreeViewItem
#End Region
    '   Declaration end   

    Private Sub FillTreeViewNodes(ByVal lstDomains As List(Of String), ByVal adminDomains As Dictionary(Of String, Boolean))
        ' In EnumerationMode 0 each domain string becomes a node tagged "Domain". In mode 1 each
        ' dictionary key becomes either a checkbox node tagged "HOST" (value True) or the same
        ' expandable domain node (value False). For example, {"corp": True, "lab": False} yields a
        ' checkbox "corp" and an expandable "lab". Any other mode, or an empty input, leaves the
        ' root's current children untouched.
        Dim objDomainNode As TreeViewItem = Nothing
        Dim refNode As TreeViewItem = Nothing
        ' The first top-level item of tvDomains is the root for all domain nodes. If the tree is
        ' empty this throws, and the catch logs it.
        Dim objActiveDirNode As TreeViewItem = CType(tvDomains.Items(0), TreeViewItem)
        Dim imgConfig As BitmapImage
        Dim sp As StackPanel
        Dim imgDomain As Image
        Dim domain As String
        Dim txtDomainName As TextBlock

        Dim stPanel As StackPanel
        Dim imgHost As BitmapImage
        Dim imgHostimage As Image
        Dim txtHostName As TextBlock

        Try
            If ADConnectionManager.EnumerationMode = 0 Then
                If lstDomains.Count <> 0 Then
                    ' Expanded is a routed event that bubbles, so one handler on the tree catches
                    ' the expansion of every descendant node, and e.OriginalSource identifies
                    ' which node it was.
                    tvDomains.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf DomainNodeExpand))
                    objActiveDirNode.Items.Clear()
                    For Each domain In lstDomains
                        sp = New StackPanel With {.Orientation = Orientation.Horizontal, .Height = 15, .Width = 150}
                        txtDomainName = New TextBlock
                        imgConfig = New BitmapImage
                        imgConfig.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        imgDomain = New Image
                        imgDomain.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        imgDomain.Height = 15
                        sp.Children.Add(imgDomain)
                        txtDomainName.Text = domain
                        sp.Children.Add(txtDomainName)
                        objDomainNode = New TreeViewItem()
                        refNode = New TreeViewItem()
                        objDomainNode.Header = sp
                        objDomainNode.Visibility = Visibility.Visible
                        objDomainNode.Tag = "Domain"
                        ' This empty child exists only to make the node expandable.
                        ' DomainNodeExpand clears it before real hosts are loaded.
                        objDomainNode.Items.Add(refNode)
                        objDomainNode.Margin = New Thickness(4)
                        objActiveDirNode.Items.Add(objDomainNode)
                        sp = Nothing
                    Next
                End If
            ElseIf ADConnectionManager.EnumerationMode = 1 Then
                If adminDomains.Count <> 0 Then
                    tvDomains.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf DomainNodeExpand))
                    objActiveDirNode.Items.Clear()

                    For Each item In adminDomains
                        Dim isdomadmin = item.Value
                        stPanel = New StackPanel()

                        If isdomadmin Then
                            Dim chk = New CheckBox()
                            ' Check and uncheck on every domain checkbox go to the same two
                            ' handlers, and the checkbox Tag carries the domain key for them.
                            AddHandler chk.Checked, AddressOf tvDomains_Checked
                            AddHandler chk.Unchecked, AddressOf tvDomains_UnChecked
                            chk.Height = 15
                            chk.Content = item.Key
                            chk.Margin = New Thickness(5, 0, 0, 0)
                            chk.Tag = item.Key
                            stPanel.Children.Add(chk)
                            objDomainNode = New TreeViewItem()
                            refNode = New TreeViewItem()
                            objDomainNode.Header = stPanel
                            ' Checkbox nodes get no placeholder child, so they show no expander.
                            ' DomainNodeExpand also ignores them because they are not tagged
                            ' "Domain".
                            objDomainNode.Tag = "HOST"
                            objDomainNode.Margin = New Thickness(4)
                            objActiveDirNode.Items.Add(objDomainNode)
                        Else
                            stPanel.Orientation = Orientation.Horizontal
                            stPanel.Height = 15
                            stPanel.Width = 150
                            txtHostName = New TextBlock
                            imgHost = New BitmapImage
                            imgHost.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                            imgHostimage = New Image
                            imgHostimage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            imgHostimage.Height = 15
                            stPanel.Children.Add(imgHostimage)
                            txtHostName.Text = item.Key
                            stPanel.Children.Add(txtHostName)
                            objDomainNode = New TreeViewItem()
                            refNode = New TreeViewItem()
                            objDomainNode.Header = stPanel
                            objDomainNode.Visibility = Visibility.Visible
                            objDomainNode.Tag = "Domain"
                            objDomainNode.Items.Add(refNode)
                            objDomainNode.Margin = New Thickness(4)
                            objActiveDirNode.Items.Add(objDomainNode)
                        End If
                        stPanel = Nothing
                    Next
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "FillTreeViewNodes")
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the configured-host tree under the first item of tvHost from a dictionary of host
    ''' name to value. Each row is a horizontal panel holding, in order, an icon, a TextBlock with
    ''' the host name and a hidden delete button tagged with the host name. btnDeleteHost_Click
    ''' depends on that order. With no hosts, a single "NoHost" node holding an add-host link is
    ''' shown instead.
    ''' </summary>
    Private Sub FillTreeViewNodes(ByVal hostConfig As Dictionary(Of String, String))
        Dim objDomainNode As TreeViewItem = Nothing
        Dim refNode As TreeViewItem = Nothing
        Dim objActiveDirNode As TreeViewItem = CType(tvHost.Items(0), TreeViewItem)
        Dim image2 As System.Windows.Controls.Button
        Dim myPath As Shapes.Path
        Dim imgDomain As Image
        Dim domain As KeyValuePair(Of String, String)
        Dim txtDomainName As TextBlock

        Dim button As Button
        Dim newStackPanel As New StackPanel()
        Dim IsConfig As Boolean = False
        Try

            ' Clearing first makes every call a full rebuild, so repeated calls after adding or
            ' deleting hosts do not duplicate rows.
            objActiveDirNode.Items.Clear()
            If hostConfig.Count > 0 Then
                tvHost.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                For Each domain In hostConfig
                    newStackPanel = New StackPanel
                    newStackPanel.Orientation = Orientation.Horizontal
                    newStackPanel.HorizontalAlignment = HorizontalAlignment.Left
                    newStackPanel.Height = 15
                    txtDomainName = New TextBlock
                    imgDomain = New Image
                    imgDomain.Source = New BitmapImage(New Uri("../Images/computers.png", UriKind.Relative))
                    imgDomain.Height = 15
                    image2 = New Button()
                    myPath = New Shapes.Path
                    ' The delete glyph is drawn from this path geometry, filled red and scaled
                    ' uniformly into a 10-unit width, so it needs no image file.
                    myPath.Data = Geometry.Parse("F1M54.0573,47.8776L38.1771,31.9974 54.0547,16.1198C55.7604,14.4141 55.7604,11.6511 54.0573,9.94531 52.3516,8.23962 49.5859,8.23962 47.8802,9.94531L32.0026,25.8229 16.1224,9.94531C14.4167,8.23962 11.6511,8.23962 9.94794,9.94531 8.24219,11.6511 8.24219,14.4141 9.94794,16.1198L25.8255,32 9.94794,47.8776C8.24219,49.5834 8.24219,52.3477 9.94794,54.0534 11.6511,55.7572 14.4167,55.7585 16.1224,54.0534L32.0026,38.1745 47.8802,54.0534C49.5859,55.7585 52.3516,55.7572 54.0573,54.0534 55.7604,52.3477 55.763,49.5834 54.0573,47.8776z")
                    myPath.Stretch = Stretch.Uniform
                    myPath.Fill = Brushes.Red
                    myPath.Width = 10
                    image2.Cursor = Cursors.Hand
                    image2.Background = Brushes.Transparent
                    image2.BorderBrush = Brushes.Transparent

                    newStackPanel.Children.Add(imgDomain)
                    txtDomainName.Text = domain.Key


                    image2.Content = myPath
                    ' The button starts collapsed, so it takes no space in the row until it is
                    ' made visible.
                    image2.Visibility = Visibility.Collapsed
                    image2.Tag = domain.Key
                    txtDomainName.Width = 100
                    ' The dictionary value is kept in the TextBlock's Tag instead of being shown.
                    txtDomainName.Tag = domain.Value
                    newStackPanel.Children.Add(txtDomainName)

                    newStackPanel.Children.Add(image2)

                    AddHandler image2.Click, AddressOf btnDeleteHost_Click
                    AddHandler newStackPanel.MouseEnter, AddressOf ShowAddRemoveButton
                    AddHandler newStackPanel.MouseLeave, AddressOf HideAddRemoveButton

                    objDomainNode = New TreeViewItem()
                    refNode = New TreeViewItem()
                    objDomainNode.Header = newStackPanel
                    objDomainNode.Visibility = Visibility.Visible
                    objDomainNode.Tag = "HOST"
                    ' Host nodes also get an empty placeholder child, so they are expandable.
                    ' Their Expanded events go to ParentNode_Expanded through the handler added on
                    ' tvHost.
                    objDomainNode.Items.Add(refNode)
                    objDomainNode.Margin = New Thickness(4)

                    ' Inserting at index 0 reverses the dictionary order: entries enumerated as A,
                    ' B, C are displayed as C, B, A.
                    objActiveDirNode.Items.Insert(0, objDomainNode)

                    newStackPanel = Nothing
                Next
            Else
                newStackPanel = New StackPanel
                newStackPanel.Orientation = Orientation.Horizontal
                button = New Button
                ' FindResource throws if PlainButtonStyle cannot be resolved from this control or
                ' its ancestors. The catch then logs the error and the link is never added.
                button.Style = Me.FindResource("PlainButtonStyle")
                button.Background = Brushes.Transparent

                button.Cursor = Cursors.Hand
                button.BorderBrush = Brushes.Transparent
                Dim txtHostInfo As New TextBlock
                txtHostInfo.Text = "Click here to Add Host..."
                txtHostInfo.TextDecorations = TextDecorations.Underline
                txtHostInfo.Foreground = Brushes.Blue
                button.Content = txtHostInfo
                AddHandler button.Click, AddressOf btnAddHostConfig_Click
                newStackPanel.Children.Add(button)

                refNode = New TreeViewItem()

                refNode.Header = newStackPanel
                refNode.Tag = "NoHost"
                refNode.Margin = New Thickness(4)
                objActiveDirNode.Items.Add(refNode)

                ' The root is expanded so the add-host link is visible without a click.
                objActiveDirNode.IsExpanded = True
            End If
            ' Publishes this tree through mGlob. This runs after either branch, but only when no
            ' exception occurred.
            mGlob.ReportTreeView = tvHost
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "FillTreeviewNodes")
        End Try
    End Sub

    ''' <summary>
    ''' Opens AddHost modally with the current host dictionary. Only an explicit True result
    ''' rebuilds the tree, from the dialog's lstConfiguredHost; a False or Nothing result changes
    ''' nothing here.
    ''' </summary>
    Private Sub btnAddHostConfig_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim addwindow As New AddHost
        Try
            addwindow.lstConfiguredHost = lstHostConfig
            ' Owning the dialog by the main window keeps it on top of that window.
            addwindow.Owner = System.Windows.Application.Current.MainWindow
            addwindow.ShowDialog()
            If addwindow.DialogResult = True Then
                If Not IsNothing(addwindow.lstConfiguredHost) Then
                    FillTreeViewNodes(addwindow.lstConfiguredHost)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "btnAddHostConfig_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the host named in the clicked button's Tag after a Yes/No confirmation. Every root
    ''' item is scanned, so several rows matching case-insensitively are each prompted.
    ''' DeletedTreeviewItem is overwritten on each confirmation, so only the last confirmed row
    ''' leaves the tree, while the store and lstHostConfig are updated by name.
    ''' </summary>
    Private Sub btnDeleteHost_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim deletehostflag As Boolean = False
        Dim DeletedTreeviewItem As TreeViewItem
        Try

            Dim hostnametodelete As String
            Dim clickedbutton As Button = sender
            hostnametodelete = clickedbutton.Tag
            Dim mActiveDirNodee As TreeViewItem = CType(tvHost.Items(0), TreeViewItem)

            For Each item In mActiveDirNodee.Items
                Dim spAddHost As StackPanel
                spAddHost = item.Header
                ' Index 1 is the host-name TextBlock in the row layout built by FillTreeViewNodes.
                ' A row with a different layout makes this cast or index fail, and the handler
                ' ends in the catch.
                Dim txtDomainName As TextBlock = spAddHost.Children(1)
                ' The comparison is invariant and case-insensitive, so "HostA" and "hosta" match.
                If String.Equals(hostnametodelete, txtDomainName.Text, StringComparison.InvariantCultureIgnoreCase) Then

                    If MessageBox.Show("Do you want to delete '" & hostnametodelete & "' from the list?", mVariables.GStr_MsgCap, MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                        deletehostflag = True

                        DeletedTreeviewItem = CType(item, TreeViewItem)

                    End If

                End If

            Next


            If deletehostflag Then

                ' The order is tree node, then the stored entry through mGlob.DeleteHostEntry,
                ' then the in-memory dictionary, so the rebuild below sees the reduced set.
                mActiveDirNodee.Items.Remove(DeletedTreeviewItem)
                mGlob.DeleteHostEntry(hostnametodelete)
                lstHostConfig.Remove(hostnametodelete)

                ' When the deleted host is the one currently selected, the report list in the
                ' selected tab is emptied.
                If String.Equals(SelectedHost, hostnametodelete, StringComparison.InvariantCultureIgnoreCase) Then

                    Dim gridv As GridView
                    Dim listv As ListView
                    ' A JobPanel tab nests its controls one level deeper
                    ' (Content.Content.Children) than other tabs (Content.Children). Every access
                    ' here is late-bound.
                    If Not TryCast(tvReports.SelectedItem.content, JobPanel) Is Nothing Then
                        Dim jobPanelob = CType(mGlob.ReportTab.SelectedItem.Content, JobPanel)
                        For Each child In tvReports.SelectedItem.content.content.children
                            ' The exact type-name comparison matches only a plain ListView, not a
                            ' subclass. If several children match, the last one wins.
                            If (child.GetType().ToString() = "System.Windows.Controls.ListView") Then
                                listv = child
                                gridv = TryCast(child.view, GridView)
                            End If
                        Next
                    Else
                        For Each child In tvReports.SelectedItem.content.children
                            If (child.GetType().ToString() = "System.Windows.Controls.ListView") Then
                                listv = child
                                gridv = TryCast(child.view, GridView)
                            End If
                        Next
                    End If

                    ' Clearing ItemsSource and the GridView columns leaves an empty list with no
                    ' headers.
                    listv.ItemsSource = Nothing
                    gridv.Columns.Clear()
                    listv = Nothing
                End If

                ' Once the last host row is gone, the tree is rebuilt from lstHostConfig; if that
                ' dictionary is also empty, the add-host link comes back.
                If mActiveDirNodee.Items.Count = 0 Then
                    FillTreeViewNodes(lstHostConfig)
                End If

            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "CollectorTask", "btnDeleteHost_Click")
        End Try

    End Sub
    ''' <summary>
    ''' Handles Expanded for every node in tvDomains, acting only on nodes tagged "Domain" that were
    ''' not expanded before. It drops the placeholder child and copies the domain name from the
    ''' header into SelectedDomain. It then either opens the credential popup or starts enumeration
    ''' on a background task: the browser-service path in mode 0 and the Active Directory path in
    ''' mode 1.
    ''' </summary>
    Private Sub DomainNodeExpand(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim txtDomainName As New TextBlock
        Dim sp As New StackPanel
        Dim domainName As String = ""
        Dim Password As String = ""
        Try
            ' The Finally block resets this wait cursor on every exit path, including the early
            ' Return.
            Mouse.OverrideCursor = Cursors.Wait
            mActiveDirNode = CType(e.OriginalSource, TreeViewItem)
            ' AlreadyExpandedList makes expansion one-shot per node, so collapsing and
            ' re-expanding does not enumerate again.
            If Not AlreadyExpandedList.Contains(mActiveDirNode) Then
                AlreadyExpandedList.Add(mActiveDirNode)
                If mActiveDirNode.Tag = "Domain" Then
                    Dim iscredential As Boolean = False

                    sp = CType(mActiveDirNode.Header, StackPanel)
                    mActiveDirNode.Items.Clear()
                    For Each item In sp.Children
                        ' The type-name check picks out TextBlocks. If the header holds more than
                        ' one, the last one sets SelectedDomain.
                        If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                            txtDomainName = CType(item, TextBlock)
                            SelectedDomain = txtDomainName.Text
                        End If
                    Next
                    If ADConnectionManager.EnumerationMode = 0 Then
                        Mouse.OverrideCursor = Cursors.Wait
                        ' When GetBindingOptions returns True, the popup is opened for credential
                        ' entry and the method returns without starting enumeration.
                        If ADConnectionManager.GetBindingOptions(SelectedDomain, iscredential) Then
                            Mouse.OverrideCursor = Nothing
                            txtUserName.Text = SelectedDomain
                            cboCredentialUserName.IsEnabled = False
                            popCredential.IsOpen = True
                            popCredential.StaysOpen = True
                            Return
                        Else
                            Mouse.OverrideCursor = Nothing
                            ' Enumeration runs off the UI thread, so this handler returns at once.
                            Task.Factory.StartNew(AddressOf StartHostEnumerationInBrowserService)
                        End If
                    ElseIf ADConnectionManager.EnumerationMode = 1 Then
                        If ADConnectionManager.GetBindingOptions(SelectedDomain, iscredential) Then
                            Mouse.OverrideCursor = Nothing
                            txtUserName.Text = SelectedDomain
                            cboCredentialUserName.IsEnabled = False
                            popCredential.IsOpen = True
                            popCredential.StaysOpen = True
                            Return
                        Else
                            Mouse.OverrideCursor = Nothing
                            Task.Factory.StartNew(AddressOf StartHostEnumerationInActiveDirectory)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "DomainNodeExpand")
            ' On failure the node is taken out of AlreadyExpandedList. If it has no children, it
            ' gets its placeholder back and is collapsed, so expanding it again retries.
            If mActiveDirNode IsNot Nothing AndAlso mActiveDirNode Is e.OriginalSource Then
                AlreadyExpandedList.Remove(mActiveDirNode)
                If mActiveDirNode.Tag = "Domain" AndAlso mActiveDirNode.Items.Count = 0 Then
                    mActiveDirNode.Items.Add(New TreeViewItem())
                    mActiveDirNode.IsExpanded = False
                End If
            End If
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Looks up binding credentials for a domain, caches them in userList, and loads the domain's
    ''' servers from Active Directory into the given node through LoadServersInAD.
    ''' </summary>
    Private Sub HostEnumerationInActiveDirectory(ByVal objActiveDirNode As TreeViewItem, ByVal sDomWrkGroup As String)
        Dim ts As New ToolServices()
        Dim Password As String = ""
        Dim Username As String = ""
        ' Nothing converts to False for a Boolean, so the flag starts False.
        Dim IsCredential As Boolean = Nothing

        Try
            ' BeginInvoke queues the progress-bar start on the control's dispatcher without
            ' waiting. This lets it work when called from a background thread, where direct UI
            ' access would throw.
            Call Me.Dispatcher.BeginInvoke(New Action(Sub() ts.StartProgressBar()))
            Call ADConnectionManager.GetBindingCredentials(sDomWrkGroup, Username, Password, IsCredential)
            ADConnectionManager.IsLocalBinding = IsLocalCredential
            If Not userList.ContainsKey(sDomWrkGroup) Then
                ' CType of a Boolean to String gives "True" or "False".
                userList.Add(sDomWrkGroup, {Username, Username, CType(IsCredential, String)})
            End If
            LoadServersInAD(objActiveDirNode, sDomWrkGroup, Username, Password, IsCredential)

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "HostEnumerationInActiveDirectory")
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as HostEnumerationInActiveDirectory, except hosts are gathered through
    ''' GetHostsinDomainForBrowserService, which takes the domain first and the node second.
    ''' </summary>
    Private Sub HostEnumerationInBrowserService(ByVal objActiveDirNode As TreeViewItem, ByVal sDomWrkGroup As String)
        Dim ts As New ToolServices()
        Dim Password As String = ""
        Dim Username As String = ""
        Dim IsCredential As Boolean = Nothing

        Try
            Call Me.Dispatcher.BeginInvoke(New Action(Sub() ts.StartProgressBar()))
            Call ADConnectionManager.GetBindingCredentials(sDomWrkGroup, Username, Password, IsCredential)
            ADConnectionManager.IsLocalBinding = IsLocalCredential
            If Not userList.ContainsKey(sDomWrkGroup) Then
                userList.Add(sDomWrkGroup, {Username, Username, CType(IsCredential, String)})
            End If
            GetHostsinDomainForBrowserService(sDomWrkGroup, objActiveDirNode, Username, Password, IsCredential)

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "HostEnumerationInBrowserService")
        End Try
    End Sub
    ''' <summary>
    ''' Adds a "No Host Found" node under the field mActiveDirNode only when that node has no
    ''' children, then expands it. Any exception, including one from a Nothing field, is ignored
    ''' without logging.
    ''' </summary>
    Private Sub Emptyhost()
        Try
            If mActiveDirNode.Items.Count = 0 Then

                Dim sp As New StackPanel
                sp.Orientation = Orientation.Horizontal
                Dim txtEmptyHostName As New TextBlock
                Dim objnodomain As New TreeViewItem
                Dim imgDomain As New Image
                imgDomain.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgDomain.Height = 15
                sp.Children.Add(imgDomain)
                txtEmptyHostName.Text = "No Host Found"
                sp.Children.Add(txtEmptyHostName)
                objnodomain.Header = sp
                objnodomain.Tag = "NoHost"
                objnodomain.Margin = New Thickness(4)
                mActiveDirNode.Items.Add(objnodomain)
                mActiveDirNode.IsExpanded = True
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same as the parameterless overload, but the parameter shadows the field, so it acts on
    ''' whichever node the caller passes.
    ''' </summary>
    Private Sub Emptyhost(ByVal mActiveDirNode As TreeViewItem)
        Try
            If mActiveDirNode.Items.Count = 0 Then

                Dim sp As New StackPanel
                sp.Orientation = Orientation.Horizontal
                Dim txtEmptyHostName As New TextBlock
                Dim objnodomain As New TreeViewItem
                Dim imgDomain As New Image
                imgDomain.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgDomain.Height = 15
                sp.Children.Add(imgDomain)
                txtEmptyHostName.Text = "No Host Found"
                sp.Children.Add(txtEmptyHostName)
                objnodomain.Header = sp
                objnodomain.Tag = "NoHost"
                objnodomain.Margin = New Thickness(4)
                mActiveDirNode.Items.Add(objnodomain)
                mActiveDirNode.IsExpanded = True
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Fills the password box for the chosen user name, first from a saved profile and otherwise
    ''' from ADConnectionManager.TempProfileTable.
    ''' </summary>
    Private Sub cboUserName_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Try
            If cboUserName.Items.Count > 0 Then
                ' Clearing first means a name with no stored password leaves the box empty instead
                ' of showing the previous user's password.
                txtCredentialPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.SelectedItem.ToString()) Then
                    If ProfileManagment.IsProfileExists(cboUserName.SelectedItem.ToString()) Then
                        txtCredentialPassword.Password = ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString())
                    ElseIf ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                        Dim drpass As DataRow = Nothing
                        ' Rows.Find searches the table's primary key and throws if the table has
                        ' none. The trimmed name is the key value, and a miss returns Nothing.
                        drpass = ADConnectionManager.TempProfileTable.Rows.Find(cboUserName.SelectedItem.Trim())
                        If drpass IsNot Nothing Then
                            ' Column index 2 of the temporary profile row supplies the password.
                            txtCredentialPassword.Password = drpass(2).ToString()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Reportswindow", "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

End Class
