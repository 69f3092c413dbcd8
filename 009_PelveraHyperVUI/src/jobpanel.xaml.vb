' Hosts a sortable job list and a report toolbar. Clicking a column header sorts the list's
' default collection view by that header's text. Repeated clicks on the same header flip the
' direction, and the arrow template moves to that header. Refresh, customize and filter actions go
' through the shared Reportswindow in rptTable, which is first given the report tree and tab
' control. Export and email pass the current module-level report name, domain, database, query and
' date to shared helpers.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports System.Windows.Data
Imports Hyper_V_Suite_Common
Partial Public Class JobPanel
     Inherits UserControl
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Sort state carried between header clicks: the header last sorted and its direction, used to
    ''' decide whether the next click toggles.
    ''' </summary>
    Dim _lastHeaderClicked As GridViewColumnHeader = Nothing
    Dim _lastDirection As ListSortDirection = ListSortDirection.Ascending
    ''' <summary>
    ''' Shared report window driven by the refresh and customize buttons; the per-host filter
    ''' replaces it with a fresh instance.
    ''' </summary>
    Dim rptTable As New Reportswindow("")
    Private Sub GridViewColumnHeaderClickedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
        Dim direction As ListSortDirection
        Dim lstview As ListView = New ListView
        If headerClicked IsNot Nothing Then
            If headerClicked.Role <> GridViewColumnHeaderRole.Padding Then
                ' A different header always starts ascending, while the same header alternates,
                ' e.g. Ascending, then Descending, then Ascending.
                If headerClicked IsNot _lastHeaderClicked Then
                    direction = ListSortDirection.Ascending
                Else
                    If _lastDirection = ListSortDirection.Ascending Then
                        direction = ListSortDirection.Descending
                    Else
                        direction = ListSortDirection.Ascending
                    End If
                End If

                ' The header text is used as the sort property name, so a sortable column's header
                ' must match a property of the bound items.
                Dim header As String = TryCast(headerClicked.Column.Header, String)
                Sort(header, direction)

                If direction = ListSortDirection.Ascending Then
                    headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowUp"), DataTemplate)
                Else
                    headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowDown"), DataTemplate)
                End If

                ' Remove arrow from previously sorted header 
                If _lastHeaderClicked IsNot Nothing AndAlso _lastHeaderClicked IsNot headerClicked Then
                    _lastHeaderClicked.Column.HeaderTemplate = Nothing
                End If

                _lastHeaderClicked = headerClicked
                _lastDirection = direction
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing first keeps exactly one sort key, so the newest column replaces the previous
    ''' ordering rather than refining it.
    ''' </summary>
    Private Sub Sort(ByVal sortBy As String, ByVal direction As ListSortDirection)
        Dim dataView As ICollectionView = CollectionViewSource.GetDefaultView(Me.lstJobDisplay.ItemsSource)
        dataView.SortDescriptions.Clear()
        Dim sortDesc As New SortDescription(sortBy, direction)
        dataView.SortDescriptions.Add(sortDesc)
        dataView.Refresh()
    End Sub 'Sort
    Private Sub btnFilter_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' sender is late-bound; the button's own context menu is enabled and opened directly
        ' beneath it.
        sender.ContextMenu.IsEnabled = True
        sender.ContextMenu.PlacementTarget = sender
        sender.ContextMenu.Placement = Primitives.PlacementMode.Bottom
        sender.ContextMenu.IsOpen = True
    End Sub

     
    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        rptTable.RefreshDomain()
    End Sub
     
    Private Sub btnRefresh_Click1(sender As Object, e As RoutedEventArgs)
        rptTable.tvwConfiguredHost = ReportTreeView
        rptTable.ReportTabControl = ReportTab
        ' When no report tab control is set, the currently selected tab becomes the target for the
        ' refreshed report.
        If ReportTab Is Nothing Then rptTable.ReportTabControl = Selected_Tab
        rptTable.RefreshData()
    End Sub
     
    Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs)
        Dim eset As New ExportSettingsInfo
        eset.DomainName = RDomainName
        eset.ReportGenerateDate = RGeneratedDate
        eset.ApplicationDirectoryPath = CurrentPath("")
        eset.ReportName = RReportName
        ExportReportUsingReportServicesForReports(eset, RDBName, ReportViewerQuery)
    End Sub

     
    Private Sub btnCustomize_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim rCust As New CustomizeReports
        rCust.SelectedDom = RDomainName
        rptTable.tvwConfiguredHost = ReportTreeView
        rptTable.ReportTabControl = ReportTab
        Dim rslt As System.Windows.Forms.DialogResult = rCust.ShowDialog
        ' The report is re-rendered only when the dialog returns OK; cancelling leaves the current
        ' view unchanged.
        If (rslt = System.Windows.Forms.DialogResult.OK) Then
            If ReportTab Is Nothing Then rptTable.ReportTabControl = Selected_Tab
            rptTable.TabClicked(False, "", "")
        End If
    End Sub
     
    Private Sub btnFilter_Click_1(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim rcust As New CustomizeReportsbyhost
        ' A fresh Reportswindow replaces the shared one, so later refresh and customize clicks
        ' also use this instance.
        rptTable = New Reportswindow("")
        rcust.SelectedDom = RDomainName
        rcust.SelectedHos = RHostName
        rptTable.tvwConfiguredHost = ReportTreeView
        rptTable.ReportTabControl = ReportTab
        Dim rslt As System.Windows.Forms.DialogResult = rcust.ShowDialog
        If (rslt = System.Windows.Forms.DialogResult.OK) Then
            If rptTable.ReportTabControl Is Nothing Then rptTable.ReportTabControl = Selected_Tab
            rptTable.TabClicked(False, "", "")
        End If
        rcust = Nothing
    End Sub
     
    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs)
        EmailReportViewerDataEXUpdatedForReports(RReportName, ReportViewerQuery, RDBName, "", RDomainName, "", False, False, RGeneratedDate)
    End Sub
End Class
