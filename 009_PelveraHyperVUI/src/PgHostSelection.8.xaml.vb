' Builds check-box tree items for a host's performance counters and keeps the page's counter
' selection list in step with which boxes are ticked. The three builders read VM network counters,
' VM storage counters, or a fixed set of VM summary counters. Each box's Tag holds
' "category|host|attribute|description", and the checked and unchecked handlers split it to find
' or create matching CounterCategoryClass entries. A box is ticked before its handlers are
' attached, so it reflects a saved selection without adding it again. The page also lists domains,
' either on a background task when a radio button is chosen or directly when the network view is
' refreshed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports System.DirectoryServices
Imports System.Xml.XPath
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports Pelvera.Wmi


Imports System.Management

Imports System.Data.OleDb
Imports System.Drawing.Imaging

Imports Hyper_V_Suite_Common.TTreeViewConstants
Imports Hyper_V_Suite_Common.Environment
Imports Hyper_V_Suite_Common.Application
Imports Hyper_V_Suite_Common.UAC
Imports Hyper_V_Suite_Common.ADHelper
Imports Hyper_V_Suite_Common.WmiRegistration
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.NwManager
Imports Hyper_V_Suite_Common.DomainManager
Imports Hyper_V_Suite_Common.UserManager
Imports Hyper_V_Suite_Common.ServerPropertiesManager
Imports Hyper_V_Suite_Common.FileHandling
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.SQLConnectionManager
Imports Hyper_V_Suite_Common.XMLValuesManager
Imports Hyper_V_Suite_Common.Groups
Imports Hyper_V_Suite_Common.Configuration
Imports Hyper_V_Suite_Common.GroupTreeConstants
Imports Hyper_V_Suite_Common.DeviceTypeConstants
Imports Hyper_V_Suite_Common.NWNodeTypeConstants
Imports Hyper_V_Suite_Controls
Imports Pelvera.Hyper_V.Common
Imports Pelvera.Hyper_V.Common.CounterStore
Imports System.Windows.Threading
Imports Pelvera.Hyper_V.Reporter
Imports Pelvera.Hyper_V.Monitor

Partial Public Class PgHostSelection
    Inherits Page

    ''' <summary>
    ''' Domain names filled by RefreshDomain in browser-service mode; it is cleared at the start of
    ''' every refresh, so names never pile up across refreshes.
    ''' </summary>
    Private lstDomainList As New List(Of String)
    ''' <summary>
    ''' Reset to False only on the browser-service path, just before that enumeration task starts;
    ''' the Active Directory path leaves it as it was.
    ''' </summary>
    Private blnStopEnumeration As Boolean

    ''' <summary>
    ''' Replaces the children of tvParentLoad with one check box per distinct counter name in the
    ''' category on strHost, tagged with the "VM Network" attribute. If the category is missing, a
    ''' single item tagged "NoCounters" is added instead. If the category exists but has no
    ''' instances, the parent is left empty with no placeholder. Any failure is logged, and items
    ''' added before it stay in the tree.
    ''' </summary>
    Private Sub GetVMNetworkPerformanceCounters(ByVal strHost As String, ByVal strCounterCategory As String, ByVal tvParentLoad As TreeViewItem)
        Try

            tvParentLoad.Items.Clear()
            Dim ArrInstanceNames As String()
            Dim Counters As New List(Of String)
            Dim list As Dictionary(Of String, String) = New Dictionary(Of String, String)()
            Dim arr As New ArrayList
            Dim PerfCounterCategory As New PerformanceCounterCategory(strCounterCategory, strHost)
            If PerformanceCounterCategory.Exists(strCounterCategory, strHost) Then
                ArrInstanceNames = PerfCounterCategory.GetInstanceNames()
                If ArrInstanceNames.Length <> 0 Then
                    For i As Integer = 0 To ArrInstanceNames.Length - 1
                        ' Each instance returns its own counter objects, so names repeat: 3
                        ' instances of 5 counters put 15 entries in arr, which the dictionary
                        ' below reduces to 5.
                        arr.AddRange(PerfCounterCategory.GetCounters(ArrInstanceNames(i)))
                    Next
                    For Each perfCounter As PerformanceCounter In arr
                        ' The first instance's help text is kept for each name; later duplicates
                        ' are skipped rather than letting Add throw on a repeated key.
                        If Not list.ContainsKey(perfCounter.CounterName) Then
                            list.Add(perfCounter.CounterName, perfCounter.CounterHelp.ToString())
                        End If
                    Next
                End If
                For Each pair As KeyValuePair(Of String, String) In list


                    Dim spCounters As New StackPanel
                    spCounters.Orientation = Orientation.Horizontal
                    Dim chkCounters As New CheckBox
                    Try
                        ' The inner Try swallows any lookup failure, so the box is simply left
                        ' unticked.
                        If lstCounterCategory.Count > 0 Then
                            Dim lstCC As Object = (From ccItem As CounterCategoryClass In lstCounterCategory _
                                                                      Where String.Equals(ccItem.CounterCategory, strCounterCategory) _
                                                                      And String.Equals(ccItem.CounterName, pair.Key) _
                                                                      And String.Equals(ccItem.Attributes, "VM Network")).ToList()
                            If lstCC.Count > 0 Then
                                ' This is set before the handlers at the next step are attached,
                                ' so pre-ticking a saved counter does not raise Checked or add a
                                ' second entry.
                                chkCounters.IsChecked = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    AddHandler chkCounters.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler chkCounters.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    chkCounters.Margin = New Thickness(4)
                    chkCounters.Content = pair.Key
                    ' Example Tag: "Cat|HostA|VM Network|help text"; the handlers read segment 0
                    ' as category, 1 as host, 2 as attribute and 3 as description.
                    chkCounters.Tag = strCounterCategory & "|" & strHost & "|VM Network|" & pair.Value
                    spCounters.Children.Add(chkCounters)


                    Dim tvCounters As New TreeViewItem
                    tvCounters.Header = spCounters

                    tvCounters.Margin = New Thickness(4)
                    tvParentLoad.Items.Add(tvCounters)

                Next


            Else
                ' Placeholder row shown when the category does not exist on the host; the parent
                ' is expanded so the message is visible at once.
                Dim spCounters As New StackPanel
                spCounters.Orientation = Orientation.Horizontal
                Dim txtCounterName As New TextBlock
                Dim imgCounters As New Image
                imgCounters.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgCounters.Height = 15
                spCounters.Children.Add(imgCounters)

                txtCounterName.Text = "No Counters Exist"
                spCounters.Children.Add(txtCounterName)

                Dim tvCounters As New TreeViewItem
                tvCounters.Header = spCounters
                tvCounters.Tag = "NoCounters"
                tvCounters.Margin = New Thickness(4)
                tvParentLoad.Items.Add(tvCounters)
                tvParentLoad.IsExpanded = True

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMNetworkPerformanceCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as GetVMNetworkPerformanceCounters, except that the attribute used for matching
    ''' and in the Tag is "VM Storage"; changes to one builder usually need the same change in the
    ''' other.
    ''' </summary>
    Private Sub GetVMStoragePerformanceCounters(ByVal strHost As String, ByVal strCounterCategory As String, ByVal tvParentLoad As TreeViewItem)
        Try
            tvParentLoad.Items.Clear()
            Dim ArrInstanceNames As String()
            Dim Counters As New List(Of String)
            Dim list As Dictionary(Of String, String) = New Dictionary(Of String, String)()
            Dim arr As New ArrayList
            Dim PerfCounterCategory As New PerformanceCounterCategory(strCounterCategory, strHost)
            ' Existence is tested on strHost; a false result leads to the "NoCounters" placeholder
            ' instead of an exception from the reads below.
            If PerformanceCounterCategory.Exists(strCounterCategory, strHost) Then
                ArrInstanceNames = PerfCounterCategory.GetInstanceNames()
                If ArrInstanceNames.Length <> 0 Then
                    For i As Integer = 0 To ArrInstanceNames.Length - 1
                        arr.AddRange(PerfCounterCategory.GetCounters(ArrInstanceNames(i)))
                    Next
                    For Each perfCounter As PerformanceCounter In arr
                        If Not list.ContainsKey(perfCounter.CounterName) Then
                            list.Add(perfCounter.CounterName, perfCounter.CounterHelp.ToString())
                        End If
                    Next
                End If
                For Each pair As KeyValuePair(Of String, String) In list

                    Dim spCounters As New StackPanel
                    spCounters.Orientation = Orientation.Horizontal
                    Dim chkCounters As New CheckBox
                    Try
                        If lstCounterCategory.Count > 0 Then
                            Dim lstCC As Object = (From ccItem As CounterCategoryClass In lstCounterCategory _
                                                                      Where String.Equals(ccItem.CounterCategory, strCounterCategory) _
                                                                      And String.Equals(ccItem.CounterName, pair.Key) _
                                                                      And String.Equals(ccItem.Attributes, "VM Storage")).ToList()
                            ' A saved entry must match category, counter name and the "VM Storage"
                            ' attribute to tick the box; the host is not compared here.
                            If lstCC.Count > 0 Then
                                chkCounters.IsChecked = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    AddHandler chkCounters.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler chkCounters.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    chkCounters.Margin = New Thickness(4)
                    chkCounters.Content = pair.Key
                    ' Same four-segment layout as the network Tag, with the storage attribute in
                    ' segment 2.
                    chkCounters.Tag = strCounterCategory & "|" & strHost & "|VM Storage|" & pair.Value
                    spCounters.Children.Add(chkCounters)


                    Dim tvCounters As New TreeViewItem
                    tvCounters.Header = spCounters

                    tvCounters.Margin = New Thickness(4)
                    tvParentLoad.Items.Add(tvCounters)

                Next


            Else
                Dim spCounters As New StackPanel
                spCounters.Orientation = Orientation.Horizontal
                Dim txtCounterName As New TextBlock
                Dim imgCounters As New Image
                imgCounters.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgCounters.Height = 15
                spCounters.Children.Add(imgCounters)

                txtCounterName.Text = "No Counters Exist"
                spCounters.Children.Add(txtCounterName)

                Dim tvCounters As New TreeViewItem
                tvCounters.Header = spCounters
                tvCounters.Tag = "NoCounters"
                tvCounters.Margin = New Thickness(4)
                tvParentLoad.Items.Add(tvCounters)
                tvParentLoad.IsExpanded = True

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMStoragePerformanceCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Adds eight fixed summary counters, not read from the host, mapping each display name to its
    ''' group (Processor, Memory or Hard Disk). Unlike the other builders, it does not clear
    ''' tvParentLoad first.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForHost(ByVal strHost As String, ByVal tvParentLoad As TreeViewItem)
        Try
            Dim lsteleCounter As Dictionary(Of String, String) = New Dictionary(Of String, String)()


            ' Keys must be unique: a repeated name makes Add throw, and the outer Catch logs it
            ' before any tree item is built.
            lsteleCounter.Add("CPU Usage %", "Processor")
            lsteleCounter.Add("Start Up Memory (MB)", "Memory")
            lsteleCounter.Add("Minimum Memory (MB)", "Memory")
            lsteleCounter.Add("Maximum Memory (MB)", "Memory")
            lsteleCounter.Add("Assigned Memory (MB)", "Memory")
            lsteleCounter.Add("Memory Demand (MB)", "Memory")
            lsteleCounter.Add("Maximum Disk Size (GB)", "Hard Disk")
            lsteleCounter.Add("Current Disk Size (GB)", "Hard Disk")

            For Each pair As KeyValuePair(Of String, String) In lsteleCounter

                Dim spCounters As New StackPanel
                spCounters.Orientation = Orientation.Horizontal
                Dim chkCounters As New CheckBox
                Try
                    ' Only the counter name and host are matched here, so a stored entry with
                    ' the same name for this host from any category ticks this box.
                    Dim lstCC As Object = (From ccItem As CounterCategoryClass In lstCounterCategory _
                        Where String.Equals(ccItem.CounterName, pair.Key) _
                        And String.Equals(ccItem.HostName, strHost)).ToList()
                    If lstCC.count > 0 Then
                        chkCounters.IsChecked = True
                    End If
                Catch ex As Exception
                End Try
                AddHandler chkCounters.Checked, AddressOf chkAutoAdded_OnChecked
                AddHandler chkCounters.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                chkCounters.Content = pair.Key
                ' "VM Summary " ends with a space, and the handlers compare segment 0 to that
                ' exact text; segment 3 is only a space, so the description comes from
                ' GetCounterDescription instead.
                chkCounters.Tag = "VM Summary " & "|" & strHost & "|" & pair.Value & "| "
                chkCounters.Margin = New Thickness(4)
                spCounters.Children.Add(chkCounters)


                Dim tvCounters As New TreeViewItem
                tvCounters.Header = spCounters

                tvCounters.Margin = New Thickness(4)
                tvParentLoad.Items.Add(tvCounters)

            Next

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Handles Checked for every generated box: it adds one selection entry unless a match already
    ''' exists, then shows the counter's description. Any exception, including a cast or split
    ''' failure, is swallowed.
    ''' </summary>
    Private Sub chkAutoAdded_OnChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim chkGetCheckeditem As New CheckBox
            Dim strSource As String = String.Empty
            Dim strCounterName As String = String.Empty

            ' OriginalSource is cast to CheckBox; anything else throws and ends up in the empty
            ' Catch.
            chkGetCheckeditem = DirectCast(e.OriginalSource, CheckBox)
            strSource = chkGetCheckeditem.Tag
            Dim thisArray() As String = strSource.Split("|"c)
            strCounterName = chkGetCheckeditem.Content
            ' IsChecked is a nullable Boolean; an indeterminate (Nothing) state is treated as not
            ' checked, so nothing is added.
            If chkGetCheckeditem.IsChecked Then
                ' The duplicate test compares category, name, host and attribute (segment 2) all
                ' together.
                Dim lstCC As Object = (From ccItem As CounterCategoryClass In lstCounterCategory _
                    Where String.Equals(ccItem.CounterCategory, thisArray(0).ToString) _
                    And String.Equals(ccItem.CounterName, chkGetCheckeditem.Content.ToString) _
                    And String.Equals(ccItem.HostName, thisArray(1).ToString) _
                    And String.Equals(ccItem.Attributes, thisArray(2).ToString)).ToList()
                If lstCC.Count > 0 Then
                Else
                    ' For summary boxes the stored attribute is the category text "VM Summary "
                    ' rather than the group from segment 2; other boxes store segment 2.
                    If String.Equals(thisArray(0).ToString, "VM Summary ", StringComparison.InvariantCultureIgnoreCase) Then
                        lstCounterCategory.Add(New CounterCategoryClass() With {.HostName = thisArray(1).ToString, .CounterCategory = thisArray(0).ToString, .CounterName = strCounterName, .Attributes = thisArray(0).ToString, .CounterDescription = thisArray(3).ToString()})
                    Else
                        lstCounterCategory.Add(New CounterCategoryClass() With {.HostName = thisArray(1).ToString, .CounterCategory = thisArray(0).ToString, .CounterName = strCounterName, .Attributes = thisArray(2).ToString, .CounterDescription = thisArray(3).ToString()})
                    End If
                End If
                ' Summary counters take their text from the fixed table in GetCounterDescription;
                ' other counters show the help text carried in Tag segment 3.
                If String.Equals(thisArray(0).ToString, "VM Summary ", StringComparison.InvariantCultureIgnoreCase) Then
                    txtBlockGetCounterDescription.Text = GetCounterDescription(strCounterName)
                Else
                    txtBlockGetCounterDescription.Text = thisArray(3).ToString()

                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles Unchecked: removes every selection entry matching the box's category, counter name
    ''' and host, whatever its attribute, then clears the description text.
    ''' </summary>
    Private Sub chkAutoAdded_OnUnchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim chkGetCheckeditem As New CheckBox
            Dim strSource As String = String.Empty
            Dim strCounterName As String = String.Empty

            chkGetCheckeditem = DirectCast(e.OriginalSource, CheckBox)
            strSource = chkGetCheckeditem.Tag
            strCounterName = chkGetCheckeditem.Content
            Dim thisArray() As String = strSource.Split("|"c)
            If chkGetCheckeditem.IsChecked = False Then
                If lstCounterCategory.Count > 0 Then
                    ' ToList takes a separate copy of the matches first, so the removals below do
                    ' not change the list while a query is still reading it; removing inside a
                    ' live query would throw.
                    Dim lstCC As Object = (From ccItem As CounterCategoryClass In lstCounterCategory _
                         Where String.Equals(ccItem.CounterCategory, thisArray(0).ToString) _
                         And String.Equals(ccItem.CounterName, chkGetCheckeditem.Content.ToString) _
                         And String.Equals(ccItem.HostName, thisArray(1).ToString)).ToList()

                    For Each ccItem As CounterCategoryClass In lstCC
                        lstCounterCategory.Remove(ccItem)
                    Next
                End If
                ' Cleared even when no matching entry was found.
                txtBlockGetCounterDescription.Text = ""
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This method returns the description for each counter category
    ''' </summary>
    ''' <param name="strThisCounterCategoryName">Counter Category Name</param>
    ''' <returns>Returns Counter Category Description </returns>
    Private Function GetCounterDescription(ByVal strThisCounterCategoryName As String)
        ' Returns fixed text for the eight summary counter names built by
        ' GetFavouritePerformanceCounterForHost; any other name falls through and returns the
        ' empty string.
        Dim strCounterDescription As String = ""
        Try
            ' Matching is exact, so "cpu usage %" does not match "CPU Usage %" and gets an empty
            ' description.
            Select Case strThisCounterCategoryName
                Case "CPU Usage %"
                    strCounterDescription = "This counter represents the %CPU Usage in the VM."
                Case "Start Up Memory (MB)"
                    strCounterDescription = "This counter represents the Startup Memory in the VM."
                Case "Minimum Memory (MB)"
                    strCounterDescription = "This counter represents the Minimum amount of memory in the VM."
                Case "Maximum Memory (MB)"
                    strCounterDescription = "This counter represents the Maximum amount of memory in the VM."
                Case "Assigned Memory (MB)"
                    strCounterDescription = "This counter represents the amount of memory assigned in the VM."
                Case "Memory Demand (MB)"
                    strCounterDescription = "This counter represents the amount of memory gets assigned where the Dynamic Memory enabled in the VM."
                Case "Maximum Disk Size (GB)"
                    strCounterDescription = "This counter represents the maximum number of disk space assigned in the VM."
                Case "Current Disk Size (GB)"
                    strCounterDescription = "This counter represents the current disk size space used in the VM."
                Case ""
                    strCounterDescription = ""
            End Select
        Catch ex As Exception

        End Try
        Return strCounterDescription
    End Function

    ''' <summary>
    ''' Runs when either domain-source radio button becomes checked. It hides the tree, shows a
    ''' Loading control in spFinal, and enumerates domains on a background task. Fresh collections
    ''' are created for each call and shared by the task and its continuation.
    ''' </summary>
    Private Sub AddDomainNodesForSelectedHost(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rbBrowserService.Checked, rbActiveDirectory.Checked
        Dim dictHostDomains As New Dictionary(Of String, Boolean)
        Dim lstHostDomains As New List(Of String)
        Dim taskEnumDomains As Task
        Try
            tvMain.Visibility = System.Windows.Visibility.Collapsed

            Dim ldngOnStart As New Loading
            ' Any earlier content of spFinal is removed, so only one Loading control is shown.
            spFinal.Children.Clear()
            spFinal.Children.Insert(0, ldngOnStart)
            ' The cancel button stays hidden while enumeration runs.
            btnCancel.Visibility = System.Windows.Visibility.Collapsed
            spFinal.Visibility = System.Windows.Visibility.Visible
            If rbBrowserService.IsChecked = True Then
                blnStopEnumeration = False
                taskEnumDomains = Task.Factory.StartNew(Sub() EnumDomainsByBrowserService(lstHostDomains, dictHostDomains))
                ' The continuation runs once the task ends, whether it finished or threw, and
                ' receives the same collections the task filled; no scheduler is passed to it.
                taskEnumDomains.ContinueWith(Sub(t) ShowEnumeratedDomains(lstHostDomains, dictHostDomains))
            ElseIf rbActiveDirectory.IsChecked = True Then
                ' If neither button is checked, no task starts and the Loading control stays in
                ' place.
                taskEnumDomains = Task.Factory.StartNew(Sub() EnumDomainsByActiveDirectory(lstHostDomains, dictHostDomains))
                taskEnumDomains.ContinueWith(Sub(t) ShowEnumeratedDomains(lstHostDomains, dictHostDomains))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the domain info button while the pointer is over a row; the row's second child must be
    ''' a Button, otherwise the cast fails and the error is swallowed.
    ''' </summary>
    Private Sub stp_Mouse_Enter(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim stack As StackPanel = DirectCast(sender, StackPanel)
            Dim btnDomainInfoView As Button = DirectCast(stack.Children(1), Button)
            btnDomainInfoView.Visibility = System.Windows.Visibility.Visible
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Hides that same second-child button when the pointer leaves; it expects the same panel
    ''' layout as the enter handler.
    ''' </summary>
    Private Sub stp_Mouse_Leave(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim stack As StackPanel = DirectCast(sender, StackPanel)
            Dim btnDomainInfoView As Button = DirectCast(stack.Children(1), Button)
            btnDomainInfoView.Visibility = System.Windows.Visibility.Collapsed
        Catch ex As Exception
        End Try
    End Sub
    Private Sub btnRefreshNwView_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RefreshDomain()
    End Sub

    ''' <summary>
    ''' Rebuilds the domain tree using the enumeration mode. Mode 0 fills the name list through the
    ''' browser service, mode 1 fills the dictionary from Active Directory, and any other value
    ''' leaves both empty. These calls are made directly on this thread rather than through a task.
    ''' </summary>
    Public Sub RefreshDomain()
        lstDomainList.Clear()
        Dim dictDomainList As New Dictionary(Of String, Boolean)

        Select Case Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode
            Case 0
                GetDomainsForBrowserService(lstDomainList, "computers", False)
            Case 1
                GetDomainsAD(dictDomainList, "computers", False)
        End Select

        ' Both collections are passed on, and one of them is always empty, depending on the mode.
        FillTreeViewNodes(lstDomainList, dictDomainList)
        ' The record of expanded nodes is cleared only after the tree has been refilled.
        AlreadyExpandedList.Clear()
    End Sub

    Private Sub cboConfiguredHost_KeyUp(sender As Object, e As KeyEventArgs) Handles cboConfiguredHost.KeyUp
        Try
            ' After an Up or Down arrow changes the combo box text, it is put back to the chosen
            ' host, or to the padded "Select a Host" prompt when none is chosen.
            If e.Key = Key.Up Or e.Key = Key.Down Then
                If Not IsNothing(SelectedHost) AndAlso Not String.IsNullOrEmpty(SelectedHost) Then
                    cboConfiguredHost.Text = SelectedHost
                Else
                    cboConfiguredHost.Text = "             Select a Host"
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboConfiguredHost_KeyUp")
        End Try
    End Sub
End Class
