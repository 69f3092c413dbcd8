' Hosts the Hyper-V reporting shell as a WPF UserControl. On load it prepares folders, settings
' and database choices, and afterwards its buttons open or reselect tabs in MainTabControl.
' ToggleReport_Click maps each button's Tag to a tab Name, then either selects a tab of that name
' or calls OpenNewTab. OpenNewTab builds the header from CurrentReportTitle plus a CloseButton and
' picks the tab content by the same name. Tab names are the shared key: OpenNewTab sets them,
' ToggleReport_Click and AutoRefreshSchedulerTask search for them, and CloseTab removes tabs when
' their content asks. Most handlers catch their errors and pass them to WriteToLog instead of
' rethrowing.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports CommonProject
Imports Hyper_V_Suite_Common

Partial Public Class MainForm
    Inherits UserControl
    Implements IActions
    ' Module Level
    Dim bln_CloseFlag As Boolean
    Public ModuleStatus As New List(Of Boolean)
    Dim lvw_L As New System.Windows.Forms.ListView
    ''' <summary>
    ''' Passed as the module label to WriteToLog by several handlers; others pass the literal
    ''' "MainForm" instead.
    ''' </summary>
    Private strModuleName As String = "MainForm - Hyper - V"
    ''' <summary>The evaluation component, made at start; without it the program ends.</summary>
    Private objMgr As EvaluationComponent.EvaluationComponentObject

    ''' <summary>
    ''' Holds whatever override cursor was active when ShowWaitCursor ran, so ShowNormalCursor can
    ''' put it back. If ShowNormalCursor runs first, it restores Nothing, which clears any override.
    ''' </summary>
    Private csrArrowCursor As Cursor

    ''' <summary>
    ''' Registers the dependency property "TempList" owned by MainForm. Because VB is
    ''' case-insensitive, the getter's _TempList refers to this same field.
    ''' </summary>
    Public Shared ReadOnly _tempList As DependencyProperty = DependencyProperty.Register _
            ("TempList", GetType(ObservableCollection(Of CounterReport)), GetType(MainForm))

    Public Property TempList() As ObservableCollection(Of CounterReport)
        Get
            Return DirectCast(GetValue(_TempList), ObservableCollection(Of CounterReport))
        End Get
        Set(ByVal value As ObservableCollection(Of CounterReport))
            SetValue(_tempList, value)
        End Set
    End Property

    ''' <summary>
    ''' Opens a new "ConfigSettings" tab on every click, because the condition is always True.
    ''' Unlike ToggleReport_Click, it does not look for an existing tab of that name first.
    ''' </summary>
    Private Sub btnSettings_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim blnFound As Boolean = True
            If blnFound = True Then
                OpenNewTab("ConfigSettings")
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnShowReports_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' Toggles the report list between Visible and Hidden. Hidden keeps the grid's layout
            ' space, whereas Collapsed would not. The glyphs read "<" while the list is shown and
            ' ">" while it is hidden.
            If Me.grdReportList.Visibility <> Visibility.Visible Then
                Me.grdReportList.Visibility = Visibility.Visible
                Me.txtLeadingG.Text = "<"
                Me.txtTrailingG.Text = "<"
                Me.grdReportList.Visibility = Visibility.Visible
            ElseIf Me.grdReportList.Visibility = Visibility.Visible Then
                Me.grdReportList.Visibility = Visibility.Hidden
                Me.txtLeadingG.Text = ">"
                Me.txtTrailingG.Text = ">"
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, strModuleName, "btnShowReports_Click")
        End Try
    End Sub

    Private Sub tabSelectedVMSettings_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        Try

        Catch ex As Exception
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Every branch except vmScheduleReport follows one pattern: find a tab whose Name matches the
    ''' mapped name, select it, and open a new one only when none matches. This keeps at most one
    ''' tab per report opened through this handler.
    ''' </summary>
    Private Sub ToggleReport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            ' OriginalSource is the element actually clicked, and its Tag picks the branch. The
            ' comparisons are late-bound, so a Tag that matches nothing simply falls through with
            ' no action.
            Dim source As Object = e.OriginalSource
            ' The tab control is made visible before any branch runs, even when the Tag matches
            ' nothing.
            Me.MainTabControl.Visibility = Visibility.Visible
            ' Reads e.Source.Content.Text through late binding. If the source has no Content with
            ' Text, this throws, the catch logs it, and no tab is opened.
            WriteToLog(Err.Number, "Selected Report: " & e.Source.Content.Text.ToString, "MainForm", "ToggleReport_Click")
            If source.Tag = "vmSummary" Then
                Dim blnCreateReports As Boolean = True
                ' The search works because OpenNewTab sets each TabItem's Name to the tool name
                ' passed in, here "Summary".
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "Summary" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("Summary")
                End If
            ElseIf source.Tag = "vmMemory" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "Memory" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("Memory")
                End If
            ElseIf source.Tag = "vmNetworking" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "Networking" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("Networking")
                End If
            ElseIf source.Tag = "vmProcesssor" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "Processor" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("Processor")
                End If
            ElseIf source.Tag = "vmReplication" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "Replication" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("Replication")
                End If
            ElseIf source.Tag = "vmCurrentStatus" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "CurrentStatus" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("CurrentStatus")
                End If
            ElseIf source.Tag = "vmSnapshots" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "Snapshots" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("Snapshots")
                End If
            ElseIf source.Tag = "vmVirtualHD" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "HardDisk" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("HardDisk")
                End If
            ElseIf source.Tag = "vmIServices" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "IntegrationServices" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("IntegrationServices")
                End If
            ElseIf source.Tag = "vmDVD" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "DVDDrive" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("DVDDrive")
                End If
            ElseIf source.Tag = "vmSettings" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "VMSettings" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("VMSettings")
                End If
            ElseIf source.Tag = "vmScheduleReport" Then
                ' here everytime task create new report 
                Dim tabThreadHoueing As New Scheduler
                ' The Scheduler opens as a modal dialog centred on screen and owned by the main
                ' window, so this handler waits until it closes.
                tabThreadHoueing.Owner = Application.Current.MainWindow
                tabThreadHoueing.WindowStartupLocation = WindowStartupLocation.CenterScreen
                tabThreadHoueing.ShowDialog()
                tabThreadHoueing.Close()
                ' Only when the dialog reports that a task was created is the Scheduled Tasks tab
                ' refreshed. If no "Schedule" tab is open, AutoRefreshSchedulerTask does nothing.
                If tabThreadHoueing._blnTaskCreated = True Then
                    AutoRefreshSchedulerTask()
                End If
            ElseIf source.Tag = "vmTasks" Then
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "Schedule" Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab("Schedule")
                End If
            ElseIf source.Tag = "vmCollector" OrElse source.Tag = "vmPerformanceReports" OrElse source.Tag = "vmLivePerformanceData" OrElse source.Tag = "vmLiveMonitor" Then
                ' The monitor tabs are named as their Tags without "vm".
                Dim strTab As String = CStr(source.Tag).Substring(2)
                Dim blnCreateReports As Boolean = True
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = strTab Then
                        blnCreateReports = False
                        Me.MainTabControl.SelectedItem = item
                        Exit For
                    End If
                Next
                If blnCreateReports = True Then
                    OpenNewTab(strTab)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "MainForm", "ToggleReport_Click")
        End Try
    End Sub

    ''' <summary>A tab's own Close button (Collector, Scheduled Tasks) closes it here.</summary>
    Public Sub CloseTab(ByVal tabItem As TabItem) Implements IActions.CloseTab
        ' Called by tab content that holds this form as IActions. Removing the item also drops it
        ' from the selection.
        Me.MainTabControl.Items.Remove(tabItem)
    End Sub

    ''' <summary>
    ''' Refreshes only an already open Scheduled Tasks tab and never creates one. It selects that
    ''' tab first so the refreshed list is the one on screen.
    ''' </summary>
    Private Sub AutoRefreshSchedulerTask()
        Try
            If Me.MainTabControl.Items.Count > 0 Then
                ' When tabid exists already, do not create new instance.    
                For Each item As TabItem In Me.MainTabControl.Items
                    If item.Name = "Schedule" Then
                        Me.MainTabControl.SelectedItem = item
                        ' The cast holds for tabs built by OpenNewTab, whose "Schedule" content is
                        ' a Schedule. Any other content type would throw here, and the catch would
                        ' log it.
                        Dim objSheduler As Schedule = DirectCast(item.Content, Schedule)
                        objSheduler.AutoRefreshMode()
                        Exit Sub
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""), "MainForm", "AutoRefreshSchedulerTask")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a TabItem named toolName, with a header of title text plus close button, and content
    ''' chosen by toolName. The same string must appear in CurrentReportTitle and, for reopen
    ''' checks, in ToggleReport_Click.
    ''' </summary>
    Private Sub OpenNewTab(ByVal toolName As String)
        Dim newTab As New TabItem
        Dim strheader As New StackPanel
        Dim tbTabTitle As New TextBlock
        Dim ctlTabClose As New CloseButton
        Dim srtTitle As String = ""
        Dim stlTabTitle As System.Windows.Style = New Style
        Try
            srtTitle = CurrentReportTitle(toolName)
            ' The title style comes from this control's resources by key. If the key were absent,
            ' the indexer returns Nothing and the text block keeps its default look.
            stlTabTitle = Me.Resources("TextBlockTitle")
            tbTabTitle.Style = stlTabTitle
            ' Two trailing spaces separate the title text from the close button placed beside it
            ' in the horizontal panel.
            tbTabTitle.Text = srtTitle & Space(2)

            strheader.Orientation = System.Windows.Controls.Orientation.Horizontal
            strheader.Children.Add(tbTabTitle)
            strheader.Children.Add(ctlTabClose)

            With newTab
                .Name = toolName
                .Visibility = Visibility.Visible
                .IsSelected = True
                .Header = strheader
                ' contentTab is untyped, so the assignments and member sets below are late-bound.
                ' A misspelt member such as blnFormExist would fail only at run time.
                Dim contentTab
                Select Case toolName
                    Case "ConfigSettings"
                        contentTab = New ToolsSettings
                    Case "VMSettings"
                        contentTab = New VMSettingsReport(toolName)
                    Case "Schedule"
                        contentTab = New Schedule(Me)
                    Case "ScheduleReport"
                        contentTab = New Scheduler
                    Case "Collector"
                        contentTab = New Collector(Me)
                    Case "PerformanceReports"
                        contentTab = New PerformanceReports
                    Case "LivePerformanceData"
                        contentTab = New LiveReport
                        contentTab.blnFormExist = False
                    Case "LiveMonitor"
                        ' A fresh LiveWindow (blnAdd not set) loads the hosts of the "VM Performance
                        ' Monitor" module; unless it is cancelled, its choices start the monitor as
                        ' btnAddCounter_Click (Report.xaml.vb) applies them to an open one.
                        Dim objLive As New LiveWindow With {.Owner = Application.Current.MainWindow, .blnDialogCancelled = True}
                        objLive.ShowDialog()
                        ' On cancel, Exit Sub leaves before any tab is inserted, so nothing is
                        ' added to the control.
                        If objLive.blnDialogCancelled Then Exit Sub
                        ' The shared live-monitor state gets a reference to this form before the
                        ' monitor report is built.
                        mGloblive.home = Me
                        ' Copies host, credentials, counters, selected VMs and sampling interval
                        ' and unit from the dialog into the new monitor report. The dialog must
                        ' have closed without cancelling for these values to be used.
                        contentTab = New MointorReport With {.SelectedHost = objLive.SelectedHost, .DCounterList = objLive.lstCounterName, .Password = objLive.Password,
                            .UserName = objLive.UserName, .lstCounter = objLive.lstCounter, .lstSelectedVM = objLive.lstSelectedVM, .SampleInterVal = objLive.Intervals,
                            .SampleUnit = objLive.Units, .lstVM = objLive.hostVMlist, .objInstance = objLive.objInstance, .IsLocalCredential = objLive.ISLocalCredential,
                            .CounterTable = objLive.CounterTable, .lstVMSummary = objLive.lstVMSummary, .blnExist = True}
                    Case Else
                        ' Any name not listed above gets a Reportswindow, which covers Summary,
                        ' Memory, Networking, Processor, Replication, CurrentStatus, Snapshots,
                        ' HardDisk, IntegrationServices and DVDDrive.
                        contentTab = New Reportswindow(toolName)
                End Select
                .Content = contentTab
            End With
            ' The tab is inserted only while grdReports is visible. Otherwise the built tab and
            ' its content are discarded. Inserting at index 0 places the newest tab first.
            If Me.grdReports.Visibility = Visibility.Visible Then
                Me.MainTabControl.Items.Insert(0, newTab)
                ' The close button learns its tab and tab control only when the tab is actually
                ' added.
                ctlTabClose.tbItem = newTab
                ctlTabClose.tempTabControl = Me.MainTabControl
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""), "MainWindow", "InitializeMDIChildForms")
            ' Besides logging, the error message is shown to the user in a message box.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a tool name to its tab header text; for example, "HardDisk" gives "Virtual Hard Disks"
    ''' and "Memory" stays "Memory". An unlisted name returns an empty string, leaving a header of
    ''' just two spaces.
    ''' </summary>
    Private Function CurrentReportTitle(ByVal tabName As String) As String
        Dim stTitle As String = ""
        Select Case tabName
            Case "Summary"
                stTitle = "Summary"
            Case "Memory"
                stTitle = tabName
            Case "Networking"
                stTitle = tabName
            Case "Processor"
                stTitle = tabName
            Case "Replication"
                stTitle = tabName
            Case "CurrentStatus"
                stTitle = "Current Status"
            Case "Snapshots"
                stTitle = tabName
            Case "HardDisk"
                stTitle = "Virtual Hard Disks"
            Case "IntegrationServices"
                stTitle = "Integration Services"
            Case "DVDDrive"
                stTitle = "DVD Drives"
            Case "VMSettings"
                stTitle = "VM Settings"
            Case "ConfigSettings"
                stTitle = "Configuration Settings"
            Case "Schedule"
                stTitle = "Scheduled Tasks"
            Case "ScheduleReport"
                stTitle = "Schedule Report"
            Case "Collector"
                stTitle = "Collector Tasks"
            Case "PerformanceReports"
                stTitle = "PerformanceReports"
            Case "LivePerformanceData"
                stTitle = "Live Performance Data"
            Case "LiveMonitor"
                stTitle = "Live Monitor"
        End Select
        Return stTitle
    End Function

    Private Sub MainTabControl_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            Dim strTabName As String = e.OriginalSource.Name.ToString
            If strTabName.Equals("MainTabControl", StringComparison.InvariantCultureIgnoreCase) Then
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' The wait cursor covers all of InitializeHyperV. Because that method catches its own
    ''' exceptions, ShowNormalCursor still runs unless an End statement stops the process first.
    ''' </summary>
    Private Sub MainForm_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ShowWaitCursor()
            InitializeHyperV()
            ShowNormalCursor()
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "MODULE_NAME", "MainForm_Loaded")
            Exit Sub
        End Try
    End Sub

    Private Sub ShowWaitCursor()
        ' Saves the current override before replacing it, so a cursor already set elsewhere comes
        ' back afterwards.
        csrArrowCursor = Mouse.OverrideCursor
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    Private Sub ShowNormalCursor()
        Mouse.OverrideCursor = csrArrowCursor
    End Sub

    Private Sub InitializeHyperV()
        Try
            Dim ProgID = Process.GetCurrentProcess.SessionId
            ' Counts running processes with this program's name in the current session only. A
            ' second copy in the same session sees 2 and reaches the final End, while copies in
            ' other sessions are not counted.
            Dim result = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Where(Function(proName) proName.SessionId = Process.GetCurrentProcess.SessionId).Count
            If result = 1 Then
                ' End stops the whole process at once; no form closing or unload handlers run.
                If mGlob.CheckRequiredDlls() = False Then End

                'try to create instance. Also check for null
                Err.Clear()
                objMgr = New EvaluationComponent.EvaluationComponentObject

                If Err.Number > 0 Or objMgr Is Nothing Then
                    MsgBox("Unable to create evaluation component.", MsgBoxStyle.Critical, GStr_MsgCap)
                    End
                Else
                    ' The Export folder is created only on the branch where the component exists.
                    ' The Collector Tasks and Settings folders below are created in every case.
                    If System.IO.Directory.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Export", True)) = False Then
                        MkDir(Hyper_V_Suite_Common.mGlob.CurrentPath("Export", True))
                    End If
                End If

                If System.IO.Directory.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Collector Tasks", True)) = False Then
                    MkDir(Hyper_V_Suite_Common.mGlob.CurrentPath("Collector Tasks", True))
                End If

                If System.IO.Directory.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True)) = False Then
                    MkDir(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True))
                End If

                ' When SQLServerDetails.xml is missing, it is written with defaults, including
                ' "MDB" and "ShowAll", and the run is marked as a first load.
                If System.IO.File.Exists(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml")) = False Then
                    Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", False, "", "", ADConnectionManager.EnumerationMode, False, "ShowAll")
                    mGlob.IsFirstTimeLoad = True
                End If

                ' Both flags start False, so unless FindDatabase changes them, SQL authentication
                ' and a specified SQL server are chosen below.
                Dim blnWindowsAuth As Boolean = False
                Dim IsBuildin As Boolean = False

                Dim strDBName As String = mGlob.FindDatabase(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), blnWindowsAuth, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, IsBuildin)
                ' Only the exact name "MDB" selects the MDB backend. Any other result, including
                ' an empty one, selects SQL Server.
                Select Case strDBName
                    Case "MDB"
                        ADConnectionManager.BackEndDatabase = BackEndStorage.MDB
                    Case Else
                        ADConnectionManager.BackEndDatabase = BackEndStorage.SQLServer
                End Select
                Dim strMode As String = mGlob.FindShowModules(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"))
                ' "ShowAll" maps to DisplayModules 0, and every other value, including empty, maps
                ' to 1.
                If strMode = "ShowAll" Then
                    ADConnectionManager.DisplayModules = 0
                Else
                    ADConnectionManager.DisplayModules = 1
                End If

                If IsBuildin = True Then
                    ADConnectionManager.SQLDatabaseCreation = SQLDatabaseCreation.BuildinSQL
                Else
                    ADConnectionManager.SQLDatabaseCreation = SQLDatabaseCreation.SPecifySQl
                End If

                If blnWindowsAuth = False Then
                    ADConnectionManager.CurrentAuthMode = SQLAuthenticationMode.SQLAuthentication
                    ' With SQL authentication, the password is looked up from the stored profile
                    ' for the user name just read.
                    ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(ADConnectionManager.SQLServerUserName)
                Else
                    ADConnectionManager.CurrentAuthMode = SQLAuthenticationMode.WindowsAuthentication
                End If

                ' A SQL Server backend using SQL authentication but missing a server, user or
                ' password counts as a first load, the same as a missing settings file.
                If ADConnectionManager.BackEndDatabase = BackEndStorage.SQLServer AndAlso blnWindowsAuth = False AndAlso (String.IsNullOrEmpty(ADConnectionManager.SQLServerName) Or String.IsNullOrEmpty(ADConnectionManager.SQLServerUserName) Or String.IsNullOrEmpty(ADConnectionManager.SQLServerUserPassword)) Then
                    mGlob.IsFirstTimeLoad = True
                End If


                ' The enumeration mode is read after the first-load checks, from the same settings
                ' file.
                mGlob.FindEnumMode(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), ADConnectionManager.EnumerationMode)

                Dim mDacStatus As New frmSplash
                ' The splash object is used only to run its MDAC check and its Initialize step.
                ' After that, the saved connection details are read and the object is released.
                mDacStatus.CheckMDAC()
                WriteToLog(0, "", "", "")

                mDacStatus.Initialize()
                mGlob.ReadExistingConnection(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                mDacStatus = Nothing
            Else
                End
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, strModuleName, "InitializeHyperV")
        End Try
    End Sub


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub ShowAbout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAbout.Click
        Dim licensAbout As New LicenseInfo
        Try
            ' Modules are initialised before the About information is shown. An error in either
            ' step is logged under the InitializeHyperV label.
            licensAbout.IntializeModules()
            licensAbout.ShowAbout()
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, strModuleName, "InitializeHyperV")
        End Try

    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnInfo.Click
        Dim HTMLHelpName As String = "arkwe.chm"
        Dim ReportsHelpFile As String
        Try
            ' Resolves the help file path with Product.ProgramFilePath. When the file is absent,
            ' nothing is shown and no error is logged.
            ReportsHelpFile = Product.ProgramFilePath(HTMLHelpName, True)
            If System.IO.File.Exists(ReportsHelpFile) Then
                System.Windows.Forms.Help.ShowHelp(Nothing, ReportsHelpFile)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, strModuleName, "btnHelp_Click")
        End Try
    End Sub
End Class
