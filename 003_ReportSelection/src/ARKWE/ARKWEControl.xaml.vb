' Hosts the report browser: expanders whose list boxes name reports, beside a tab control that
' shows each opened report as a tab added at the front. On Loaded, InitializeARKWE reads the
' back-end, authentication and enumeration settings from the Settings folder into the shared
' ADConnectionManager, before any report is picked. Picking a built-in report runs an options
' wizard, then adds a ReportWindowBR tab that a BuiltinReportForm collection fills. Standard and
' system-information picks set the shared GObj_DataHandler resource and add a ReportWindowCntrl
' tab at once. Other lists open export, schedule or scan-profile dialogs. All handlers share
' lstItemCollection and _selectedlstBoxItem, so that ClearSelection leaves one item selected
' across the lists.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ARKWECommon
Imports ReportSelection


Namespace ARKWE
    ''' <summary>
    ''' Interaction logic for ARKWEControl.xaml
    ''' </summary>
    Public Class ARKWEControl
        ''' <summary>
        ''' Holds every item picked so far from any list, each once. ClearSelection walks this list
        ''' to deselect earlier picks in the other expanders.
        ''' </summary>
        Public lstItemCollection As New List(Of ListBoxItem)
        ''' <summary>
        ''' Starts as a detached item, so the deselect calls and the close button can set IsSelected
        ''' before any report has been picked.
        ''' </summary>
        Public _selectedlstBoxItem As New ListBoxItem
        ''' <summary>
        ''' Passed to each WriteToLog call in this class. Most calls pass it third, as the source,
        ''' with the method name fourth. The selected-report entries pass it second, with a category
        ''' or handler name in third place.
        ''' </summary>
        Private strModule As String = "ARKWEControl"
        Private m_appActivated As Boolean = False

        Public Property Selected_ReportQuery As String

        Public Property Selected_ReportDB As String

        Public Property Selected_ReportName As String
        ''' <summary>
        ''' Filled only by HourGlassShow and read only by HourGlassRelease. It holds the
        ''' application-wide override cursor that was in force before the wait cursor.
        ''' </summary>
        Private m_cursor As Cursor
        ''' <summary>
        ''' Set to True by the tab close handler and not reset anywhere in this class.
        ''' </summary>
        Private isWinClosed As Boolean = False
        Private strCurrentReport As String


#Region "Main Window"
        ''' <summary>
        ''' InitializeComponent builds the XAML tree. Named elements used by the handlers, such as
        ''' MainTabControl, the list boxes and the expanders, exist only after it returns.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub


        'Sets up all of the various components for this module.
        Private Sub UserControl_Loaded(s As Object, e As RoutedEventArgs)
            ' WPF raises Loaded each time the control enters the visual tree, so this
            ' initialization runs again if the control is removed and re-added.
            Try
                ' Err.Number is passed even on success. Outside a Catch it holds whatever error
                ' state the runtime last recorded, normally zero.
                ARKWECommon.mGlob.WriteToLog(Err.Number, "ARKWE - Started", strModule, "UserControl_Loaded")
                ' The wait cursor is shown before initialization, because InitializeARKWE touches
                ' the file system, reads settings files and checks components, and it can take a
                ' while.
                HourGlassShow()
                InitializeARKWE()
                ' InitializeARKWE catches its own exceptions, so the cursor is normally restored
                ' here. The Catch below does not restore it.
                HourGlassRelease()
                ' The "Ended" entry is written only when InitializeARKWE returns normally. An
                ' exception thrown out of it skips this entry and goes to the Catch below.
                ARKWECommon.mGlob.WriteToLog(Err.Number, "ARKWE - Ended", strModule, "UserControl_Loaded")
            Catch ex As Exception
                ' Inside a Catch block the VB runtime fills Err from the caught exception, so
                ' Err.Number and Err.Description describe ex here.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "UserControl_Loaded")
            End Try
        End Sub
        ''' <summary>
        ''' Loads back-end database, authentication and enumeration settings from
        ''' SQLServerDetails.xml into ADConnectionManager, writing defaults on first run. It then
        ''' checks MDAC and loads the saved connection. Exceptions are logged, not rethrown.
        ''' </summary>
        Private Sub InitializeARKWE()
            ' The object is created at declaration, before the Try. If it cannot be constructed,
            ' the exception leaves this method and is logged by UserControl_Loaded's Catch instead
            ' of this one.
            Dim objNewEval As New EvaluationComponent.EvaluationComponentObject
            ' Starts as "MDB" but is always replaced by the value FindDatabase returns before it
            ' is tested.
            Dim strDatabase As String = "MDB"
            Dim isDBCreate As Boolean = True
            Dim isServerAuthenticated As Boolean = True
            Try
                ' The End statement stops the process at once, without running Finally blocks or
                ' closing forms.
                If Not MainModule.CheckRequiredDlls Then End
                ' Resets the VB error object, so the check below starts from a zero Err.Number
                ' rather than from whatever an earlier call left behind.
                Err.Clear()

                If Err.Number > 0 Or objNewEval Is Nothing Then
                    ' A critical message box is shown first, so the user sees why the application
                    ' stops before End ends it.
                    MsgBox("Unable to create evaluation component.", MsgBoxStyle.Critical, "ARKWE")
                    End
                End If

                'Creates a new directory to store reports 
                If Not Directory.Exists(ARKWECommon.mGlob.CurrentPath("Export", True)) Then
                    ' CurrentPath is called with the same arguments for the test and for MkDir, so
                    ' both refer to the same Export folder.
                    MkDir(ARKWECommon.mGlob.CurrentPath("Export", True))
                End If

                ' The Settings folder must exist before the default SQLServerDetails.xml can be
                ' written below and before ConnectionDetails.xml is read and written at the end of
                ' this method.
                If Not Directory.Exists(ARKWECommon.mGlob.CurrentPath("Settings", True)) Then
                    MkDir(ARKWECommon.mGlob.CurrentPath("Settings", True))
                End If

                ' With no SQLServerDetails.xml present, a default file naming MDB as the back end
                ' is written, and the run is flagged as a first-time load.
                If Not File.Exists(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml")) Then
                    ' The current ADConnectionManager.EnumerationMode is passed in, so the default
                    ' file records whatever mode is held at this point. FindEnumMode reads the
                    ' mode back from this file further down.
                    ARKWECommon.mGlob.CheckandCreateDatabaseSettings(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", False, "", "", ARKWECommon.ADConnectionManager.EnumerationMode, False)
                    DomainTreeBuilder.IsFirstTimeLoad = True
                End If
                ' Reset before FindDatabase. If it leaves these unchanged, the outcome is SQL
                ' authentication and no database recreate.
                isServerAuthenticated = False
                isDBCreate = False
                ' FindDatabase receives the settings file path and the reset flags. The string it
                ' returns picks the back end below, and the values it leaves in the flags and in
                ' SQLServerName and SQLServerUserName become the ADConnectionManager settings that
                ' follow.
                strDatabase = MainModule.FindDatabase(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), isServerAuthenticated, ARKWECommon.ADConnectionManager.SQLServerName, ARKWECommon.ADConnectionManager.SQLServerUserName, isDBCreate)

                'Restores back-end database setting
                If strDatabase = "MDB" Then
                    ' Only the exact return "MDB" selects the MDB back end. Any other return,
                    ' whatever its text, is treated as SQL.
                    ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB
                Else
                    ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL
                End If

                'Restores back-end database creation/mode setting

                If isDBCreate Then
                    ' isDBCreate True maps to MultipleDB and False to SingleDB. With the reset
                    ' above and no change by FindDatabase, the result is SingleDB.
                    ARKWECommon.ADConnectionManager.SQLDatabaseCreation = ARKWECommon.mGlob.SQLDatabaseCreation.MultipleDB
                Else
                    ARKWECommon.ADConnectionManager.SQLDatabaseCreation = ARKWECommon.mGlob.SQLDatabaseCreation.SingleDB
                End If
                If isServerAuthenticated = False Then
                    ' SQL authentication is chosen whenever FindDatabase leaves
                    ' isServerAuthenticated False, including when the file says nothing to change
                    ' it.
                    ARKWECommon.ADConnectionManager.CurrentAuthMode = ARKWECommon.mGlob.AuthenticationMode.SQLAuthentication
                    ' In SQL authentication mode, the password is taken from the stored profile
                    ' that matches the SQL user name.
                    ARKWECommon.ADConnectionManager.SQLServerUserPassword = ARKWECommon.ProfileManagment.GetPasswordForProfile(ARKWECommon.ADConnectionManager.SQLServerUserName)
                Else
                    ' With Windows authentication no password is looked up, and
                    ' SQLServerUserPassword keeps whatever value it already held.
                    ARKWECommon.ADConnectionManager.CurrentAuthMode = ARKWECommon.mGlob.AuthenticationMode.WindowsAuthentication
                End If
                ' An SQL back end using SQL authentication with no server, user or password is
                ' also treated as a first-time load.
                If ARKWECommon.ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL AndAlso isServerAuthenticated = False AndAlso (String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.SQLServerName) Or String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.SQLServerUserName) Or String.IsNullOrEmpty(ARKWECommon.ADConnectionManager.SQLServerUserPassword)) Then
                    ' Example: SQL back end, SQL authentication, a server and user name present,
                    ' but no profile password found. The third IsNullOrEmpty is True, so the whole
                    ' test is True and the run is flagged as a first-time load.
                    DomainTreeBuilder.IsFirstTimeLoad = True
                End If
                ' The enumeration mode is read from the same settings file, after the back-end
                ' settings.
                MainModule.FindEnumMode(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), ARKWECommon.ADConnectionManager.EnumerationMode)

                'Ends the application if MDAC version is dissatisfied.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, "CheckMDAC - Started", strModule, "InitializeARKWE")
                ' Runs after the back-end and authentication settings are in place, with log
                ' entries around it so the log shows whether the check returned.
                MainModule.CheckMDAC()
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, "CheckMDAC - Ended", strModule, "InitializeARKWE")

                ' Runs only after the back end, creation mode, authentication and enumeration mode
                ' have all been placed in ADConnectionManager.
                MainModule.Initialize()

                ' Connection details come from a second file, ConnectionDetails.xml, in the same
                ' Settings folder as the back-end settings.
                MainModule.ReadExistingConnection(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                'Sets the last refreshed date one day back, so that forms with a "Refresh" option
                'refresh the tree view during load.
                DomainTreeBuilder.TreeLastRefreshed = DateAdd(DateInterval.Day, -1, Now)

                ' Writes the connection details back to the same file they were read from, after
                ' the refresh date has been set.
                MainModule.WriteExistingConnection(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))


            Catch ex As Exception
                ' An exception at any step skips the steps after it. Settings already placed in
                ' ADConnectionManager stay as they were set.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "InitializeARKWE")
            End Try
        End Sub
#End Region
#Region "Hour Glass"
        ''' <summary>
        ''' Must pair with HourGlassRelease. A second call before the release saves the wait cursor
        ''' itself, and the release would then keep the wait cursor.
        ''' </summary>
        Private Sub HourGlassShow()
            'Save the cursor and show the wait cursor
            m_cursor = Mouse.OverrideCursor
            ' OverrideCursor applies to the whole application, not just this control, so the wait
            ' cursor shows over every window until it is released.
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        End Sub

        ''' <summary>
        ''' Restores the saved value, which may be Nothing. In that case the override is removed and
        ''' each element shows its own cursor again.
        ''' </summary>
        Private Sub HourGlassRelease()
            'Restore the saved cursor
            Mouse.OverrideCursor = m_cursor
        End Sub
#End Region
#Region "Expander List"

        ''' <summary>
        ''' Opens a built-in permission report. PermissionWizardForm asks for options (for Share
        ''' Permissions, Report17, ReportWizardForm, as for the shares reports); on OK, a
        ''' ReportWindowBR tab is added and the report is collected into it.
        ''' </summary>
        Private Sub permissions_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim oBuiltinReportSelectedInfo As BuiltinReportSelectionInfo
            ' Declared As Object, so it can hold either PermissionWizardForm or ReportWizardForm.
            ' The property sets and ShowDialog on it are therefore bound at run time.
            Dim frmPermissionReportOptions As Object = Nothing
            Dim lstBoxtemp As New ListBoxItem
            Try
                Dim usersGroups As BuiltinReportForm
                ' These four casts rely on the item template: the sender is a ListBox, its
                ' SelectedItem is a ListBoxItem, the item's Content is a Grid, and the Grid's
                ' first child is the AccessText with the report title.
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                ' The list Tag comes from XAML. If it is changed there, this handler opens nothing
                ' for any item.
                If PermissionsListBox.Tag.ToString = "BR" Then
                    ' SelectionChanged also fires when an item is deselected. The IsSelected test
                    ' keeps those events from opening a dialog.
                    If lstbt.IsSelected = True Then
                        ' Kept for the final deselect and handed to the report view.
                        _selectedlstBoxItem = lstbt
                        ' Taken out before ClearSelection so the item just clicked stays selected
                        ' while its dialog is open.
                        If lstItemCollection.Contains(lstbt) Then
                            lstItemCollection.Remove(lstbt)
                        End If
                        ClearSelection()
                        If IsNothing(lstbt) = False Then
                            lstItemCollection.Add(lstbt)
                        End If
                        oBuiltinReportSelectedInfo = New BuiltinReportSelectionInfo
                        ' The displayed title of the picked item becomes the report name, and
                        ' later the tab name, view name and tab header.
                        oBuiltinReportSelectedInfo.ReportName = ts.Text
                        ' ReportKey is the item Tag set in XAML, the engine's permission report key.
                        lstBoxtemp = DirectCast(PermissionsListBox.SelectedItem, ListBoxItem)
                        ' CStr converts the Object-typed Tag to a string. This handler uses an
                        ' early-bound cast, while the other built-in handlers read Tag late-bound.
                        oBuiltinReportSelectedInfo.ReportKey = CStr(lstBoxtemp.Tag)
                        ' The category is the control's name. Renaming PermissionsListBox in XAML
                        ' changes the category string handed on.
                        oBuiltinReportSelectedInfo.ReportCategory = PermissionsListBox.Name
                        ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "Permissions", " Selected Report: " & oBuiltinReportSelectedInfo.ReportName)
                        ' Only the key "Report17" gives False. Every other key in this list counts
                        ' as a permission report and gets PermissionWizardForm.
                        oBuiltinReportSelectedInfo.IspermissionReport = (oBuiltinReportSelectedInfo.ReportKey <> "Report17")
                        ' Preset to cancelled, so closing the wizard counts as a cancel unless the
                        ' wizard clears the flag.
                        oBuiltinReportSelectedInfo.IsDialogCancelled = True
                        ' The If operator needs one result type for both branches. CObj on the
                        ' first branch makes that type Object, because the two forms are not given
                        ' a shared declared type here.
                        frmPermissionReportOptions = If(oBuiltinReportSelectedInfo.IspermissionReport, CObj(New PermissionWizardForm), New ReportWizardForm)
                        frmPermissionReportOptions.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                        frmPermissionReportOptions.IsInputFromActionPane = True
                        ' ShowDialog is modal, so the lines below run only after the wizard has
                        ' closed and had its chance to clear IsDialogCancelled.
                        frmPermissionReportOptions.ShowDialog()

                        ' When the options dialog was cancelled, no tab is opened and nothing is
                        ' collected.
                        If oBuiltinReportSelectedInfo.IsDialogCancelled = False Then

                            ' A new tab and view are made for each confirmed pick. Picking the
                            ' same report twice gives two tabs, because no existing tab is looked
                            ' up.
                            Dim objTabItem1 As New TabItem
                            Dim reportview1 As New ReportWindowBR()

                            reportview1.TabName = ts.Text

                            reportview1.ReportName = ts.Text
                            ' The view receives the same selection info object the wizard filled
                            ' in, so it sees the options the user chose.
                            reportview1.mobjBRSelectonInfo = oBuiltinReportSelectedInfo
                            ' The view is given the list item that opened it.
                            reportview1.Selected_Report = _selectedlstBoxItem
                            objTabItem1.Content = reportview1
                            ' In the tab template, the header and the right-aligned close button
                            ' share one grid cell. The trailing spaces widen the header so the
                            ' text does not run under the "x".
                            objTabItem1.Header = ts.Text & "           "
                            ' New reports go in front at index 0 and become the active tab.
                            MainTabControl.Items.Insert(0, objTabItem1)
                            MainTabControl.SelectedIndex = 0
                            ' The BuiltinReportForm serves only to run the collection. It is not
                            ' shown by this handler.
                            usersGroups = New BuiltinReportForm
                            usersGroups.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                            ' Runs after the tab is inserted and selected, so the new tab is
                            ' already the active one while the report is collected.
                            usersGroups.CollectReport(False)

                            ' These are read only after CollectReport returns. Moved above it, the
                            ' view would get whatever DomainTreeBuilder held before this run.
                            reportview1.Selected_ReportQuery = DomainTreeBuilder.ReportViewerSQLQuery
                            reportview1.Selected_ReportDB = DomainTreeBuilder.ReportDBName
                            reportview1.Selected_ReportGenerated = DomainTreeBuilder.ReportDate


                        End If

                    End If
                End If
                ' A ListBox raises SelectionChanged only when the selection changes. Deselecting
                ' here lets a second click on the same item open the report again. This also runs
                ' when the dialog was cancelled.
                _selectedlstBoxItem.IsSelected = False
            Catch ex As Exception
                ' Errors from any step are logged. This includes the NullReferenceException raised
                ' when the event fires for a deselection and SelectedItem is Nothing.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "permissions_SelectionChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Opens a built-in shares and resources report through ReportWizardForm; on OK, a
        ''' ReportWindowBR tab is added and the report is collected.
        ''' </summary>
        Private Sub resources_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim oBuiltinReportSelectedInfo As BuiltinReportSelectionInfo
            ' Typed as ReportWizardForm, so its members are bound at compile time, unlike the
            ' Object-typed wizard variables in the permissions, users and domains handlers.
            Dim frmResourcesReportOptions As ReportWizardForm = Nothing
            Dim lstBoxtemp As New ListBoxItem
            Try
                Dim usersGroups As BuiltinReportForm
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                ' The tag "BR1" set in XAML must match. With any other tag the handler only runs
                ' the deselect below.
                If ResourcesListBox.Tag.ToString = "BR1" Then
                    If lstbt.IsSelected = True Then
                        _selectedlstBoxItem = lstbt
                        If lstItemCollection.Contains(lstbt) Then
                            lstItemCollection.Remove(lstbt)
                        End If
                        ClearSelection()
                        If IsNothing(lstbt) = False Then
                            lstItemCollection.Add(lstbt)
                        End If
                        oBuiltinReportSelectedInfo = New BuiltinReportSelectionInfo
                        ' Always False here, so the ReportWizardForm opened below receives a
                        ' non-permission report.
                        oBuiltinReportSelectedInfo.IspermissionReport = False
                        oBuiltinReportSelectedInfo.ReportName = ts.Text
                        lstBoxtemp = DirectCast(ResourcesListBox.SelectedItem, ListBoxItem)
                        ' SelectedItem is typed Object, so .Tag is bound late at run time; this
                        ' relies on Option Strict Off.
                        oBuiltinReportSelectedInfo.ReportKey = ResourcesListBox.SelectedItem.Tag
                        ' A fixed category string is used, where the permissions handler uses the
                        ' list box name.
                        oBuiltinReportSelectedInfo.ReportCategory = "Shares and Resources"
                        ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "Shares and Resources", " Selected Report: " & oBuiltinReportSelectedInfo.ReportName)
                        ' Preset to cancelled, as in the permissions handler, so closing the
                        ' wizard without confirming opens no tab.
                        oBuiltinReportSelectedInfo.IsDialogCancelled = True
                        frmResourcesReportOptions = New ReportWizardForm
                        frmResourcesReportOptions.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                        frmResourcesReportOptions.IsInputFromActionPane = True

                        ' The logged text comes from ListBoxItem.ToString, not from the item's
                        ' AccessText title.
                        ARKWECommon.mGlob.WriteToLog(Err.Number, "lstReportName - " & lstBoxtemp.ToString, strModule, "resources_SelectionChanged")
                        ARKWECommon.mGlob.WriteToLog(Err.Number, "ReportKey - " & oBuiltinReportSelectedInfo.ReportKey, strModule, "resources_SelectionChanged")

                        ' The log entries around ShowDialog show in the log whether the modal
                        ' wizard returned.
                        ARKWECommon.mGlob.WriteToLog(Err.Number, "ShowDialog - Started", strModule, "resources_SelectionChanged")
                        frmResourcesReportOptions.ShowDialog()
                        ARKWECommon.mGlob.WriteToLog(Err.Number, "ShowDialog - Ended", strModule, "resources_SelectionChanged")
                        ' Drops the reference once the modal wizard has returned. Nothing below
                        ' reads the form.
                        frmResourcesReportOptions = Nothing

                        If oBuiltinReportSelectedInfo.IsDialogCancelled = False Then

                            Dim objTabItem1 As New TabItem
                            Dim reportview1 As New ReportWindowBR()

                            reportview1.TabName = ts.Text

                            reportview1.ReportName = ts.Text
                            ' Unlike the permissions handler, the view also receives the item's
                            ' Tag as ReportKey. The Tag is read late-bound from SelectedItem
                            ' again.
                            reportview1.ReportKey = ResourcesListBox.SelectedItem.Tag
                            reportview1.mobjBRSelectonInfo = oBuiltinReportSelectedInfo
                            reportview1.Selected_Report = _selectedlstBoxItem
                            objTabItem1.Content = reportview1
                            objTabItem1.Header = ts.Text & "           "
                            MainTabControl.Items.Insert(0, objTabItem1)
                            MainTabControl.SelectedIndex = 0
                            usersGroups = New BuiltinReportForm
                            usersGroups.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                            usersGroups.CollectReport(False)
                            ' As in the permissions handler, these are read from DomainTreeBuilder
                            ' only after CollectReport, so they belong to this run.
                            reportview1.Selected_ReportQuery = DomainTreeBuilder.ReportViewerSQLQuery
                            reportview1.Selected_ReportDB = DomainTreeBuilder.ReportDBName
                            reportview1.Selected_ReportGenerated = DomainTreeBuilder.ReportDate


                        End If

                    End If
                End If
                ' Runs on every event that reaches this point, including deselections and
                ' cancelled dialogs, so a second click on the same item raises SelectionChanged
                ' again.
                _selectedlstBoxItem.IsSelected = False
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "resources_SelectionChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Opens a built-in users and groups report through ReportWizardForm. It shows the form's
        ''' description panels when no records were collected.
        ''' </summary>
        Private Sub usersGroups_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim oBuiltinReportSelectedInfo As BuiltinReportSelectionInfo
            Dim frmResourcesReportOptions As Object = Nothing
            Dim lstBoxtemp As New ListBoxItem
            ' Declared before the Try and set to Nothing, so the record-count test after the If
            ' blocks can tell whether a form was created on this pass.
            Dim usersGroups As BuiltinReportForm = Nothing
            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                ' The tag "BR2" set in XAML must match. Otherwise no wizard or tab is opened.
                If UsersGroupsListBox.Tag.ToString = "BR2" Then
                    If lstbt.IsSelected = True Then
                        _selectedlstBoxItem = lstbt
                        If lstItemCollection.Contains(lstbt) Then
                            lstItemCollection.Remove(lstbt)
                        End If
                        ClearSelection()
                        If IsNothing(lstbt) = False Then
                            lstItemCollection.Add(lstbt)
                        End If
                        oBuiltinReportSelectedInfo = New BuiltinReportSelectionInfo
                        ' Always False, so this category never opens PermissionWizardForm.
                        oBuiltinReportSelectedInfo.IspermissionReport = False
                        oBuiltinReportSelectedInfo.ReportName = ts.Text
                        lstBoxtemp = DirectCast(UsersGroupsListBox.SelectedItem, ListBoxItem)
                        ' SelectedItem is typed Object, so Tag is read late-bound, as in the
                        ' resources handler.
                        oBuiltinReportSelectedInfo.ReportKey = UsersGroupsListBox.SelectedItem.Tag
                        ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "Users and Groups", " Selected Report: " & oBuiltinReportSelectedInfo.ReportName)
                        ' IsDialogCancelled is not preset to True here, unlike the permissions and
                        ' resources handlers. The tab opens unless the flag is True after the
                        ' wizard closes, whatever its starting value.
                        oBuiltinReportSelectedInfo.ReportCategory = "Users and Groups"
                        ' frmResourcesReportOptions is declared As Object, so these property sets
                        ' and ShowDialog are late-bound. A misspelt member fails only at run time.
                        frmResourcesReportOptions = New ReportWizardForm
                        frmResourcesReportOptions.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                        frmResourcesReportOptions.IsInputFromActionPane = True
                        frmResourcesReportOptions.ShowDialog()
                        frmResourcesReportOptions = Nothing
                        ' Only a confirmed wizard leads on to the tab, the view and the
                        ' collection.
                        If oBuiltinReportSelectedInfo.IsDialogCancelled = False Then

                            Dim objTabItem1 As New TabItem
                            Dim reportview1 As New ReportWindowBR()

                            reportview1.TabName = ts.Text

                            reportview1.ReportName = ts.Text
                            reportview1.ReportKey = UsersGroupsListBox.SelectedItem.Tag
                            reportview1.mobjBRSelectonInfo = oBuiltinReportSelectedInfo
                            reportview1.Selected_Report = _selectedlstBoxItem
                            objTabItem1.Content = reportview1
                            objTabItem1.Header = ts.Text & "           "
                            MainTabControl.Items.Insert(0, objTabItem1)
                            MainTabControl.SelectedIndex = 0
                            usersGroups = New BuiltinReportForm
                            usersGroups.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                            ' The expander name always equals this literal, so the branch rests on
                            ' ReportKey alone: Report18 (Group Members) goes to CollectReport.
                            If UsersGroupsExpander.Name = "UsersGroupsExpander" And Not oBuiltinReportSelectedInfo.ReportKey = "Report18" Then
                                ' Every users-and-groups key except Report18 goes through Collect.
                                ' Report18 goes through CollectReport, as all built-in permission
                                ' and resource reports do.
                                usersGroups.Collect(False)
                            Else
                                usersGroups.CollectReport(False)
                            End If
                            ' Read after whichever collect method ran, so the view gets the query,
                            ' database name and date from that collection.
                            reportview1.Selected_ReportQuery = DomainTreeBuilder.ReportViewerSQLQuery
                            reportview1.Selected_ReportDB = DomainTreeBuilder.ReportDBName
                            reportview1.Selected_ReportGenerated = DomainTreeBuilder.ReportDate


                        End If

                    End If
                End If
                ' The IsNot Nothing check covers a cancelled dialog or a changed Tag, where no
                ' form was created.
                If BuiltinReportForm.CollectedRecordCount = 0 AndAlso usersGroups IsNot Nothing Then
                    ' CollectedRecordCount is read through the type name, so it is a shared value
                    ' that reflects the latest collection by any BuiltinReportForm. These panels
                    ' are set on a form that this handler does not show.
                    usersGroups.FraDescription.Visible = True
                    usersGroups.StatusPanel.Visible = True
                    usersGroups.lblDescription.Enabled = True
                    usersGroups.lblDescription.Visible = True
                End If
                _selectedlstBoxItem.IsSelected = False
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "usersGroups_SelectionChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Opens a built-in domain report through ReportWizardForm. It hides the tree's list view
        ''' when no records were collected.
        ''' </summary>
        Private Sub domains_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim oBuiltinReportSelectedInfo As BuiltinReportSelectionInfo
            Dim frmResourcesReportOptions As Object = Nothing
            Dim lstBoxtemp As New ListBoxItem
            ' Declared without an initial value. It is read only inside the branch that assigns
            ' it.
            Dim usersGroups As BuiltinReportForm
            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                ' The tag "BR3" set in XAML must match.
                If DomainsListBox.Tag.ToString = "BR3" Then
                    If lstbt.IsSelected = True Then
                        _selectedlstBoxItem = lstbt
                        If lstItemCollection.Contains(lstbt) Then
                            lstItemCollection.Remove(lstbt)
                        End If
                        ClearSelection()
                        If IsNothing(lstbt) = False Then
                            lstItemCollection.Add(lstbt)
                        End If
                        oBuiltinReportSelectedInfo = New BuiltinReportSelectionInfo
                        oBuiltinReportSelectedInfo.IspermissionReport = False
                        oBuiltinReportSelectedInfo.ReportName = ts.Text
                        lstBoxtemp = DirectCast(DomainsListBox.SelectedItem, ListBoxItem)
                        ' Tag is read late-bound from SelectedItem.
                        oBuiltinReportSelectedInfo.ReportKey = DomainsListBox.SelectedItem.Tag
                        ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "Domains", " Selected Report: " & oBuiltinReportSelectedInfo.ReportName)
                        ' A fixed category string, as for the shares and users handlers.
                        oBuiltinReportSelectedInfo.ReportCategory = "Domains"
                        frmResourcesReportOptions = New ReportWizardForm
                        frmResourcesReportOptions.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                        frmResourcesReportOptions.IsInputFromActionPane = True
                        frmResourcesReportOptions.ShowDialog()
                        frmResourcesReportOptions = Nothing
                        ' Tested without a preset to True, as in the users handler. Only a False
                        ' flag opens the tab.
                        If oBuiltinReportSelectedInfo.IsDialogCancelled = False Then

                            Dim objTabItem1 As New TabItem
                            Dim reportview1 As New ReportWindowBR()

                            reportview1.TabName = ts.Text

                            reportview1.ReportName = ts.Text
                            reportview1.ReportKey = DomainsListBox.SelectedItem.Tag
                            reportview1.mobjBRSelectonInfo = oBuiltinReportSelectedInfo
                            reportview1.Selected_Report = _selectedlstBoxItem
                            objTabItem1.Content = reportview1
                            objTabItem1.Header = ts.Text & "           "
                            MainTabControl.Items.Insert(0, objTabItem1)
                            MainTabControl.SelectedIndex = 0
                            usersGroups = New BuiltinReportForm
                            usersGroups.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                            ' Report18 is a Users and Groups report; no Domains item carries it.
                            If DomainsExpander.Name = "DomainsExpander" And Not oBuiltinReportSelectedInfo.ReportKey = "Report18" Then
                                ' Only Collect is used for domains, and the view's query, database
                                ' and date are set only inside this branch. If the key were
                                ' Report18, the tab would open with none of them set.
                                usersGroups.Collect(False)
                                reportview1.Selected_ReportQuery = DomainTreeBuilder.ReportViewerSQLQuery
                                reportview1.Selected_ReportDB = DomainTreeBuilder.ReportDBName
                                reportview1.Selected_ReportGenerated = DomainTreeBuilder.ReportDate
                            End If

                        End If

                    End If
                End If
                ' Runs whether or not a report was opened, including after a cancelled dialog.
                If BuiltinReportForm.CollectedRecordCount = 0 Then
                    ' lstView is reached through the ReportViews type name, not through the new
                    ' reportview1. Because the record count is shared, a cancelled dialog after an
                    ' earlier empty collection still hides it.
                    ReportViews.lstView.Visibility = Visibility.Hidden
                End If
                _selectedlstBoxItem.IsSelected = False
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "domains_SelectionChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Opens a standard Domains report tab directly, with no options dialog.
        ''' </summary>
        Private Sub standarddomains_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Try
                ' Same template assumptions as the built-in handlers: ListBox sender, ListBoxItem
                ' content Grid, AccessText first child.
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                ' Only the selection bookkeeping is inside this test. The tab code below sits
                ' outside it, so any event that gets past the casts opens a tab.
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Set before the view is created, so anything the view reads from the shared data
                ' handler while it is built already sees this category.
                MainModule.GObj_DataHandler.GStr_Resource = "Domains"

                ' Standard reports use ReportWindowCntrl with no options dialog and no collection
                ' step here. The tab's content is prepared by the view itself.
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()

                ' ResourceName repeats the GStr_Resource value set above, so the view and the
                ' shared data handler name the same category.
                reportview1.ResourceName = "Domains"
                ' For an item titled T, TabName and ReportName become "Domains-T", while the
                ' header below shows only T plus padding.
                reportview1.TabName = "Domains-" & ts.Text
                reportview1.ReportName = "Domains-" & ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "standarddomains_SelectionChanged ", " Selected Report: " & reportview1.TabName)

                ' Domains is the only standard category opened with IsServerReport False. The
                ' other standard lists pass True, and the system-information lists do not set it.
                reportview1.IsServerReport = False
                objTabItem1.Content = reportview1
                objTabItem1.Header = ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                ' This handler does not deselect the item afterwards. A second click on the same
                ' item raises no SelectionChanged until another item is picked or the last tab is
                ' closed.
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "standarddomains_SelectionChanged")
            End Try
        End Sub

        Private Sub standardsharesresources_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' The shared resource is set to "Resources" before the view is created, as in the
                ' domains handler.
                MainModule.GObj_DataHandler.GStr_Resource = "Resources"

                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()

                reportview1.ResourceName = "Resources"
                ' Only TabName carries the "Resources-" prefix. ReportName is not set here, and
                ' the header shows the bare title.
                reportview1.TabName = "Resources-" & ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "standardsharesresources_SelectionChanged", " Selected Report: " & reportview1.TabName)

                ' Passed as True, unlike the Domains list.
                reportview1.IsServerReport = True
                objTabItem1.Content = reportview1
                objTabItem1.Header = ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "standardsharesresources_SelectionChanged")
            End Try
        End Sub

        Private Sub standardusersgroups_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objStandardUsersGroupsControl As UserManagementForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Set before the view is built, as for the other standard categories.
                MainModule.GObj_DataHandler.GStr_Resource = "Users"

                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()

                reportview1.ResourceName = "Users"
                ' For an item titled T, the TabName and the header both read "Users-T". ReportName
                ' is not set.
                reportview1.TabName = "Users-" & ts.Text

                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "standardusersgroups_SelectionChanged", " Selected Report: " & reportview1.TabName)


                ' IsServerReport is True, the same as for resources, policies, events and
                ' services.
                reportview1.IsServerReport = True
                objTabItem1.Content = reportview1
                objTabItem1.Header = "Users-" & ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "standardusersgroups_SelectionChanged")
            End Try
        End Sub

        Private Sub standardpolicies_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objStandardPolicieswindow As PoliciesForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Switches the shared data handler to the policies category before the view is
                ' created.
                MainModule.GObj_DataHandler.GStr_Resource = "Policies"

                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()

                reportview1.ResourceName = "Policies"
                ' TabName and header both get the "Policies-" prefix. ReportName stays unset.
                reportview1.TabName = "Policies-" & ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "standardpolicies_SelectionChanged", " Selected Report: " & reportview1.TabName)

                reportview1.IsServerReport = True
                objTabItem1.Content = reportview1
                ' The trailing spaces keep the header clear of the close button, as elsewhere.
                objTabItem1.Header = "Policies-" & ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "standardpolicies_SelectionChanged")
            End Try
        End Sub

        Private Sub standardevents_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objStandardEventswindow As EventsForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Switches the shared data handler to the events category before the view is
                ' created.
                MainModule.GObj_DataHandler.GStr_Resource = "Events"

                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()

                reportview1.ResourceName = "Events"
                ' For an item titled T, TabName and header read "Events-T".
                reportview1.TabName = "Events-" & ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "standardevents_SelectionChanged", " Selected Report: " & reportview1.TabName)

                reportview1.IsServerReport = True
                objTabItem1.Content = reportview1
                objTabItem1.Header = "Events-" & ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "standardevents_SelectionChanged")
            End Try
        End Sub

        Private Sub standardservices_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objStandardServiceswindow As ServicesForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Switches the shared data handler to the services category before the view is
                ' created.
                MainModule.GObj_DataHandler.GStr_Resource = "Services"
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "Services"
                ' TabName and header read "Services-" followed by the item title. ReportName is
                ' not set.
                reportview1.TabName = "Services-" & ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, "standardservices_SelectionChanged", " Selected Report: " & reportview1.TabName)
                ' Passed as True, like the other standard categories apart from Domains.
                reportview1.IsServerReport = True
                objTabItem1.Content = reportview1
                objTabItem1.Header = "Services-" & ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "standardservices_SelectionChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Opens a system-information tab for network configuration directly, with no options
        ''' dialog.
        ''' </summary>
        Private Sub WMINetwork_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objNetworkReportWindow As SystemInfoForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' The system-information lists follow the standard pattern with their own resource
                ' names, here "NetworkConfigurations".
                MainModule.GObj_DataHandler.GStr_Resource = "NetworkConfigurations"
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "NetworkConfigurations"
                ' Name, tab name and header all use the bare title, with no category prefix.
                reportview1.ReportName = ts.Text
                reportview1.TabName = ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ' Here the log's category slot gets the view's ResourceName rather than a handler
                ' name.
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, reportview1.ResourceName, " Selected Report: " & reportview1.TabName)
                objTabItem1.Content = reportview1
                objTabItem1.Header = ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "WMINetwork_SelectionChanged")
            End Try
        End Sub

        Private Sub WMIOS_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Resource "OSInfos". Name, tab and header use the bare item title.
                MainModule.GObj_DataHandler.GStr_Resource = "OSInfos"

                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "OSInfos"
                reportview1.TabName = ts.Text
                reportview1.ReportName = ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, reportview1.ResourceName, " Selected Report: " & reportview1.TabName)
                objTabItem1.Content = reportview1
                objTabItem1.Header = ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "WMIOS_SelectionChanged")
            End Try
        End Sub

        Private Sub WMIPrinter_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objPrinterReportWindow As SystemInfoForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Resource "PrinterInfos". Name, tab and header use the bare item title.
                MainModule.GObj_DataHandler.GStr_Resource = "PrinterInfos"
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "PrinterInfos"
                reportview1.TabName = ts.Text
                reportview1.ReportName = ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, reportview1.ResourceName, " Selected Report: " & reportview1.TabName)
                objTabItem1.Content = reportview1
                objTabItem1.Header = ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "WMIPrinter_SelectionChanged")
            End Try
        End Sub

        Private Sub WMIHardware_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objNetworkReportWindow As SystemInfoForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Resource "HardwareInfos". TabName always keeps the bare title, whichever branch
                ' below runs.
                MainModule.GObj_DataHandler.GStr_Resource = "HardwareInfos"
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "HardwareInfos"
                reportview1.TabName = ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem

                ' Only the Summary item, compared without regard to case, gets the "Hardware
                ' Info-" prefix. Other hardware items keep their bare text as name and header.
                If String.Equals(ts.Text, "Summary", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Example: an item titled "summary" also matches, so ReportName becomes
                    ' "Hardware Info-summary" while TabName stays "summary".
                    reportview1.ReportName = "Hardware Info-" & ts.Text
                    objTabItem1.Header = "Hardware Info-" & ts.Text & "           "
                Else
                    reportview1.ReportName = ts.Text
                    objTabItem1.Header = ts.Text & "           "
                End If

                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, reportview1.ResourceName, " Selected Report: " & reportview1.TabName)
                objTabItem1.Content = reportview1
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "WMIHardware_SelectionChanged")
            End Try
        End Sub

        Private Sub WMIDisplay_SelectionChangd(s As Object, e As SelectionChangedEventArgs)
            Dim objNetworkReportWindow As SystemInfoForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Resource "DisplayConfigurations". Name, tab and header use the bare item title.
                MainModule.GObj_DataHandler.GStr_Resource = "DisplayConfigurations"
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "DisplayConfigurations"
                reportview1.TabName = ts.Text
                reportview1.ReportName = ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, reportview1.ResourceName, " Selected Report: " & reportview1.TabName)
                objTabItem1.Content = reportview1
                objTabItem1.Header = ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                ' The logged method name matches the handler name exactly as it is spelt.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "WMIDisplay_SelectionChangd")
            End Try
        End Sub

        Private Sub WMIIE_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objIEReportwindow As SystemInfoForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Resource "IEConfigurations".
                MainModule.GObj_DataHandler.GStr_Resource = "IEConfigurations"
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "IEConfigurations"
                reportview1.TabName = ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, reportview1.ResourceName, " Selected Report: " & reportview1.TabName)
                ' ReportName and the header carry the prefix, while TabName and the log entry use
                ' the bare item text.
                reportview1.ReportName = "IE Configuration-" & ts.Text
                objTabItem1.Content = reportview1
                objTabItem1.Header = "IE Configuration-" & ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "WMIIE_SelectionChanged")
            End Try
        End Sub

        Private Sub WMICurrent_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objCurrentStatusReportwindow As SystemInfoForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If

                ' Resource "ComputerStatusInfos". ReportName and the header get the "Current
                ' Status-" prefix, while TabName and the log entry keep the bare title.
                MainModule.GObj_DataHandler.GStr_Resource = "ComputerStatusInfos"
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "ComputerStatusInfos"
                reportview1.TabName = ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, reportview1.ResourceName, " Selected Report: " & reportview1.TabName)
                reportview1.ReportName = "Current Status-" & ts.Text
                objTabItem1.Content = reportview1
                objTabItem1.Header = "Current Status-" & ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "WMICurrent_SelectionChanged")
            End Try
        End Sub

        Private Sub WMIEnvironment_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objEnvironmentReportwindow As SystemInfoForm = Nothing

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                End If
                ' Resource "EnvironmentInfos". ReportName and header carry "Environment Info-",
                ' while TabName keeps the bare title.
                MainModule.GObj_DataHandler.GStr_Resource = "EnvironmentInfos"
                Dim objTabItem1 As New TabItem
                Dim reportview1 As New ReportWindowCntrl()
                reportview1.ResourceName = "EnvironmentInfos"
                reportview1.TabName = ts.Text
                reportview1.Selected_Report = _selectedlstBoxItem
                ARKWECommon.mGlob.WriteToLog(Err.Number, strModule, reportview1.ResourceName, " Selected Report: " & reportview1.TabName)
                reportview1.ReportName = "Environment Info-" & ts.Text
                objTabItem1.Content = reportview1
                objTabItem1.Header = "Environment Info-" & ts.Text & "           "
                MainTabControl.Items.Insert(0, objTabItem1)
                MainTabControl.SelectedIndex = 0
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "WMIEnvironment_SelectionChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Opens the Power Export dialog for one built-in report group.
        ''' </summary>
        Private Sub powerexportBR_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim lstBoxTemp As ListBoxItem = New ListBoxItem
            Dim objTaskProperty As ExportTaskSettings = Nothing
            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                ' In the export handlers all the work, including the final deselect, sits inside
                ' this test, so a deselection event stops after the casts.
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                    ' Each opening starts a new task in Create mode with the built-in task type.
                    objTaskProperty = New ExportTaskSettings
                    objTaskProperty.Mode = "Create"
                    ' TaskTypeBuiltin marks the task as built-in, where powerexportSR uses
                    ' TaskTypeStandard.
                    objTaskProperty.TaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin
                    ' CType to ListBoxItem. The Tag values compared below are set on the list
                    ' items in XAML.
                    lstBoxTemp = CType(PowerExportBrListBox.SelectedItem, ListBoxItem)
                    ' With an SQL back end, the users-and-groups and domain exports run against
                    ' MDB while the dialog is open. The real setting is saved first so it can be
                    ' put back after ShowDialog returns. Every other tag leaves the back end as it
                    ' is.
                    If ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                        ' Tag is typed Object, so the comparison with these strings is made at run
                        ' time. Example: SQL back end with "builtinresourcereports" leaves the
                        ' back end on SQL, since only the two listed tags switch it.
                        Select Case lstBoxTemp.Tag
                            Case "builtinuserreports", "builtindomainreports"
                                ' The SQL value is copied to the backup before the switch, because
                                ' the restore after the dialog tests this backup.
                                ADConnectionManager.BackEndDatabaseBackUp = ADConnectionManager.BackEndDatabase

                                ADConnectionManager.BackEndDatabase = ReportSelection.DomainTreeBuilder.DatabaseType.MDB

                        End Select
                    End If
                    ' Only "builtinpermissionreports" maps to the permissions category. Every
                    ' other tag falls to the domain, user and resource category, and only the
                    ' three known tags set a report name.
                    If lstBoxTemp.Tag = "builtinpermissionreports" Then
                        objTaskProperty.ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS
                    Else
                        objTaskProperty.ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS
                        ' "builtinpermissionreports" took the other branch, so these three tests
                        ' cover the remaining known tags. An unknown tag gets the domain, user and
                        ' resource category with no report name.
                        If lstBoxTemp.Tag = "builtinresourcereports" Then
                            ' Set on the default instance that ShowDialog below displays. A
                            ' separately created PowerExportForm would not carry it.
                            My.Forms.PowerExportForm.SelectedBuiltinReportName = "Shares and Resources"
                        ElseIf lstBoxTemp.Tag = "builtinuserreports" Then
                            My.Forms.PowerExportForm.SelectedBuiltinReportName = "Users and Groups"
                        ElseIf lstBoxTemp.Tag = "builtindomainreports" Then
                            My.Forms.PowerExportForm.SelectedBuiltinReportName = "Domains"
                        End If

                    End If
                    ' The task settings are prepared under "Temp" before being handed to the
                    ' dialog.
                    DomainTreeBuilder.MoveDataForTaskEx("Temp", objTaskProperty)
                    ' Set on the default instance, the same one ShowDialog opens on the next line.
                    My.Forms.PowerExportForm.gTaskSettings = objTaskProperty
                    My.Forms.PowerExportForm.ShowDialog()
                    ' Undoes the switch to MDB made above. It must follow ShowDialog so the dialog
                    ' runs on MDB, and it is keyed on the backup holding SQL.
                    If ADConnectionManager.BackEndDatabaseBackUp = ReportSelection.DomainTreeBuilder.DatabaseType.SQL Then
                        ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                        ADConnectionManager.BackEndDatabaseBackUp = Nothing
                    End If

                    ' Drops the local reference once the dialog has returned.
                    objTaskProperty = Nothing
                    ' Assigning Nothing to a My.Forms default instance disposes it, so the next
                    ' access builds a fresh PowerExportForm. Without this, the next export would
                    ' reuse the report name, task settings and other state left on this one.
                    My.Forms.PowerExportForm = Nothing
                    ' Deselected so the same export entry can be picked again.
                    _selectedlstBoxItem.IsSelected = False
                End If
            Catch ex As Exception
                ' Errors are logged. Because this Catch lies outside the deselect, the item stays
                ' selected after a failure.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "powerexportBR_SelectionChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Opens the Power Export dialog for standard reports.
        ''' </summary>
        Private Sub powerexportSR_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim objTaskProperty As ExportTaskSettings = Nothing
            ' objPowerExportOptions is a separate instance from My.Forms.PowerExportForm. The task
            ' settings and ShowDialog below go to the default instance.
            Dim objPowerExportOptions As PowerExportForm = Nothing
            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                    ' Each opening starts a new task in Create mode with the standard task type.
                    objTaskProperty = New ExportTaskSettings
                    objTaskProperty.Mode = "Create"
                    ' Standard exports keep the current back end, because no MDB switch is made
                    ' here.
                    objTaskProperty.TaskType = DomainTreeBuilder.TaskType.TaskTypeStandard
                    ' Prepares "Temp" for the task before the dialog opens, in the same order as
                    ' the built-in export.
                    DomainTreeBuilder.MoveDataForTaskEx("Temp", objTaskProperty)
                    objPowerExportOptions = New PowerExportForm
                    My.Forms.PowerExportForm.gTaskSettings = objTaskProperty
                    My.Forms.PowerExportForm.ShowDialog()
                    objTaskProperty = Nothing
                    ' Disposes the default instance, so the next standard export starts from a new
                    ' form.
                    My.Forms.PowerExportForm = Nothing
                    ' Deselected so the same export entry can be picked again.
                    _selectedlstBoxItem.IsSelected = False
                End If
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "powerexportSR_SelectionChanged")
            End Try
        End Sub

        Private Sub powerexportST_SelectionChanged(s As Object, e As SelectionChangedEventArgs)

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    _selectedlstBoxItem = lstbt
                    If lstItemCollection.Contains(lstbt) Then
                        lstItemCollection.Remove(lstbt)
                    End If
                    ClearSelection()
                    If IsNothing(lstbt) = False Then
                        lstItemCollection.Add(lstbt)
                    End If
                    ' The frmSchedule default instance is not reset afterwards, unlike
                    ' PowerExportForm, so later openings reuse the same form.
                    My.Forms.frmSchedule.ShowDialog()
                End If
                ' Sits outside the IsSelected test, so it also runs when the event comes from a
                ' deselection.
                _selectedlstBoxItem.IsSelected = False
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "powerexportST_SelectionChanged")
            End Try
        End Sub

        ''' <summary>
        ''' Opens the scan profile manager that matches the picked entry.
        ''' </summary>
        Private Sub scanprofile_SelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim lstBoxTemp As ListBoxItem = New ListBoxItem
            ' Only one of these objects is created, chosen by the item's text below.
            Dim frmUserProfileDLG As NorbeVo.UserProfile = Nothing
            Dim frmShareProfileMgr As NorbeVo.ShareProfile = Nothing
            Dim isUsingWizard As Boolean
            Dim objPermissionScanProfiles As AppConstants.ProfileDialogResult = Nothing
            ' These path variables are not filled in by this handler. The paths passed to the
            ' profile tools come from CurrentPath directly.
            Dim strfilePath As String = String.Empty, strFolderPath As String = String.Empty

            Try
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                If lstbt.IsSelected = True Then
                    If lstbt.IsSelected = True Then
                        _selectedlstBoxItem = lstbt
                        If lstItemCollection.Contains(lstbt) Then
                            lstItemCollection.Remove(lstbt)
                        End If
                        ClearSelection()
                        If IsNothing(lstbt) = False Then
                            lstItemCollection.Add(lstbt)
                        End If
                        ' Routing keys on the item's display text. Editing an AccessText in XAML
                        ' stops that profile manager from opening.
                        If ScanProfileListBox.Tag.ToString = "SP1" Then
                            If ts.Text = "Users and Groups" Then
                                frmUserProfileDLG = New NorbeVo.UserProfile
                                ' AppPath comes from CurrentPath with an empty name and False. The
                                ' error log file name uses CurrentPath with True, the same log
                                ' file for both profile tools.
                                frmUserProfileDLG.AppPath = ARKWECommon.mGlob.CurrentPath("", False)
                                frmUserProfileDLG.ErrorLogFileName = ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True)
                                ' Opens the user profile dialog once its paths are set.
                                frmUserProfileDLG.InvokeUserProfileDialog()
                            ElseIf ts.Text = "Shares" Then
                                frmShareProfileMgr = New NorbeVo.ShareProfile
                                frmShareProfileMgr.ErrorLogFileName = ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True)


                                frmShareProfileMgr.AppPath = ARKWECommon.mGlob.CurrentPath("", False)

                                ' AppPath and the error log file name are both assigned before the
                                ' manager is invoked.
                                frmShareProfileMgr.InvokeShareProfileManager()
                            ElseIf ts.Text = "Computers" Then
                                ' The computer profiles go through DomainTreeBuilder rather than a
                                ' dedicated profile object. The first argument is 2, and the
                                ' result is kept in isUsingWizard.
                                isUsingWizard = DomainTreeBuilder.InvokeScanProfileMgr(2, objPermissionScanProfiles, Nothing, "IsMissing", "IsMissing")
                            End If
                        End If


                    End If
                    ' Deselected so the same profile entry can be picked again.
                    _selectedlstBoxItem.IsSelected = False
                End If
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "scanprofile_SelectionChanged")
            End Try
        End Sub


#End Region

#Region "Top Panel"

        Private Sub btnShowReports(s As Object, e As RoutedEventArgs)
            Try
                ' Only Visible and Collapsed are toggled; a Hidden panel stays as it is. The
                ' glyphs point left while the panel is open and right while it is closed.
                If ReportListGrid.Visibility = Visibility.Collapsed Then
                    ' Opening the panel sets both glyphs to "<".
                    ReportListGrid.Visibility = Visibility.Visible
                    LeadingGlyphText.Text = "<"
                    TrailingGlyphText.Text = "<"
                    ReportListGrid.Visibility = Visibility.Visible
                ElseIf ReportListGrid.Visibility = Visibility.Visible Then
                    ' Closing collapses the panel, so it takes no layout space, and sets both
                    ' glyphs to ">".
                    ReportListGrid.Visibility = Visibility.Collapsed
                    LeadingGlyphText.Text = ">"
                    TrailingGlyphText.Text = ">"
                End If
            Catch ex As Exception
                ' Logged under the name btnShowReports_Click, which differs from the handler's own
                ' name.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "btnShowReports_Click")
            End Try
        End Sub

        Private Sub btnSettings_Click(s As Object, e As RoutedEventArgs)
            ' Created before the Try, so a failure in its constructor is not logged here.
            Dim objServerSettings As ConfigurationSettingsForm = New ConfigurationSettingsForm
            Try
                ' Modal. The settings form is dropped when it returns.
                objServerSettings.ShowDialog()
                objServerSettings = Nothing
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "btnSettings_Click")
            End Try
        End Sub

        ''' <summary>
        ''' Deselects every item picked earlier in any list, so only one report item looks selected
        ''' across all expanders. Callers take the current item out of lstItemCollection first so it
        ''' is not deselected here, then add it back so the next pick clears it.
        ''' </summary>
        Private Sub ClearSelection()
            Try
                ' The deselection triggers the list's handler, which throws before touching
                ' lstItemCollection. The For Each therefore never sees the collection change while
                ' it iterates.
                For Each t As ListBoxItem In lstItemCollection
                    ' Clearing an item raises SelectionChanged on its list. That handler finds
                    ' SelectedItem is Nothing, throws on lstbt.Content and logs it in its Catch,
                    ' so the deselection opens no dialog or tab.
                    t.IsSelected = False
                Next
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "ClearSelection")
            End Try
        End Sub

        Private Sub MenuItem_MouseEnter(s As Object, e As MouseEventArgs)
            ' OverrideCursor applies to the whole application, so the hand shows everywhere until
            ' the mouse leaves the expander.
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Hand
        End Sub

        Private Sub MenuItem_MouseLeave(s As Object, e As MouseEventArgs)
            ' Setting Nothing drops any override, including a wait cursor set by HourGlassShow.
            Mouse.OverrideCursor = Nothing
        End Sub

        Private Sub TextBlock_MouseLeftButtonDown(s As Object, e As MouseButtonEventArgs)
            Dim t As TextBlock = TryCast(s, TextBlock)
            ' Parent is the Expander because the TextBlock is set directly as Expander.Header.
            ' With any other parent, exp is Nothing and the click is ignored.
            Dim exp As Expander = TryCast(t.Parent, Expander)
            Try
                ' Clicks from a header whose parent is not an Expander do nothing.
                If Not IsNothing(exp) Then
                    If exp.IsExpanded Then
                        ' Toggles the expander, so the header text opens or closes it with one
                        ' click.
                        exp.IsExpanded = False
                    Else
                        exp.IsExpanded = True
                    End If
                End If
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "TextBlock_MouseLeftButtonDown")
            End Try
        End Sub
        Private Sub btnAbout_Click(s As Object, e As RoutedEventArgs)
            Dim objLicInfo As New CommonProject.LicenseInfo
            Try
                ' Modules are initialized before ShowAbout is called on the same object.
                objLicInfo.IntializeModules()
                objLicInfo.ShowAbout()
            Catch ex As Exception
                ' Logs ex.Message, where most handlers above log Err.Description.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, strModule, "btnAbout_Click")
            End Try
        End Sub

        Private Sub MainTabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Try
                ' SelectionChanged is a routed event that bubbles, so it can arrive here from list
                ' boxes inside tab content as well as from MainTabControl itself. OriginalSource
                ' is typed Object, so Name is resolved at run time, and a failure is logged.
                Call String.Equals(e.OriginalSource.Name.ToString(), "MainTabControl", StringComparison.InvariantCultureIgnoreCase)
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, strModule, "MainTabControl_SelectionChanged")
            End Try
        End Sub


        Private Sub cmdTabItemCloseButton1_Click(sender As Object, e As RoutedEventArgs)
            Try
                ' The sender is the close button defined in the tab template.
                Dim btTemp As Button = TryCast(sender, Button)
                ' The close button is part of the TabItem ControlTemplate, so its TemplatedParent
                ' is the tab that owns it.
                Dim tbFromButton As TabItem = TryCast(btTemp.TemplatedParent, TabItem)
                ' Removes only the tab that owns the clicked button. The other tabs and their
                ' order stay as they were.
                MainTabControl.Items.Remove(tbFromButton)
                ' The standard and system-information lists leave their item selected. Clicking it
                ' again opens nothing until another item is picked or, here, the last tab is
                ' closed and that item is deselected.
                If MainTabControl.Items.Count = 0 Then
                    _selectedlstBoxItem.IsSelected = False
                End If
                ' Set after every close, whether or not any tabs remain.
                isWinClosed = True
            Catch ex As Exception
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, strModule, "cmdTabItemCloseButton1_Click")
            End Try
        End Sub

        Private Sub permissionpanebutton_Click(s As Object, e As RoutedEventArgs)
            Dim oBuiltinReportSelectedInfo As BuiltinReportSelectionInfo
            Dim frmPermissionReportOptions As PermissionWizardForm = Nothing
            Dim lstBoxtemp As New ListBoxItem
            Try
                Dim usersGroups As BuiltinReportForm
                ' Casts the sender to a ListBox and reads its selected item with the same template
                ' assumptions as the selection handlers.
                Dim lstbox As ListBox = TryCast(s, ListBox)
                Dim lstbt As ListBoxItem = TryCast(lstbox.SelectedItem, ListBoxItem)
                Dim grid As Grid = TryCast(lstbt.Content, Grid)
                Dim ts As AccessText = TryCast(grid.Children(0), AccessText)
                ' Uses the same "BR" tag check as permissions_SelectionChanged but does not set
                ' _selectedlstBoxItem, and does not deselect afterwards.
                If PermissionsListBox.Tag.ToString = "BR" Then
                    If lstbt.IsSelected = True Then
                        If lstItemCollection.Contains(lstbt) Then
                            lstItemCollection.Remove(lstbt)
                        End If
                        ClearSelection()
                        If IsNothing(lstbt) = False Then
                            lstItemCollection.Add(lstbt)
                        End If
                        oBuiltinReportSelectedInfo = New BuiltinReportSelectionInfo
                        oBuiltinReportSelectedInfo.ReportName = ts.Text
                        lstBoxtemp = DirectCast(PermissionsListBox.SelectedItem, ListBoxItem)
                        oBuiltinReportSelectedInfo.ReportKey = CStr(lstBoxtemp.Tag)
                        oBuiltinReportSelectedInfo.ReportCategory = PermissionsListBox.Name
                        ' Always True here, so PermissionWizardForm is used even for the key
                        ' Report17, unlike permissions_SelectionChanged.
                        oBuiltinReportSelectedInfo.IspermissionReport = True
                        oBuiltinReportSelectedInfo.IsDialogCancelled = True
                        frmPermissionReportOptions = New PermissionWizardForm
                        frmPermissionReportOptions.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                        frmPermissionReportOptions.IsInputFromActionPane = True
                        ' Modal. The cancel flag set on the line above decides below whether a tab
                        ' opens.
                        frmPermissionReportOptions.ShowDialog()
                        frmPermissionReportOptions = Nothing
                        If oBuiltinReportSelectedInfo.IsDialogCancelled = False Then

                            Dim objTabItem1 As New TabItem
                            Dim reportview1 As New ReportWindowBR()

                            reportview1.TabName = ts.Text

                            reportview1.ReportName = ts.Text
                            ' The view gets the selection info but not Selected_Report, ReportKey
                            ' or the query, database and date values that the selection handler
                            ' passes.
                            reportview1.mobjBRSelectonInfo = oBuiltinReportSelectedInfo
                            objTabItem1.Content = reportview1
                            objTabItem1.Header = ts.Text & "           "
                            MainTabControl.Items.Insert(0, objTabItem1)
                            MainTabControl.SelectedIndex = 0
                            usersGroups = New BuiltinReportForm
                            usersGroups.BRSelectionInfoObject = oBuiltinReportSelectedInfo
                            ' Collects into the new tab, as the permissions handler does. The
                            ' DomainTreeBuilder results are not copied to the view afterwards.
                            usersGroups.CollectReport(False)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Errors from this handler are logged under the name permissions_SelectionChanged.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, strModule, "permissions_SelectionChanged")
            End Try
        End Sub

        Private Sub btnhelp_Click(s As Object, e As RoutedEventArgs)
            Dim HelpFileName As String = "arkwe.chm"
            Dim HelpFilePath As String

            Try

                ' ProgramFilePath builds the full path to the help file from its name.
                HelpFilePath = CommonProject.Product.ProgramFilePath(HelpFileName, True)

                ' Help opens only when the file exists. Otherwise the click does nothing and
                ' nothing is logged.
                If File.Exists(HelpFilePath) Then
                    ' Passing Nothing as the parent control opens the help file without tying it
                    ' to a window.
                    System.Windows.Forms.Help.ShowHelp(Nothing, HelpFilePath)
                End If


            Catch ex As Exception
                ' Logged under the name btnHelp_Click, with ex.Message as the description.
                Call ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, strModule, "btnHelp_Click")
            End Try


        End Sub

#End Region

    End Class
End Namespace
