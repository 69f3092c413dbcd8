' Code-behind for a window where the user adds hosts, loads the VM list for the selected host and
' picks performance counters to watch. Host addition and VM loading run in the status updater's
' ProcessStart handler, which calls Dispatcher.Invoke for the tree updates. The network and
' storage counter methods read a counter category from the local or a remote machine and show each
' counter as a checkbox under a given tree node. Checking or unchecking a box adds or removes an
' entry in the shared lstCounterCategory list, matched on counter name, category and host.
' Choosing a user name fills the password from a saved profile or from a temporary profile table.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Hyper_V_Suite_Common
Imports Pelvera.Windows.Application.UI

Partial Public Class LiveWindow
    Inherits Window

#Region " Module Level Declarations "

    ''' <summary>
    ''' These fields hold the host being added and how to connect to it. The "AddHost" branch of
    ''' OnStatusUpdaterProcessStart reads them; IsUseSavedCredentials goes to
    ''' AddHostIntoConnectionTable, and IsLocalUser decides which credential option
    ''' ByProcessType_SelectionChanged checks.
    ''' </summary>
    Private hostName As String
    Private domainName As String
    Private ADUserName As String
    Private IsDomainHost As Boolean
    Private IsLocalUser As Boolean
    Private IsUseSavedCredentials As Boolean
#End Region

#Region " LoadVMs "

    ''' <summary>
    ''' Returns the VM names that mGlob.GetVMList finds on strHost, using the given credentials and
    ''' the ISLocalCredential flag. The list is created empty before the call, so if the call
    ''' throws, the error is logged and an empty list is returned rather than Nothing.
    ''' </summary>
    Public Function LoadVMs(ByVal strHost As String, ByVal strUserName As String, ByVal strPassword As String) As List(Of String)
        Dim lstVMs As New List(Of String)
        Try
            Dispatcher.Invoke(New Action(Sub()
                                             Dim BusinessLogic As String = "Collecting VMs List for Monitoring" & vbCrLf
                                         End Sub))

            ' The result replaces the empty list only when GetVMList returns normally.
            lstVMs = Hyper_V_Suite_Common.mGlob.GetVMList(strHost, strUserName, strPassword, ISLocalCredential)


        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMs")

        End Try
        Return lstVMs
    End Function

#End Region

#Region " Monitoring Codes "

    ''' <summary>
    ''' Fills refTreeNic with one checkbox per counter in the category named NicValue on hostvalue.
    ''' It ends with a single "No Counters Exist" placeholder when the category is missing or yields
    ''' no counters.
    ''' </summary>
    Private Sub GetVMNetworkPerformanceCounters(ByVal hostvalue As String, ByVal NicValue As String, ByVal refTreeNic As TreeViewItem)
        Try
            ' Clearing first means a repeated call rebuilds the node instead of adding duplicate
            ' entries.
            refTreeNic.Items.Clear()
            Dim counterList As New ArrayList
            Dim ValidNetwork As Boolean
            Dim mCptn As PerformanceCounterCategory

            ' The host name is compared with the local machine name, ignoring case, so that the
            ' local form of the category constructor and of Exists is used for this machine. Any
            ' other name goes through the remote-machine overloads.
            If (String.Equals(hostvalue, Environment.MachineName, StringComparison.InvariantCultureIgnoreCase)) Then
                mCptn = New PerformanceCounterCategory(NicValue)
                ValidNetwork = PerformanceCounterCategory.Exists(NicValue)
            Else
                mCptn = New System.Diagnostics.PerformanceCounterCategory(NicValue, hostvalue)
                ValidNetwork = PerformanceCounterCategory.Exists(NicValue, hostvalue)
            End If

            ' The check runs before any counters are read. A category that does not exist skips
            ' straight to the placeholder at the end.
            If ValidNetwork Then
                Dim networkCounterlist As Dictionary(Of String, String)
                networkCounterlist = New Dictionary(Of String, String)
                Dim networks As String()
                Dim lstNetworks As New List(Of String)
                Try
                    networks = mCptn.GetInstanceNames()
                    ' A multi-instance category must be read one instance at a time. The Exit For
                    ' inside the loop means only the counters of the first instance are collected.
                    If networks.Length <> 0 Then
                        For i As Integer = 0 To networks.Length - 1
                            counterList.AddRange(mCptn.GetCounters(networks(i)))
                            Exit For
                        Next
                        For Each pcVM As PerformanceCounter In counterList
                            ' The dictionary keeps one entry per counter name, mapped to its help
                            ' text. If a name occurs more than once, the first help text wins.
                            If (Not networkCounterlist.ContainsKey(pcVM.CounterName)) Then
                                networkCounterlist.Add(pcVM.CounterName, pcVM.CounterHelp.ToString())
                            End If
                        Next
                    Else
                        ' When a category has no instances, the parameterless GetCounters reads
                        ' its counters directly.
                        counterList.AddRange(mCptn.GetCounters())
                        For Each pcVM As PerformanceCounter In counterList
                            If (Not networkCounterlist.ContainsKey(pcVM.CounterName)) Then
                                networkCounterlist.Add(pcVM.CounterName, pcVM.CounterHelp.ToString())
                            End If
                        Next


                    End If
                Catch ex As Exception
                    ' If reading instances or counters fails, this logs the error and the
                    ' dictionary stays empty, so the placeholder is shown instead of a partial
                    ' list.
                    Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMNetworkPerformanceCounters")
                End Try

                If networkCounterlist.Count > 0 Then
                    For Each networkCntr As KeyValuePair(Of String, String) In networkCounterlist

                        Dim tree1 As New StackPanel
                        tree1.Orientation = Orientation.Horizontal
                        Dim check1 As New CheckBox
                        Try
                            If lstCounterCategory.Count > 0 Then
                                ' A counter is shown checked when the selection already holds an
                                ' entry with the same name, category and host. This keeps earlier
                                ' choices visible after the node is rebuilt.
                                Dim result = lstCounterCategory.Where(Function(p) p.CounterName = networkCntr.Key And p.CounterCategory = NicValue And p.HostName = hostvalue).ToList()
                                If result.Count > 0 Then
                                    check1.IsChecked = True
                                End If
                            End If
                        Catch ex As Exception
                            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMNetworkPerformanceCOunters-Checked")
                        End Try

                        ' The handlers are attached after IsChecked has been set, so pre-checking
                        ' a stored counter does not raise Counter_Checked again.
                        AddHandler check1.Checked, AddressOf Counter_Checked
                        AddHandler check1.Unchecked, AddressOf Counter_Unchecked

                        check1.Margin = New Thickness(4)
                        check1.Content = networkCntr.Key
                        ' The tag has the form category|host|label|help, which Counter_Checked
                        ' splits by position. For example, "CatA|HV01|VM Network|Bytes sent"
                        ' becomes {"CatA", "HV01", "VM Network", "Bytes sent"}.
                        check1.Tag = NicValue & "|" & hostvalue & "|VM Network|" & networkCntr.Value

                        tree1.Children.Add(check1)

                        Dim treeCounter As New TreeViewItem
                        treeCounter.Header = tree1
                        treeCounter.Margin = New Thickness(4)

                        refTreeNic.Items.Add(treeCounter)
                    Next
                    ' Leaving here skips the placeholder code below, which runs only when no
                    ' counter was added.
                    Exit Sub
                End If


            End If

            Dim noCounterPanel As New StackPanel
            noCounterPanel.Orientation = Orientation.Horizontal
            Dim txt As New TextBlock
            Dim img As New Image
            img.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
            img.Height = 15
            noCounterPanel.Children.Add(img)
            txt.Text = "No Counters Exist"
            noCounterPanel.Children.Add(txt)

            Dim tree As New TreeViewItem
            tree.Header = noCounterPanel
            ' The "NoCounters" tag marks this item as a placeholder rather than a real counter.
            tree.Tag = "NoCounters"
            tree.Margin = New Thickness(4)
            refTreeNic.Items.Add(tree)
            refTreeNic.IsExpanded = True
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMNetworkPerformanceCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Does the same job as GetVMNetworkPerformanceCounters for the category named StorageValue,
    ''' and labels the entries "VM Storage". It differs in two ways. Counters are gathered from
    ''' every instance, not just the first. Instance reading has no inner Try, so a failure there
    ''' reaches the outer catch, which leaves the node empty with no placeholder.
    ''' </summary>
    Private Sub GetVMStoragePerformanceCounters(ByVal hostvalue As String, ByVal StorageValue As String, ByVal refTreeStorage As TreeViewItem)
        Try
            refTreeStorage.Items.Clear()
            Dim counterList As New ArrayList
            Dim ValidStorage As Boolean
            Dim mCptn As PerformanceCounterCategory

            If (String.Equals(hostvalue, System.Environment.MachineName, StringComparison.InvariantCultureIgnoreCase)) Then
                mCptn = New PerformanceCounterCategory(StorageValue)
                ValidStorage = PerformanceCounterCategory.Exists(StorageValue)
            Else
                mCptn = New System.Diagnostics.PerformanceCounterCategory(StorageValue, hostvalue)
                ValidStorage = PerformanceCounterCategory.Exists(StorageValue, hostvalue)
            End If

            If ValidStorage Then
                Dim storageCounterList As Dictionary(Of String, String)
                storageCounterList = New Dictionary(Of String, String)
                Dim storages As String()
                Dim lstStorageVMs As New List(Of String)
                storages = mCptn.GetInstanceNames()
                If storages.Length <> 0 Then
                    For i As Integer = 0 To storages.Length - 1
                        ' Collecting from every instance can bring in the same counter name many
                        ' times; the dictionary below keeps one entry per name.
                        counterList.AddRange(mCptn.GetCounters(storages(i)))
                    Next
                    For Each pcVM As PerformanceCounter In counterList
                        If (Not storageCounterList.ContainsKey(pcVM.CounterName)) Then
                            storageCounterList.Add(pcVM.CounterName, pcVM.CounterHelp.ToString())
                        End If
                    Next
                Else
                    counterList.AddRange(mCptn.GetCounters())
                    For Each pcVM As PerformanceCounter In counterList
                        If (Not storageCounterList.ContainsKey(pcVM.CounterName)) Then
                            storageCounterList.Add(pcVM.CounterName, pcVM.CounterHelp.ToString())
                        End If
                    Next

                End If
                If storageCounterList.Count > 0 Then
                    For Each storageCntr As KeyValuePair(Of String, String) In storageCounterList

                        Dim tree1 As New StackPanel
                        tree1.Orientation = Orientation.Horizontal
                        Dim check1 As New CheckBox
                        Try
                            If lstCounterCategory.Count > 0 Then
                                ' A box is pre-checked when the selection already holds this
                                ' counter name for the same category and host.
                                Dim result = lstCounterCategory.Where(Function(p) p.CounterName = storageCntr.Key And p.CounterCategory = StorageValue And p.HostName = hostvalue).ToList()
                                If result.Count > 0 Then
                                    check1.IsChecked = True
                                End If
                            End If
                        Catch ex As Exception
                            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMStoragePerformanceCOunters-Checked")
                        End Try

                        AddHandler check1.Checked, AddressOf Counter_Checked
                        AddHandler check1.Unchecked, AddressOf Counter_Unchecked

                        check1.Margin = New Thickness(4)
                        check1.Content = storageCntr.Key
                        ' The tag is category|host|"VM Storage"|help, the positional layout that
                        ' Counter_Checked and Counter_Unchecked split on "|".
                        check1.Tag = StorageValue & "|" & hostvalue & "|VM Storage|" & storageCntr.Value

                        tree1.Children.Add(check1)

                        Dim treeCounter As New TreeViewItem
                        treeCounter.Header = tree1
                        treeCounter.Margin = New Thickness(4)

                        refTreeStorage.Items.Add(treeCounter)
                    Next
                    Exit Sub
                End If


            End If

            Dim noCounterPanel As New StackPanel
            noCounterPanel.Orientation = Orientation.Horizontal
            Dim txt As New TextBlock
            Dim img As New Image
            img.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
            img.Height = 15
            noCounterPanel.Children.Add(img)
            txt.Text = "No Counters Exist"
            noCounterPanel.Children.Add(txt)

            Dim tree As New TreeViewItem
            tree.Header = noCounterPanel
            tree.Tag = "NoCounters"
            tree.Margin = New Thickness(4)
            refTreeStorage.Items.Add(tree)
            refTreeStorage.IsExpanded = True
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMStoragePerformanceCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the checked counter to lstCounterCategory unless an entry with the same name, category
    ''' and host is already there. Category, host and description come from the checkbox tag; the
    ''' counter name comes from the checkbox content.
    ''' </summary>
    Private Sub Counter_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim chk As CheckBox = New CheckBox
            Dim sTag As String = String.Empty
            Dim sCounterName As String = String.Empty
            chk = e.OriginalSource
            sTag = chk.Tag
            ' The indexes used below are strArray(0) = category, (1) = host, (2) = label and (3) =
            ' help text.
            Dim strArray As String() = sTag.Split("|"c)
            sCounterName = chk.Content

            If chk.IsChecked Then
                Dim result = lstCounterCategory.Where(Function(p) p.CounterName = sCounterName And p.CounterCategory = strArray(0).ToString() And p.HostName = strArray(1).ToString()).ToList()

                ' When a match already exists, nothing is added, so the selection never holds two
                ' entries for one counter on one host.
                If result.Count > 0 Then

                Else
                    ' For the "VM Summary " category, Attributes takes the category text. For
                    ' every other category it takes the label part of the tag, such as "VM
                    ' Network".
                    If (String.Equals(strArray(0).ToString(), "VM Summary ", StringComparison.InvariantCultureIgnoreCase)) Then
                        lstCounterCategory.Add(New CounterCategoryClass() With {.HostName = strArray(1).ToString(), .CounterCategory = strArray(0).ToString(), .CounterName = sCounterName, .Attributes = strArray(0).ToString(), .CounterDescription = strArray(3).ToString()})
                    Else
                        lstCounterCategory.Add(New CounterCategoryClass() With {.HostName = strArray(1).ToString(), .CounterCategory = strArray(0).ToString(), .CounterName = sCounterName, .Attributes = strArray(2).ToString(), .CounterDescription = strArray(3).ToString()})
                    End If

                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Counter_Checked")
        End Try
    End Sub

    ''' <summary>
    ''' Removes every selection entry whose name, category and host match the unchecked box.
    ''' </summary>
    Private Sub Counter_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim chk As CheckBox = New CheckBox
        Dim sTag As String = String.Empty
        Dim sCounterName As String = String.Empty
        chk = e.OriginalSource
        sTag = chk.Tag
        Dim strArray As String() = sTag.Split("|"c)
        sCounterName = chk.Content

        If chk.IsChecked = False AndAlso lstCounterCategory.Count > 0 Then
            ' ToList takes a copy of the matches first, so removing them from lstCounterCategory
            ' inside the loop does not change the sequence being enumerated.
            Dim result = lstCounterCategory.Where(Function(p) p.CounterName = sCounterName And p.CounterCategory = strArray(0).ToString() And p.HostName = strArray(1).ToString()).ToList()

            For Each counter As CounterCategoryClass In result
                lstCounterCategory.Remove(counter)
            Next

        End If
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Handles the status updater's ProcessStart event and picks the work to do from e.ProcessName.
    ''' The progress display is set to marquee style and cannot be cancelled. Dispatcher.Invoke runs
    ''' each UI step on the window's thread and waits for it, so each step finishes before the next
    ''' line runs.
    ''' </summary>
    Private Sub OnStatusUpdaterProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart


        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True

        Dim sMsgPrefix As String = ""

        Select Case e.ProcessName

            Case "AddHost"
                ' This UI step completes before ValidateContextDetails and the host check read the
                ' host fields.
                Dispatcher.Invoke(New Action(AddressOf HostValidationBeforeAddingInTree))
                If ValidateContextDetails(sMsgPrefix) Then
                    ' A host is added to the connection table only if this hosting-system check
                    ' passes. The connection table is saved to ConnectionDetails.xml in the
                    ' Settings path straight away, and only then is the tree updated.
                    If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(hostName, domainName, ADUserName, "", IsDomainHost) Then
                        AddHostIntoConnectionTable(hostName, domainName, ADUserName, IsDomainHost, IsUseSavedCredentials)
                        mGlob.WriteExistingConnection(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                        Dispatcher.Invoke(New Action(AddressOf HostAddedInTree))
                    Else
                        Dispatcher.Invoke(New Action(AddressOf HostAdditionfailedInTree))
                        Exit Sub
                    End If
                End If
            Case "LoadServers"

            Case "LoadVMs"
                Dispatcher.Invoke(New Action(AddressOf LoadingVMs))
                ' hostVMlist gets the list for SelectedHost, or an empty list if LoadVMs failed.
                hostVMlist = LoadVMs(SelectedHost, UserName, Password)
            Case "ConnectDomain"
                Dispatcher.Invoke(New Action(AddressOf ConnectingDomian))

        End Select

    End Sub

    ''' <summary>
    ''' Sets the allowed range and default of the numeric input to match the chosen interval. Index
    ''' 0 gives 30 to 60 with default 30, index 1 gives 1 to 60 with default 5, and index 2 gives 1
    ''' to 24 with default 1.
    ''' </summary>
    Private Sub SelectionChangedHandler(sender As Object, e As SelectionChangedEventArgs)
        Select Case cboInterval.SelectedIndex
            Case 0
                dtpNumericValue.Minimum = 30
                dtpNumericValue.Maximum = 60
                dtpNumericValue.Value = 30
            Case 1
                dtpNumericValue.Minimum = 1
                dtpNumericValue.Maximum = 60
                dtpNumericValue.Value = 5
            Case 2
                dtpNumericValue.Minimum = 1
                dtpNumericValue.Maximum = 24
                dtpNumericValue.Value = 1
        End Select
        ' Units takes the visible text of the selected ComboBoxItem.
        Dim cbi As ComboBoxItem = cboInterval.SelectedValue
        Units = cbi.Content
    End Sub

    Private Sub CboProcessType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Switches between the host settings panel and the add-host panel. Opening the settings panel
    ''' resets the credential options and the process type to index 0, and reloads the user
    ''' profiles.
    ''' </summary>
    Private Sub btnShowHost_Click(sender As Object, e As RoutedEventArgs)
        Try
            If brdHostSet.Visibility = Visibility.Collapsed Then
                brdAddHost.Visibility = Visibility.Collapsed
                btnAddHost.Visibility = Visibility.Collapsed
                brdHostSet.Visibility = Visibility.Visible
                txtUserName.IsChecked = True
                ProcessTypeSelection.SelectedIndex = 0
                LoadExistingProfiles(cboUserName)
                brdHostSet.Visibility = Visibility.Visible
                Exit Sub
            End If
            If brdHostSet.Visibility = Visibility.Visible Then
                brdHostSet.Visibility = Visibility.Collapsed
                brdAddHost.Visibility = Visibility.Visible
                btnAddHost.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnShowHost_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Fills cboUserName with the saved profiles and makes sure the current user is listed and
    ''' selected. The current user is My.Settings.CC_CurrentUser.Name, or
    ''' Environment.UserDomainName\UserName when that setting is empty. For example, with profiles
    ''' {"DOM\a", "DOM\b"}, an empty setting and current user "DOM\c", "DOM\c" is added as item 2
    ''' and then selected.
    ''' </summary>
    Public Sub LoadExistingProfiles(ByRef cboUserName As ComboBox)
        Dim lstProfile As New List(Of String)
        Dim index As Integer = 0
        Try
            cboUserName.Items.Clear()

            lstProfile = ProfileManagment.GetProfiles()

            For Each profile As String In lstProfile
                cboUserName.Items.Add(profile)
            Next

            If cboUserName.Items.Count > 0 Then
                If (Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name)) Then
                    index = cboUserName.Items.IndexOf(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    index = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If

                ' The current user is appended only when it is missing, so the entry is never
                ' listed twice.
                If index = -1 Then
                    If (Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name)) Then
                        cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                    Else
                        cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                    End If
                End If
            Else
                If (Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name)) Then
                    cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                End If

            End If

            ' This search always finds the name, because the code above guarantees it is in the
            ' list.
            If cboUserName.Items.Count > 0 Then
                Dim defaultselected As Integer = 0
                If (Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name)) Then
                    defaultselected = cboUserName.Items.IndexOf(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    defaultselected = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                cboUserName.SelectedIndex = defaultselected
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingProfiles")
        End Try
    End Sub

    ''' <summary>
    ''' Index 0 needs no change. Index 1 checks the local or the domain credential option according
    ''' to IsLocalUser.
    ''' </summary>
    Private Sub ByProcessType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If ProcessTypeSelection.SelectedIndex = 0 Then
                Exit Sub
            ElseIf ProcessTypeSelection.SelectedIndex = 1 Then
                If IsLocalUser Then
                    txtLocalCredential.IsChecked = True
                Else
                    txtDomainCredential.IsChecked = True
                End If

            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "TabConfiguredHost_SelectionChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the password, then fills it from the saved profile of the chosen user. If no saved
    ''' profile exists, it looks in ADConnectionManager.TempProfileTable and takes the value in
    ''' column 2 of the matching row.
    ''' </summary>
    Private Sub cboUserName_SelectedIndexChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If String.IsNullOrEmpty(cboUserName.SelectedItem.ToString()) Then
                Else
                    If ProfileManagment.IsProfileExists(cboUserName.SelectedItem.ToString()) Then
                        txtPassword.Password = (ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString()))
                    Else
                        If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                            Dim row As DataRow = Nothing
                            ' Rows.Find looks rows up by the table's primary key; the trimmed user
                            ' name is the key value passed. If nothing matches, it returns Nothing
                            ' and the password stays empty.
                            row = ADConnectionManager.TempProfileTable.Rows.Find(cboUserName.SelectedItem.Trim())
                            If row IsNot Nothing Then
                                txtPassword.Password = row(2).ToString()
                            End If
                        End If
                    End If

                End If

            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Closes the host status popup. StaysOpen is set to False so the popup also closes on an
    ''' outside click the next time it opens.
    ''' </summary>
    Private Sub CloseAddHostSettings(sender As Object, e As RoutedEventArgs)
        popupHostStatus.IsOpen = False
        popupHostStatus.StaysOpen = False
    End Sub

#End Region

End Class
