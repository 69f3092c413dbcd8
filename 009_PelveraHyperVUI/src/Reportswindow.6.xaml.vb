' Builds a per-VM chart of one numeric field taken from a report query, and also holds helpers for
' a domain tree, checkbox tracking, adding a host and checking the credentials typed for it.
' FillReportView fills cboFields with the field labels for ResourceCategoryName and selects the
' first one. A change of chart style then calls FillChart with that field. FillChart runs
' ReportViewerSQLQuery against Jet or SQL Server, depending on BackEndDatabase. It turns each VM's
' value into a number through GetFieldValueForChart and binds the list to whichever of the five
' charts the style names. GetReportChart maps the same style labels to the same charts. The shared
' state is ConfiguredHosts, filled by AddHostIntoConnectionTable, and iFyOIZ, kept in step with
' checkbox events.
#Region " Imports "
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Media.Imaging
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mVariables
Imports Hyper_V_Suite_Common.mGlob
Imports ARKWECommon.Utilities
Imports ARKWECommon.ProfileManagment
Imports Hyper_V_Suite_Common.ADConnectionManager
#End Region

Partial Public Class Reportswindow
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Maps each host name, as it was passed to AddHostIntoConnectionTable, to the host machine
    ''' name that GetHostMachineInfo produced for it.
    ''' </summary>
    Dim ConfiguredHosts As Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by a checkbox's Content, with that checkbox's Tag string array as the value.
    ''' tvDomains_Checked adds entries and tvDomains_UnChecked removes them.
    ''' </summary>
    Dim iFyOIZ As New Dictionary(Of String, String())

    ''' <summary>
    ''' Rebuilds cboFields for the current ResourceCategoryName. An empty or Nothing CustomFields
    ''' gives every field of the category. Otherwise a field is kept only when CustomFields contains
    ''' its exact label text, and kept fields appear in the fixed order below. There is no Case
    ''' Else, so an unknown category leaves cboFields as it was, not cleared.
    ''' </summary>
    Private Sub FillReportView()
        Select Case ResourceCategoryName
            Case "HardDisk"
                cboFields.Items.Clear()
                ' With CustomFields set and holding none of these labels, the list stays empty and
                ' nothing gets selected.
                If Not String.IsNullOrEmpty(CustomFields) Then
                    With cboFields.Items
                        If CustomFields.Contains("Current File Size (GB)") Then
                            .Add("Current File Size (GB)")
                        End If
                        If CustomFields.Contains("Maximum Disk Size (GB)") Then
                            .Add("Maximum Disk Size (GB)")
                        End If
                    End With
                Else
                    With cboFields.Items
                        .Add("Current File Size (GB)")
                        .Add("Maximum Disk Size (GB)")
                    End With
                End If
            Case "Memory"
                cboFields.Items.Clear()
                If Not String.IsNullOrEmpty(CustomFields) Then
                    With cboFields.Items
                        If CustomFields.Contains("Minimum Memory (MB)") Then
                            .Add("Minimum Memory (MB)")
                        End If
                        If CustomFields.Contains("Maximum Memory (MB)") Then
                            .Add("Maximum Memory (MB)")
                        End If
                        If CustomFields.Contains("Assigned Memory (MB)") Then
                            .Add("Assigned Memory (MB)")
                        End If
                        If CustomFields.Contains("Memory Demand (MB)") Then
                            .Add("Memory Demand (MB)")
                        End If
                        If CustomFields.Contains("Memory Buffer (%)") Then
                            .Add("Memory Buffer (%)")
                        End If
                        If CustomFields.Contains("Memory Weight") Then
                            .Add("Memory Weight")
                        End If
                    End With
                Else
                    With cboFields.Items
                        .Add("Minimum Memory (MB)")
                        .Add("Maximum Memory (MB)")
                        .Add("Assigned Memory (MB)")
                        .Add("Memory Demand (MB)")
                        .Add("Memory Buffer (%)")
                        .Add("Memory Weight")
                    End With
                End If
            Case "CurrentStatus"
                cboFields.Items.Clear()
                If Not String.IsNullOrEmpty(CustomFields) Then
                    With cboFields.Items
                        If CustomFields.Contains("CPU Usage (%)") Then
                            .Add("CPU Usage (%)")
                        End If
                        If CustomFields.Contains("Memory Usage (MB)") Then
                            .Add("Memory Usage (MB)")
                        End If
                    End With
                Else
                    With cboFields.Items
                        .Add("CPU Usage (%)")
                        .Add("Memory Usage (MB)")
                    End With
                End If
            Case "Summary"
                cboFields.Items.Clear()
                If Not String.IsNullOrEmpty(CustomFields) Then
                    With cboFields.Items
                        If CustomFields.Contains("Created Date") Then
                            .Add("Created Date")
                        End If
                    End With
                Else
                    With cboFields.Items
                        .Add("Created Date")
                    End With
                End If
        End Select
        ' The first item is selected so ChartType_SelectionChanged has a field to read. With zero
        ' items nothing is selected, so that handler's ToString call on the selection fails and
        ' lands in its empty Catch.
        If cboFields.Items.Count >= 1 Then
            cboFields.SelectedItem = cboFields.Items.Item(0)
        End If
    End Sub

    ''' <summary>
    ''' Strips every "GB", "MB" and "%" from the text so FillChart can convert what remains to
    ''' Double. For example "12.5GB" becomes "12.5", and an empty or whitespace-only value becomes
    ''' "0". The result is still a String, and the caller's implicit conversion does the parsing.
    ''' </summary>
    Private Function GetFieldValueForChart(ByVal fieldValue As String) As String
        Dim actualValue As String = String.Empty
        Try
            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                'Avoid to pass GB,MB text from Chart
                fieldValue = fieldValue.Replace("GB", "")
                fieldValue = fieldValue.Replace("MB", "")
                fieldValue = fieldValue.Replace("%", "")
                actualValue = fieldValue
            Else
                actualValue = "0"
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmVMInfo", "GetFieldValueForChart")
        End Try
        Return actualValue
    End Function

    ''' <summary>
    ''' Loads the report rows, pairs each VM name with the selected field as a Double, and shows
    ''' that list in the chart named by cboChartStyle. BackEndDatabase 0 reads a Jet file through
    ''' OLE DB and 1 reads SQL Server. Any other value leaves the table empty, so the chart binds an
    ''' empty list. Any failure is logged and leaves the charts as they were.
    ''' </summary>
    Private Sub FillChart(ByVal selectedComparefield As String, selectedName As String)
        Dim oledbCon As Object = Nothing
        Dim SqlCon As Object = Nothing
        Dim ogistic As Boolean = False
        Dim connectionStatus As Boolean = False
        Dim DBName As String = String.Empty
        Dim connectionString As String = String.Empty
        Dim connection As String
        Dim dtResultTable As New DataTable

        Dim chartList As New List(Of KeyValuePair(Of String, Double))

        Try

            ' IIf evaluates both DbName and SingleSQLDbName before choosing one. With Jet, the
            ' chosen value is used directly as the Data Source file path.
            DBName = CStr(IIf(ADConnectionManager.BackEndDatabase = 0, mGlob.GObj_DataHandler.DbName(ResourceCategoryName), mGlob.GObj_DataHandler.SingleSQLDbName(ResourceCategoryName)))
            Dim mystr As String = ReportViewerSQLQuery

            If ADConnectionManager.BackEndDatabase = 0 Then

                connection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DBName

                ' An OleDbDataAdapter built from a connection string opens and closes its own
                ' connection during Fill.
                Dim cmd As New OleDbDataAdapter(mystr, connection)
                Dim builder As New OleDbCommandBuilder(cmd)
                dtResultTable = New DataTable()
                cmd.Fill(dtResultTable)

            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ' SqlCon goes to OpenSQLConnection, and the Finally block closes it whenever it
                ' holds a SqlConnection, even when Fill fails.
                Hyper_V_Suite_Common.mGlob.OpenSQLConnection(SqlCon, DBName)

                Dim command As New SqlCommand(mystr, SqlCon)
                Dim cmd As New SqlDataAdapter(command)
                dtResultTable = New DataTable()
                cmd.Fill(dtResultTable)

            End If


            ' The query is deferred and runs in the loop below. Rows whose VM Name is null are
            ' dropped. Both "VM Name" and selectedComparefield must be columns of the query
            ' result, or Item throws and the chart is not updated.
            Dim results = From row In dtResultTable
                          Where Not row.Item("VM Name") Is Nothing AndAlso Not IsDBNull(row.Item("VM Name"))
                          Select VMName = row.Item("VM Name"),
                  CompareField = row.Item(selectedComparefield)

            For Each row In results
                ' A null field value plots as 0. Any other value is cleaned by
                ' GetFieldValueForChart and converted implicitly, so "12.5GB" plots as 12.5. Text
                ' that still is not numeric throws into the Catch.
                If Not IsNothing(row.CompareField) AndAlso Not IsDBNull(row.CompareField) Then
                    chartList.Add(New KeyValuePair(Of String, Double)(row.VMName, GetFieldValueForChart(row.CompareField)))
                Else
                    chartList.Add(New KeyValuePair(Of String, Double)(row.VMName, 0))
                End If
            Next

            ' Exactly one of the five charts becomes visible, titled with the field label and
            ' bound to chartList. The pie chart only gets a DataContext. The other four also bind
            ' Series(0), so their first series must be of the cast type or the cast fails into the
            ' Catch. An unrecognised style label changes nothing.
            If cboChartStyle.SelectedItem.content = "Pie Chart" Then

                ReportColumnChart.Visibility = System.Windows.Visibility.Hidden
                ReportAreaChart.Visibility = System.Windows.Visibility.Hidden
                ReportBarChart.Visibility = System.Windows.Visibility.Hidden
                ReportLineChart.Visibility = System.Windows.Visibility.Hidden
                ReportPieChart.Visibility = System.Windows.Visibility.Visible

                ReportPieChart.Title = selectedComparefield

                ReportPieChart.DataContext = chartList

            ElseIf cboChartStyle.SelectedItem.content = "Column Chart" Then

                ReportPieChart.Visibility = System.Windows.Visibility.Hidden
                ReportAreaChart.Visibility = System.Windows.Visibility.Hidden
                ReportBarChart.Visibility = System.Windows.Visibility.Hidden
                ReportLineChart.Visibility = System.Windows.Visibility.Hidden
                ReportColumnChart.Visibility = System.Windows.Visibility.Visible

                ReportColumnChart.Title = selectedComparefield

                ReportColumnChart.DataContext = chartList

                CType(ReportColumnChart.Series(0), ColumnSeries).DataContext = chartList

            ElseIf cboChartStyle.SelectedItem.content = "Area Chart" Then

                ReportPieChart.Visibility = System.Windows.Visibility.Hidden
                ReportColumnChart.Visibility = System.Windows.Visibility.Hidden
                ReportBarChart.Visibility = System.Windows.Visibility.Hidden
                ReportLineChart.Visibility = System.Windows.Visibility.Hidden
                ReportAreaChart.Visibility = System.Windows.Visibility.Visible

                ReportAreaChart.Title = selectedComparefield

                ReportAreaChart.DataContext = chartList

                CType(ReportAreaChart.Series(0), AreaSeries).DataContext = chartList

            ElseIf cboChartStyle.SelectedItem.content = "Bar Chart" Then

                ReportColumnChart.Visibility = System.Windows.Visibility.Hidden
                ReportAreaChart.Visibility = System.Windows.Visibility.Hidden
                ReportPieChart.Visibility = System.Windows.Visibility.Hidden
                ReportLineChart.Visibility = System.Windows.Visibility.Hidden
                ReportBarChart.Visibility = System.Windows.Visibility.Visible

                ReportBarChart.Title = selectedComparefield

                ReportBarChart.DataContext = chartList

                CType(ReportBarChart.Series(0), BarSeries).DataContext = chartList

            ElseIf cboChartStyle.SelectedItem.content = "Line Chart" Then

                ReportColumnChart.Visibility = System.Windows.Visibility.Hidden
                ReportAreaChart.Visibility = System.Windows.Visibility.Hidden
                ReportPieChart.Visibility = System.Windows.Visibility.Hidden
                ReportBarChart.Visibility = System.Windows.Visibility.Hidden
                ReportLineChart.Visibility = System.Windows.Visibility.Visible

                ReportLineChart.Title = selectedComparefield

                ReportLineChart.DataContext = chartList

                CType(ReportLineChart.Series(0), LineSeries).DataContext = chartList

            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmVMInfo", "FillChart")
        Finally
            ' Clearing chartList here does not affect the chart, because the DataContext set above
            ' still holds its own reference to the list.
            If TypeOf SqlCon Is SqlConnection Then CType(SqlCon, SqlConnection).Close()
            SqlCon = Nothing
            oledbCon = Nothing
            ogistic = False
            connectionStatus = False
            connectionString = Nothing
            DBName = Nothing
            dtResultTable = Nothing
            chartList = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns the chart that matches the cboChartStyle label. The labels must match the ones
    ''' FillChart tests so that both pick the same chart.
    ''' </summary>
    Private Function GetReportChart() As Chart
        Dim selectedChart As Chart
        Dim selectedChartType As Object

        selectedChartType = CType(cboChartStyle.SelectedItem, Object).content

        If selectedChartType = "Pie Chart" Then
            Return ReportPieChart
        ElseIf selectedChartType = "Column Chart" Then
            Return ReportColumnChart
        ElseIf selectedChartType = "Area Chart" Then
            Return ReportAreaChart
        ElseIf selectedChartType = "Bar Chart" Then
            Return ReportBarChart
        ElseIf selectedChartType = "Line Chart" Then
            Return ReportLineChart
        Else
            Return selectedChart
        End If

    End Function

    Private Sub ReportsWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ChartTab.Loaded

    End Sub


    ''' <summary>
    ''' Redraws the chart with the currently selected field whenever the style changes. Any
    ''' exception, such as no field being selected, is dropped without logging.
    ''' </summary>
    Private Sub ChartType_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboChartStyle.SelectionChanged
        Try
            If Not IsNothing(cboChartStyle.SelectedItem.ToString) Then
                FillChart(cboFields.SelectedItem.ToString, cboHost.Text)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadDomains(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim arrDomain As List(Of String)
        Dim SearchStr As String = ""
        Dim filterStr As String = ""
        arrDomain = New List(Of String)
    End Sub


    ''' <summary>
    ''' Rebuilds the tree under the first item of eqs. It clears that item and adds one expanded
    ''' "Scan Profiles (name)" node, with one child per domain string. Each domain node gets an
    ''' empty TreeViewItem child, so it shows an expander and raising Expanded reaches
    ''' DomainNodeExpand through the handler added on eqs.
    ''' </summary>
    Private Sub LoadDomainSelectionTree(ByVal arrDomain As List(Of String))
#Region "Variable"
        Dim itemDomain As TreeViewItem = Nothing
        Dim itemDC As TreeViewItem = Nothing
        Dim itemForest As TreeViewItem = Nothing
        Dim rootFolder As TreeViewItem = Nothing
        Dim subFolder1 As TreeViewItem = Nothing
#End Region
        ' An empty list leaves the existing tree and its nodes untouched.
        If arrDomain.Count <> 0 Then
            ' Expanded events from any item in the tree are routed to DomainNodeExpand.
            eqs.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf DomainNodeExpand))
            ' The first item of eqs must be a TreeViewItem. There is no Try here, so a failed cast
            ' reaches the caller.
            rootFolder = CType(eqs.Items(0), TreeViewItem)
            rootFolder.Items.Clear()
            Dim stackForest As StackPanel = New StackPanel()
            stackForest.Orientation = Orientation.Horizontal
            stackForest.Height = 15
            stackForest.Width = 150
            Dim textBlockForest As TextBlock = New TextBlock()
            Dim imageForestSource As BitmapImage = New BitmapImage()
            imageForestSource.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
            Dim imageForest As Image = New Image()
            imageForest.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
            imageForest.Height = 15
            stackForest.Children.Add(imageForest)
            ' The root label embeds ScanProfileName, for example "Scan Profiles (Default)".
            textBlockForest.Text = "Scan Profiles (" + ScanProfileName + ")"
            stackForest.Children.Add(textBlockForest)
            itemForest = New TreeViewItem()
            itemForest.Header = stackForest
            itemForest.Visibility = System.Windows.Visibility.Visible
            ' Tag marks the node kind: "ScanProfiles" for this node and "Domain" for each domain
            ' node below.
            itemForest.Tag = ("ScanProfiles")
            itemForest.Margin = New Thickness(4)
            itemForest.IsExpanded = True
            stackForest = Nothing
            rootFolder.Items.Add(itemForest)
            For Each dom As String In arrDomain
                Dim stackDom As StackPanel = New StackPanel()
                stackDom.Orientation = Orientation.Horizontal
                stackDom.Height = 15
                stackDom.Width = 150
                Dim textBlockDomain As TextBlock = New TextBlock()
                Dim imageDomSource As BitmapImage = New BitmapImage()
                imageDomSource.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                Dim imageDomain As Image = New Image()
                imageDomain.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                imageDomain.Height = 15
                Dim pB As New ProgressBar()
                pB.Visibility = System.Windows.Visibility.Hidden
                pB.Orientation = System.Windows.Controls.Orientation.Vertical
                pB.Width = 50
                stackDom.Children.Add(imageDomain)
                textBlockDomain.Text = dom
                stackDom.Children.Add(textBlockDomain)
                itemDomain = New TreeViewItem()
                ' itemDC is the empty placeholder child that makes the domain node expandable
                ' before its real children exist.
                itemDC = New TreeViewItem()
                subFolder1 = New TreeViewItem()
                itemDomain.Header = stackDom
                itemDomain.Visibility = System.Windows.Visibility.Visible
                itemDomain.Tag = "Domain"
                itemDomain.Margin = New Thickness(4)
                itemDomain.Items.Add(itemDC)
                itemForest.Items.Add(itemDomain)
                stackDom = Nothing
            Next
        End If
    End Sub


    ''' <summary>
    ''' Records a checked box in iFyOIZ, using its Content as the key and its Tag as a String array.
    ''' The casts happen before the Try, so a source that is not a CheckBox throws out of the
    ''' handler. When the key already exists, the first stored array is kept.
    ''' </summary>
    Private Sub tvDomains_Checked(sender As Object, e As RoutedEventArgs)
        Dim chkbox As New CheckBox
        Dim domainList As String()
        Dim key As String = String.Empty
        chkbox = e.OriginalSource
        key = chkbox.Content
        domainList = chkbox.Tag
        Try
            If chkbox.IsChecked Then
                If Not iFyOIZ.ContainsKey(key) Then
                    iFyOIZ.Add(key, domainList)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "Host_Checked")
        End Try
    End Sub

    ''' <summary>
    ''' Removes the unchecked box's Content key from iFyOIZ. A key that is absent is ignored. There
    ''' is no Try here, so a failed cast from the event source propagates.
    ''' </summary>
    Private Sub tvDomains_UnChecked(sender As Object, e As RoutedEventArgs)
        Dim chkbox As New CheckBox
        Dim domainList As String()
        Dim key As String = String.Empty
        chkbox = e.OriginalSource
        key = chkbox.Content
        domainList = chkbox.Tag

        If chkbox.IsChecked = False Then
            If iFyOIZ.ContainsKey(key) Then
                iFyOIZ.Remove(key)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves or updates a credential profile, removes the host from the temp table and looks up the
    ''' host machine name. It then ensures the settings file exists, saves the host to the
    ''' connection table and the database, and records it in ConfiguredHosts. The status is always
    ''' "Connected". Any exception is logged and stops the remaining steps.
    ''' </summary>
    Private Sub AddHostIntoConnectionTable(ByVal hostName As String, userName As String, pwd As String, determineUsage As Boolean, usePremiseCheck As Boolean)
        Dim isduplicated As Boolean
        Dim hostMachineName As String = ""
        Dim FQDN As String = ""
        Dim status As String
        Try
            status = "Connected"
            FQDN = pwd
            ' With usePremiseCheck and a password, the profile is added outright. Without
            ' usePremiseCheck, a password only updates a profile that already exists. With no
            ' password, no profile is touched.
            If (usePremiseCheck And Not String.IsNullOrEmpty(pwd)) Then
                ProfileManagment.AddProfile(userName, pwd)
                RemoveEntryFromTempTable(hostName)
            ElseIf Not String.IsNullOrEmpty(pwd) AndAlso ProfileManagment.IsProfileExists(userName) Then
                ProfileManagment.AddProfile(userName, pwd)
                RemoveEntryFromTempTable(hostName)
            End If

            Utilities.GetHostMachineInfo(hostName, userName, FQDN, hostMachineName)
            ' The host is added to the connection table only when the settings file exists or
            ' could be created. It is added to ConfiguredHosts only after the connection table save succeeds.
            If CheckandCreateConnectionSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), hostName, 0, determineUsage, userName, usePremiseCheck, status) Then
                If SaveInConnectionTable(Nothing, hostName, hostMachineName, 0, determineUsage, userName, usePremiseCheck, status, pwd, True, True) Then
                    ' ConnectionTable goes through a local and is written back, so any table
                    ' SaveConnectionIntoDB hands back through a ByRef parameter becomes the
                    ' property's value.
                    Dim tempConnTable = ConnectionTable
                    SaveConnectionIntoDB(tempConnTable)
                    ConnectionTable = tempConnTable
                    isduplicated = False
                    ' The duplicate check ignores case, so "HOST01" is not added when "host01" is
                    ' already a key.
                    For Each entry In ConfiguredHosts.Keys
                        If String.Equals(entry, hostName, StringComparison.InvariantCultureIgnoreCase) Then
                            isduplicated = True
                            Exit For
                        End If
                    Next
                    If ConfiguredHosts.ContainsKey(hostName) = False AndAlso isduplicated = False Then
                        ConfiguredHosts.Add(hostName, hostMachineName)
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "AddHostIntoConnectionTable")
        End Try

    End Sub

    ''' <summary>
    ''' Only configPath is used here. A missing file is created by writing an empty DataSet named
    ''' CONNECTIONPROFILE as XML. The result is True when the file already existed or was written,
    ''' and False when WriteXml throws, for example when the Settings folder cannot be written. An
    ''' existing file is not checked for content.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal configPath As String, ByVal hostMachineName As String, _
                                                ByVal nameType As Integer, ByVal blnDetermineUsage As Boolean, ByVal strUserName As String, ByVal usePremiseCheck As Boolean, ByVal connectionStatus As String) As Boolean
        Dim resultStatus As Boolean
        Dim newconfiguration As New DataSet("CONNECTIONPROFILE")
        resultStatus = False
        Try
            If File.Exists(configPath) = False Then
                newconfiguration.WriteXml(configPath)
                resultStatus = True
            Else
                resultStatus = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Reportswindow", "CheckandCreateConnectionSettings")
        Finally
            newconfiguration = Nothing
        End Try
        Return resultStatus
    End Function

    ''' <summary>
    ''' When AddHostLocalCredential is True, no checks run and the result is True. Otherwise the user name must be
    ''' non-empty and accepted by IsValidAccountName, and then the password must be non-empty. Each
    ''' failure shows one message and returns False.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        Dim blnValid As Boolean = False
        Try
            If Not AddHostLocalCredential Then
                ' A Nothing user name or password makes Trim throw, so the Catch logs it and the
                ' result stays False with no message shown.
                If String.IsNullOrEmpty(AddHostUserName.Trim().ToString()) Then
                    MessageBox.Show("Enter a valid user name in domain\username format.", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                    blnValid = False
                    Exit Try
                End If
                ' IsValidAccountName decides the format. The password is checked only after the
                ' name passes, so a bad name and an empty password together give only the user
                ' name message.
                If Hyper_V_Suite_Common.mGlob.IsValidAccountName(AddHostUserName.Trim().ToString()) = True Then
                    blnValid = True
                    If Not AddHostLocalCredential Then
                        If String.IsNullOrEmpty(AddHostPassword.Trim().ToString()) Then
                            MessageBox.Show("Password field cannot be empty.", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                            blnValid = False
                            Exit Try
                        Else
                            blnValid = True
                        End If
                    End If
                Else
                    blnValid = False
                    MessageBox.Show("Enter a valid user name in domain\username format.", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Try
                End If
                ' Reached only when both the user name and password passed. This skips the
                ' unconditional True set for the AddHostLocalCredential case, although the result is the same.
                Exit Try
            End If
            ' Reached only when AddHostLocalCredential is True, since every path inside the If
            ' leaves through Exit Try.
            blnValid = True
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Reportswindow", "ValidateContextDetails")
        End Try
        Return blnValid
    End Function


End Class
