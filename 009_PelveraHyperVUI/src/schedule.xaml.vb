' Shows the scheduled tasks recorded in the schedule database that the task scheduler still knows
' about, as a tree and a sortable list, and lets the user view a task's report settings, edit it
' in the Scheduler dialog, delete it or open its export folder. Loading starts with
' fillscheduletasks_modified, which reads tblScheduleMain from an Access or SQL Server backend
' through ADODB helpers, adds tree nodes for tasks the scheduler still has and passes rows of
' missing tasks to Zap or ZapSQLTable. Selecting the root node then runs LoadTaskDetails to fill
' _scheduleItems, which lstDisplay binds to. Selecting a task node instead stores its name in
' _tasknameselected and shows LoadTask_Resource_Details. The edit and delete handlers act on
' _tasknameselected, so a task node must be chosen first, and the query routines each open their
' own connection and close it with the helper pair that matches
' ADConnectionManager.BackEndDatabase.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports PelveraTaskScheduler
Imports System.Management.Automation
Imports Hyper_V_Suite_Common
''' <summary>
''' The controls used below (tvwEnterprise, ParentNode, lstDisplay, lstSummary, the panels and
''' buttons) are named elements created by InitializeComponent.
''' </summary>
Public Class Schedule

    ''' <summary>
    ''' Public refresh entry point. It rebuilds the tree, then shows the task list under the root
    ''' node, the same way the Loaded handler does.
    ''' </summary>
    Public Sub AutoRefreshMode()
        ' If the tree rebuild reports failure, the detail, edit and summary panels are hidden and
        ' the message names the local machine through the COMPUTERNAME environment variable.
        If fillscheduletasks_modified() = False Then
            gdvSchDetails.Visibility = Visibility.Collapsed
            grdEditTask.Visibility = Visibility.Collapsed
            lstSummary.Visibility = Visibility.Collapsed
            MsgBox("Unable to load Scheduled Tasks for '" & Environ("COMPUTERNAME") & "'", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, GStr_MsgCap)
            Exit Sub
        End If
        ' Selecting ParentNode raises SelectedItemChanged only when the selection actually
        ' changes. The explicit LoadTaskDetails call below covers the case where the root was
        ' already selected and no event fires.
        ParentNode.IsSelected = True
        ' Uses And, not AndAlso, so all three checks are always evaluated. The list is reloaded
        ' only when the root is selected and has at least one task child.
        If tvwEnterprise.Items.Count >= 1 And tvwEnterprise.SelectedItem Is ParentNode And ParentNode.Items.Count > 0 Then
            Call LoadTaskDetails()
        End If
        ' Edit and Delete are enabled only when the list has rows. For example, 0 rows gives False
        ' and both buttons are disabled.
        DisableButtons(IIf(lstDisplay.Items.Count = 0, False, True))
    End Sub

#Region "Sorting"
    ''' <summary>
    ''' Remembers the column header sorted last and its direction, so that a second click on the
    ''' same header can reverse the order and the arrow can be removed from the previous column.
    ''' </summary>
    Private _lastHeaderClicked As GridViewColumnHeader = Nothing
    Private _lastDirection As ListSortDirection = ListSortDirection.Ascending

    ''' <summary>
    ''' Handles clicks on any GridView column header of the list. The header is taken from
    ''' OriginalSource, and clicks that did not come from a header return at once.
    ''' </summary>
    Private Sub ColumnHeaderClickedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim headerClicked As GridViewColumnHeader = Nothing
        Dim direction As ListSortDirection
        Dim strTemp As String
        headerClicked = TryCast(e.OriginalSource, GridViewColumnHeader)
        If headerClicked Is Nothing Then Return

        ' The Padding header is the filler area to the right of the last column, so clicks on it
        ' are ignored.
        If Not headerClicked.Role = GridViewColumnHeaderRole.Padding Then
            ' A newly clicked header always starts Ascending, and a repeated click toggles the
            ' direction. For example, clicking the same column three times sorts Ascending, then
            ' Descending, then Ascending.
            If Not headerClicked Is _lastHeaderClicked Then
                direction = ListSortDirection.Ascending
            Else
                If _lastDirection = ListSortDirection.Ascending Then
                    direction = ListSortDirection.Descending
                Else
                    direction = ListSortDirection.Ascending
                End If
            End If
            ' The header's text is used as the sort property path, so sorting works only on
            ' columns whose header text matches a property name of the bound items.
            strTemp = TryCast(headerClicked.Column.Header, String)
            Sort(strTemp, direction)

            ' The arrow templates come from this control's resources; TryCast yields Nothing if a
            ' resource is not a DataTemplate.
            If direction = ListSortDirection.Ascending Then
                headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
            Else
                headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
            End If
            ' Clears the arrow on the previously sorted column so that only one header shows a
            ' direction.
            If Not _lastHeaderClicked Is Nothing AndAlso Not _lastHeaderClicked Is headerClicked Then
                _lastHeaderClicked.Column.HeaderTemplate = Nothing
            End If
            _lastHeaderClicked = headerClicked
            _lastDirection = direction
        End If
    End Sub

    ''' <summary>
    ''' Sorts the default collection view shared by lstDisplay and its ItemsSource, so
    ''' lstDisplay.ItemsSource must already be set. Clearing first keeps the sort to a single key
    ''' instead of stacking descriptions from earlier clicks.
    ''' </summary>
    Private Sub Sort(ByVal sortBy As String, ByVal direction As ListSortDirection)
        Dim dataView__1 As ICollectionView = CollectionViewSource.GetDefaultView(lstDisplay.ItemsSource)

        dataView__1.SortDescriptions.Clear()
        Dim sd As New SortDescription(sortBy, direction)
        dataView__1.SortDescriptions.Add(sd)
        dataView__1.Refresh()
    End Sub
#End Region

    ''' <summary>
    ''' _action is the host callback used to close the tab. _tasknameselected is set from the
    ''' selected tree node and read by the edit and delete handlers. _scheduledTask is one settings
    ''' object reused for every edit dialog, and _scheduleItems is the collection lstDisplay is
    ''' bound to.
    ''' </summary>
    Private _action As IActions
    Private _tasknameselected As String
    Private _scheduledTask As New ScheduledTask()
    Private _scheduleItems As New ObservableCollection(Of ScheduleItem)()

    ''' <summary>
    ''' Used by the host, which supplies the IActions callbacks that btnClose_Click needs.
    ''' </summary>
    Public Sub New(ByVal action As IActions)
        ' This call is required by the designer.
        MyBase.New()
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _action = action
    End Sub
    ''' <summary>
    ''' Parameterless form; _action stays Nothing here.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' The root node shows the task list, a node tagged "Task" shows that task's details, and any
    ''' other node just restores the list panels.
    ''' </summary>
    Private Sub tvwEnterprise_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles tvwEnterprise.SelectedItemChanged
        Try
            ' Root selected: reload the whole list and stop, since the root has no task-specific
            ' details.
            If tvwEnterprise.Items.Count >= 1 And tvwEnterprise.SelectedItem Is ParentNode Then
                Call LoadTaskDetails()
                Exit Sub
            End If

            ' SelectedItem is late-bound, and the "Task" tag is set by AddTaskNode. If nothing is
            ' selected, for example after the tree is cleared, the resulting exception is caught
            ' and logged below.
            If tvwEnterprise.SelectedItem.Tag = "Task" Then
                Dim stptv As New StackPanel
                stptv = tvwEnterprise.SelectedItem.Header
                Dim objStack As Object
                ' AddTaskNode builds the header as an Image followed by a TextBlock, so this scan
                ' takes the task name from the TextBlock. If no TextBlock is found,
                ' _tasknameselected keeps its earlier value.
                For Each objStack In stptv.Children
                    If objStack.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                        _tasknameselected = objStack.Text
                    End If
                Next
                ' A blank name would match no task, so the detail load is skipped.
                If Not String.IsNullOrWhiteSpace(_tasknameselected) Then
                    LoadTask_Resource_Details(_tasknameselected)
                End If
            Else
                lstDisplay.Visibility = Visibility.Visible
                grdlstTask.Visibility = Visibility.Visible
                gdvSchDetails.Visibility = Visibility.Collapsed
                grdEditTask.Visibility = Visibility.Collapsed
                lstSummary.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, "Scheduler", "tvwEnterprise_SelectedItemChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Shows one task's details: LoadTaskProperties fills the name, schedule and run-as labels, and
    ''' then each report row of the task in tblScheduledReports becomes a SummaryItem shown in
    ''' lstSummary.
    ''' </summary>
    Private Sub LoadTask_Resource_Details(ByVal SelectedItem As String)
        Dim DBConnection As Object = Nothing
        Dim DBRs As Object = Nothing
        Dim listrecents As ObservableCollection(Of SummaryItem)
        Dim objSummary As SummaryItem
        Dim ExportFolder As String
        Dim _DBResName As String = String.Empty
        Me.Cursor = Cursors.Wait
        Try
            LoadTaskProperties(SelectedItem)
            lstDisplay.Visibility = Visibility.Collapsed
            grdlstTask.Visibility = Visibility.Collapsed
            gdvSchDetails.Visibility = Visibility.Visible
            lstSummary.Visibility = Visibility.Visible
            ' Access uses the schedule database returned by DbName, while SQL Server builds the
            ' table name from GetSQLTablesName plus the resource prefix from GetTableResName.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                DBConnection = CreateObject("ADODB.Connection")
                DBRs = CreateObject("ADODB.Recordset")
                Call OpenConnection(DBConnection, GObj_DataHandler.DbName("Schedule"))
                Call OpenRecordSet(DBRs, "Select Distinct [TaskName], [Report Name], [Export], [Export Path], [Export Format],[Email],[To Address] from [tblScheduledReports] where TaskName=" & Quotes(SelectedItem) & " order by [Report Name]", DBConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                If OpenDBConnectionEx(DBConnection, GObj_DataHandler.SingleSQLDbName("Schedule")) Then
                    _DBResName = GObj_DataHandler.GetTableResName("Schedule")
                    OpenRecordsetEx(DBConnection, DBRs, "Select Distinct [TaskName], [Report Name], [Export], [Export Path], [Export Format],[Email],[To Address] from [" & ADConnectionManager.GetSQLTablesName & _DBResName & "tblScheduledReports] where TaskName=" & Quotes(SelectedItem) & " order by [Report Name]")
                End If
            End If
            listrecents = New ObservableCollection(Of SummaryItem)()
            ' The recordset is read row by row until EOF. If neither backend branch ran, DBRs is
            ' Nothing and the late-bound EOF call throws, which the Catch logs.
            Do While Not DBRs.EOF
                objSummary = New SummaryItem()
                If Not IsDBNull(DBRs("Report Name").Value) Then
                    objSummary.ReportName = DBRs("Report Name").Value
                End If
                ' Export settings count only when the Export column is "Y", compared
                ' case-insensitively through UCase; otherwise both export fields are left blank.
                If UCase(DBRs("export").value) = "Y" Then
                    objSummary.ExportAs = DBRs("export format").value
                    ' Exports go into a subfolder named after the task. For example, "D:\Reports"
                    ' or "D:\Reports\" with task "Nightly" both give "D:\Reports\Nightly".
                    If Right(DBRs("Export Path").value, 1) <> "\" Then
                        ExportFolder = DBRs("Export Path").value & "\" & SelectedItem
                    Else
                        ExportFolder = DBRs("Export Path").value & SelectedItem
                    End If
                    objSummary.ExportFolder = ExportFolder
                Else
                    objSummary.ExportFolder = ""
                    objSummary.ExportAs = ""
                End If
                ' The recipient is shown only when Email is "Y". The To Address value goes through
                ' Nvl with an empty-string fallback.
                If UCase(DBRs("Email").value) = "Y" Then
                    objSummary.Email = Nvl(DBRs("To Address").value, "")
                Else
                    objSummary.Email = ""
                End If
                ' Relies on SummaryItem's own equality to skip repeated rows, on top of the
                ' query's Distinct.
                If listrecents.Contains(objSummary) = False Then
                    listrecents.Add(objSummary)
                End If
                DBRs.MoveNext()
            Loop
            lstSummary.ItemsSource = listrecents
            Me.Cursor = Cursors.Arrow
            ' The close helpers must match the backend that opened the recordset, so the same
            ' branch test is repeated here.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                CloseRecordset(DBRs, True)
                CloseConnection(DBConnection)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                CloseRecordsetEx(DBRs)
                CloseDBConnectionEx(DBConnection)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Schedule", "LoadTask_Resource_Details")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the name, schedule and run-as fields through the late-bound JobScheduler COM object
    ''' instead of ScheduleTaskSettings. On Error Resume Next lets every later step continue
    ''' silently after a failure.
    ''' </summary>
    Private Sub LoadTaskPropertiesLegacy(ByRef SelectedTask As String)
        On Error Resume Next
        Dim objJob As Object, objScheduler As Object
        Dim arrSchedules As Object = Nothing
        Dim varSchedules As Object = Nothing
        objScheduler = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        objScheduler.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        ' Only the creation of the scheduler object and the setting of its handle are checked; a
        ' failure there logs the error and leaves the labels unchanged.
        If Err.Number <> 0 Then
            WriteToLog(Err.Number, Err.Description, "frmSchedule", "LoadTaskProperties")
            Exit Sub
        End If
        lblTaskName.Content = SelectedTask
        objJob = objScheduler.Job(SelectedTask)
        ' If the job lookup failed, only lblTaskName is updated. Otherwise the first schedule
        ' string returned by GetSchedules fills txtSchedule.
        If Err.Number = 0 Then
            arrSchedules = objJob.GetSchedules(varSchedules)
            txtSchedule.Text = arrSchedules(0)
            lblRunAs.Content = objJob.Account
        End If
        objScheduler = Nothing
        objJob = Nothing
    End Sub

    ''' <summary>
    ''' LoadScheduleSettings returns a settings object that replaces the local one, and the first
    ''' trigger's description and the user name of that object fill the detail fields.
    ''' </summary>
    Private Sub LoadTaskProperties(ByRef SelectedTask As String)
        Try
            Dim objSettings As New ScheduleTaskSettings()
            lblTaskName.Content = SelectedTask
            objSettings = objSettings.LoadScheduleSettings(SelectedTask)
            ' If the scheduler has no such task, txtSchedule and lblRunAs keep whatever the
            ' previously shown task put there. A task with no triggers makes Triggers(0) throw,
            ' and the exception is logged.
            If objSettings.IsTaskExists(SelectedTask) Then
                txtSchedule.Text = objSettings.Triggers(0).TriggerDescription
                lblRunAs.Content = objSettings.UserName
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Schedule", "LoadTaskProperties")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same task list as LoadTaskDetails but asks the COM JobScheduler for each task.
    ''' Rows whose job lookup raises an error are skipped without logging.
    ''' </summary>
    Private Sub LoadTaskDetailsLegacy()
        On Error Resume Next
        Dim blnConnected As Boolean
        Dim objJob As Object = Nothing
        Dim objScheduler As Object = Nothing
        Dim DBConnection As Object = Nothing
        Dim DBRs As Object = Nothing
        Dim blnOpened As Boolean
        Dim _DBResName As String
        Dim strRunAs As String, strSchedule As String, strTaskName As String
        Dim arrSchedules As Object
        Dim varSchedules As Object = Nothing
        Dim objItem As ScheduleItem
        arrSchedules = Nothing
        _DBResName = String.Empty
        ' ItemsSource is detached and the collection cleared, then both are rebuilt and rebound
        ' after the loop.
        lstDisplay.ItemsSource = Nothing
        _scheduleItems.Clear()
        Me.Cursor = Cursors.Wait
        grdlstTask.Visibility = Visibility.Visible
        lstDisplay.Visibility = Visibility.Visible
        gdvSchDetails.Visibility = Visibility.Collapsed
        lstSummary.Visibility = Visibility.Collapsed
        Err.Clear()
        objScheduler = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        objScheduler.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        If Err.Number <> 0 Then
            WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks - retrieve RunAs")
            Exit Sub
        End If
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
            DBConnection = CreateObject("ADODB.Connection")
            DBRs = CreateObject("ADODB.Recordset")
            blnConnected = OpenConnection(DBConnection, GObj_DataHandler.DbName("Schedule"))
            If blnConnected Then
                blnOpened = OpenRecordSet(DBRs, "Select * From tblScheduleMain", DBConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
            End If
        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
            blnConnected = OpenDBConnectionEx(DBConnection, GObj_DataHandler.SingleSQLDbName("Schedule"))
            If blnConnected Then
                _DBResName = GObj_DataHandler.GetTableResName("Schedule")
                blnOpened = OpenRecordsetEx(DBConnection, DBRs, "Select * From [" & ADConnectionManager.GetSQLTablesName & _DBResName & "tblScheduleMain]")
            End If
        End If
        If blnConnected Then
            If blnOpened Then
                Do While Not DBRs.EOF
                    Err.Clear()
                    strRunAs = Nothing
                    ' Err is cleared for each row so that a failure from the previous row cannot
                    ' make this row look failed.
                    objJob = objScheduler.Job(DBRs("TaskName").value)
                    If Err.Number <> 0 Then
                        Err.Clear()
                    Else
                        strTaskName = DBRs("TaskName").Value
                        strRunAs = objJob.Account
                        If Err.Number <> 0 Then
                            WriteToLog(Err.Number, Err.Description, "frmSchedule", "LoadTaskDetails")
                        End If
                        arrSchedules = objJob.GetSchedules(varSchedules)
                        strSchedule = arrSchedules(0)
                        objItem = New ScheduleItem()
                        objItem.TaskName = strTaskName
                        objItem.Runas = strRunAs
                        objItem.Schedule = strSchedule
                        objItem.ForeColor = Brushes.Blue
                        objItem.ExportedFiles = "Click here to view"
                        _scheduleItems.Add(objItem)
                        strSchedule = ""
                    End If
                    DBRs.MoveNext()
                Loop
            End If
        End If
        lstDisplay.ItemsSource = _scheduleItems
        If lstDisplay.Items.Count >= 1 Then
            ' Selects the first row through a late-bound Selected member on the item.
            lstDisplay.Items(0).Selected = True
        End If
        Me.Cursor = Cursors.Arrow
        DisableButtons(IIf(lstDisplay.Items.Count = 0, False, True))
        objScheduler = Nothing
        objJob = Nothing
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
            CloseRecordset(DBRs, True)
            CloseConnection(DBConnection)
        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
            CloseRecordsetEx(DBRs)
            CloseDBConnectionEx(DBConnection)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds _scheduleItems from tblScheduleMain, adding a row only for tasks the scheduler
    ''' still has. It switches the view to the list panels before reading and enables or disables
    ''' Edit and Delete afterwards.
    ''' </summary>
    Private Sub LoadTaskDetails()
        Dim blnConnected As Boolean
        Dim DBConnection As Object = Nothing
        Dim DBRs As Object = Nothing
        Dim objSettings As ScheduleTaskSettings
        Dim blnOpened As Boolean
        Dim _DBResName As String
        Dim strSchedule As String, strTaskName As String
        Dim objTrigger As Object
        objTrigger = Nothing
        _DBResName = String.Empty
        objSettings = New ScheduleTaskSettings()
        Dim objItem As ScheduleItem
        Try
            lstDisplay.ItemsSource = Nothing
            _scheduleItems.Clear()
            Me.Cursor = Cursors.Wait
            grdlstTask.Visibility = Visibility.Visible
            lstDisplay.Visibility = Visibility.Visible
            gdvSchDetails.Visibility = Visibility.Collapsed
            lstSummary.Visibility = Visibility.Collapsed
            Err.Clear()
            ' The connection is opened first, and the recordset is opened only if the connection
            ' succeeded. A failure of either leaves the list empty, and the buttons are then
            ' disabled below.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                DBConnection = CreateObject("ADODB.Connection")
                DBRs = CreateObject("ADODB.Recordset")
                blnConnected = OpenConnection(DBConnection, GObj_DataHandler.DbName("Schedule"))
                If blnConnected Then
                    blnOpened = OpenRecordSet(DBRs, "Select * From tblScheduleMain", DBConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                End If
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                blnConnected = OpenDBConnectionEx(DBConnection, GObj_DataHandler.SingleSQLDbName("Schedule"))
                If blnConnected Then
                    _DBResName = GObj_DataHandler.GetTableResName("Schedule")
                    blnOpened = OpenRecordsetEx(DBConnection, DBRs, "Select * From [" & ADConnectionManager.GetSQLTablesName & _DBResName & "tblScheduleMain]")
                End If
            End If
            If blnConnected Then
                If blnOpened Then
                    Do While Not DBRs.EOF
                        Err.Clear()
                        ' Rows whose task no longer exists are skipped here; removing them from
                        ' the database is left to the tree fill.
                        If objSettings.IsTaskExists(DBRs("TaskName").value) Then
                            strTaskName = DBRs("TaskName").Value
                            ' objSettings is replaced by the loaded settings, and that object is
                            ' the one used for the IsTaskExists check on the next row.
                            objSettings = objSettings.LoadScheduleSettings(strTaskName)
                            If Err.Number <> 0 Then
                                WriteToLog(Err.Number, Err.Description, "frmSchedule", "LoadTaskDetails")
                            End If
                            ' The first trigger's description becomes the Schedule column text, so
                            ' a task with several triggers shows only that one.
                            objTrigger = objSettings.Triggers(0).TriggerDescription
                            strSchedule = objTrigger
                            objItem = New ScheduleItem()
                            objItem.TaskName = strTaskName
                            objItem.Runas = objSettings.UserName
                            objItem.Schedule = strSchedule
                            ' Rows start blue; lstDisplay_SelectionChanged turns the selected row
                            ' white and the rest back to blue. "Click here to view" is the text of
                            ' the export link that OpenExportFolder_Click handles.
                            objItem.ForeColor = Brushes.Blue
                            objItem.ExportedFiles = "Click here to view"
                            _scheduleItems.Add(objItem)
                            strSchedule = ""
                        End If
                        DBRs.MoveNext()
                    Loop
                End If
            End If
            lstDisplay.ItemsSource = _scheduleItems
            Me.Cursor = Cursors.Arrow
            DisableButtons(IIf(lstDisplay.Items.Count = 0, False, True))
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                CloseRecordset(DBRs, True)
                CloseConnection(DBConnection)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                CloseRecordsetEx(DBRs)
                CloseDBConnectionEx(DBConnection)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Schedule", "LoadTaskDetails")
        End Try
    End Sub

    ''' <summary>
    ''' First load: builds the tree and selects the root. The task list then loads through
    ''' tvwEnterprise_SelectedItemChanged when this selection changes it.
    ''' </summary>
    Private Sub Schedule_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If fillscheduletasks_modified() = False Then
            gdvSchDetails.Visibility = Visibility.Collapsed
            lstSummary.Visibility = Visibility.Collapsed
            MsgBox("Unable to load Scheduled Tasks for '" & Environ("COMPUTERNAME") & "'", MsgBoxStyle.Information, GStr_MsgCap)
            Exit Sub
        End If
        ParentNode.IsSelected = True
        DisableButtons(IIf(lstDisplay.Items.Count = 0, False, True))
    End Sub

    ''' <summary>
    ''' Builds the tree through the COM JobScheduler: each tblScheduleMain row whose job can be
    ''' opened becomes a task node. Rows whose job lookup fails are passed to Zap or ZapSQLTable for
    ''' three schedule tables.
    ''' </summary>
    Private Function FillScheduleTasks() As Boolean
        On Error Resume Next
        Dim blnConnected As Boolean
        Dim lstTasks As List(Of String)
        Dim objJob As Object, objScheduler As Object
        Dim DBConnection As Object = Nothing
        Dim DBRs As Object = Nothing
        Dim blnOpened As Boolean
        Dim _DBResName As String = String.Empty
        blnConnected = False
        blnOpened = False
        lstTasks = New List(Of String)
        ' The result is True unless creating or configuring the COM scheduler fails; in that case
        ' window update locking is released with LockWindowUpdate(0) and False is returned.
        FillScheduleTasks = True
        Err.Clear()
        objScheduler = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        objScheduler.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        If Err.Number <> 0 Then
            LockWindowUpdate(0)
            FillScheduleTasks = False
            WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks1")
            Exit Function
        End If
        ParentNode.Items.Clear()
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
            DBConnection = CreateObject("ADODB.Connection")
            DBRs = CreateObject("ADODB.Recordset")
            blnConnected = OpenConnection(DBConnection, GObj_DataHandler.DbName("Schedule"))
            ' Both the connection and the recordset are opened here without checking each other.
            ' blnConnected and blnOpened are tested afterwards before any row is read.
            blnOpened = OpenRecordSet(DBRs, "Select * From tblScheduleMain", DBConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
            blnConnected = OpenDBConnectionEx(DBConnection, GObj_DataHandler.SingleSQLDbName("Schedule"))
            _DBResName = GObj_DataHandler.GetTableResName("Schedule")
            blnOpened = OpenRecordsetEx(DBConnection, DBRs, "Select * From [" & ADConnectionManager.GetSQLTablesName & _DBResName & "tblScheduleMain]")
        End If
        If blnConnected Then
            If blnOpened Then
                Do While Not DBRs.EOF
                    ' A TaskName that was already added ends the whole scan, so rows after the
                    ' first repeat are not examined.
                    If lstTasks.Contains(DBRs("TaskName").Value) Then
                        Exit Do
                    End If
                    Err.Clear()
                    objJob = objScheduler.Job(DBRs("TaskName").value)
                    If Err.Number <> 0 Then
                        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                            ' Access passes tblScheduleMain, tblScheduledReports and tblSchedules
                            ' with a [TaskName] filter to Zap against the HyperVInfo.src path,
                            ' while SQL Server uses the same tables with the GetSQLTablesName
                            ' prefix plus "Info" in ZapSQLTable.
                            Zap("tblScheduleMain", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(DBRs("TaskName")))
                            Zap("tblScheduledReports", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(DBRs("TaskName")))
                            Zap("tblSchedules", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(DBRs("TaskName").Value))
                        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblScheduleMain]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(DBRs("TaskName")))
                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblScheduledReports]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(DBRs("TaskName")))
                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblSchedules]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(DBRs("TaskName").Value))
                        End If
                    Else
                        Err.Clear()
                        ' The node text is trimmed, while lstTasks keeps the raw value used for
                        ' the repeat check.
                        AddTaskNode(ParentNode, Trim(DBRs("TaskName").Value))
                        lstTasks.Add(DBRs("TaskName").Value)
                        If Err.Number <> 0 Then
                            WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks-2")
                        End If
                    End If
                    DBRs.MoveNext()
                Loop
            End If
            ' The recordset is closed only if the connection opened, but closing the connection is
            ' attempted in every case.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                CloseRecordset(DBRs, True)
            Else
                CloseRecordsetEx(DBRs)
            End If
        End If
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
            CloseConnection(DBConnection)
        Else
            CloseDBConnectionEx(DBConnection)
        End If
        ' Expands the first top-level node so that the new task nodes are visible.
        If tvwEnterprise.Items.Count > 0 Then
            tvwEnterprise.Items(0).Expand()
        End If
        objJob = Nothing
        objScheduler = Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the tree under ParentNode from tblScheduleMain, using ScheduleTaskSettings to test
    ''' whether each task still exists. It adds a node for a live task and passes the rows of a
    ''' missing task to Zap or ZapSQLTable for three tables.
    ''' </summary>
    Private Function fillscheduletasks_modified() As Boolean
        Dim blnConnected As Boolean, blnResult As Boolean
        Dim lstTasks As List(Of String)
        Dim DBConnection As Object = Nothing
        Dim DBRs As Object = Nothing
        Dim objSettings As ScheduleTaskSettings
        Dim blnOpened As Boolean
        Dim _DBResName As String = String.Empty
        blnConnected = False
        blnOpened = False
        lstTasks = New List(Of String)
        objSettings = New ScheduleTaskSettings()
        Dim rootNode As TreeViewItem
        Try
            ' blnResult is set to True here and not changed afterwards, so an exception is logged
            ' while the function still returns True.
            blnResult = True
            Err.Clear()
            ' Children are cleared first so that repeated calls, such as after a delete, do not
            ' duplicate nodes.
            ParentNode.Items.Clear()
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                DBConnection = CreateObject("ADODB.Connection")
                DBRs = CreateObject("ADODB.Recordset")
                blnConnected = OpenConnection(DBConnection, GObj_DataHandler.DbName("Schedule"))
                blnOpened = OpenRecordSet(DBRs, "Select * From tblScheduleMain", DBConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                blnConnected = OpenDBConnectionEx(DBConnection, GObj_DataHandler.SingleSQLDbName("Schedule"))
                _DBResName = GObj_DataHandler.GetTableResName("Schedule")
                blnOpened = OpenRecordsetEx(DBConnection, DBRs, "Select * From [" & ADConnectionManager.GetSQLTablesName & _DBResName & "tblScheduleMain]")
            End If
            If blnConnected Then
                If blnOpened Then
                    Do While Not DBRs.EOF
                        ' As in FillScheduleTasks, a repeated TaskName stops the scan instead of
                        ' skipping that one row.
                        If lstTasks.Contains(DBRs("TaskName").Value) Then
                            Exit Do
                        End If
                        Err.Clear()
                        ' LoadScheduleSettings is called for a live task before its node is added,
                        ' and its return value is not kept.
                        If objSettings.IsTaskExists(DBRs("TaskName").value) Then
                            objSettings.LoadScheduleSettings(DBRs("TaskName").value)
                            Err.Clear()
                            AddTaskNode(ParentNode, Trim(DBRs("TaskName").Value))
                            lstTasks.Add(DBRs("TaskName").Value)
                            If Err.Number <> 0 Then
                                WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks-2")
                            End If
                        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                            Zap("tblScheduleMain", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(DBRs("TaskName").Value))
                            Zap("tblScheduledReports", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(DBRs("TaskName").Value))
                            Zap("tblSchedules", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(DBRs("TaskName").Value))
                        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblScheduleMain]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(DBRs("TaskName").Value))
                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblScheduledReports]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(DBRs("TaskName").Value))
                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblSchedules]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(DBRs("TaskName").Value))
                        End If
                        ' MoveNext runs for live and missing tasks alike, so each row is visited
                        ' once until EOF or a repeated name.
                        DBRs.MoveNext()
                    Loop
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                    CloseRecordset(DBRs, True)
                Else
                    CloseRecordsetEx(DBRs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                CloseConnection(DBConnection)
            Else
                CloseDBConnectionEx(DBConnection)
            End If
            ' Expands the root through IsExpanded so the rebuilt task nodes show.
            If tvwEnterprise.Items.Count > 0 Then
                rootNode = tvwEnterprise.Items(0)
                rootNode.IsExpanded = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Schedule", "FillTreeWithTasks")
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Each task node's header is a horizontal StackPanel holding an icon at index 0 and the
    ''' task-name TextBlock at index 1, tagged "Task". TaskDetails_Click reads Children(1) and the
    ''' selection handler scans for the TextBlock, so the order must stay as it is.
    ''' </summary>
    Private Sub AddTaskNode(ByVal parentItem As TreeViewItem, ByVal TaskName As String)
        Dim childNode As New TreeViewItem()
        Dim stpHeader As StackPanel
        Dim txtHeader As New TextBlock()
        stpHeader = New StackPanel()
        Dim imgIcon As Image
        Try
            stpHeader = New StackPanel()
            stpHeader.Orientation = Orientation.Horizontal
            txtHeader = New TextBlock()
            imgIcon = New Image()
            ' A relative URI to the computers.png image in the application's Images folder.
            imgIcon.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
            imgIcon.Height = 15
            stpHeader.Children.Add(imgIcon)
            txtHeader.Text = TaskName
            txtHeader.Margin = New Thickness(4, 0, 0, 0)
            stpHeader.Children.Add(txtHeader)
            childNode = New TreeViewItem()
            childNode.Header = stpHeader
            childNode.Tag = "Task"
            childNode.Margin = New Thickness(4)
            parentItem.Items.Add(childNode)
        Catch ex As Exception
            childNode = Nothing
            txtHeader = Nothing
            stpHeader = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Asks the host to close the tab that contains this control, identified by its Parent.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnClose.Click
        _action.CloseTab(Me.Parent)
    End Sub

    ''' <summary>
    ''' Opens the Scheduler dialog in Edit mode for the task in _tasknameselected and reloads that
    ''' task's details if the dialog marked the settings dirty. It does nothing when no task node
    ''' has been selected.
    ''' </summary>
    Private Sub cmdEditServ_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        On Error GoTo L0
        Dim objWindow As Object
        Dim frmScheduler As Scheduler
        Dim strTaskName As String
        If _tasknameselected <> "" Then
            strTaskName = _tasknameselected
        Else
            Exit Sub
        End If
        ' The export format is written into _scheduledTask.TaskExportFormat through the ByRef
        ' argument. IIf evaluates both database-name lookups, and only the one for the current
        ' backend is used.
        GetTaskExportFormat(strTaskName, IIf(ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess, GObj_DataHandler.DbName("Schedule"), GObj_DataHandler.SingleSQLDbName("Schedule")), _scheduledTask.TaskExportFormat, GObj_DataHandler.GetTableResName("Schedule"))
        _scheduledTask.Initialize()
        _scheduledTask.Mode = "Edit"
        _scheduledTask.TaskName = strTaskName
        objWindow = Nothing
        ' ShowDialog blocks until the dialog closes. Owner is the window that hosts this control,
        ' so the dialog stays above it.
        frmScheduler = New Scheduler()
        objWindow = Window.GetWindow(Me)
        frmScheduler.gTaskSettings = _scheduledTask
        frmScheduler.Owner = objWindow
        frmScheduler.ShowDialog()
        frmScheduler = Nothing
        ' IsDirty on the shared settings object decides whether anything is reloaded, so closing
        ' the dialog without changes leaves the view as it was.
        If _scheduledTask.IsDirty Then
            If _tasknameselected <> "" Then
                LoadTask_Resource_Details(_tasknameselected)
            Else
                LoadTaskDetails()
            End If
        End If
        Exit Sub
' Any runtime error in the handler jumps here and is only logged.
L0:
        WriteToLog(Err.Number, Err.Description, "frmSchedule", "cmdEditServ_Click")
    End Sub

    ''' <summary>
    ''' Reads the Export Format of the task's first report row into the ByRef ExportFormat. The
    ''' return value is False on every path, so the result travels only through ExportFormat.
    ''' </summary>
    Private Function GetTaskExportFormat(ByRef TaskName As String, ByRef DBName As String, ByRef ExportFormat As String, ByVal DBResName As String) As Boolean
        Dim blnConnected As Boolean
        Dim DBConnection As Object = Nothing
        Dim DBRs As Object = Nothing
        blnConnected = False
        Dim blnOpened As Boolean = False
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
            DBConnection = CreateObject("ADODB.Connection")
            blnConnected = OpenConnection(DBConnection, DBName)
        Else
            blnConnected = OpenDBConnectionEx(DBConnection, DBName)
        End If
        If blnConnected Then
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                DBRs = CreateObject("ADODB.Recordset")
                blnOpened = OpenRecordSet(DBRs, "Select [Export Format] from [tblScheduledReports] where taskname=" & Quotes(TaskName), DBConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnOpened = OpenRecordsetEx(DBConnection, DBRs, "Select [Export Format] from [" & ADConnectionManager.GetSQLTablesName & DBResName & "tblScheduledReports] where taskname=" & Quotes(TaskName))
            End If
            If blnOpened Then
                ' If the task has no report rows, reading a field on the empty recordset raises an
                ' error that goes to the caller's error handler, and the connection is not closed.
                ExportFormat = DBRs("Export Format").value
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                    CloseRecordset(DBRs, True)
                Else
                    CloseRecordsetEx(DBRs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                CloseConnection(DBConnection)
            Else
                CloseDBConnectionEx(DBConnection)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Asks for confirmation with No as the default button, then passes the task to DeleteTask,
    ''' rebuilds the tree and selects the root so the list reloads. The name is also passed to
    ''' RemoveFromTaskXML for Schedules.XML.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim strTaskXML As String = _tasknameselected
        If Not ISEmpty(_tasknameselected) Then
            If MsgBox("Are you sure you want to delete the task '" & _tasknameselected & "'?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, GStr_MsgCap) = MsgBoxResult.No Then
                Exit Sub
            End If
            DeleteTask(_tasknameselected)
            fillscheduletasks_modified()
            ' Selecting the first tree node raises SelectedItemChanged, which reloads the list
            ' without the deleted task.
            tvwEnterprise.Items(0).IsSelected = True
            RemoveFromTaskXML(CurrentPath("Schedules.XML", True), strTaskXML)
        End If
        ' Button state follows the number of task nodes left in the tree rather than the list
        ' rows.
        DisableButtons(IIf(ParentNode.Items.Count = 0, False, True))
    End Sub

    ''' <summary>
    ''' Removes the task from the scheduler, ignoring any error, and passes six task tables to Zap
    ''' or ZapSQLTable with a [TaskName] filter. It then drops the task's rows from _scheduleItems.
    ''' </summary>
    Private Sub DeleteTask(ByRef TaskName As String)
        On Error Resume Next
        Dim lstRemove As Object
        Dim objSettings As ScheduleTaskSettings
        Dim objItem As Object
        objSettings = New ScheduleTaskSettings()
        objSettings.DeleteTask(TaskName)
        If Err.Number <> 0 Then
            Err.Clear()
        End If
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
            Zap("tblScheduleMain", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(TaskName))
            Zap("tblSchedules", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(TaskName))
            Zap("tblScheduledReports", CurrentPath("HyperVInfo.src", True), "[TaskName] = " & Quotes(TaskName))
            Zap("tblScheduleTaskDetails", CurrentPath("HyperVInfo.src", True), "[TaskName] = " & Quotes(TaskName))
            Zap("tblHostsCredential", CurrentPath("HyperVInfo.src", True), "[TaskName] = " & Quotes(TaskName))
            Zap("tblScanProfile", CurrentPath("HyperVInfo.src", True), "[TaskName] = " & Quotes(TaskName))
        Else
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblScheduleMain]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(TaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblSchedules]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(TaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblScheduledReports]", ADConnectionManager.GetSQLDBName, "[TaskName] = " & Quotes(TaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblScheduleTaskDetails]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(TaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblHostsCredential]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(TaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblScanProfile]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Quotes(TaskName))
        End If
        ' GetItemsByTaskName returns a separate List, so removing from _scheduleItems inside the
        ' loop does not change the sequence being iterated.
        lstRemove = GetItemsByTaskName(TaskName)
        For Each objItem In lstRemove
            _scheduleItems.Remove(objItem)
        Next
        DisableButtons(IIf(lstDisplay.Items.Count = 0, False, True))
    End Sub

    ''' <summary>
    ''' Matches with VB string equality on TaskName, and an empty list comes back when nothing
    ''' matches.
    ''' </summary>
    Private Function GetItemsByTaskName(ByVal TaskName As String) As List(Of ScheduleItem)
        Return _scheduleItems.Where(Function(item) item.TaskName = TaskName).ToList()
    End Function

    ''' <summary>
    ''' The clicked element's Tag holds the task name. The folder opened is the task's export path
    ''' plus a subfolder named after the task, the same rule LoadTask_Resource_Details uses for
    ''' display.
    ''' </summary>
    Private Sub OpenExportFolder_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim strExportPath As String
        Dim strTaskName As String = e.Source.Tag
        strExportPath = GetExportPath(strTaskName)
        ' A missing or blank export path does nothing, since Trim of Nothing gives an empty
        ' string.
        If Len(Trim(strExportPath)) > 0 Then
            ' For example, "E:\Out" with task "Daily" becomes "E:\Out\Daily", and "E:\Out\" gives
            ' the same result.
            If Right(strExportPath, 1) <> "\" Then
                strExportPath = strExportPath & "\" & strTaskName
            Else
                strExportPath = strExportPath & strTaskName
            End If
            OpenExportFolder(strExportPath)
        End If
    End Sub

    ''' <summary>
    ''' Dir with the Directory and Hidden attributes returns an empty string when the folder does
    ''' not exist, which means the task has not produced output yet. Otherwise Process.Start opens
    ''' the folder in the shell.
    ''' </summary>
    Private Sub OpenExportFolder(ByRef ExportPath As String)
        On Error GoTo L0
        If Len(Dir(ExportPath, FileAttribute.Hidden Or FileAttribute.Directory)) = 0 Then
            MsgBox("Unable to locate the export directory:" & vbCrLf & ExportPath & vbCrLf & "The task may not have run yet.", MsgBoxStyle.Exclamation, GStr_MsgCap)
            Exit Sub
        End If
        Process.Start(ExportPath)
        Exit Sub
' A failing Dir or Process.Start, such as an unreachable network path, is logged and reported to
' the user.
L0:
        Dim lngErr As Integer = Err.Number
        Dim strErr As String
        strErr = Err.Description
        WriteToLog(lngErr, strErr, "frmSchedule", "OpenExportFolder")
        MsgBox("The export folder " & Quotes(ExportPath) & " refers to a location that is unavailable.", MsgBoxStyle.Exclamation, GStr_MsgCap)
    End Sub

    ''' <summary>
    ''' Returns the Export Path of the first distinct row for the task, or Nothing when the
    ''' connection fails, the query fails or the task has no report rows.
    ''' </summary>
    Private Function GetExportPath(ByRef TaskName As String) As String
        Dim blnConnected As Boolean
        Dim strExportPath As String
        Dim DBConnection As Object = Nothing
        Dim DBRs As Object = Nothing
        blnConnected = False
        Dim blnOpened As Boolean = False
        strExportPath = Nothing
        Dim _DBResName As String = String.Empty
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
            DBConnection = CreateObject("ADODB.Connection")
            blnConnected = OpenConnection(DBConnection, GObj_DataHandler.DbName("Schedule"))
        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
            blnConnected = OpenDBConnectionEx(DBConnection, GObj_DataHandler.SingleSQLDbName("Schedule"))
            _DBResName = GObj_DataHandler.GetTableResName("Schedule")
        End If
        If blnConnected Then
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                DBRs = CreateObject("ADODB.Recordset")
                blnOpened = OpenRecordSet(DBRs, "Select distinct [Export Path] from tblScheduledReports Where TaskName = " & Quotes(TaskName), DBConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSQL Then
                blnOpened = OpenRecordsetEx(DBConnection, DBRs, "Select distinct [Export Path] from [" & ADConnectionManager.GetSQLTablesName & _DBResName & "tblScheduledReports] Where TaskName = " & Quotes(TaskName))
            End If
            If blnOpened Then
                If Not DBRs.EOF Then
                    strExportPath = DBRs("Export Path").value
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                    CloseRecordset(DBRs, True)
                Else
                    CloseRecordsetEx(DBRs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                CloseConnection(DBConnection)
            Else
                CloseDBConnectionEx(DBConnection)
            End If
        End If
        Return strExportPath
    End Function

    ''' <summary>
    ''' Despite the name, True enables both Edit and Delete and False disables them; with no
    ''' argument they are enabled.
    ''' </summary>
    Private Sub DisableButtons(Optional ByVal blnEnable As Boolean = True)
        btnEdit.IsEnabled = blnEnable
        btnDelete.IsEnabled = blnEnable
    End Sub

    ''' <summary>
    ''' Same flow as cmdEditServ_Click: it reads the export format, prepares _scheduledTask for Edit
    ''' mode, shows the Scheduler dialog modally and reloads the details when IsDirty is set. Errors
    ''' are logged under the cmdEditServ_Click name.
    ''' </summary>
    Private Sub btnEdit_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        On Error GoTo L0
        Dim objWindow As Object
        Dim frmScheduler As Scheduler
        Dim strTaskName As String
        If _tasknameselected <> "" Then
            strTaskName = _tasknameselected
        Else
            Exit Sub
        End If
        GetTaskExportFormat(strTaskName, IIf(ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess, GObj_DataHandler.DbName("Schedule"), GObj_DataHandler.SingleSQLDbName("Schedule")), _scheduledTask.TaskExportFormat, GObj_DataHandler.GetTableResName("Schedule"))
        _scheduledTask.Initialize()
        _scheduledTask.Mode = "Edit"
        _scheduledTask.TaskName = strTaskName
        objWindow = Nothing
        frmScheduler = New Scheduler()
        objWindow = Window.GetWindow(Me)
        frmScheduler.gTaskSettings = _scheduledTask
        frmScheduler.Owner = objWindow
        frmScheduler.ShowDialog()
        frmScheduler = Nothing
        If _scheduledTask.IsDirty Then
            If _tasknameselected <> "" Then
                LoadTask_Resource_Details(_tasknameselected)
            Else
                LoadTaskDetails()
            End If
        End If
        Exit Sub
L0:
        WriteToLog(Err.Number, Err.Description, "frmSchedule", "cmdEditServ_Click")
    End Sub

    ''' <summary>
    ''' Same flow as cmdDelete_Click: confirm with No as the default, delete, rebuild the tree,
    ''' reselect the root and remove the task from Schedules.XML.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim strTaskXML As String = _tasknameselected
        If Not ISEmpty(_tasknameselected) Then
            If MsgBox("Are you sure you want to delete the task '" & _tasknameselected & "'?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, GStr_MsgCap) = MsgBoxResult.No Then
                Exit Sub
            End If
            DeleteTask(_tasknameselected)
            fillscheduletasks_modified()
            tvwEnterprise.Items(0).IsSelected = True
            RemoveFromTaskXML(CurrentPath("Schedules.XML", True), strTaskXML)
        End If
        DisableButtons(IIf(ParentNode.Items.Count = 0, False, True))
    End Sub

    ''' <summary>
    ''' A list row's Hyperlink carries the task name in its Tag. The matching tree node, compared
    ''' case-insensitively, is selected, and that selection loads the task's details through
    ''' SelectedItemChanged.
    ''' </summary>
    Private Sub TaskDetails_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rootNode As TreeViewItem
        Dim lnkTask As Hyperlink
        Dim strTaskName As String
        Dim stpHeader As StackPanel
        Dim objNode As Object
        Dim txtHeader As TextBlock
        Try
            lnkTask = sender
            strTaskName = lnkTask.Tag
            rootNode = tvwEnterprise.Items(0)
            For Each objNode In rootNode.Items
                stpHeader = objNode.Header
                ' Takes the TextBlock at index 1 of each node's header, which depends on
                ' AddTaskNode putting the icon first.
                txtHeader = stpHeader.Children(1)
                If String.Equals(strTaskName, txtHeader.Text, StringComparison.InvariantCultureIgnoreCase) Then
                    objNode.IsSelected = True
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "CollectorTask", "TaskDetails_Click")
        End Try
    End Sub

    ''' <summary>
    ''' SelectionChanged also bubbles up from selectors nested in the rows, so only events raised by
    ''' lstDisplay itself recolour rows. The selected task turns white and all others blue, with
    ''' names compared case-insensitively.
    ''' </summary>
    Private Sub lstDisplay_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim selItem As ScheduleItem, objItem As ScheduleItem
        Try
            If String.Equals(e.OriginalSource.Name.ToString(), "lstDisplay", StringComparison.InvariantCultureIgnoreCase) Then
                selItem = lstDisplay.SelectedItem
                For Each objItem In _scheduleItems
                    If String.Equals(objItem.TaskName, selItem.TaskName, StringComparison.InvariantCultureIgnoreCase) Then
                        objItem.ForeColor = Brushes.White
                    Else
                        objItem.ForeColor = Brushes.Blue
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
