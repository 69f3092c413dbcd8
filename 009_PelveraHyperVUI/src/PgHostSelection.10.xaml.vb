' Drives the host-selection page by handing domain and host enumeration to helper routines, then
' redrawing the page when results come back. There are two enumeration paths, browser service and
' Active Directory. Each one finishes by storing an EnumerationMode value (0 or 1) on
' ADConnectionManager and queuing a display step on the page's Dispatcher; that step fills the
' host tree and shows or hides the AD legend. Tree nodes that are still being filled get a spinner
' child, which QueryCheckForLoadingStatus later removes, marking the node empty if nothing else
' arrived. A block of small predicates matches a CounterCategoryClass on counter name and
' category.
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports Pelvera.Windows.Application.UI
Imports System.Security.Cryptography
Imports System.Windows.Controls.DataVisualization.Charting
Imports SELLETO.Hyper_V_Suite_Analyzer
Imports Pelvera.Hyper_V
Imports System.Windows.Threading
Imports System.Management.Automation
Imports Hyper_V_Suite_Common.SubscriptionWizard
Imports Pelvera.Hyper_V.UI.PgAddEditSubscription
Imports Microsoft
Imports Hyper_V_Suite_Hyper_VModel
Imports Pelvera.Hyper_V.Model
Imports SELLETO.Hyper_V_Suite_Analyzer.VMHealthAnalyzer
Imports Pelvera.Esent

Partial Public Class PgHostSelection
    Inherits Page

    ''' <summary>
    ''' Tree node that QueryPopulateADDomain, QueryPopulateADHosts and DisplayADHosts pass along
    ''' with SelectedDomain, so it must be set before they run; the *Node variants take their target
    ''' item as an argument instead.
    ''' </summary>
    Private nodeDomain As TreeViewItem

    ''' <summary>
    ''' Handed to LoadComboData when the cluster host list is shown; no code here assigns it, so it
    ''' carries whatever was stored before QueryGetClusterHostList runs.
    ''' </summary>
    Private dicCollectedInfo As Dictionary(Of String, String)

    Private Sub QueryRefreshDomains()
        RefreshDomain()
    End Sub

    Private Sub QueryLoadHosts()
        LoadServers()
    End Sub

    ''' <summary>
    ''' The host name is wrapped in single quotes, so a SelectedHost of HV01 yields "Contacting
    ''' 'HV01' Host...".
    ''' </summary>
    Private Sub mtdPassValueToPopup()
        objStatusUpdater.OnProcessStatusUpdate("Contacting '" & SelectedHost & "' Host...")
    End Sub


    Private Sub QueryPopulateADDomain()
        HostEnumerationInBrowser(nodeDomain, SelectedDomain)
    End Sub
    Private Sub QueryPopulateADHosts()
        HostEnumerationInActiveDirectory(nodeDomain, SelectedDomain)
    End Sub
    Private Sub DisplayADHosts()
        AddNodesForAD(nodeDomain, SelectedDomain, Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding)
    End Sub

    ''' <summary>
    ''' Fills the host combo first, then returns the connection form to its defaults; the drop-down
    ''' is opened last so the user sees the list that was just loaded.
    ''' </summary>
    Private Sub QueryGetClusterHostList()
        LoadComboData(dicCollectedInfo)

        btnRefreshHost.IsEnabled = True
        textHost.Clear()
        textDomain.Text = Environment.UserDomainName & "\" & Environment.UserName
        txtPasword.Clear()
        rdoNativeConnection.IsChecked = True
        rdoDirectConnection.IsChecked = True
        stkPanelLoading.Visibility = Visibility.Collapsed
        cmbHostName.IsDropDownOpen = True
    End Sub

    ''' <summary>
    ''' Despite its name, this only reports the entered host as nonexistent, hides the spinner and
    ''' re-enables the refresh button so the user can try again.
    ''' </summary>
    Private Sub QueryAddBrowsedComputer()

        stkPanelMessage.Visibility = Visibility.Visible
        txtMessage.Text = "The specified host does not exist. Specify a valid host name."


        stkPanelLoading.Visibility = Visibility.Collapsed
        btnRefreshHost.IsEnabled = True


    End Sub

 

    ''' <summary>
    ''' Only posts a progress line naming the cluster host; no collection happens in this method.
    ''' </summary>
    Private Sub QueryGetClusterVMList(ByVal ClusterHostName As String)

        objStatusUpdater.OnProcessStatusUpdate("Collecting VM list for '" & ClusterHostName & "' Host...")

    End Sub

    ''' <summary>
    ''' Hands the hosts and their flags to FillTreeViewNodes, then resets the cluster connection
    ''' form to defaults (current user, blank host and password) and closes the connecting popup.
    ''' </summary>
    Private Sub QueryDisplayHosts(ByVal listHosts As List(Of String), ByVal dictHostDetails As Dictionary(Of String, Boolean))

        FillTreeViewNodes(listHosts, dictHostDetails)
        btnExportResources.IsEnabled = True
        btnRefreshClusterHost.IsEnabled = True

        rdoRefreshDefault.IsChecked = True

        txtClusterHost.Clear()
        textClusterDomain.Text = Environment.UserDomainName & "\" & Environment.UserName
        txtClusterPasword.Clear()
        rdoClusterNativeConnection.IsChecked = True
        rdoClusterDirectConnection.IsChecked = True
        ' StaysOpen is cleared after the popup is closed, so if the popup is opened again it will
        ' close on a click outside it.
        popup_ConnectingIcon.IsOpen = False

        popup_ConnectingIcon.StaysOpen = False

        stkPanelClusterLoading.Visibility = Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Hides the cluster spinner, shows Msg in lblClusterMessage and re-enables export so the user
    ''' can still act after a failed collection.
    ''' </summary>
    Private Sub QueryDisplayHostError(ByVal Msg As String)
        stkPanelClusterLoading.Visibility = Visibility.Collapsed
        lblClusterMessage.Visibility = Visibility.Visible
        lblClusterMessage.Content = Msg
        btnExportResources.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Same steps as QueryDisplayHostError, so warnings and errors look identical on the page.
    ''' </summary>
    Private Sub QueryDisplayHostWarning(ByVal Msg As String)
        stkPanelClusterLoading.Visibility = Visibility.Collapsed
        lblClusterMessage.Visibility = Visibility.Visible
        lblClusterMessage.Content = Msg
        btnExportResources.IsEnabled = True
    End Sub

    Private Sub QueryPopulateADDomainNode(ByVal tvItem As TreeViewItem, ByVal DomainName As String)
        HostEnumerationInBrowser(tvItem, DomainName)
    End Sub

    Private Sub QueryPopulateADHostsNode(ByVal tvItem As TreeViewItem, ByVal DomainName As String)
        HostEnumerationInActiveDirectory(tvItem, DomainName)
    End Sub


    ''' <summary>
    ''' Appends a placeholder child whose header is a small spinner followed by "Collecting Host
    ''' list for &lt;host&gt;"; Items.Add puts it last, so it sits at index 0 only when tvParent had
    ''' no children.
    ''' </summary>
    Private Sub mtdDisplaySchedulerLoading(ByVal tvParent As TreeViewItem, ByVal varHostName As String)

        '' Add a loading icon to indicate the time being collection.
        Dim lblLoadingStatus As TextBlock = New TextBlock
        Dim stpSchedulerLoad As Hyper_V_Suite_Controls.SmallLoading = New Hyper_V_Suite_Controls.SmallLoading
        Dim stackPanel As StackPanel = New StackPanel

        Dim tvItem As TreeViewItem = New TreeViewItem

        stackPanel.Orientation = System.Windows.Controls.Orientation.Horizontal
        lblLoadingStatus.Text = "Collecting Host list for " & varHostName
        stackPanel.Children.Add(stpSchedulerLoad)
        stackPanel.Children.Add(lblLoadingStatus)
        tvItem.Header = stackPanel
        tvParent.Items.Add(tvItem)
    End Sub

    ''' <summary>
    ''' Builds the same placeholder as mtdDisplaySchedulerLoading from fresh controls, so every call
    ''' adds one more child.
    ''' </summary>
    Private Sub mtdDisplayLoading(ByVal tvParent As TreeViewItem, ByVal varHostName As String)

        '' Add a loading icon to indicate the time being collection.
        Dim lblLoadingStatus As TextBlock = New TextBlock
        Dim stpCurrentLoading As Hyper_V_Suite_Controls.SmallLoading = New Hyper_V_Suite_Controls.SmallLoading
        Dim stackPanel As StackPanel = New StackPanel

        Dim tvItem As TreeViewItem = New TreeViewItem

        stackPanel.Orientation = System.Windows.Controls.Orientation.Horizontal
        lblLoadingStatus.Text = "Collecting Host list for " & varHostName
        stackPanel.Children.Add(stpCurrentLoading)
        stackPanel.Children.Add(lblLoadingStatus)
        tvItem.Header = stackPanel
        tvParent.Items.Add(tvItem)
    End Sub

    ''' <summary>
    ''' The blnDomain flag goes straight to AddNodesForAD; DisplayADHosts passes
    ''' ADConnectionManager.IsLocalBinding in this slot.
    ''' </summary>
    Private Sub QueryPopulateHostsFromDomain(ByVal tvItem As TreeViewItem, ByVal DomainName As String, ByVal blnDomain As Boolean)
        AddNodesForAD(tvItem, DomainName, blnDomain)
    End Sub

    ''' <summary>
    ''' Removes the first child without checking what it is, so it should follow a placeholder added
    ''' to a node that had no earlier children; on a node with no children, RemoveAt(0) throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Private Sub QueryCheckForLoadingStatus(ByVal tvItem As TreeViewItem)
        tvItem.Items.RemoveAt(0)
        ' If the placeholder was the only child, the enumeration added nothing and UpdateEmptyNode
        ' handles the empty node.
        If tvItem.Items.Count = 0 Then
            UpdateEmptyNode(tvItem)
        End If
    End Sub

    ''' <summary>
    ''' Shows Msg in the message panel, hides the spinner and restores the refresh button, ending
    ''' the host loading state.
    ''' </summary>
    Private Sub DispQueryNotAbleToConnect(ByVal Msg As String)
        stkPanelMessage.Visibility = Visibility.Visible
        txtMessage.Text = Msg
        stkPanelLoading.Visibility = Visibility.Collapsed
        btnRefreshHost.IsEnabled = True
    End Sub

    ''' <summary>
    ''' These predicates use And rather than AndAlso, so both comparisons are evaluated even when
    ''' the names already differ.
    ''' </summary>
    Private Function IsReportCounter(ByVal varCounter As CounterCategoryClass, ByVal strCounterName As String, ByVal strCategory As String) As Boolean
        Return varCounter.CounterName = strCounterName And varCounter.CounterCategory = strCategory
    End Function

    ''' <summary>
    ''' The name comes from the pair's Key and the category is passed separately; the pair's Value
    ''' is ignored. Several of the functions that follow have this same body.
    ''' </summary>
    Private Function IsReportCounterEntry(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = strCategory
    End Function

    Private Function IsReportCounterSelected(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = strCategory
    End Function

    Private Function IsReportCounterListed(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = strCategory
    End Function

    Private Function IsMonitorCounterEntry(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = strCategory
    End Function

    Private Function IsMonitorCounterSelected(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = strCategory
    End Function

    Private Function IsMonitorCounterListed(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = strCategory
    End Function

    Private Function IsMonitorCounterDefault(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = strCategory
    End Function

    ''' <summary>
    ''' The category is fixed to "Memory" and the name is read from the PerformanceCounter, e.g. a
    ''' counter named "Available MBytes" matches only a Memory entry with that name.
    ''' </summary>
    Private Function IsMemoryCounter(ByVal varCounter As CounterCategoryClass, ByVal perfCounter As PerformanceCounter) As Boolean
        Return varCounter.CounterName = perfCounter.CounterName And varCounter.CounterCategory = "Memory"
    End Function

    Private Function IsPerformanceCounterInCategory(ByVal Count As CounterCategoryClass, ByVal perfCounter As PerformanceCounter, ByVal strCategory As String) As Boolean
        Return Count.CounterName = perfCounter.CounterName And Count.CounterCategory = strCategory
    End Function

    ''' <summary>
    ''' Same test as IsCounterEntryInCategory, with the category fixed to "LogicalDisk".
    ''' </summary>
    Private Function IsLogicalDiskCounter(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String)) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = "LogicalDisk"
    End Function

    Private Function IsCounterEntryInCategory(ByVal Count As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return Count.CounterName = kvCounter.Key And Count.CounterCategory = strCategory
    End Function

    Private Function IsCounterEntryInSelectedCategory(ByVal Count As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return Count.CounterName = kvCounter.Key And Count.CounterCategory = strCategory
    End Function

    Private Function IsCounterEntryInListedCategory(ByVal Count As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return Count.CounterName = kvCounter.Key And Count.CounterCategory = strCategory
    End Function

    Private Function IsCounterEntryInDefaultCategory(ByVal Count As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String), ByVal strCategory As String) As Boolean
        Return Count.CounterName = kvCounter.Key And Count.CounterCategory = strCategory
    End Function

    ''' <summary>
    ''' Unlike the others, both parts come from the pair: Key is the counter name and Value is its
    ''' category.
    ''' </summary>
    Private Function IsCounterPair(ByVal varCounter As CounterCategoryClass, ByVal kvCounter As KeyValuePair(Of String, String)) As Boolean
        Return varCounter.CounterName = kvCounter.Key And varCounter.CounterCategory = kvCounter.Value
    End Function

    ''' <summary>
    ''' Compares the checkbox Content with the name, and only the first element of arrCategory with
    ''' the category; an empty array raises IndexOutOfRangeException.
    ''' </summary>
    Private Function IsCheckedCounter(ByVal Counter As CounterCategoryClass, ByVal chkCounter As System.Windows.Controls.CheckBox, ByVal arrCategory() As String) As Boolean
        Return Counter.CounterName = chkCounter.Content And Counter.CounterCategory = arrCategory(0).ToString()
    End Function

    ''' <summary>
    ''' Same body as IsCheckedCounter.
    ''' </summary>
    Private Function IsCheckedCounterInCategory(ByVal Counter As CounterCategoryClass, ByVal chkCounter As System.Windows.Controls.CheckBox, ByVal arrCategory() As String) As Boolean
        Return Counter.CounterName = chkCounter.Content And Counter.CounterCategory = arrCategory(0).ToString()
    End Function

    ''' <summary>
    ''' Because the list is passed ByRef, GetDomainsForBrowserService can replace the caller's list
    ''' instead of only adding to it; "computers" and False are passed through unchanged.
    ''' </summary>
    Private Sub QueryGetBrowsedHosts(ByRef listHosts As List(Of String))
        mGlob.GetDomainsForBrowserService(listHosts, "computers", False)
    End Sub

    ''' <summary>
    ''' Stores browser-service mode (0) before queuing the display, so the value is already set when
    ''' DisplayBrowsedHosts runs; BeginInvoke returns without waiting.
    ''' </summary>
    Private Sub QueryBrowserServiceCompleted(ByVal listHosts As List(Of String), ByVal dictHostDetails As Dictionary(Of String, Boolean))
        Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = 0
        Dispatcher.BeginInvoke(New Action(Sub() DisplayBrowsedHosts(listHosts, dictHostDetails)))
    End Sub

    ''' <summary>
    ''' Browser results hide the AD legend; the tree is filled before the host grid is shown and the
    ''' loading panel is collapsed.
    ''' </summary>
    Private Sub DisplayBrowsedHosts(ByVal listHosts As List(Of String), ByVal dictHostDetails As Dictionary(Of String, Boolean))
        stkPanelADLegend.Visibility = Visibility.Collapsed
        FillTreeViewNodes(listHosts, dictHostDetails)
        grdHostList.Visibility = Visibility.Visible
        stkPanelHostLoading.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Same pattern as QueryGetBrowsedHosts, but calls GetDomainsAD and passes the host-details
    ''' dictionary by reference.
    ''' </summary>
    Private Sub QueryGetADHosts(ByRef dictHostDetails As Dictionary(Of String, Boolean))
        mGlob.GetDomainsAD(dictHostDetails, "computers", False)
    End Sub

    ''' <summary>
    ''' Stores AD mode (1), then queues DisplayADBrowsedHosts on the page's dispatcher thread.
    ''' </summary>
    Private Sub QueryADHostsCompleted(ByVal listHosts As List(Of String), ByVal dictHostDetails As Dictionary(Of String, Boolean))
        Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = 1
        Dispatcher.BeginInvoke(New Action(Sub() DisplayADBrowsedHosts(listHosts, dictHostDetails)))
    End Sub

    ''' <summary>
    ''' Differs from DisplayBrowsedHosts only in showing the AD legend.
    ''' </summary>
    Private Sub DisplayADBrowsedHosts(ByVal listHosts As List(Of String), ByVal dictHostDetails As Dictionary(Of String, Boolean))
        stkPanelADLegend.Visibility = Visibility.Visible
        FillTreeViewNodes(listHosts, dictHostDetails)
        grdHostList.Visibility = Visibility.Visible
        stkPanelHostLoading.Visibility = Visibility.Collapsed
    End Sub

End Class
