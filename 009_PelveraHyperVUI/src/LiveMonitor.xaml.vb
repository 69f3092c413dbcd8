' Backs a WPF window where the user picks a host or VM, a set of performance counters and a
' sampling interval for live monitoring. On load it either restores an earlier selection (add
' mode, from CounterTable, Units and Intervals) or fills ConfiguredHostlist through LoadHostFromDB
' and builds the host drop-down from it. When OK is pressed, the counters placed in lstView become
' counter path strings, category attributes, VM summary names, other host names and per-instance
' rows in objInstance. These results stay in public fields after the window closes, and
' blnDialogCancelled records whether OK or Cancel ended the dialog. Each handler writes its
' exceptions to the log instead of showing them.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mLiveMonitor
Imports Pelvera.Windows.Application.UI
Imports Pelvera.Hyper_V.Moniter_Analyzer
Imports Pelvera.Hyper_V.UI.UserControls

Partial Public Class LiveWindow
    Inherits System.Windows.Window
    '************************************************************************************
    '* Variable declaration
    '************************************************************************************
    Public Const MODULE_NAME As String = "LiveMonitor"

    ''' <summary>
    ''' Name of the VM whose counters are added when IS_VM is set; it is passed to
    ''' AddVMCounterIntoListView.
    ''' </summary>
    Public SelectedVM As String
    ''' <summary>
    ''' IS_HOST and IS_VM pick the counter-adding path in btnAddCounter_Click; IS_HOST is tested
    ''' first, so it wins when both are set, and nothing is added when neither is.
    ''' </summary>
    Public IS_HOST As Boolean
    Public IS_VM As Boolean
    Public UserName As String
    Public Password As String
    Public ISLocalCredential As Boolean
    ''' <summary>
    ''' Set True by Cancel and False only after a completed OK; a window closed any other way leaves
    ''' its prior value, which is False if nothing set it.
    ''' </summary>
    Public blnDialogCancelled As Boolean

    ''' <summary>
    ''' In add mode, holds the previously chosen counters that Loaded pushes back into the list
    ''' view.
    ''' </summary>
    Private _CounterTable As DataTable
    Public Property CounterTable() As DataTable
        Get
            Return _CounterTable
        End Get
        Set(ByVal value As DataTable)
            _CounterTable = value
        End Set
    End Property

#Region "Count Details"
    Public AlreadyExpandedList As New List(Of TreeViewItem)

#End Region
    Dim dlg02 As New GetDomainsData
    Public lstCounterCategory As New List(Of CounterCategoryClass)
    Public DSelectedCounter As New Dictionary(Of String, String)
    ''' <summary>
    ''' Rebuilt on every OK click with one distinct counter path per selected non-summary counter.
    ''' </summary>
    Public lstCounter As New List(Of String)
    ''' <summary>
    ''' Maps a counter category to its Attributes; the first entry for a category wins, and unlike
    ''' lstCounter it is not cleared between OK clicks.
    ''' </summary>
    Public lstCounterName As New Dictionary(Of String, String)
    ''' <summary>
    ''' Distinct counter variables of items whose CounterName is exactly "VM Summary " with its
    ''' trailing space.
    ''' </summary>
    Public lstVMSummary As New List(Of String)
    Public hostVMlist As List(Of String)
    ''' <summary>
    ''' Distinct host names of list items whose HostName differs from SelectedHost, collected on OK.
    ''' </summary>
    Public lstSelectedVM As New List(Of String)

#Region "Moved From Moniter"
    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
    Private Uni As String
    ''' <summary>
    ''' Loaded matches this text against "Seconds", "Minutes" and "Hours" to pick cboInterval index
    ''' 0, 1 or 2; any other value leaves the combo as it is.
    ''' </summary>
    Public Property Units As String
        Get
            Return Uni
        End Get
        Set(value As String)
            Uni = value
        End Set
    End Property

    Private Inter As Integer
    ''' <summary>
    ''' Numeric sampling interval; restored into dtpNumericValue on add-mode load and read back from
    ''' it on OK.
    ''' </summary>
    Public Property Intervals As Integer
        Get
            Return Inter
        End Get
        Set(value As Integer)
            Inter = value
        End Set
    End Property
#End Region
    Public blnAdd As Boolean
    ''' <summary>
    ''' Host entries shown in cboConfiguredHost: each key becomes a button caption and each value
    ''' that button's Tag.
    ''' </summary>
    Public ConfiguredHostlist As New Dictionary(Of String, String)
    ''' <summary>
    ''' Created on first need by GetInstanceFromHostPerformanceCounterCategory and only appended to,
    ''' so repeated OK clicks add further rows.
    ''' </summary>
    Public objInstance As List(Of Hyper_V_Suite_Common.CounterInstance)
    Dim sGblLocalUser As String
    Dim sGblLocalPwd As String
    Dim sGblLocalDmCtl As String
    Dim sSelectedDomain As String
    Dim blnHostLoaded As Boolean
    Dim blnDomainLoaded As Boolean
    Dim dicDomainCredentials As New Dictionary(Of String, String())
    Dim dicHostCredentials As New Dictionary(Of String, String())
    Dim blnIsExpanding As Boolean
    Dim blnFirstLoad As Boolean = True
    Dim SelectedTreeItem As TreeViewItem
    Dim blnIsConnecting As Boolean = False
    Dim dicAddedHosts As New Dictionary(Of String, String)


    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Two start-up modes: with blnAdd set, the window restores an earlier selection for
    ''' SelectedHost; otherwise it lists configured hosts and defaults the interval unit to index 0.
    ''' </summary>
    Private Sub LiveWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.blnAdd Then
            Call LoadHost(Me.SelectedHost, "", hostVMlist)
            Call AddCounterToListViewFromDataTable(CounterTable)
            Me.cboHostVM.SelectedIndex = 2
            If Me.Units = "Seconds" Then
                cboInterval.SelectedIndex = 0
            ElseIf Me.Units = "Minutes" Then
                cboInterval.SelectedIndex = 1
            ElseIf Me.Units = "Hours" Then
                cboInterval.SelectedIndex = 2
            End If
            dtpNumericValue.Value = Me.Intervals
        Else
            ' ConfiguredHostlist must be filled first so the following LoadHost call has host
            ' entries to render.
            Call LoadHostFromDB(Me.ConfiguredHostlist, "VM Performance Monitor", False)
            Call LoadHost(Me.ConfiguredHostlist)
            cboInterval.SelectedIndex = 0
        End If
    End Sub
#Region "LoadHost"
    ''' <summary>
    ''' Rebuilds cboConfiguredHost with one row per configured host, each holding a name button and
    ''' a hidden close button, followed by a final Add Host toggle. An empty dictionary yields only
    ''' the toggle row. Any exception, such as FindResource not finding a style, is logged and
    ''' leaves the combo partly built.
    ''' </summary>
    Private Sub LoadHost(ByVal ConfiguredHost As Dictionary(Of String, String))
        Dim btnEditHost As Button
        Dim tx As TextBlock
        Dim ComboItem As ComboBoxItem
        Dim pnlItem As New StackPanel
        Dim selectionToggle As ToggleButton
        Dim arrow As Path
        Dim HostName As Button
        Try
            cboConfiguredHost.Items.Clear()
            If ConfiguredHost.Count > 0 Then
                Dim objValue As KeyValuePair(Of String, String)
                For Each objValue In ConfiguredHost
                    HostName = New Button
                    arrow = New Path()
                    ' Fixed vector glyph for the close button, scaled uniformly to 10 units wide
                    ' and filled red.
                    arrow.Data = System.Windows.Media.Geometry.Parse("F1M54.0573,47.8776L38.1771,31.9974 54.0547,16.1198C55.7604,14.4141 55.7604,11.6511 54.0573,9.94531 52.3516,8.23962 49.5859,8.23962 47.8802,9.94531L32.0026,25.8229 16.1224,9.94531C14.4167,8.23962 11.6511,8.23962 9.94794,9.94531 8.24219,11.6511 8.24219,14.4141 9.94794,16.1198L25.8255,32 9.94794,47.8776C8.24219,49.5834 8.24219,52.3477 9.94794,54.0534 11.6511,55.7572 14.4167,55.7585 16.1224,54.0534L32.0026,38.1745 47.8802,54.0534C49.5859,55.7585 52.3516,55.7572 54.0573,54.0534 55.7604,52.3477 55.763,49.5834 54.0573,47.8776z")
                    arrow.Stretch = Stretch.Uniform
                    arrow.Fill = System.Windows.Media.Brushes.Red
                    arrow.Width = 10
                    pnlItem = New StackPanel()
                    pnlItem.Orientation = Orientation.Horizontal
                    btnEditHost = New Button

                    btnEditHost.Background = Brushes.Transparent
                    btnEditHost.Cursor = Cursors.Hand
                    btnEditHost.BorderBrush = Brushes.Transparent
                    HostName.Background = Brushes.Transparent
                    HostName.BorderBrush = Brushes.Transparent
                    HostName.Content = objValue.Key
                    ' The host button's Tag carries the dictionary value for btnHost_Click_1,
                    ' while the close button's Tag carries the host name.
                    HostName.Tag = objValue.Value
                    HostName.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Left
                    HostName.VerticalContentAlignment = System.Windows.VerticalAlignment.Stretch
                    HostName.Style = CType(FindResource("MetroWindowButtonStyle1"), Style)
                    HostName.Width = 175
                    btnEditHost.Content = arrow
                    btnEditHost.Tag = objValue.Key
                    btnEditHost.Visibility = System.Windows.Visibility.Collapsed
                    AddHandler HostName.Click, AddressOf btnHost_Click_1
                    AddHandler btnEditHost.Click, AddressOf btnClose_Click_1


                    pnlItem.Children.Add(HostName)
                    pnlItem.Children.Add(btnEditHost)
                    AddHandler pnlItem.MouseEnter, AddressOf HostButtonMouseEnter
                    AddHandler pnlItem.MouseLeave, AddressOf HostButtonMouseExit
                    ComboItem = New ComboBoxItem
                    ComboItem.Content = pnlItem
                    ' Inserting at index 0 reverses the enumeration order, so keys A, B, C end up
                    ' listed C, B, A.
                    cboConfiguredHost.Items.Insert(0, ComboItem)
                Next
            End If
            ' This row is appended after the loop, so the Add Host toggle is always the last item.
            pnlItem = New StackPanel()
            pnlItem.Orientation = Orientation.Horizontal
            'Add Host to Live Monitor Selector
            selectionToggle = New ToggleButton
            selectionToggle.Background = Brushes.Transparent
            selectionToggle.Cursor = Cursors.Hand
            selectionToggle.BorderBrush = Brushes.Transparent
            selectionToggle.Style = CType(FindResource("ToogleKeyResources"), Style)
            tx = New TextBlock
            tx.Text = "Click here to Add Host..."
            tx.TextDecorations = TextDecorations.Underline
            tx.Foreground = Brushes.Blue
            selectionToggle.Content = tx
            AddHandler selectionToggle.Click, AddressOf btnHyperlink_Click
            pnlItem.Children.Add(selectionToggle)
            ComboItem = New ComboBoxItem
            ComboItem.Content = pnlItem
            cboConfiguredHost.Items.Add(ComboItem)
        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHost")
        End Try
    End Sub
#End Region

#Region " Instance Load "
    ''' <summary>
    ''' Appends to objInstance one disabled header row for the category, then one checkable row per
    ''' instance on SelectedHost, with instance names lower-cased. The Memory category is skipped,
    ''' in line with btnOk_Click, which builds Memory paths without an instance wildcard.
    ''' </summary>
    Private Sub GetInstanceFromHostPerformanceCounterCategory(ByVal sString As String)
        Dim logicalNameCount As Boolean = False
        Dim bIsTotalExists As Boolean = False
        Dim pPerformanceCounterCategory As PerformanceCounterCategory
        Try
            If Not String.Equals(sString, "Memory", StringComparison.InvariantCultureIgnoreCase) Then
                If IsNothing(Me.objInstance) Then
                    Me.objInstance = New List(Of Hyper_V_Suite_Common.CounterInstance)
                End If
                ' Local and remote machines use different overloads; the name comparison ignores
                ' case, so a differently cased local name still takes the local path.
                If (String.Equals(Me.SelectedHost, Environment.MachineName, StringComparison.InvariantCultureIgnoreCase)) Then
                    pPerformanceCounterCategory = New PerformanceCounterCategory(sString)
                    logicalNameCount = PerformanceCounterCategory.Exists(sString)
                Else
                    pPerformanceCounterCategory = New PerformanceCounterCategory(sString, Me.SelectedHost)
                    logicalNameCount = PerformanceCounterCategory.Exists(sString, Me.SelectedHost)
                End If
                ' Instances are read only when the category exists on the target; otherwise
                ' nothing is added, not even the header row.
                If logicalNameCount Then
                    Dim instanceName As String() = pPerformanceCounterCategory.GetInstanceNames
                    ' bIsTotalExists becomes True when no instance is exactly "_Total", and then
                    ' every instance is pre-checked; when "_Total" is present, only names
                    ' containing "Total" (case-sensitive, before lower-casing) are pre-checked.
                    ' For example, 0, 1, _Total gives 0 and 1 unchecked and _total checked, while
                    ' vm1, vm2 gives both checked.
                    If instanceName.Contains("_Total") Then
                        bIsTotalExists = False
                    Else
                        bIsTotalExists = True
                    End If
                    Me.objInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.HostName = Me.SelectedHost, .HeaderVisible = "Visible", .ChkBoxVisible = "Collapsed", .CounterCategory = sString, .InstanceName = "", .Enabled = False})
                    For i As Integer = 0 To instanceName.Length - 1
                        If bIsTotalExists Then
                            Me.objInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.HostName = Me.SelectedHost, .HeaderVisible = "Collapsed", .ChkBoxVisible = "Visible", .CounterCategory = sString, .InstanceName = instanceName(i).ToString.ToLower, .chkSelected = True, .Enabled = True})
                        Else
                            If instanceName(i).ToString().Contains("Total") Then
                                Me.objInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.HostName = Me.SelectedHost, .HeaderVisible = "Collapsed", .ChkBoxVisible = "Visible", .CounterCategory = sString, .InstanceName = instanceName(i).ToString.ToLower, .chkSelected = True, .Enabled = True})
                            Else
                                Me.objInstance.Add(New Hyper_V_Suite_Common.CounterInstance() With {.HostName = Me.SelectedHost, .HeaderVisible = "Collapsed", .ChkBoxVisible = "Visible", .CounterCategory = sString, .InstanceName = instanceName(i).ToString.ToLower, .chkSelected = False, .Enabled = True})
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetInstanceFromHostPerformanceCounterCategory")
        End Try

    End Sub

#End Region

#Region " btnOK_Click "
    ''' <summary>
    ''' Turns every list view item into monitor settings, then closes the dialog. Items for
    ''' SelectedHost also have their category instances loaded, at most once per category per click;
    ''' items for any other host are recorded in lstSelectedVM instead. With an empty list a message
    ''' is shown and the window stays open.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sCounterString As String = ""
        Dim lstPCname As New List(Of String)
        Try
            lstCounter = New List(Of String)
            If Me.lstView.Items.Count > 0 Then
                Dim c As CounterClass
                For Each c In Me.lstView.Items

                    If c.CounterName <> "VM Summary " Then
                        If c.CounterName = "Memory" Then
                            ' Memory paths carry no instance part; other categories use the (*)
                            ' wildcard to cover all instances. For example, host HV01, category
                            ' Processor and variable % Processor Time give \\HV01\Processor(*)\%
                            ' Processor Time.
                            sCounterString = "\\" & SelectedHost & "\" & c.CounterName & "\" & c.CounterVariable
                        Else
                            sCounterString = "\\" & SelectedHost & "\" & c.CounterName & "(*)" & "\" & c.CounterVariable
                        End If
                        If Not lstCounter.Contains(sCounterString) Then
                            lstCounter.Add(sCounterString)
                        End If
                        If Not lstCounterName.ContainsKey(c.CounterName) Then

                            lstCounterName.Add(c.CounterName, c.Attributes)
                        End If
                    Else
                        If Not lstVMSummary.Contains(c.CounterVariable) Then
                            lstVMSummary.Add(c.CounterVariable)
                        End If

                    End If
                    ' This String.Equals overload is case-sensitive, so a host name that differs
                    ' only in case is treated as another machine.
                    If Not String.Equals(c.HostName, SelectedHost) Then
                        If Not lstSelectedVM.Contains(c.HostName) Then
                            lstSelectedVM.Add(c.HostName)
                        End If
                    Else
                        If Not lstPCname.Contains(c.CounterName) Then
                            Call GetInstanceFromHostPerformanceCounterCategory(c.CounterName)
                            lstPCname.Add(c.CounterName)
                        End If
                    End If

                Next
                ' If this conversion throws, the catch logs it and Close is never reached, so the
                ' dialog stays open.
                Me.Intervals = Convert.ToInt32(Me.dtpNumericValue.Value)

                Me.Close()
                blnDialogCancelled = False
            Else
                MessageBox.Show("Select a Counter for Host/VM", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
            End If


        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnOk_Click")
        End Try


    End Sub

#End Region

#Region " Cancel Button click "
    ''' <summary>
    ''' To cancel the Dialog box
    ''' </summary> 
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        '************************************************************************************
        '* Procedure    : btnCancel_Click
        '* Purpose      : To exit from the dialog box
        '************************************************************************************
        '*   Arguments
        '*      IN      :   (1)     sender  :   System.Object
        '*                  (2)     e       :   System.Windows.RoutedEventArgs
        '*      OUT     :   None
        '* Returns      : Nothing
        '************************************************************************************
        blnDialogCancelled = True
        Me.Close()

    End Sub
#End Region


    ''' <summary>
    ''' Hands the category list to the host or VM helper according to the mode flags; errors from
    ''' the helpers are logged, not shown.
    ''' </summary>
    Private Sub btnAddCounter_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            If IS_HOST Then
                Call AddCounterIntoListview(lstCounterCategory, SelectedHost)
            ElseIf IS_VM Then
                Call AddVMCounterIntoListView(lstCounterCategory, SelectedHost, SelectedVM)
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnAddCounter_Click")
        End Try
    End Sub

End Class
