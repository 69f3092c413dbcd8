' Builds and refreshes the report tabs of a Hyper-V report view. ArrangeReportTabs reshapes the
' tab strip by ReportName, using AddNewTab to add tabs that each hold a new JobPanel tagged with
' the parent control's name. When the tree selection changes, NodeClicked ensures the database
' tables exist and records the active tab and resource in the shared mGlob data handler. It then
' generates the report for a host, domain or VM and fills the ListView found in the selected tab.
' Afterwards it copies the query, database name, date and report name into shared JobPanel fields
' and the control's own properties.
#Region "Imports"
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports Pelvera.Hyper_V.Classes
#End Region


Partial Public Class Reportswindow
    Inherits System.Windows.Controls.UserControl
    Implements IActions

    ''' <summary>
    ''' True only while NodeClicked is refreshing a report; it is reset at the end of the successful
    ''' path, not in Finally.
    ''' </summary>
    Private IsVisitedRM As Boolean
    ''' <summary>
    ''' Expanded when InsertLanguageAttributes adds its "No VM found" placeholder, so it must be set
    ''' before an empty list reaches that method.
    ''' </summary>
    Private TreeParentNode As TreeViewItem

    ''' <summary>
    ''' Each case removes the second tab (index 1) and appends its own tabs, so the tab strip must
    ''' already hold at least two tabs. Memory and CurrentStatus leave the tabs unchanged, and
    ''' HardDisk keeps index 1.
    ''' </summary>
    Private Sub ArrangeReportTabs()
        Dim strRecordCount As String = ""
        Dim mReportHeader As String = ReportName
        Select Case mReportHeader


            Case "Summary"
                ReportTabs.Items.RemoveAt(1)
                AddNewTab("Management")
            Case "Memory"

            Case "Networking"
                ReportTabs.Items.RemoveAt(1)
                AddNewTab("Advanced Features")
            Case "Processor"
                ' Example: tabs [A, B] become [A, NUMA Topology, Configuration].
                ReportTabs.Items.RemoveAt(1)
                AddNewTab("NUMA Topology")
                AddNewTab("Configuration")
            Case "Replication"
                ReportTabs.Items.RemoveAt(1)
            Case "CurrentStatus"

            Case "Snapshots"
                ReportTabs.Items.RemoveAt(1)
                AddNewTab("Memory")
                AddNewTab("Processor")
                AddNewTab("Integration Services")
                AddNewTab("Management Actions")
                AddNewTab("Permissions")
                AddNewTab("Show All")
            Case "HardDisk"
                ' Example: with tabs [A, B], Permissions is inserted at Count - 1 = 1, giving [A,
                ' Permissions, B].
                AddNewTab("Permissions", True)
            Case "IntegrationServices"
                ReportTabs.Items.RemoveAt(1)
            Case "DVDDrive"
                ReportTabs.Items.RemoveAt(1)
        End Select
    End Sub
    ''' <summary>
    ''' The tab's Name is the header with spaces removed, so "Integration Services" becomes
    ''' "IntegrationServices". A failure anywhere is shown in a message box instead of being raised.
    ''' </summary>
    Private Sub AddNewTab(ByVal mstrHeader As String, Optional ByVal ABIsInsert As Boolean = False)
        Dim newTab As TabItem = Nothing
        Try
            newTab = New TabItem
            Dim mContent As New JobPanel
            ' Parent is read late-bound. If it is Nothing or has no Name, the JobPanel's Tag stays
            ' unset and the tab is still added.
            Try
                Dim lobjParent As Object = Me.Parent
                ' NodeClicked later reads this Tag as the report resource.
                mContent.Tag = lobjParent.Name
            Catch ex As Exception

            End Try

            With newTab
                .Name = mstrHeader.Replace(" ", "")
                .Visibility = System.Windows.Visibility.Visible
                .Header = mstrHeader
                .Content = mContent
                .VerticalAlignment = VerticalAlignment.Stretch
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
                .VerticalContentAlignment = VerticalAlignment.Stretch
                .HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch
            End With
            If ABIsInsert Then
                ' Places the tab just before the last existing tab. On an empty tab strip the
                ' index is -1, and the exception goes to the message box.
                Me.ReportTabs.Items.Insert((Me.ReportTabs.Items.Count) - 1, newTab)

            Else
                Me.ReportTabs.Items.Add(newTab)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Adds one "VM"-tagged node per name under aRoot. An empty list adds a single "NoVM"
    ''' placeholder instead. Errors are swallowed, for example a null list.
    ''' </summary>
    Private Sub InsertLanguageAttributes(ByVal aRoot As TreeViewItem, ByVal treeChildrens As List(Of String))
        Dim mNewTreeItem As New TreeViewItem
        Dim mImage As System.Windows.Controls.Image
        Dim mNewTreeTextBLock As New TextBlock
        Dim mChildStack As New StackPanel
        Try
            Dim treeChildren As String

            ' A null list throws here, and the Catch below silently swallows it.
            If treeChildrens.Count > 0 Then


                For Each treeChildren In treeChildrens

                    mChildStack = New StackPanel()
                    mChildStack.Orientation = Orientation.Horizontal
                    mNewTreeTextBLock = New TextBlock
                    'Image Loading and Setting Size
                    mImage = New System.Windows.Controls.Image()
                    ' Relative URI resolved against the application; each icon is scaled to 15
                    ' pixels high.
                    mImage.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                    mImage.Height = 15
                    mChildStack.Children.Add(mImage)
                    'TextBlock Value Adding
                    mNewTreeTextBLock.Text = treeChildren
                    mChildStack.Children.Add(mNewTreeTextBLock)
                    'Main Tree Stack Adding
                    mNewTreeItem = New TreeViewItem

                    mNewTreeItem.Header = mChildStack
                    mNewTreeItem.Tag = "VM"
                    mNewTreeItem.Margin = New Thickness(4.0F)
                    aRoot.Items.Add(mNewTreeItem)
                Next
            Else
                mChildStack = New StackPanel()
                mChildStack.Orientation = Orientation.Horizontal
                mNewTreeTextBLock = New TextBlock
                'Image Loading and Setting Size
                mImage = New System.Windows.Controls.Image()
                mImage.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                mImage.Height = 15
                mChildStack.Children.Add(mImage)
                'TextBlock Value Adding
                mNewTreeTextBLock.Text = "No VM found"
                mChildStack.Children.Add(mNewTreeTextBLock)
                'Main Tree Stack Adding
                mNewTreeItem = New TreeViewItem
                mNewTreeItem.Header = mChildStack
                mNewTreeItem.Tag = "NoVM"
                mNewTreeItem.Margin = New Thickness(4.0F)
                aRoot.Items.Add(mNewTreeItem)

                ' Runs after the placeholder is added, so if TreeParentNode is Nothing the
                ' placeholder stays in the tree.
                Me.TreeParentNode.IsExpanded = True

            End If
        Catch ex As Exception
            ' Only clears locals; nodes already added to aRoot remain.
            mNewTreeItem = Nothing
            mNewTreeTextBLock = Nothing
            mChildStack = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' IActions entry point; removes the given tab if it is present.
    ''' </summary>
    Public Sub CloseTab(ByVal tabItem As TabItem) Implements IActions.CloseTab
        Me.ReportTabs.Items.Remove(tabItem)
    End Sub
    Private Sub tvwConfiguredHost_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwConfiguredHost.SelectedItemChanged
        ' Every selection change forces a regeneration with dialogs. Because the date and status
        ' are passed ByRef, the updated values are copied back into ReportDate and ReportStatus.
        NodeClicked(True, ReportDate, ReportStatus, True, tvwConfiguredHost)
    End Sub

    Public Sub NodeClicked(ByVal ABForced As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String, Optional ByVal ABShowDialog As Boolean = True, Optional ByVal Node As TreeView = Nothing)
        Dim lobjGridView As System.Windows.Controls.GridView
        Dim lblvwVMItems As System.Windows.Controls.ListView
        lblvwVMItems = New System.Windows.Controls.ListView
        lobjGridView = New System.Windows.Controls.GridView
        Try

            ' The wait cursor is restored in Finally whether or not the refresh fails.
            System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
            If Not IsNothing(Node) Then
                LoadSelectedResourceNode(Node)
                ' Nodes tagged "Domain" produce no report. If nothing is selected, SelectedItem is
                ' Nothing and the resulting exception is logged.
                If Not (Node.SelectedItem.Tag = "Domain") Then
                    IsVisitedRM = True
                    ' The domain and host are pushed to the data handler and JobPanel only when a
                    ' domain is selected; otherwise earlier values persist.
                    If Not String.IsNullOrEmpty(SelectedDomain) Then
                        mGlob.GObj_DataHandler.GstrCustomDomainName = SelectedDomain
                        JobPanel.RDomainName = SelectedDomain
                        JobPanel.RHostName = SelectedHost
                    End If
                    ' Ensures the backend's tables exist before any report is generated.
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = SQLType.MicrosoftAccess Then
                        mGlob.GObj_DataHandler.CheckDb(".")
                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = SQLType.MicrosoftSQL Then
                        mGlob.GObj_DataHandler.CheckSQLDBTables(".")
                    End If
                    mGlob.GObj_DataHandler.GStr_Tab = ReportTabs.SelectedItem.Header.Trim

                    ' For a JobPanel tab, the ListView is searched in Content.Content.Children,
                    ' and the tag set by AddNewTab selects the resource. If several ListViews are
                    ' present, the last one found wins.
                    If TypeOf (ReportTabs.SelectedItem.content) Is JobPanel Then


                        Dim mJobPanel As JobPanel
                        mJobPanel = CType(ReportTabs.SelectedItem.Content, JobPanel)
                        If Not IsNothing(mJobPanel.Tag) And Not Hyper_V_Suite_Common.mGlob.ISEmpty(mJobPanel.Tag) Then
                            mGlob.GObj_DataHandler.GStr_Resource = CType(mJobPanel.Tag, String)
                        End If
                        For Each lContent As Object In ReportTabs.SelectedItem.content.content.children
                            If lContent.GetType.ToString = "System.Windows.Controls.ListView" Then
                                lblvwVMItems = lContent
                                lobjGridView = TryCast(lContent.view, System.Windows.Controls.GridView)
                            End If
                        Next
                    Else
                        ' For a tab that does not hold a JobPanel, the content itself is searched,
                        ' and the parent control's name becomes the resource.
                        Dim lobjResourceHostParent As Object = Me.Parent
                        mGlob.GObj_DataHandler.GStr_Resource = CType(lobjResourceHostParent.Name, String)
                        For Each lContent As Object In ReportTabs.SelectedItem.content.children
                            If lContent.GetType.ToString = "System.Windows.Controls.ListView" Then
                                lblvwVMItems = lContent
                                lobjGridView = TryCast(lContent.view, System.Windows.Controls.GridView)
                            End If
                        Next
                    End If
                    ' If no ListView was found, this clears the unattached ListView created above.
                    ' If the found ListView's View is not a GridView, TryCast yields Nothing and
                    ' Columns.Clear throws into the log.
                    lblvwVMItems.ItemsSource = Nothing
                    lobjGridView.Columns.Clear()

                    ' Only the first true flag picks the generator: host, then domain, then VM.
                    If Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST Then
                        mGlob.GenerateReportForHost(ABForced, ABShowDialog, ReportGenerated, ReportStatus, CustomFields)
                    ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_DOMAIN Then
                        mGlob.ShowReport(ABForced, ABShowDialog, ReportGenerated, ReportStatus)
                    ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_VM Then
                        mGlob.GenerateReportForVM(ABForced, ABShowDialog, ReportGenerated, ReportStatus, CustomFields)
                    End If

                    ' Fills the grid from the query and database name that the generator left on
                    ' GFrm.
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = SQLType.MicrosoftAccess Then
                        mGlob.FillDGridEx(lblvwVMItems, lobjGridView, mGlob.GObj_DataHandler.GFrm.ReportViewerSQLQuery, mGlob.GObj_DataHandler.GFrm.ReportDBName, , , True, False)
                    Else
                        mGlob.FillDGridSQLEX(lblvwVMItems, lobjGridView, mGlob.GObj_DataHandler.GFrm.ReportViewerSQLQuery, mGlob.GObj_DataHandler.GFrm.ReportDBName, , , True, False)
                    End If
                    ' Copies the query, database name and date into JobPanel's shared fields and
                    ' this control's properties.
                    JobPanel.ReportViewerQuery = mGlob.GObj_DataHandler.GFrm.ReportViewerSQLQuery
                    Me.ReportViewerSQLQuery = mGlob.GObj_DataHandler.GFrm.ReportViewerSQLQuery
                    Me.ReportDBName = mGlob.GObj_DataHandler.GFrm.ReportDBName
                    JobPanel.RDBName = mGlob.GObj_DataHandler.GFrm.ReportDBName
                    JobPanel.RGeneratedDate = Me.ReportDate
                    If mGlob.GObj_DataHandler.GStr_Resource = "Summary" Then
                        ' Example: resource "Summary" with tab "Management" gives
                        ' "Summary-Management".
                        JobPanel.RReportName = "Summary" & "-" & ReportTabs.SelectedItem.Header.Trim
                    Else
                        JobPanel.RReportName = mGlob.GObj_DataHandler.GStr_Resource & "-" & ReportTabs.SelectedItem.Header.Trim
                    End If

                    ' Refreshes the list view, the toolbar state and colour, and the status once
                    ' the grid is filled.
                    ValidateListView(lblvwVMItems)
                    ValidateToolBarControls()
                    ValidateToolBarColor()
                    SetStatus()
                    IsVisitedRM = False
                End If
            End If
        Catch ex As Exception
            ' Failures are logged with the VB error number and are not rethrown.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "NodeClicked")
        Finally
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        End Try
    End Sub

End Class
