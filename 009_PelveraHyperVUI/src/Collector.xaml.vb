' Shows scheduled data-collection tasks in a tree and in a sortable list, combining rows stored in
' schedule tables with live state read from Windows Task Scheduler. Rows are read through ADODB
' when ADConnectionManager.BackEndDatabase is 0, and through mGlob's Ex helpers with prefixed SQL
' table names when it is 1. The Loaded event builds the tree with FillTreeWithTasks. Selecting the
' root node fills schItem through FillTaskList; selecting a task node stores its name in mTaskName
' and shows its properties and counters through LoadTaskProperties and LoadSelectedCounters. The
' edit and delete handlers act on mTaskName, so a task node must be selected before they do
' anything. When the view switches, the list elements (lstDisplay, grdlstTask) and the detail
' elements (gdvSchDetails, grdEditTask, lstSummary) are shown and hidden as opposite groups.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Hyper_V_Suite_Common

''' <summary>
''' The caller supplies an IActions, which is used only to close the hosting tab. The named elements
''' used below, such as tvwEnterprise, ParentNode, lstDisplay and the panels, are created by
''' InitializeComponent.
''' </summary>
Public Class Collector
    Inherits UserControl

    ''' <summary>
    ''' These two fields hold the header clicked last and the direction applied to it. Together they
    ''' decide whether the next click on the same header flips the order, and which header's arrow
    ''' template must be cleared.
    ''' </summary>
    Private lastHeaderClicked As GridViewColumnHeader = Nothing
    Private lastDirection As ListSortDirection = ListSortDirection.Ascending
    ''' <summary>
    ''' Host-supplied actions, set once in the constructor and used to close the tab that holds this
    ''' control.
    ''' </summary>
    Private mActions As IActions
    ''' <summary>
    ''' Name of the last task node selected in the tree. It is set only in
    ''' tvwEnterprise_SelectedItemChanged and read by the edit and delete handlers. Selecting the
    ''' root node leaves it unchanged.
    ''' </summary>
    Private mTaskName As String
    ''' <summary>
    ''' One settings object is reused for every edit dialog. Initialize is called before each use,
    ''' and afterwards its IsDirty flag decides whether the detail view reloads.
    ''' </summary>
    Private mTaskSettings As New ScheduledTask
    ''' <summary>
    ''' Rows shown in lstDisplay. FillTaskList clears and refills it, DeleteTaskScheduler removes
    ''' the rows of a deleted task, and lstDisplay_SelectionChanged recolours its items.
    ''' </summary>
    Public schItem As New ObservableCollection(Of CollectorItem)

    ''' <summary>
    ''' Sorts lstDisplay by the clicked column. A header different from the last one starts
    ''' Ascending, and clicking the same header again flips the direction. For example, clicking
    ''' Status twice gives Ascending then Descending; clicking Runas next gives Ascending again, and
    ''' Status loses its arrow.
    ''' </summary>
    Private Sub GridViewColumnHeaderClickedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim direction As ListSortDirection
        Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
        ' The Padding header is the filler to the right of the last real column and has no Column,
        ' so it is ignored.
        If headerClicked IsNot Nothing AndAlso headerClicked.Role <> GridViewColumnHeaderRole.Padding Then
            If headerClicked IsNot lastHeaderClicked Then
                direction = ListSortDirection.Ascending
            Else
                If lastDirection = ListSortDirection.Ascending Then
                    direction = ListSortDirection.Descending
                Else
                    direction = ListSortDirection.Ascending
                End If
            End If
            ' A header that is not a plain string yields Nothing, which Sort treats as no sort.
            Dim header As String = TryCast(headerClicked.Column.Header, String)
            Sort(header, direction)
            ' The arrow templates come from the control's resources. If a key is missing, TryCast
            ' gives Nothing and the header shows without an arrow.
            If direction = ListSortDirection.Ascending Then
                headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
            Else
                headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
            End If
            ' Only the previous column's template is reset, so at most one header shows an arrow.
            If (lastHeaderClicked IsNot Nothing) AndAlso (lastHeaderClicked IsNot headerClicked) Then
                lastHeaderClicked.Column.HeaderTemplate = Nothing
            End If
            ' Stored after sorting, so the next click compares against this header and direction.
            lastHeaderClicked = headerClicked
            lastDirection = direction
        End If
    End Sub

    ''' <summary>
    ''' Replaces any earlier sort with one on the property named sortBy, using the default view of
    ''' whatever lstDisplay is bound to (schItem after FillTaskList). The header text is used as the
    ''' property path, so headers must match property names of the rows, such as TaskName or Status,
    ''' for the order to change.
    ''' </summary>
    Private Sub Sort(ByVal sortBy As String, ByVal direction As ListSortDirection)
        Try
            If IsNothing(sortBy) = False Then
                ' When lstDisplay has no ItemsSource the view is Nothing, and the exception from
                ' the next line is logged by the Catch below.
                Dim dataView As ICollectionView = CollectionViewSource.GetDefaultView(lstDisplay.ItemsSource)
                ' Clearing first keeps a single sort key; otherwise each click would add another
                ' key behind the earlier ones.
                dataView.SortDescriptions.Clear()
                Dim sd As New SortDescription(sortBy, direction)
                dataView.SortDescriptions.Add(sd)
                dataView.Refresh()
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Collector", "Sort")
        End Try
    End Sub

    ''' <summary>
    ''' Row model for lstDisplay. Each field is a dependency property, so bound cells update when a
    ''' value changes. lstDisplay_SelectionChanged relies on this when it swaps ForeColor between
    ''' White and Blue.
    ''' </summary>
    Public Class CollectorItem
        Inherits DependencyObject
        Private mName As String
        Public Shared ReadOnly _TaskName As DependencyProperty = _
            DependencyProperty.Register("TaskName", GetType(String), GetType(CollectorItem))
        Public Property TaskName() As String
            Get
                Return GetValue(CollectorItem._TaskName)
            End Get
            Set(value As String)
                SetValue(CollectorItem._TaskName, value)
            End Set
        End Property
        Public Shared ReadOnly _Runas As DependencyProperty = _
            DependencyProperty.Register("Runas", GetType(String), GetType(CollectorItem))
        Public Property Runas() As String
            Get
                Return GetValue(CollectorItem._Runas)
            End Get
            Set(value As String)
                SetValue(CollectorItem._Runas, value)
            End Set
        End Property
        Public Shared ReadOnly _Schedule As DependencyProperty = _
      DependencyProperty.Register("Schedule", GetType(String), GetType(CollectorItem))
        Public Property Schedule() As String
            Get
                Return GetValue(CollectorItem._Schedule)
            End Get
            Set(value As String)
                SetValue(CollectorItem._Schedule, value)
            End Set
        End Property
        Public Shared ReadOnly _Status As DependencyProperty = _
      DependencyProperty.Register("Status", GetType(String), GetType(CollectorItem))
        Public Property Status() As String
            Get
                Return GetValue(CollectorItem._Status)
            End Get
            Set(value As String)
                SetValue(CollectorItem._Status, value)
            End Set
        End Property
        ''' <summary>
        ''' The field is named _forecolor, but the registered name is ForeColor, and that registered
        ''' name is what bindings use.
        ''' </summary>
        Public Shared ReadOnly _forecolor As DependencyProperty = _
    DependencyProperty.Register("ForeColor", GetType(SolidColorBrush), GetType(CollectorItem))
        Public Property ForeColor() As SolidColorBrush
            Get
                Return GetValue(CollectorItem._forecolor)
            End Get
            Set(value As SolidColorBrush)
                SetValue(CollectorItem._forecolor, value)
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Stores the host actions after InitializeComponent has created the named elements. No data is
    ''' loaded here; loading waits for the Loaded event.
    ''' </summary>
    Public Sub New(ByVal action As IActions)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.mActions = action
    End Sub

    ''' <summary>
    ''' Routes a tree selection. The root node with children refreshes the task list, and a task
    ''' node (Tag "Task") loads that task's details. Any other node, including a root with no
    ''' children, just shows the list panels.
    ''' </summary>
    Private Sub tvwEnterprise_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles tvwEnterprise.SelectedItemChanged
        Dim taskHeader As StackPanel
        Dim child As Object
        Dim exc As Exception
        Try
            ' The root branch returns early, so the Tag check below is not reached for it.
            If tvwEnterprise.Items.Count >= 1 And tvwEnterprise.SelectedItem Is ParentNode And ParentNode.Items.Count > 0 Then
                Call FillTaskList()
                Exit Sub
            End If
            ' Tag is read late-bound; FillTaskNode gives task nodes the string "Task".
            If tvwEnterprise.SelectedItem.Tag = "Task" Then
                taskHeader = New StackPanel
                taskHeader = tvwEnterprise.SelectedItem.Header
                ' FillTaskNode puts an Image and then a TextBlock in the header, so the
                ' TextBlock's text is the task name. If none is found, mTaskName keeps its earlier
                ' value.
                For Each child In taskHeader.Children
                    If child.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        mTaskName = child.Text
                    End If
                Next
                ' A blank name skips the detail load and leaves the panels as they were.
                If String.IsNullOrWhiteSpace(mTaskName) = False Then
                    Call LoadSelectedCounters(mTaskName)
                End If
            Else
                lstDisplay.Visibility = Visibility.Visible
                grdlstTask.Visibility = Visibility.Visible
                gdvSchDetails.Visibility = Visibility.Collapsed
                grdEditTask.Visibility = Visibility.Collapsed
                lstSummary.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            exc = ex
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, exc.Message, "Collector_Task", "tvwEnterprise_SelectedItemChanged")
        End Try

    End Sub

    ''' <summary>
    ''' Shows the detail view for one task. LoadTaskProperties first fills the name, schedule,
    ''' run-as and status labels; then the task's rows from tblSelectedCounters become lstSummary's
    ''' items.
    ''' </summary>
    Private Sub LoadSelectedCounters(ByVal taskName As String)
        Dim conn As Object = Nothing
        Dim resultObj As Object
        Dim rsCounters As Object = Nothing
        resultObj = Nothing
        Dim counters As ObservableCollection(Of CounterClass)
        Dim strQuery As String
        Dim tableRes As String = String.Empty
        strQuery = ""
        ' The wait cursor set here is switched to Arrow after the list is bound. It is finally
        ' cleared to Nothing so the control falls back to its inherited cursor.
        Cursor = Cursors.Wait
        LoadTaskProperties(taskName)
        lstDisplay.Visibility = Visibility.Collapsed
        grdlstTask.Visibility = Visibility.Collapsed
        gdvSchDetails.Visibility = Visibility.Visible
        grdEditTask.Visibility = Visibility.Visible
        lstSummary.Visibility = Visibility.Visible
        Dim counter As CounterClass
        ' With BackEndDatabase 0, tableRes stays empty, so the query names [tblSelectedCounters]
        ' directly. With 1, the table name is the SQL prefix, then the resource name, then
        ' tblSelectedCounters; for example, prefix P and resource R give [PRtblSelectedCounters].
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            rsCounters = CreateObject("ADODB.Recordset")
            mGloblive.OpenConnection(conn, mGlob.GObj_Monitor_DataHandler.DbName("MonitorSchedule"))
            strQuery = "Select [Host Name],[VM Name],[Counter Name],[Counter Variable],[Counters] From " & tableRes & "[tblSelectedCounters] Where [Task Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName) & ""
            Call Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsCounters, strQuery, conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(conn, mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")) Then
                tableRes = mGlob.GObj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
                strQuery = "Select [Host Name],[VM Name],[Counter Name],[Counter Variable],[Counters] From [" & ADConnectionManager.GetSQLTablesName & tableRes & "tblSelectedCounters] Where [Task Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName) & ""
                Call Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(conn, rsCounters, strQuery)
            End If
        End If
        ' A new collection is built on each call, so lstSummary never shows counters left from a
        ' previously selected task.
        counters = New ObservableCollection(Of CounterClass)
        Do While (Not rsCounters.EOF)
            counter = New CounterClass
            ' A row with a VM name is listed under the VM; otherwise it falls back to the host
            ' name. HostName therefore holds whichever machine the counter belongs to.
            If Hyper_V_Suite_Common.mGlob.ISEmpty(rsCounters("VM Name").Value) = False Then
                counter.HostName = rsCounters("VM Name").Value
                counter.CounterName = rsCounters("Counter Name").Value
                counter.CounterVariable = rsCounters("Counter Variable").Value
            Else
                counter.HostName = rsCounters("Host Name").Value
                counter.CounterName = rsCounters("Counter Name").Value
                counter.CounterVariable = rsCounters("Counter Variable").Value
            End If
            ' Contains relies on CounterClass's equality to decide whether a counter is already
            ' listed.
            If counters.Contains(counter) = False Then
                counters.Add(counter)
            End If
            rsCounters.MoveNext()
        Loop
        lstSummary.ItemsSource = counters
        Cursor = Cursors.Arrow
        resultObj = Nothing
        ' The objects are closed with the helper pair that matches the backend that opened them.
        If ADConnectionManager.BackEndDatabase = 0 Then
            Call Hyper_V_Suite_Common.mGlob.CloseRecordset(rsCounters)
            Call Hyper_V_Suite_Common.mGlob.CloseConnection(conn)
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsCounters)
            Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conn)
        End If
        Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Fills the detail labels for taskName, first through the HyperVSuiteScheduleMgr.JobScheduler
    ''' COM object. The Windows Task Scheduler service is used only when that path throws or leaves
    ''' an error in Err.
    ''' </summary>
    Private Sub LoadTaskProperties(ByRef taskName As String)
        Dim service, rootFolder, schTask, principal As Object
        Dim status As String = String.Empty
        Dim scheduler As Object = Nothing
        Dim job As Object = Nothing
        Dim schedules As Object = Nothing
        Dim scheduleArg As Object = Nothing

        Dim useTaskService As Boolean = False
        service = Nothing
        schTask = Nothing
        Try

            scheduler = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
            scheduler.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"

            ' An error left in Err at this point is logged under frmSchedule and marks the Task
            ' Scheduler fallback; it also makes the job block below be skipped.
            If Err.Number <> 0 Then
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmSchedule", "LoadTaskProperties")
                useTaskService = True

            End If
            lblTaskName.Content = taskName
            job = scheduler.Job(taskName)

            If (Err.Number = 0) Then
                schedules = job.GetSchedules(scheduleArg)
                ' Only the first schedule string returned by GetSchedules is shown.
                txtSchedule.Text = schedules(0)

                lblRunAs.Content = job.Account


                ' Job status codes are reduced to four labels, and three different codes all count
                ' as Ready. Any other code leaves status empty, so the label is blank.
                If job.Status = "SCHED_S_TASK_READY" Or job.Status = "SCHED_S_TASK_NOT_SCHEDULED" Or job.Status = "SCHED_S_TASK_HAS_NOT_RUN" Then
                    status = "Ready"
                ElseIf job.Status = "SCHED_S_TASK_RUNNING" Then
                    status = "Running"
                ElseIf job.Status = "SCHED_S_TASK_DISABLED" Then
                    status = "Disabled"
                ElseIf job.Status = "SCHED_S_TASK_QUEUED" Then
                    status = "Queued"
                End If
                lblStatus.Content = status
                useTaskService = False
            End If

        Catch ex As Exception
            useTaskService = True
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Collector Task", "LoadTaskProperties")
        End Try


        ' Fallback path. It reads no triggers, so the schedule box shows a fixed text; the run-as
        ' comes from the task's principal, and the numeric state is translated by GetTaskStates.
        If useTaskService Then
            Try
                status = ""
                service = CreateObject("Schedule.Service")
                service.Connect()
                rootFolder = service.GetFolder("\")
                ' Tasks are looked up in the root folder as "\" plus the name, so only tasks
                ' registered at the root are found.
                schTask = rootFolder.GetTask("\" & taskName)
                status = GetTaskStates(schTask.State.ToString())
                txtSchedule.Text = "Multiple Triggers Defined"
                principal = schTask.Definition.Principal
                lblRunAs.Content = principal.UserId
                lblStatus.Content = status
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Collector Task", "LoadTaskProperties -System Startup")
            Finally
                service = Nothing
                schTask = Nothing
            End Try
        End If
        scheduler = Nothing
        job = Nothing
    End Sub

    ''' <summary>
    ''' Translates a Task Scheduler numeric state, passed as text, into a label: "3" gives "Ready",
    ''' "4" gives "Running", and "0" to "2" give Unknown, Disabled and Queued. Any other text falls
    ''' through the Select and returns Nothing, which displays as an empty status.
    ''' </summary>
    Private Function GetTaskStates(ByVal vState As String) As String
        Select Case vState
            Case "0"
                GetTaskStates = "Unknown"
            Case "1"
                GetTaskStates = "Disabled"
            Case "2"
                GetTaskStates = "Queued"
            Case "3"
                GetTaskStates = "Ready"
            Case "4"
                GetTaskStates = "Running"
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds schItem from every row of tblScheduleMain, reads each task's run-as and state from
    ''' Task Scheduler, then binds the rows to lstDisplay. Under On Error Resume Next a failing
    ''' statement is skipped and the next one runs, so each row clears Err before it starts.
    ''' </summary>
    Private Sub FillTaskList()
        On Error Resume Next
        Dim taskFound, connOpened As Boolean
        Dim job As Object
        Dim scheduler As Object = Nothing
        job = Nothing
        Dim conn As Object = Nothing
        Dim principal, schTask, service As Object
        Dim rsTasks As Object = Nothing
        Dim rsOpened As Boolean
        Dim tableRes, runAs, scheduleText, taskName, status As String
        Dim schedules As Object
        Dim scheduleArg As Object = Nothing
        Dim rootFolder As Object
        Dim newItem, listItem As CollectorItem
        schedules = Nothing
        tableRes = String.Empty
        service = Nothing
        schTask = Nothing
        ' The list is unbound while schItem is emptied and refilled, and is rebound once at the
        ' end.
        lstDisplay.ItemsSource = Nothing
        schItem.Clear()
        Cursor = Cursors.Wait
        ' Switches to the list view before any data is read, so the panels change even if the load
        ' fails.
        lstDisplay.Visibility = Visibility.Visible
        grdlstTask.Visibility = Visibility.Visible
        gdvSchDetails.Visibility = Visibility.Collapsed
        grdEditTask.Visibility = Visibility.Collapsed
        lstSummary.Visibility = Visibility.Collapsed
        Err.Clear()
        ' The rows read depend on BackEndDatabase. A value other than 0 or 1 leaves connOpened
        ' False, so the list ends up bound but empty.
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            rsTasks = CreateObject("ADODB.Recordset")
            connOpened = mGloblive.OpenConnection(conn, mGlob.GObj_Monitor_DataHandler.DbName("MonitorSchedule"))
            If connOpened Then
                rsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTasks, "Select * From tblScheduleMain", conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            End If
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            connOpened = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(conn, mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("Schedule"))
            If connOpened Then
                tableRes = mGlob.GObj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
                rsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(conn, rsTasks, "Select * From [" & ADConnectionManager.GetSQLTablesName & tableRes & "tblScheduleMain]")
            End If
        End If
        If connOpened Then
            If rsOpened Then
                If Not IsNothing(rsTasks) Then
                    Do While (Not rsTasks.EOF)
                        Err.Clear()
                        taskFound = False
                        runAs = Nothing
                        If IsNothing(job) Then
                            ' Each task gets its own Task Scheduler connection. Run-as comes from
                            ' the definition's principal, state comes from GetTaskStates, and the
                            ' schedule column shows a fixed text.
                            service = CreateObject("Schedule.Service")
                            service.Connect()
                            rootFolder = service.GetFolder("\")
                            schTask = rootFolder.GetTask("\" & rsTasks("TaskName").Value)
                            principal = schTask.Definition.Principal
                            runAs = principal.UserId
                            status = GetTaskStates(schTask.State.ToString())
                            ' The row is added only when the task object was obtained. Its
                            ' ForeColor starts Blue, the colour lstDisplay_SelectionChanged uses
                            ' for unselected rows.
                            If Not IsNothing(schTask) Then
                                newItem = New CollectorItem
                                newItem.TaskName = rsTasks("TaskName").Value
                                newItem.Runas = runAs
                                newItem.Schedule = "Multiple Triggers Defined"
                                newItem.Status = status
                                newItem.ForeColor = Brushes.Blue
                                schItem.Add(newItem)
                            End If
                        ElseIf Err.Number <> 0 Then
                            Err.Clear()
                        Else
                            taskName = rsTasks("TaskName").Value
                            runAs = job.Account
                            If job.Status = "SCHED_S_TASK_READY" Or job.Status = "SCHED_S_TASK_NOT_SCHEDULED" Or job.Status = "SCHED_S_TASK_HAS_NOT_RUN" Then
                                status = "Ready"
                            ElseIf job.Status = "SCHED_S_TASK_RUNNING" Then
                                status = "Running"
                            ElseIf job.Status = "SCHED_S_TASK_DISABLED" Then
                                status = "Disabled"
                            ElseIf job.Status = "SCHED_S_TASK_QUEUED" Then
                                status = "Queued"
                            End If
                            If Err.Number <> 0 Then
                                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmSchedule", "LoadTaskDetails")
                            Else
                                schedules = job.GetSchedules(scheduleArg)
                                scheduleText = schedules(0)
                                listItem = New CollectorItem
                                listItem.TaskName = taskName
                                listItem.Runas = runAs
                                listItem.Schedule = scheduleText
                                listItem.Status = status
                                listItem.ForeColor = Brushes.Blue
                                schItem.Add(listItem)
                                scheduleText = ""
                                job = Nothing
                            End If
                        End If
                        rsTasks.MoveNext()
                    Loop
                End If
            End If
        End If
        ' The rows are bound once, after the loop. Edit and Delete are then enabled only if at
        ' least one row exists.
        lstDisplay.ItemsSource = schItem
        If lstDisplay.Items.Count >= 1 Then
            lstDisplay.Items(0).Selected = True
        End If
        Cursor = Cursors.Arrow
        Call Modifier(IIf(lstDisplay.Items.Count = 0, False, True))
        scheduler = Nothing
        job = Nothing
        If ADConnectionManager.BackEndDatabase = 0 Then
            Call Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTasks)
            Call Hyper_V_Suite_Common.mGlob.CloseConnection(conn)
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTasks)
            Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conn)
        End If
    End Sub

    ''' <summary>
    ''' Public refresh entry: rebuilds the tree, selects the root and reloads the list. If the tree
    ''' cannot be built, the detail panels are hidden and a message names the local computer.
    ''' </summary>
    Public Sub AutoRefreshMode()
        If Not FillTreeWithTasks() Then
            gdvSchDetails.Visibility = Visibility.Collapsed
            grdEditTask.Visibility = Visibility.Collapsed
            lstSummary.Visibility = Visibility.Collapsed
            MsgBox("Unable to load Scheduled Tasks for '" & Environ("COMPUTERNAME") & "'", MsgBoxStyle.Information, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            Exit Sub
        End If
        ParentNode.IsSelected = True
        ' Selecting a node that is already selected raises no SelectedItemChanged, so the list is
        ' also filled here explicitly.
        If tvwEnterprise.Items.Count >= 1 And tvwEnterprise.SelectedItem Is ParentNode And ParentNode.Items.Count > 0 Then
            Call FillTaskList()
        End If
        Call Modifier(IIf(lstDisplay.Items.Count = 0, False, True))
    End Sub

    ''' <summary>
    ''' On first display the tree is built and the root selected. That selection raises
    ''' SelectedItemChanged, which fills the list when the root has task nodes.
    ''' </summary>
    Private Sub Collector_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If Not FillTreeWithTasks() Then
            gdvSchDetails.Visibility = Visibility.Collapsed
            grdEditTask.Visibility = Visibility.Collapsed
            lstSummary.Visibility = Visibility.Collapsed
            MsgBox("Unable to load Scheduled Tasks for '" & Environ("COMPUTERNAME") & "'", MsgBoxStyle.Information, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            Exit Sub
        End If
        ParentNode.IsSelected = True
        ' Buttons are set from the current list count; an empty list disables Edit and Delete.
        Call Modifier(IIf(lstDisplay.Items.Count = 0, False, True))
    End Sub

    ''' <summary>
    ''' Rebuilds the task nodes under ParentNode from tblScheduleMain, adding only tasks that Task
    ''' Scheduler still returns. It returns False only when the Task Scheduler service or its root
    ''' folder cannot be reached. A database failure leaves the tree empty but still returns True.
    ''' </summary>
    Private Function FillTreeWithTasks() As Boolean
        On Error Resume Next
        Dim dbOpened As Boolean
        Dim taskCount As Integer
        Dim taskNames As List(Of String)
        Dim schTask, service As Object
        Dim conn As Object = Nothing
        Dim rsTasks As Object = Nothing
        Dim rsOpened As Boolean
        Dim rootFolder As Object
        Dim tableRes As String = String.Empty
        taskNames = New List(Of String)
        dbOpened = False
        rsOpened = False
        ' Set True up front; under On Error Resume Next, only the explicit check below turns it
        ' False.
        FillTreeWithTasks = True
        Err.Clear()
        service = CreateObject("Schedule.Service")
        service.Connect()
        rootFolder = service.GetFolder("\")
        ' The connect and folder steps are checked together. Any error from them exits before
        ' ParentNode is cleared, so the existing nodes stay.
        If Err.Number <> 0 Then
            mGlob.LockWindowUpdate(0)
            FillTreeWithTasks = False
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks1")
            Exit Function
        End If

        ParentNode.Items.Clear()
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            rsTasks = CreateObject("ADODB.Recordset")
            dbOpened = mGloblive.OpenConnection(conn, mGlob.GObj_Monitor_DataHandler.DbName("MonitorSchedule"))
            rsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTasks, "Select * From tblScheduleMain", conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            dbOpened = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(conn, mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
            tableRes = mGlob.GObj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
            rsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(conn, rsTasks, "Select * From [" & ADConnectionManager.GetSQLTablesName & tableRes & "tblScheduleMain]")
        End If

        taskCount = 0
        If dbOpened Then
            If rsOpened Then
                Do While (Not rsTasks.EOF)
                    ' A name seen before ends the whole loop, not only that row, so rows after the
                    ' first repeat are not read.
                    If taskNames.Contains(rsTasks("TaskName").Value) Then
                        Exit Do
                    End If
                    Err.Clear()
                    schTask = rootFolder.GetTask("\" & rsTasks("TaskName").Value)
                    ' When GetTask fails, for instance because no task by that name is in the root
                    ' folder, no node is added. The task's rows in four schedule tables are
                    ' instead passed to Zap, or on the SQL path to ZapSQLTable with the
                    ' MonitorInfo table prefix.
                    If Err.Number <> 0 Then
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            Hyper_V_Suite_Common.mGlob.Zap("tblScheduleMain", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(rsTasks("TaskName")))
                            Hyper_V_Suite_Common.mGlob.Zap("tblScheduleReports", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(rsTasks("TaskName")))
                            Hyper_V_Suite_Common.mGlob.Zap("tblSchedules", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(rsTasks("TaskName").Value))
                            Hyper_V_Suite_Common.mGlob.Zap("tblScheduleTaskDetails", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(rsTasks("TaskName").Value))
                        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScheduleMain]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(rsTasks("TaskName")))
                            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScheduleReports]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(rsTasks("TaskName")))
                            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblSchedules]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(rsTasks("TaskName").Value))
                            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScheduleTaskDetails]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(rsTasks("TaskName").Value))
                        End If
                    Else
                        Err.Clear()
                        ' The node text is trimmed, but taskNames keeps the untrimmed value that
                        ' the repeat check compares against.
                        FillTaskNode(ParentNode, Trim(rsTasks("TaskName").Value))
                        taskNames.Add(rsTasks("TaskName").Value)
                        If Err.Number <> 0 Then
                            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks-2")
                        End If
                    End If
                    rsTasks.MoveNext()
                Loop
            End If
            ' The recordset is closed only when the connection opened; the connection close below
            ' runs in every case.
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTasks)
            Else
                Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTasks)
            End If
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            Call Hyper_V_Suite_Common.mGlob.CloseConnection(conn)
        Else
            Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conn)
        End If

        ' Expanding the first top-level item shows the new task nodes.
        If tvwEnterprise.Items.Count > 0 Then
            tvwEnterprise.Items.Item(0).Expand()
        End If

        schTask = Nothing
        service = Nothing
    End Function

    ''' <summary>
    ''' Builds one task node: a horizontal StackPanel holding an icon at index 0 and the name
    ''' TextBlock at index 1, with Tag "Task". tvwEnterprise_SelectedItemChanged and SchedfrmOpen
    ''' both read the name from this layout, so changing the child order breaks them.
    ''' </summary>
    Private Sub FillTaskNode(ByVal parentItem As TreeViewItem, ByVal vhostName As String)
        Dim ntask As New TreeViewItem
        Dim sp As StackPanel
        Dim tbl As TextBlock = New TextBlock()
        sp = New StackPanel
        Dim img As Image
        Try
            sp = New StackPanel
            sp.Orientation = System.Windows.Controls.Orientation.Horizontal
            sp.HorizontalAlignment = HorizontalAlignment.Stretch
            sp.VerticalAlignment = VerticalAlignment.Stretch
            sp.Height = 20
            tbl = New TextBlock
            img = New Image()
            img.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
            img.Height = 15

            sp.Children.Add(img)
            ' Create a Title TextBlock and add it to the StackPanel
            tbl.Text = vhostName
            tbl.Margin = New Thickness(4, 0, 0, 0)
            tbl.HorizontalAlignment = HorizontalAlignment.Stretch
            tbl.VerticalAlignment = VerticalAlignment.Stretch
            sp.Children.Add(tbl)


            ntask = New TreeViewItem()
            ntask.Header = sp
            ntask.Tag = "Task"
            ntask.HorizontalContentAlignment = HorizontalAlignment.Stretch
            ntask.VerticalContentAlignment = VerticalAlignment.Stretch
            ntask.Margin = New Thickness(4)
            ' Add this Child TreeViewItem to the Parent TreeViewItem
            parentItem.Items.Add(ntask)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Collector", "FillTaskNode")
            ntask = Nothing
            tbl = Nothing
            sp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Passes the control's parent to the host, which handles closing the tab.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        mActions.CloseTab(Me.Parent)
    End Sub

    ''' <summary>
    ''' Opens the DataCollector dialog in Edit mode for mTaskName and reloads the detail counters if
    ''' the dialog marked the settings dirty. Does nothing until a task node has been selected.
    ''' </summary>
    Private Sub MonitorOp(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error GoTo EditTask_Error
        Dim ownerWindow As Object
        Dim collectorWindow As DataCollector
        Dim taskName As String

        If mTaskName <> "" Then
            taskName = mTaskName
        Else
            Exit Sub
        End If

        ' The shared settings object is reinitialised, then given the mode and task name that the
        ' dialog reads.
        mTaskSettings.Initialize()
        mTaskSettings.Mode = "Edit"
        mTaskSettings.TaskName = taskName
        ownerWindow = Nothing
        collectorWindow = New DataCollector
        collectorWindow.gTaskSettings = mTaskSettings
        ownerWindow = Window.GetWindow(Me)
        ' Owning the dialog by this control's window keeps it above that window, and ShowDialog
        ' blocks until it closes.
        collectorWindow.Owner = ownerWindow
        collectorWindow.ShowDialog()
        collectorWindow = Nothing
        If mTaskSettings.IsDirty Then
            If mTaskName <> "" Then
                LoadSelectedCounters(mTaskName)
            Else
                FillTaskList()
            End If
        End If
        Exit Sub

' Any error in the dialog sequence is logged here, and the handler returns without further UI
' changes.
EditTask_Error:
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmcollector", "cmdEditServ_Click")
    End Sub

    ''' <summary>
    ''' Reads the Export Format of taskName from tblScheduledReports in database dbName and writes
    ''' it into exportFormat through ByRef. tableRes is used in the table name only on the SQL path.
    ''' </summary>
    Private Function GetConfigDetails(ByRef taskName As String, ByRef dbName As String, ByRef exportFormat As String, ByVal tableRes As String) As Boolean
        Dim connOpened As Boolean
        Dim tmpObj As Object
        Dim conn = Nothing, rsFormat = Nothing
        connOpened = False
        Dim rsOpened As Boolean = False
        GetConfigDetails = Nothing

        ' Any BackEndDatabase other than 0 uses the Ex helpers here, unlike the methods that test
        ' for 1 explicitly.
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            connOpened = mGloblive.OpenConnection(conn, dbName)
        Else
            connOpened = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(conn, dbName)
        End If

        If connOpened Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                rsFormat = CreateObject("ADODB.Recordset")
                rsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsFormat, "Select [Export Format] from [tblScheduledReports] where taskname=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName), conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                rsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(conn, rsFormat, "Select [Export Format] from [" & ADConnectionManager.GetSQLTablesName & tableRes & "tblScheduledReports] where taskname=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            End If

            ' Only the current row, the first one returned, is read before the recordset is
            ' closed.
            If rsOpened Then
                exportFormat = rsFormat("Export Format").value
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call Hyper_V_Suite_Common.mGlob.CloseRecordset(rsFormat)
                Else
                    Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsFormat)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                Call Hyper_V_Suite_Common.mGlob.CloseConnection(conn)
            Else
                Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conn)
            End If
        End If
        tmpObj = Nothing
    End Function

    ''' <summary>
    ''' Asks for confirmation with No as the default button, then removes the task everywhere and
    ''' rebuilds the tree.
    ''' </summary>
    Private Sub DeleteTask(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strTemp As String = ""
        If Hyper_V_Suite_Common.mGlob.ISEmpty(mTaskName) = False Then
            If MsgBox("Are you sure you want to delete the task '" & mTaskName & "'?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Hyper_V_Suite_Common.mVariables.GStr_MsgCap) = MsgBoxResult.No Then
                Exit Sub
            End If
            DeleteTaskScheduler(mTaskName)
            Call FillTreeWithTasks()
            ' Selecting the root refreshes the list through SelectedItemChanged and does not touch
            ' mTaskName. The deleted name is therefore still there for the XML removal that
            ' follows.
            tvwEnterprise.Items.Item(0).IsSelected = True
            Hyper_V_Suite_Common.mGlob.RemoveFromTaskXML(Hyper_V_Suite_Common.mGlob.CurrentPath("MonitorSchedules.XML", True), mTaskName)
        End If
        ' Buttons follow the remaining tree nodes; with none left, Edit and Delete are disabled.
        If ParentNode.Items.Count = 0 Then
            Call Modifier(False)
        Else
            Call Modifier(True)
        End If
    End Sub

    ''' <summary>
    ''' Removes a task from Task Scheduler and passes its rows in eight schedule tables to Zap or
    ''' ZapSQLTable. It then clears the task's per-task data and drops its rows from schItem. On
    ''' Error Resume Next lets every step run even when an earlier one fails.
    ''' </summary>
    Private Sub DeleteTaskScheduler(ByRef taskName As String)
        On Error Resume Next
        Dim deletedTask As String = taskName
        Dim service, matches, rootFolder As Object
        Dim listPath As String
        Dim itm As Object
        Dim schGrid As GridView = flxSchDetails

        service = CreateObject("Schedule.Service")
        service.Connect()

        rootFolder = service.GetFolder("\")
        ' The second argument is the reserved flags value. An error here, such as a task already
        ' missing, is cleared so the database cleanup still runs.
        rootFolder.DeleteTask(taskName, 0)
        If Err.Number <> 0 Then
            Err.Clear()
        End If
        service = Nothing

        If ADConnectionManager.BackEndDatabase = 0 Then
            Hyper_V_Suite_Common.mGlob.Zap("tblScheduleMain", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.Zap("tblSchedules", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.Zap("tblScheduledReports", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.Zap("tblScheduleTaskDetails", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.Zap("tblHostsCredential", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.Zap("tblScanProfile", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            ' tblSelectedCounters filters on [Task Name] with a space, matching how
            ' LoadSelectedCounters queries it; the other tables use [TaskName].
            Hyper_V_Suite_Common.mGlob.Zap("tblSelectedCounters", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[Task Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.Zap("tblScheduleInterval", Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), "[TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
        Else
            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScheduleMain]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblSchedules]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScheduledReports]", ADConnectionManager.GetSQLDBName, "[TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScheduleTaskDetails]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblHostsCredential]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScanProfile]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblSelectedCounters]", ADConnectionManager.GetSQLDBName, "[Task Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MonitorInfotblScheduleInterval]", ADConnectionManager.GetSQLDBName, "[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
        End If

        ' Per-task collected data is a file named after the task on backend 0; for example, task
        ' Nightly gives Nightly_HyperVCollector.lst. On backend 1 it is eight SQL tables, each
        ' named from the prefix, the DataCollector resource name, the task name and a suffix such
        ' as _tblHostMonitorMemory.
        If ADConnectionManager.BackEndDatabase = 0 Then
            listPath = taskName & "_HyperVCollector.lst"
            Kill(Hyper_V_Suite_Common.mGlob.CurrentPath(listPath, True))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            Call Hyper_V_Suite_Common.mGlob.ZapTableSQL("[" & ADConnectionManager.GetSQLTablesName & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & taskName & "_tblHostMonitorMemory]", ADConnectionManager.GetSQLDBName)
            Call Hyper_V_Suite_Common.mGlob.ZapTableSQL("[" & ADConnectionManager.GetSQLTablesName & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & taskName & "_tblHostMonitorProcessor]", ADConnectionManager.GetSQLDBName)
            Call Hyper_V_Suite_Common.mGlob.ZapTableSQL("[" & ADConnectionManager.GetSQLTablesName & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & taskName & "_tblHostMonitorNetwork]", ADConnectionManager.GetSQLDBName)
            Call Hyper_V_Suite_Common.mGlob.ZapTableSQL("[" & ADConnectionManager.GetSQLTablesName & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & taskName & "_tblHostMonitorStorage]", ADConnectionManager.GetSQLDBName)

            Call Hyper_V_Suite_Common.mGlob.ZapTableSQL("[" & ADConnectionManager.GetSQLTablesName & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & taskName & "_tblVMMonitorMemory]", ADConnectionManager.GetSQLDBName)
            Call Hyper_V_Suite_Common.mGlob.ZapTableSQL("[" & ADConnectionManager.GetSQLTablesName & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & taskName & "_tblVMMonitorProcessor]", ADConnectionManager.GetSQLDBName)
            Call Hyper_V_Suite_Common.mGlob.ZapTableSQL("[" & ADConnectionManager.GetSQLTablesName & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & taskName & "_tblVMMonitorNetwork]", ADConnectionManager.GetSQLDBName)
            Call Hyper_V_Suite_Common.mGlob.ZapTableSQL("[" & ADConnectionManager.GetSQLTablesName & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & taskName & "_tblVMMonitorStorage]", ADConnectionManager.GetSQLDBName)
        End If

        ' The matching rows are collected first. Removing items from schItem while still
        ' enumerating it would throw, because the collection changed during enumeration. (A loop,
        ' not a lambda: a lambda cannot use locals of a method with On Error Resume Next.)
        matches = New List(Of Object)
        For Each item As Object In schItem
            If item.TaskName = deletedTask Then matches.Add(item)
        Next
        For Each itm In matches
            schItem.Remove(itm)
        Next
        schGrid = Nothing
        ' Edit and Delete are disabled once lstDisplay has no rows left.
        Call Modifier(IIf(lstDisplay.Items.Count = 0, False, True))
        service = Nothing
    End Sub

    ''' <summary>
    ''' Opens the export folder of the task named in the clicked element's Tag. The folder is the
    ''' stored export path with the task name appended.
    ''' </summary>
    Private Sub OpenExportFolder_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim exportPath As String
        Dim taskName As String = e.Source.Tag
        exportPath = GetExportPath(taskName)
        ' An empty or missing path does nothing. A separator is inserted only when needed, so
        ' C:\Exports and C:\Exports\ both give C:\Exports\Nightly for task Nightly.
        If Len(Trim(exportPath)) > 0 Then
            If Right(exportPath, 1) <> "\" Then
                exportPath = exportPath & "\" & taskName
            Else
                exportPath &= taskName
            End If
            OpenExportFolder(exportPath)
        End If
    End Sub

    Private Sub OpenExportFolder(ByRef folderPath As String)
        On Error GoTo OpenExportFolder_Error
        ' Dir returns an empty string when no directory, hidden or not, matches the path, and the
        ' message then suggests the task has not run yet.
        If Len(Dir(folderPath, FileAttribute.Hidden Or FileAttribute.Directory)) = 0 Then
            MsgBox("Unable to locate the export directory:" & vbCrLf & folderPath & vbCrLf & "The task may not have run yet.", MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            Exit Sub
        End If
        Process.Start(folderPath)
        Exit Sub

' Errors from Dir or Process.Start, such as an unreachable path, are logged and reported as an
' unavailable location.
OpenExportFolder_Error:
        Dim errNumber As Integer = Err.Number
        Dim errDescription As String = Err.Description
        Hyper_V_Suite_Common.mGlob.WriteToLog(errNumber, errDescription, "frmSchedule", "OpenExportFolder")
        MsgBox("The export folder " & Hyper_V_Suite_Common.mGlob.Quotes(folderPath) & " refers to a location that is unavailable.", MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
    End Sub

    ''' <summary>
    ''' Returns the first Export Path stored for taskName in tblScheduledReports. It returns Nothing
    ''' when the connection fails, when no row matches, or when BackEndDatabase is neither 0 nor 1.
    ''' </summary>
    Private Function GetExportPath(ByRef taskName As String) As String
        Dim connOpened As Boolean
        Dim exportPath As String
        Dim conn As Object = Nothing
        Dim rsPath As Object = Nothing
        connOpened = False
        Dim rsOpened As Boolean = False
        exportPath = Nothing
        Dim tableRes As String = String.Empty
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            connOpened = mGloblive.OpenConnection(conn, mGlob.GObj_Monitor_DataHandler.DbName("MonitorSchedule"))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            connOpened = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(conn, mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))
            tableRes = mGlob.GObj_Monitor_DataHandler.GetTableResName("MonitorSchedule")
        End If
        If connOpened Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                rsPath = CreateObject("ADODB.Recordset")
                rsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsPath, "Select distinct [Export Path] from tblScheduledReports Where TaskName = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName), conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                rsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(conn, rsPath, "Select distinct [Export Path] from [" & ADConnectionManager.GetSQLTablesName & tableRes & "tblScheduledReports] Where TaskName = " & Hyper_V_Suite_Common.mGlob.Quotes(taskName))
            End If
            If rsOpened Then
                If Not rsPath.EOF Then
                    exportPath = rsPath("Export Path").value
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call Hyper_V_Suite_Common.mGlob.CloseRecordset(rsPath)
                Else
                    Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsPath)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call Hyper_V_Suite_Common.mGlob.CloseConnection(conn)
            Else
                Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conn)
            End If
        End If
        Return exportPath
    End Function

    ''' <summary>
    ''' Sets Edit and Delete to the same value. Callers pass whether the list or tree still has
    ''' entries after every reload or delete.
    ''' </summary>
    Private Sub Modifier(Optional ByVal IsEnable As Boolean = True)
        btnEdit.IsEnabled = IsEnable
        btnDelete.IsEnabled = IsEnable
    End Sub

    ''' <summary>
    ''' Runs the same confirmation, delete, tree rebuild and XML removal sequence as DeleteTask.
    ''' </summary>
    Private Sub DeleteTask1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strTemp As String = ""
        If Hyper_V_Suite_Common.mGlob.ISEmpty(mTaskName) = False Then
            If MsgBox("Are you sure you want to delete the task '" & mTaskName & "'?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Hyper_V_Suite_Common.mVariables.GStr_MsgCap) = MsgBoxResult.No Then
                Exit Sub
            End If
            DeleteTaskScheduler(mTaskName)
            Call FillTreeWithTasks()
            tvwEnterprise.Items.Item(0).IsSelected = True
            Hyper_V_Suite_Common.mGlob.RemoveFromTaskXML(Hyper_V_Suite_Common.mGlob.CurrentPath("MonitorSchedules.XML", True), mTaskName)
        End If
        If ParentNode.Items.Count = 0 Then
            Call Modifier(False)
        Else
            Call Modifier(True)
        End If

    End Sub

    ''' <summary>
    ''' Same edit flow as MonitorOp, except that btnEdit is disabled while the modal dialog is open
    ''' and re-enabled after the reload.
    ''' </summary>
    Private Sub EditTask_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        On Error GoTo EditTask_Error
        Dim ownerWindow As Object
        Dim collectorWindow As DataCollector
        Dim taskName As String

        If mTaskName <> "" Then
            taskName = mTaskName
        Else
            Exit Sub
        End If

        btnEdit.IsEnabled = False
        mTaskSettings.Initialize()
        mTaskSettings.Mode = "Edit"
        mTaskSettings.TaskName = taskName
        ownerWindow = Nothing
        collectorWindow = New DataCollector
        collectorWindow.gTaskSettings = mTaskSettings
        ownerWindow = Window.GetWindow(Me)
        collectorWindow.Owner = ownerWindow
        collectorWindow.ShowDialog()
        collectorWindow = Nothing
        If mTaskSettings.IsDirty Then
            If mTaskName <> "" Then
                LoadSelectedCounters(mTaskName)
            Else
                FillTaskList()
            End If
        End If
        btnEdit.IsEnabled = True
        Exit Sub

EditTask_Error:
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmcollector", "cmdEditServ_Click")
    End Sub

    ''' <summary>
    ''' Handles a task hyperlink whose Tag holds the task name. It selects the tree node whose
    ''' header TextBlock (child 1, as built by FillTaskNode) matches that name, ignoring case. The
    ''' selection raises SelectedItemChanged, which shows that task's details.
    ''' </summary>
    Private Sub SchedfrmOpen(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim rootItem As TreeViewItem
        Dim link As Hyperlink
        Dim linkTask As String
        Dim stackp As StackPanel
        Dim taskItem As Object
        Dim t As TextBlock
        Dim exc As Exception
        Try
            link = sender
            linkTask = link.Tag
            rootItem = tvwEnterprise.Items.Item(0)
            ' Every match is selected in turn, so when names differ only in case the last one
            ' stays selected.
            For Each taskItem In rootItem.Items
                stackp = taskItem.Header
                t = stackp.Children(1)
                If String.Equals(linkTask, t.Text, StringComparison.InvariantCultureIgnoreCase) = True Then
                    taskItem.IsSelected = True
                End If
            Next
        Catch ex As Exception
            exc = ex
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, exc.Message, "CollectorTask", "TaskDetails_Click")
        End Try
    End Sub

    Private Sub SchedfrmLoad(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
    End Sub

    ''' <summary>
    ''' Highlights the chosen row by setting ForeColor to White on every schItem row with the same
    ''' task name, ignoring case, and to Blue on all the others.
    ''' </summary>
    Private Sub lstDisplay_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim task As CollectorItem
        Dim j As CollectorItem
        Try
            ' SelectionChanged also bubbles up from selectors nested inside the list, so only
            ' events raised by lstDisplay itself are handled.
            If String.Equals(e.OriginalSource.Name.ToString, "lstDisplay", StringComparison.InvariantCultureIgnoreCase) = True Then
                task = lstDisplay.SelectedItem
                For Each j In Me.schItem
                    If String.Equals(j.TaskName, task.TaskName, StringComparison.InvariantCultureIgnoreCase) = True Then
                        j.ForeColor = Brushes.White
                    Else
                        j.ForeColor = Brushes.Blue
                    End If
                Next
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Collector", "FillTaskNode")
        End Try
    End Sub
End Class
