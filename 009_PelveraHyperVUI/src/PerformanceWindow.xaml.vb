Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Data.SqlClient
Imports System.Reflection

Imports Pelvera.Windows.Application.UI

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Controls


Partial Public Class PerformanceWindow

    'Representates the name of the module
    Public Const MODULE_NAME As String = "Performance Reports -Window"
    ''' <summary>
    ''' Declared WithEvents so that objStatusUpdater_ProcessStart runs when ToggleFrames calls
    ''' StartProcess. The process names passed there ("HostCounters", "VMCounters") must match the
    ''' Select Case labels in that handler, or no counters are loaded.
    ''' </summary>
    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Task names that CreateTask found both in the schedule table and in the Task Scheduler root
    ''' folder. The window's load handler passes this list to LoadTaskHostsAndVMs. A name is added
    ''' only if the list does not already hold it.
    ''' </summary>
    Public lstTask As New List(Of String)()
    ''' <summary>
    ''' Upper bound for CurStep when Next is pressed; btn_NextClick only advances while CurStep is
    ''' below this value.
    ''' </summary>
    Dim MaxSteps As Int16 = 3
    ''' <summary>
    ''' Current page of the wizard, starting at 1 when the window loads. SetInstructionText,
    ''' SetInstructionDescription and ToggleFrames all branch on it. ToggleFrames lowers it again
    ''' when a page fails validation, so the step and the visible tab stay in step.
    ''' </summary>
    Dim CurStep As Int16
    ''' <summary>
    ''' HostAttribute and VMAttribute are set together by ValidateControls so that at most one is
    ''' True. They decide which selection list is checked and loaded, which counter loader runs,
    ''' which list SetdateRangeValue walks, and the value of blnFromVM at Finish. Both are False
    ''' until a radio button is checked.
    ''' </summary>
    Dim HostAttribute As Boolean
    Dim VMAttribute As Boolean
    ''' <summary>
    ''' Set by the caller before the window is shown. When True, the load handler ticks the radio
    ''' button that matches blnFromVM, and step 2 puts PstartTime, PEndTime and ReportType back into
    ''' the controls.
    ''' </summary>
    Public IS_EDIT As Boolean
    ''' <summary>
    ''' Set to True by the Cancel button and to False by Finish. Closing with Escape does not change
    ''' it.
    ''' </summary>
    Public IsDialogCancelled As Boolean
    ''' <summary>
    ''' GHostList and GVMList are the lists that Host_Checked and VM_Checked search by name. Each
    ''' match is copied into lstHost or lstVM with its host and task names.
    ''' </summary>
    Dim GHostList As New List(Of PerformanceCollection)
    Dim GVMList As New List(Of PerformanceCollection)
    ''' <summary>
    ''' Current selection for each mode. One entry per host (or VM) and task pair, so the same name
    ''' can appear more than once when several tasks cover it. GetHostCounters, GetVMCounters,
    ''' SetdateRangeValue and DateRange_Click walk these lists.
    ''' </summary>
    Public lstHost As New List(Of PerformanceCollection)
    Public lstVM As New List(Of PerformanceCollection)
    ''' <summary>
    ''' Host memory counters, keyed by counter name, with the counter category as the value.
    ''' LoadHostPerformanceCounters keeps the first category it sees for a name. GetHostCounters
    ''' replaces this field with an empty dictionary before each load.
    ''' </summary>
    Dim dicHostCounter As New Dictionary(Of String, String)
    ''' <summary>
    ''' Host processor counters, kept as whole objects rather than in a dictionary. This lets one
    ''' counter name appear under several categories; a counter is treated as a duplicate only when
    ''' both its name and its category match.
    ''' </summary>
    Dim lstHostLoad As New List(Of CounterCategoryClass)
    Dim dicHostNetwork As New Dictionary(Of String, String)
    Dim dicHostStorage As New Dictionary(Of String, String)
    ''' <summary>
    ''' The VM dictionaries map counter name to counter category for memory, network, processor,
    ''' storage and summary counters. GetVMCounters replaces each of them before a load, and
    ''' LoadVMPerformanceCounters merges every selected VM into them.
    ''' </summary>
    Dim dicVMMemoryProperty As New Dictionary(Of String, String)
    Dim dicVMNetworkValues As New Dictionary(Of String, String)
    Dim dicVMProcessorProperty As New Dictionary(Of String, String)
    Dim dicVMStorageValues As New Dictionary(Of String, String)
    Dim dicVMSummaryValues As New Dictionary(Of String, String)
    ''' <summary>
    ''' The category lists hold distinct counter categories in the order they were first seen. The
    ''' combo-box fillers walk them to group counters under one bold header per category.
    ''' </summary>
    Dim lstHostMemoryCounters As New List(Of String)
    Dim lstHostProcessorCounters As New List(Of String)
    Dim lstHostNetworkCounters As New List(Of String)
    Dim lstHsotStorageCounters As New List(Of String)
    Dim lstVMMemoryCounters As New List(Of String)
    Dim lstVMProcessorCounters As New List(Of String)
    Dim lstVMNetworkCounters As New List(Of String)
    Dim lstVMStorageCounters As New List(Of String)
    Dim lstVMSummaryCounters As New List(Of String)
    Dim lstCounterNames As New List(Of String)
    ''' <summary>
    ''' Report categories enabled for the selected tasks, gathered by GetHostCounters and
    ''' GetVMCounters without duplicates. The combo-box fillers only render a category when its
    ''' exact name appears here.
    ''' </summary>
    Dim lstReports As New List(Of String)
    ''' <summary>
    ''' ReportType, PstartTime and PEndTime are written by Finish from the report-type combo and the
    ''' two date pickers. In edit mode, step 2 copies the caller's values back into those controls.
    ''' </summary>
    Public ReportType As String
    Public PstartTime As Date
    Public PEndTime As Date
    ''' <summary>
    ''' In edit mode it tells the load handler which radio button to tick. At Finish it is set from
    ''' the current mode and is left unchanged when neither mode flag is set.
    ''' </summary>
    Public blnFromVM As Boolean
    ''' <summary>
    ''' Maps a chosen counter name to its report category. It stays Nothing until the first
    ''' selection or checkbox event. cboCounters_SelectionChanged replaces it with a new dictionary
    ''' on every change, so the combo path leaves at most one entry.
    ''' </summary>
    Public SelectedCounter As Dictionary(Of String, String)
    ''' <summary>
    ''' On the combo path it maps the report category to the counter name. The checkbox handlers
    ''' instead map the category to the first part of the checkbox Tag.
    ''' </summary>
    Public SelectedReport As New Dictionary(Of String, String)
    ''' <summary>
    ''' First part of the selected combo item's Tag, which is the counter category. Only set in host
    ''' mode.
    ''' </summary>
    Public SelectedCounterCategory As String
    Dim IsMemoryDelegateFetched As Boolean = False

    ''' <summary>
    ''' Fills lstTask with the scheduled task names that still exist in Task Scheduler and removes
    ''' schedule rows for names that do not. It returns False only when connecting to Task Scheduler
    ''' or opening its root folder raises an error. Database failures leave the list short but still
    ''' return True.
    ''' </summary>
    Private Function CreateTask() As Boolean
        ' With On Error Resume Next, a failing statement is skipped and Err is set instead of an
        ' exception being thrown. The explicit Err.Number tests and the Err.Clear calls below are
        ' the only error handling in this function.
        On Error Resume Next
        Dim MonitorConnection As Object = Nothing
        Dim TaskRecordset As Object = Nothing
        Dim blnMonitorOpen As Boolean = False
        Dim blnTaskRecordset As Boolean = False
        Dim tsTask
        Dim tsFolder
        Dim tsTaskItem
        Dim lstTasks As New List(Of String)

        Dim p As Integer
        Dim strResName As String = String.Empty

        CreateTask = True
        ' Clears any error left over from earlier code, so that the test after GetFolder only
        ' reflects the three Task Scheduler calls.
        Err.Clear()


        ' Binds late to the Task Scheduler COM service. Calling Connect with no arguments targets
        ' the local computer.
        tsTask = CreateObject("Schedule.Service") ' Access Task Scheduler

        tsTask.Connect()

        ' Only the root folder is searched. A task registered in a subfolder fails the GetTask
        ' lookup below and is treated as missing.
        tsFolder = tsTask.GetFolder("\")
        ' Any error from creating, connecting to or opening the scheduler returns False. The load
        ' handler then shows a message and stops before loading hosts.
        If Err.Number Then
            mGlob.LockWindowUpdate(0)
            CreateTask = False
            WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks1")
            Exit Function
        End If

        ' Chooses the backend. If it is neither Access nor SQL, both open flags stay False,
        ' nothing is read, and only the connection close at the end runs.
        If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

            MonitorConnection = CreateObject("ADODB.Connection")

            TaskRecordset = CreateObject("ADODB.Recordset")

            ' For Access, the schedule data is a database file opened through ADO. The recordset
            ' uses a client-side dynamic cursor.
            blnMonitorOpen = mGloblive.OpenConnection(MonitorConnection, mGlob.GObj_Monitor_DataHandler.DbName("MonitorSchedule"))

            blnTaskRecordset = OpenRecordSet(TaskRecordset, "Select * From tblScheduleMain", MonitorConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)

        ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

            ' For SQL, the table name is built from the table prefix, the resource segment
            ' returned by GetTableResName, and tblScheduleMain, all inside one pair of brackets.
            blnMonitorOpen = OpenDBConnectionEx(MonitorConnection, mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))

            strResName = mGlob.GObj_Monitor_DataHandler.GetTableResName("MonitorSchedule")

            ' Get the Tasks 
            blnTaskRecordset = OpenRecordsetEx(MonitorConnection, TaskRecordset, "Select * From [" & _
                    ADConnectionManager.GetSQLTablesName() & strResName & "tblScheduleMain]")
        End If

        p = 0


        If blnMonitorOpen Then


            If blnTaskRecordset Then

                ' Walks every schedule row once. lstTasks is local and records each name processed
                ' in this call.
                Do While Not TaskRecordset.EOF

                    ' Reading stops at the first name already processed. For example, with rows A,
                    ' B, A, C, row C is never looked at or cleaned up.
                    If lstTasks.Contains(CStr(TaskRecordset("TaskName").Value)) Then

                        Exit Do

                    End If

                    ' Clears Err right before GetTask so that the following test only reflects
                    ' whether that task could be found.
                    Err.Clear()

                    tsTaskItem = tsFolder.GetTask("\" & TaskRecordset("TaskName").Value)

                    ' An error here means Task Scheduler could not return the task. All rows with
                    ' that task name are then deleted from the four schedule tables. For Access
                    ' this is the ScheduleMonitor.lst file; for SQL it is the tables with the
                    ' MonitorInfo segment in the configured database.
                    If Err.Number Then

                        If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                            Zap("tblScheduleMain", CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Quotes(TaskRecordset("TaskName")))

                            Zap("tblScheduleReports", CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Quotes(TaskRecordset("TaskName")))

                            Zap("tblSchedules", CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Quotes(TaskRecordset("TaskName").Value))

                            Zap("tblScheduleTaskDetails", CurrentPath("ScheduleMonitor.lst", True), "[TaskName]=" & Quotes(TaskRecordset("TaskName").Value))
                        ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MonitorInfo" _
                            & "tblScheduleMain]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(TaskRecordset("TaskName")))

                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MonitorInfo" _
                            & "tblScheduleReports]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(TaskRecordset("TaskName")))

                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MonitorInfo" _
                                & "tblSchedules]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(TaskRecordset("TaskName").Value))

                            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MonitorInfo" _
                                & "tblScheduleTaskDetails]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(TaskRecordset("TaskName").Value))
                        End If

                    Else
                        ' The task exists. Err is cleared so that the later test only reports
                        ' errors from adding the name.
                        Err.Clear()


                        ' The public list is checked against the trimmed name, while the local
                        ' list records every processed name, which is what the duplicate stop
                        ' above relies on.
                        If Not lstTask.Contains(Trim(TaskRecordset("TaskName").Value)) Then

                            lstTask.Add(TaskRecordset("TaskName").Value)

                        End If


                        lstTasks.Add(TaskRecordset("TaskName").Value)

                        ' Logs any error raised while the name was being added to the two lists.
                        ' The row is still skipped past with MoveNext.
                        If Err.Number Then

                            WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks-2")

                        End If

                    End If
                    TaskRecordset.MoveNext()

                Loop
            End If


            ' The recordset is closed only when the connection opened. The connection close below
            ' runs in every case.
            If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then
                CloseRecordset(TaskRecordset, True)
            Else
                CloseRecordsetEx(TaskRecordset)
            End If

        End If

        If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then
            CloseConnection(MonitorConnection)
        Else
            CloseDBConnectionEx(MonitorConnection)
        End If

        ' Releases the COM references to the task item and the scheduler service.
        tsTaskItem = Nothing
        tsTask = Nothing

    End Function

    ''' <summary>
    ''' For each host key, builds a tree header made of a computer icon and the host name, tags it
    ''' "HOST", and calls FillVMIntoTreeview with the VM map for that host. Nothing is built when
    ''' the VM map (obj) is empty.
    ''' </summary>
    Private Sub FillHostIntoTreeview(a As TreeViewItem, HostName As Dictionary(Of String, String), Taskname As String, obj As Dictionary(Of String, String))

        Dim chkboxC As CheckBox = Nothing
        Dim i As Integer
        Dim tvipromote As TreeViewItem = Nothing
        Dim tviExpand As TreeViewItem = Nothing
        Dim stpHost As New StackPanel
        Dim ButtonText As New TextBlock
        Dim tvItem As TreeViewItem = Nothing
        Dim action As String
        Dim objaction As String
        Dim img As Image

        Try
            If obj.Count > 0 Then

                For Each action In HostName.Keys

                    objaction = ""
                    ' The dictionary value for the host is read into objaction. Only the key is
                    ' shown in the header.
                    HostName.TryGetValue(action, objaction)
                    stpHost = New StackPanel
                    stpHost.Orientation = Orientation.Horizontal
                    ButtonText = New TextBlock
                    chkboxC = New CheckBox

                    img = New Image
                    ' The icon is loaded as a relative resource URI, so the image must be part of
                    ' the application's resources at that path.
                    img.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                    img.Height = 15
                    stpHost.Children.Add(img)

                    ButtonText.Text = action

                    ' The TextBlock's Tag carries the task name, so code that inspects the header
                    ' can tell which task the host belongs to.
                    ButtonText.Tag = Taskname

                    ButtonText.Margin = New Thickness(4, 0, 0, 0)

                    stpHost.Children.Add(ButtonText)

                    tvipromote = New TreeViewItem
                    tviExpand = New TreeViewItem

                    ' A single empty child item makes WPF draw the expand arrow before any real
                    ' children exist.
                    If obj.Count > 0 Then
                        tvipromote.Items.Add(tviExpand)
                    End If

                    tvipromote.Header = stpHost

                    tvipromote.Tag = "HOST"
                    tvipromote.Margin = New Thickness(4)

                    ' Called once per host key. The host name goes in as the HostName argument
                    ' that FillVMIntoTreeview puts into each checkbox Tag.
                    FillVMIntoTreeview(tvItem, obj, Taskname, action)


                    i = i + 1

                Next

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor", "FillHostIntoTreeview")
        End Try

    End Sub

    ''' <summary>
    ''' Clears the target item's children and adds one child per VM key. Each child holds a checkbox
    ''' whose Content is the VM name and whose Tag is "host | task". Its Checked and Unchecked
    ''' events update lstVM through VM_Checked and VM_Unchecked.
    ''' </summary>
    Private Sub FillVMIntoTreeview(a As TreeViewItem, VM As Dictionary(Of String, String), Taskname As String, HostName As String)
        Dim tvitar As TreeViewItem = Nothing
        Dim tvMain As TreeViewItem = Nothing
        Dim stpHost As New StackPanel
        Dim btngene As New TextBlock
        Dim chkbox As CheckBox = Nothing
        Dim actionTwo As String

        Try
            a.Items.Clear()

            For Each actionTwo In VM.Keys

                ' When no host name was passed, it is taken from the value of the first VM key.
                ' Because HostName then stays filled, later keys reuse it. With VM = {vm1: h1,
                ' vm2: h2}, both checkboxes are tagged "h1 | task".
                If ISEmpty(HostName) Then
                    VM.TryGetValue(actionTwo, HostName)
                End If

                stpHost = New StackPanel
                stpHost.Orientation = Orientation.Horizontal
                btngene = New TextBlock
                chkbox = New CheckBox

                ' The handlers are attached to each new checkbox. Refilling the tree creates new
                ' checkboxes rather than reusing the old ones.
                AddHandler chkbox.Checked, AddressOf VM_Checked

                AddHandler chkbox.Unchecked, AddressOf VM_Unchecked

                chkbox.Content = actionTwo

                chkbox.Margin = New Thickness(5, 0, 0, 0)


                ' The separator includes spaces, so splitting this Tag on "|" leaves a trailing
                ' space on the host part and a leading space on the task part.
                chkbox.Tag = HostName & " | " & Taskname

                stpHost.Children.Add(chkbox)

                tvitar = New TreeViewItem
                tvMain = New TreeViewItem
                tvitar.Header = stpHost
                tvitar.Tag = "VM"
                tvitar.Margin = New Thickness(4)

                a.Items.Add(tvitar)

            Next

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor", "FillHostIntoTreeview")
        End Try
    End Sub

    ''' <summary>
    ''' The order matters. CreateTask must succeed before any host or VM is loaded. The
    ''' PerformanceReports database or tables are checked before SetdateRangeValue later writes to
    ''' tblPerformanceDateTime. Then CurStep is set before the header texts are chosen.
    ''' </summary>
    Private Sub PerformanceWindow_Loaded(sender As Object, e As RoutedEventArgs)

        ' If the task list cannot be built, a message naming the local computer is shown and the
        ' window stays on an unprepared step 1.
        If Not CreateTask() Then
            MsgBox("Unable to load Data Collector Tasks for '" & Environ("COMPUTERNAME") & "'", MsgBoxStyle.Information, GStr_MsgCap)
            Exit Sub
        End If

        ' Passes the task names found above, so only tasks that exist in Task Scheduler can supply
        ' hosts and VMs.
        LoadTaskHostsAndVMs(lstTask)

        If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then
            mGlob.GObj_Monitor_DataHandler.CheckDb("PerformanceReports")
        Else
            mGlob.GObj_Monitor_DataHandler.CheckSQLDBTables("PerformanceReports")
        End If

        CurStep = 1

        ' Applies whichever radio button is already checked. In edit mode, ticking a radio button
        ' below raises Checked, which runs ValidateControls again through VMHost_Rdo.
        ValidateControls()

        If IS_EDIT Then
            If blnFromVM Then
                rdoVM.IsChecked = True
            Else
                rdoHost.IsChecked = True
            End If
        End If

        SetInstructionText()

        SetInstructionDescription()

    End Sub

    ''' <summary>
    ''' Turns the radio buttons into the mode: it enables the matching combo box, disables the
    ''' other, sets the mode flags and relabels the counter list. If neither radio is checked, the
    ''' flags keep their previous values.
    ''' </summary>
    Private Sub ValidateControls()

        Try

            If rdoHost.IsChecked.GetValueOrDefault Then

                cboHost.IsEnabled = True
                cboVM.IsEnabled = False
                HostAttribute = True
                VMAttribute = False
                lblCounter.Content = "Available Host Counters :"

            ElseIf rdoVM.IsChecked.GetValueOrDefault Then

                lblCounter.Content = "Available VM Counters :"
                cboHost.IsEnabled = False
                cboVM.IsEnabled = True
                VMAttribute = True
                HostAttribute = False

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ValidateControls")
        End Try

    End Sub

    ''' <summary>
    ''' The button's label doubles as wizard state. When it reads "_Finish", the click validates and
    ''' closes; otherwise it moves one step forward. ToggleFrames sets the label to "_Finish" on the
    ''' second tab, so Finish is reached from step 2.
    ''' </summary>
    Private Sub btn_NextClick(sender As Object, e As RoutedEventArgs) Handles btnNext.Click

        Try


            If btnNext.Content = "_Finish" Then

                ' The values are copied before validation, so they stay in the public fields even
                ' when the selection check below stops the Finish.
                Me.PstartTime = dtpStartTime.Value
                Me.PEndTime = dtpEndTime.Value
                ' Content is read late-bound from the selected report-type item. If nothing is
                ' selected, the exception is logged by the Catch and the window stays open.
                Me.ReportType = cboReportType.SelectedItem.Content.ToString

                ' Finish needs at least one selected counter; SelectedCounter is Nothing until the
                ' first selection and empty after a deselect.
                If IsNothing(SelectedCounter) Then
                    MessageBox.Show("Select atleast one counter", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                Else
                    If SelectedCounter.Count = 0 Then
                        MessageBox.Show("Select atleast one counter", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
                        Exit Sub
                    End If

                End If


                If HostAttribute = True Then
                    blnFromVM = False
                ElseIf VMAttribute = True Then
                    blnFromVM = True
                End If

                Me.IsDialogCancelled = False
                Me.Close()


            Else

                ' CurStep is raised before ToggleFrames runs, because ToggleFrames decides which
                ' tab to show from CurStep and lowers it again when validation fails.
                If CurStep < MaxSteps Then

                    CurStep = CurStep + 1
                    ToggleFrames()
                End If


            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btn_NextClick")
        End Try

    End Sub

    ''' <summary>
    ''' Shows the tab for CurStep after checking that the previous choices are complete, then resets
    ''' the Back and Next buttons and the header texts. On a failed check it shows a message and
    ''' lowers CurStep, so the tab stays where it was.
    ''' </summary>
    Private Sub ToggleFrames()
        Dim stpselected As New List(Of String)
        Dim TotalSelection As Boolean = False


        Try

            'First Step>
            If CurStep = 1 Then

                ' Step 1 needs no validation; it just goes back to the selection tab.
                TabPerformance.SelectedIndex = 0

            ElseIf CurStep = 2 Then

                If HostAttribute Then


                    ' Step 2 needs a non-empty selection for the current mode before counters can
                    ' be loaded. The named process runs GetHostCounters or GetVMCounters through
                    ' the ProcessStart handler.
                    If lstHost.Count > 0 Then
                        objStatusUpdater.StartProcess(Nothing, "HostCounters", Nothing)
                    Else
                        MessageBox.Show("Please select at least one Host", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
                        CurStep = CurStep - 1
                        Exit Sub
                    End If

                ElseIf VMAttribute Then

                    If lstVM.Count > 0 Then
                        objStatusUpdater.StartProcess(Nothing, "VMCounters", Nothing)
                    Else
                        MessageBox.Show("Please select at least one VM", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
                        CurStep = CurStep - 1


                        Exit Sub

                    End If

                End If


                ' In edit mode the caller's saved start time, end time and report type are put
                ' back into the controls before the counter tab is shown.
                If IS_EDIT Then

                    dtpStartTime.Value = PstartTime
                    dtpEndTime.Value = PEndTime

                    ' Finds the report-type items whose Content equals ReportType. If several
                    ' match, the loop leaves the last one selected; if none match, the selection
                    ' is unchanged.
                    Dim resultItems As Object = From tvc As Object In cboReportType.Items _
                                          Where tvc.Content = ReportType _
                                          Select tvc

                    For Each selresult As Object In resultItems

                        cboReportType.SelectedItem = selresult

                    Next

                    ' Clears the selection carried in from edit mode, so the user must pick the
                    ' counter again before Finish accepts it.
                    If SelectedCounter.Count > 0 Then
                        SelectedCounter.Clear()
                    End If

                Else

                    ' For a new report, the date labels stay hidden until a counter is picked.
                    ' cboCounters_SelectionChanged shows them after it computes the range.
                    lblAvailableDate.Visibility = System.Windows.Visibility.Collapsed
                    lblDate.Visibility = System.Windows.Visibility.Collapsed

                    ' A new report starts from the current moment minus one day. Report type index
                    ' 2 selects the third entry of cboReportType.
                    dtpStartTime.Value = Date.Now.AddDays(-1)

                    cboReportType.SelectedIndex = 2

                End If

                TabPerformance.SelectedIndex = 1




            ElseIf CurStep = 3 Then


                ' Step 3 selects the third report type again and accepts exactly one counter; zero
                ' or more than one lowers CurStep and stays on the current tab.
                cboReportType.SelectedIndex = 2


                If IsNothing(SelectedCounter) Then
                    MessageBox.Show("Select atleast one counter", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    CurStep = CurStep - 1
                    Exit Sub
                Else
                    If SelectedCounter.Count = 0 Then
                        MessageBox.Show("Select atleast one counter", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        CurStep = CurStep - 1
                        Exit Sub
                    Else
                        If SelectedCounter.Count > 1 Then
                            MessageBox.Show("Select atleast one counter", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            CurStep = CurStep - 1
                            Exit Sub
                        End If
                    End If

                End If

                TabPerformance.SelectedIndex = 2

            End If

            ' The button states come from the tab shown, not from CurStep. Back is enabled on any
            ' tab after the first, and Next reads "_Finish" only on the second tab.
            If TabPerformance.SelectedIndex > 0 Then

                btnBack.IsEnabled = True

            End If

            If TabPerformance.SelectedIndex = 1 Then

                btnNext.Content = "_Finish"

            Else

                btnNext.Content = "_Next"

            End If

            If TabPerformance.SelectedIndex = 0 Then

                btnBack.IsEnabled = False

            End If

            SetInstructionText()

            SetInstructionDescription()

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ToggleFrames")
        End Try

    End Sub

    ''' <summary>
    ''' Sets the header label from CurStep. Steps 1 and 2 say "of 2", which matches Finish appearing
    ''' on the second tab. A value outside 1 to 5 leaves the header unchanged.
    ''' </summary>
    Private Sub SetInstructionText()

        If CurStep = 1 Then

            lblHeader.Content = "Step 1 of 2: Host/VMs Selection"

        ElseIf CurStep = 2 Then

            lblHeader.Content = "Step 2 of 2: Performance Counter Selection"


        ElseIf CurStep = 3 Then

            lblHeader.Content = "Step 3 of 3: Date Range and Report Type Selection"


        ElseIf CurStep = 4 Then

            lblHeader.Content = "Step 4 of 4: Summary"

        ElseIf CurStep = 5 Then

            lblHeader.Content = "Step 5 of 5: Summary"

        End If


    End Sub

    ''' <summary>
    ''' Sets the explanatory text under the header from CurStep, in the same way as
    ''' SetInstructionText. Any other step value leaves the text unchanged.
    ''' </summary>
    Private Sub SetInstructionDescription()

        If CurStep = 1 Then

            lblheaderdescription.Text = "Select Hosts or VMs to generate the performance report. Only those Hosts and VMs for which performance data has been collected will be displayed here."

        ElseIf CurStep = 2 Then

            lblheaderdescription.Text = "Select a counter for which you want to analyze performance and specify a date range. Select the type of summarization you would like to use when aggregating multiple data points."

        ElseIf CurStep = 3 Then

            lblheaderdescription.Text = " Select a date range to view the performance analysis for the selected counter and specify the summarize type."

        ElseIf CurStep = 4 Then

            lblheaderdescription.Text = " Click Finish to save the task details. "

        ElseIf CurStep = 5 Then

            lblheaderdescription.Text = " Click Finish to save the task details."

        End If


    End Sub

    Private Sub btn_CancelClick(sender As Object, e As RoutedEventArgs)

        ' Marks the dialog as cancelled before closing, so the caller can tell Cancel from Finish.
        Me.IsDialogCancelled = True
        Me.Close()


    End Sub

    Private Sub btn_BackClick(sender As Object, e As RoutedEventArgs)


        ' CurStep is lowered before ToggleFrames runs, which also re-enables Next with the "_Next"
        ' label when returning to the first tab. Moving back to step 2 repeats that step's
        ' validation and starts the counter load again.
        CurStep = CurStep - 1

        If CurStep = 1 Then

            btnBack.IsEnabled = False

        End If


        ToggleFrames()


    End Sub

    'Loads the available host counters.

    Private Sub LoadHostPerformanceCounters(HostName As String, TaskName As String)

        ' Asks the database for this host and task's counters in four fixed report categories and
        ' merges them into the shared host maps and category lists. Nothing is cleared here, so
        ' calls for several hosts build up a union; GetHostCounters resets the shared fields
        ' first.
        Dim StrBasecategory As New List(Of String)
        Try

            StrBasecategory.Add("Host Memory")

            StrBasecategory.Add("Host Processor")

            StrBasecategory.Add("Host Network")

            StrBasecategory.Add("Host Storage")

            Dim memCategoryList As List(Of CounterCategoryClass)

            For Each str As String In StrBasecategory

                memCategoryList = New List(Of CounterCategoryClass)

                ' The database argument is the ScheduleMonitor.lst path for Access or the schedule
                ' database name for SQL. IIf is an ordinary function in VB, so both CurrentPath
                ' and SingleSQLDbName are called whichever backend is active.
                mGloblive.GetPerformanceCounterFromDBForPerfReports(CStr(IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))), TaskName, HostName, str, memCategoryList)


                ' For memory, network and storage, a category is added to its list only when a new
                ' counter name brings it in. For example, if C1 comes first with category K1 and
                ' then again with K2, K1 is kept and K2 is not added unless another new name
                ' carries it.
                If str = "Host Memory" Then

                    For Each ce As CounterCategoryClass In memCategoryList

                        If Not dicHostCounter.ContainsKey(ce.CounterName) Then

                            dicHostCounter.Add(ce.CounterName, ce.CounterCategory)

                            If Not lstHostMemoryCounters.Contains(ce.CounterCategory) Then
                                lstHostMemoryCounters.Add(ce.CounterCategory)
                            End If

                        End If

                    Next
                ElseIf str = "Host Processor" Then


                    ' For processors, a counter is skipped only when both its name and its
                    ' category are already in lstHostLoad. Its category is added to the processor
                    ' list whether or not the counter was new.
                    For Each HostCounter In memCategoryList
                        Dim objc As Object = (From loadcounter In lstHostLoad _
                                           Where loadcounter.CounterName = HostCounter.CounterName And
                                           loadcounter.CounterCategory = HostCounter.CounterCategory).ToList()

                        If objc.Count > 0 Then
                        Else
                            lstHostLoad.Add(HostCounter)

                        End If

                        If Not lstHostProcessorCounters.Contains(HostCounter.CounterCategory) Then

                            lstHostProcessorCounters.Add(HostCounter.CounterCategory)

                        End If

                    Next

                ElseIf str = "Host Network" Then

                    For Each ce As CounterCategoryClass In memCategoryList


                        If Not dicHostNetwork.ContainsKey(ce.CounterName) Then

                            dicHostNetwork.Add(ce.CounterName, ce.CounterCategory)

                            If Not lstHostNetworkCounters.Contains(ce.CounterCategory) Then
                                lstHostNetworkCounters.Add(ce.CounterCategory)
                            End If

                        End If

                    Next

                ElseIf str = "Host Storage" Then

                    For Each ce As CounterCategoryClass In memCategoryList

                        If Not dicHostStorage.ContainsKey(ce.CounterName) Then

                            dicHostStorage.Add(ce.CounterName, ce.CounterCategory)

                            If Not lstHsotStorageCounters.Contains(ce.CounterCategory) Then
                                lstHsotStorageCounters.Add(ce.CounterCategory)
                            End If

                        End If

                    Next

                End If

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostPerformanceCounters")
        Finally


        End Try
    End Sub

    'Loads the available VM counters.

    Private Sub LoadVMPerformanceCounters(strTaskName As String, strHostName As String, strVMName As String)

        ' Same merge as the host loader, but for one VM, host and task, across five report
        ' categories. Here the counter map and the category list are updated independently, so a
        ' category is added even when its counter name is already known.
        Dim StrBasecategory As New List(Of String)

        Try

            StrBasecategory.Add("VM Memory")

            StrBasecategory.Add("VM Processor")

            StrBasecategory.Add("VM Network")

            StrBasecategory.Add("VM Storage")

            ' The wizard and the runner keep the VM summary counters under "VM Summary " (with its space).
            StrBasecategory.Add("VM Summary ")

            Dim memCategoryList As Dictionary(Of String, String)


            For Each str As String In StrBasecategory


                memCategoryList = New Dictionary(Of String, String)

                ' As with hosts, IIf calls both CurrentPath and SingleSQLDbName, and the result is
                ' a file path for Access or a database name for SQL.
                mGloblive.GetVMPerformanceCounterFromDB(CStr(IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))), strTaskName, strHostName, strVMName, str, memCategoryList)


                If str = "VM Memory" Then
                    For Each ce As KeyValuePair(Of String, String) In memCategoryList

                        If Not dicVMMemoryProperty.ContainsKey(ce.Key) Then
                            dicVMMemoryProperty.Add(ce.Key, ce.Value)
                        End If

                        If Not lstVMMemoryCounters.Contains(ce.Value) Then
                            lstVMMemoryCounters.Add(ce.Value)
                        End If

                    Next
                ElseIf str = "VM Processor" Then

                    For Each ce As KeyValuePair(Of String, String) In memCategoryList

                        If Not dicVMProcessorProperty.ContainsKey(ce.Key) Then
                            dicVMProcessorProperty.Add(ce.Key, ce.Value)
                        End If

                        If Not lstVMProcessorCounters.Contains(ce.Value) Then

                            lstVMProcessorCounters.Add(ce.Value)

                        End If

                    Next
                ElseIf str = "VM Network" Then

                    For Each ce As KeyValuePair(Of String, String) In memCategoryList

                        If Not dicVMNetworkValues.ContainsKey(ce.Key) Then
                            dicVMNetworkValues.Add(ce.Key, ce.Value)
                        End If

                        If Not lstVMNetworkCounters.Contains(ce.Value) Then
                            lstVMNetworkCounters.Add(ce.Value)
                        End If


                    Next

                ElseIf str = "VM Storage" Then

                    For Each ce As KeyValuePair(Of String, String) In memCategoryList

                        If Not dicVMStorageValues.ContainsKey(ce.Key) Then
                            dicVMStorageValues.Add(ce.Key, ce.Value)
                        End If

                        If Not lstVMStorageCounters.Contains(ce.Value) Then
                            lstVMStorageCounters.Add(ce.Value)
                        End If
                    Next

                ElseIf str = "VM Summary " Then

                    ' Summary counters go into their own map and list. FillVMCountersIntoTreeview
                    ' later renders them only when lstReports contains "VM Summary" written
                    ' without the trailing space.
                    For Each ce As KeyValuePair(Of String, String) In memCategoryList

                        If Not dicVMSummaryValues.ContainsKey(ce.Key) Then
                            dicVMSummaryValues.Add(ce.Key, ce.Value)
                        End If

                        If Not lstVMSummaryCounters.Contains(ce.Value) Then
                            lstVMSummaryCounters.Add(ce.Value)
                        End If

                    Next

                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMPerformanceCounters")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Runs when a VM checkbox is ticked. It copies every GVMList entry with the same VM name into
    ''' lstVM as a new PerformanceCollection and rewrites cboVM's text as a comma-separated list of
    ''' the selected VM names. The clicked checkbox is taken from e.OriginalSource, so the event
    ''' must come from a CheckBox.
    ''' </summary>
    Private Sub VM_Checked(sender As Object, e As RoutedEventArgs)

        Dim VMINFO As String
        Dim chkcheckedHost As New CheckBox
        Dim tok As String()
        Dim AllVM As String = ""
        Dim HostINFO As String
        VMINFO = String.Empty
        HostINFO = String.Empty
        Try

            chkcheckedHost = e.OriginalSource
            VMINFO = CStr(chkcheckedHost.Content)
            HostINFO = CStr(chkcheckedHost.Tag)

            tok = chkcheckedHost.Tag.ToString.Split("|")

            ' Entries are matched by VM name only, so ticking one name adds an entry for every
            ' host and task pair that has a VM with that name.
            If chkcheckedHost.IsChecked Then

                Dim qrylst As Object = From TempHost As PerformanceCollection In GVMList
                             Where TempHost.VMName = VMINFO

                For Each temptaskinfo As Object In qrylst

                    ' An entry is added unless lstVM.Contains reports the source entry as already
                    ' present.
                    If Not lstVM.Contains(temptaskinfo) Then
                        lstVM.Add(New PerformanceCollection With {.VMName = temptaskinfo.VMName, .HostName = temptaskinfo.HostName, .TaskName = temptaskinfo.TaskName})
                    End If
                Next
            End If


            ' A name is left out when it already appears as a substring of the text built so far.
            ' The trailing comma is trimmed afterwards, and the drop-down is closed.
            For Each entry In lstVM

                If Not AllVM.Contains(entry.VMName) Then
                    AllVM = AllVM + (entry.VMName) + ","
                End If

            Next

            cboVM.Text = AllVM.TrimEnd(","c)
            cboVM.IsDropDownOpen = False


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "VM_Checked")
        Finally


        End Try


    End Sub


    ''' <summary>
    ''' Runs when a VM checkbox is cleared. It removes every lstVM entry with that VM name, whatever
    ''' its host or task, and rebuilds cboVM's text in the same way as VM_Checked.
    ''' </summary>
    Private Sub VM_Unchecked(sender As Object, e As RoutedEventArgs)

        Dim VMname As String = ""
        Dim chkboxVM As New CheckBox
        Dim VM As String = String.Empty
        Dim HostName As String = String.Empty

        Try
            chkboxVM = e.OriginalSource
            VM = CStr(chkboxVM.Content)
            HostName = CStr(chkboxVM.Tag)

            If chkboxVM.IsChecked = False Then

                ' The matches are copied into a separate list first, because removing items from
                ' lstVM while enumerating it directly would throw.
                Dim qryLstVM As Object = (From VMV As PerformanceCollection In lstVM
                                Where VMV.VMName = VM
                                Select VMV).ToList()


                For Each VMk As Object In qryLstVM


                    lstVM.Remove(VMk)

                Next

            End If

            For Each entry In lstVM

                If Not VMname.Contains(entry.VMName) Then
                    VMname = VMname + (entry.VMName) + ","
                End If

            Next

            cboVM.Text = VMname.TrimEnd(","c)
            cboVM.IsDropDownOpen = False


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "VM_Unchecked")
        Finally


        End Try


    End Sub


    ''' <summary>
    ''' Host version of VM_Checked. It copies every GHostList entry with the ticked host name into
    ''' lstHost, with an empty VM name, and rewrites cboHost's text from the whole list.
    ''' </summary>
    Private Sub Host_Checked(sender As Object, e As RoutedEventArgs)

        Dim VMname As String = ""
        Dim chkboxHOST As New CheckBox
        Dim Host As String = String.Empty
        Dim HostINFO As String = String.Empty

        Try
            chkboxHOST = e.OriginalSource
            Host = CStr(chkboxHOST.Content)
            HostINFO = CStr(chkboxHOST.Tag)


            If chkboxHOST.IsChecked Then

                Dim qrylst As Object = From tempHost As PerformanceCollection In GHostList
                             Where tempHost.HostName = Host

                For Each temptaskinfo As Object In qrylst

                    If Not lstHost.Contains(temptaskinfo) Then
                        lstHost.Add(New PerformanceCollection With {.HostName = temptaskinfo.HostName, .VMName = "", .TaskName = temptaskinfo.TaskName})
                    End If
                Next

            End If


            For Each tempHostName In lstHost

                If Not VMname.Contains(tempHostName.HostName) Then
                    VMname = VMname + (tempHostName.HostName) + ","

                End If

            Next

            cboHost.Text = VMname.TrimEnd(","c)
            cboHost.IsDropDownOpen = False


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Host_Checked")
        Finally


        End Try
    End Sub


    ''' <summary>
    ''' Host version of VM_Unchecked. It removes every lstHost entry with the cleared host name
    ''' across all tasks, using a copied list, and rebuilds cboHost's text.
    ''' </summary>
    Private Sub Host_Unchecked(sender As Object, e As RoutedEventArgs)

        Dim HostName As String = ""
        Dim chkboxHOST As New CheckBox
        Dim Host As String = String.Empty
        Dim HostINFO As String = String.Empty


        Try
            chkboxHOST = e.OriginalSource
            Host = CStr(chkboxHOST.Content)
            HostINFO = CStr(chkboxHOST.Tag)


            If chkboxHOST.IsChecked = False Then

                Dim qryLstHost As Object = (From HostV As PerformanceCollection In lstHost
                                  Where HostV.HostName = Host
                                  Select HostV).ToList()

                For Each HostK As Object In qryLstHost

                    lstHost.Remove(HostK)
                Next

            End If
            For Each tempHostName In lstHost

                If Not HostName.Contains(tempHostName.HostName) Then
                    HostName = HostName + (tempHostName.HostName) + ","

                End If

            Next

            cboHost.Text = HostName.TrimEnd(","c)
            cboHost.IsDropDownOpen = False


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Host_Unchecked")
        Finally


        End Try
    End Sub

    ''' <summary>
    ''' Both radio buttons send their Checked event here. WPF raises Checked on the newly ticked
    ''' button of the group, so the mode always follows the current choice.
    ''' </summary>
    Private Sub VMHost_Rdo(sender As Object, e As RoutedEventArgs) Handles rdoHost.Checked, rdoVM.Checked

        ValidateControls()

    End Sub

    ''' <summary>
    ''' Despite its name, it fills cboCounters rather than a tree. For each host report category in
    ''' lstReports, it adds one header group per counter category, holding the counters from the
    ''' matching shared map. It does not clear the combo itself; GetHostCounters clears it before
    ''' calling this.
    ''' </summary>
    Private Sub FillCounterIntoTreeview()
        Dim i As Integer
        Dim tempStr As String


        Try
            For Each tempStr In lstReports


                If tempStr = "Host Memory" Then

                    For Each entry As String In lstHostMemoryCounters

                        ' The query is deferred, so it is read only when the filler enumerates it.
                        ' It returns the map entries whose category equals the current group.
                        Dim objCounters = From Counter In dicHostCounter
                                          Where Counter.Value = entry
                                          Select Counter

                        FillHostMemoryCounter(objCounters, Nothing, i, entry)

                        i = i + 1

                    Next

                ElseIf tempStr = "Host Processor" Then

                    For Each entry As String In lstHostProcessorCounters

                        Dim objCounters = From Counter In lstHostLoad
                                          Where Counter.CounterCategory = entry
                                          Select Counter

                        FillHostProcessorCounter(objCounters, Nothing, i, entry)

                        i = i + 1

                    Next

                ElseIf tempStr = "Host Network" Then

                    For Each entry As String In lstHostNetworkCounters

                        Dim objCounters = From Counter In dicHostNetwork
                                          Where Counter.Value = entry
                                          Select Counter

                        FillHostNetworkCounter(objCounters, Nothing, i, entry)

                        i = i + 1

                    Next

                ElseIf tempStr = "Host Storage" Then

                    For Each entry As String In lstHsotStorageCounters

                        Dim objCounters = From Counter In dicHostStorage
                                          Where Counter.Value = entry
                                          Select Counter

                        FillHostStorageCounter(objCounters, Nothing, i, entry)

                        i = i + 1

                    Next

                End If

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillCounterIntoTreeview")
        End Try
    End Sub

    ''' <summary>
    ''' Clears cboCounters, then for each VM report category in lstReports adds a bold, unselectable
    ''' title such as "Memory" when that category has counters. Below it come one indented group per
    ''' counter category, built by the matching filler.
    ''' </summary>
    Private Sub FillVMCountersIntoTreeview()

        Dim comboItem As ComboBoxItem = Nothing
        Dim i As Integer
        Dim lstCount As Integer
        Dim tvMm As TreeViewItem
        Dim tempStr As String

        Try

            cboCounters.Items.Clear()

            For Each tempStr In lstReports

                If tempStr = "VM Memory" Then

                    If lstVMMemoryCounters.Count > 0 Then

                        comboItem = New ComboBoxItem
                        comboItem.Content = "Memory"
                        comboItem.Tag = "VMCounters"
                        comboItem.FontWeight = FontWeights.Bold
                        comboItem.Foreground = Brushes.Black
                        comboItem.IsHitTestVisible = False
                        comboItem.IsEnabled = False
                        cboCounters.Items.Add(comboItem)

                    End If

                    For Each entry As String In lstVMMemoryCounters

                        Dim objCounters = From Counter In dicVMMemoryProperty
                                          Where Counter.Value = entry
                                          Select Counter

                        FillVMMemoryCounters(objCounters, tvMm, lstCount, entry)

                        lstCount = lstCount + 1

                    Next

                ElseIf tempStr = "VM Processor" Then

                    If lstVMProcessorCounters.Count > 0 Then

                        comboItem = New ComboBoxItem
                        comboItem.Content = "Processor"
                        comboItem.FontWeight = FontWeights.Bold
                        comboItem.IsHitTestVisible = False
                        comboItem.Foreground = Brushes.Black
                        comboItem.IsEnabled = False
                        comboItem.Tag = "VMCounters"
                        cboCounters.Items.Add(comboItem)

                    End If
                    For Each entry As String In lstVMProcessorCounters

                        Dim objCounters = From Counter In dicVMProcessorProperty
                                          Where Counter.Value = entry
                                          Select Counter

                        FillVMProcessorCounters(objCounters, tvMm, lstCount, entry)

                        lstCount = lstCount + 1

                    Next

                ElseIf tempStr = "VM Network" Then

                    If lstVMNetworkCounters.Count > 0 Then

                        comboItem = New ComboBoxItem
                        comboItem.Content = "Network"
                        comboItem.Tag = "VMCounters"
                        comboItem.FontWeight = FontWeights.Bold
                        comboItem.Foreground = Brushes.Black
                        comboItem.IsHitTestVisible = False
                        comboItem.IsEnabled = False
                        cboCounters.Items.Add(comboItem)

                    End If
                    For Each entry As String In lstVMNetworkCounters

                        Dim objCounters = From Counter In dicVMNetworkValues
                                          Where Counter.Value = entry
                                          Select Counter

                        FillVMNetworkCounters(objCounters, tvMm, lstCount, entry)

                        lstCount = lstCount + 1

                    Next

                ElseIf tempStr = "VM Storage" Then

                    If lstVMStorageCounters.Count > 0 Then

                        comboItem = New ComboBoxItem
                        comboItem.Content = "Storage"
                        comboItem.Tag = "VMCounters"
                        comboItem.FontWeight = FontWeights.Bold
                        comboItem.Foreground = Brushes.Black
                        comboItem.IsHitTestVisible = False
                        comboItem.IsEnabled = False
                        cboCounters.Items.Add(comboItem)

                    End If

                    For Each entry As String In lstVMStorageCounters

                        Dim objCounters = From Counter In dicVMStorageValues
                                          Where Counter.Value = entry
                                          Select Counter

                        FillVMStorageCounters(objCounters, tvMm, lstCount, entry)

                        lstCount = lstCount + 1

                    Next

                ElseIf tempStr = "VM Summary" Then

                    ' Summary counters are added as one group from the whole summary map, without
                    ' splitting them by category and without a separate title.
                    FillVMSummaryCounters(dicVMSummaryValues, tvMm, lstCount, "VM Summary")

                End If

                i = i + 1

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillVMCountersIntoTreeview")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a bold header that cannot be selected, then a separator, then one selectable item per
    ''' counter from cmc. cmc holds key/value pairs read late-bound, with the counter name as the
    ''' key and its category as the value.
    ''' </summary>
    Private Sub FillHostMemoryCounter(cmc As Object, objTV As TreeView, lstCountfill As Integer, CategoryName As String)

        Dim comboItem As ComboBoxItem = Nothing
        Dim chkboxhost As CheckBox = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim objcounter


        Try

            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "HostCounters"
            ' Disabling the header and turning off hit testing keeps it from being chosen, so a
            ' selection change only ever lands on a counter item.
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            cboCounters.Items.Add(SeparatorTW)

            For Each objcounter In cmc
                comboItem = New ComboBoxItem
                comboItem.Margin = New Thickness(4)
                comboItem.Content = objcounter.Key
                ' The Tag is "counter category|report category". For example, counter C1 in
                ' category K1 gets Content "C1" and Tag "K1|Host Memory".
                ' cboCounters_SelectionChanged and GetMinAndMaxDateTime split it on "|" and use
                ' index 1 to find the data table.
                comboItem.Tag = objcounter.Value & "|Host Memory"
                cboCounters.Items.Add(comboItem)

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostMemoryCounter")
        End Try

    End Sub

    ''' <summary>
    ''' Same layout as the memory filler, but cmc holds CounterCategoryClass objects, so the name
    ''' and category are read from CounterName and CounterCategory. The report category in the Tag
    ''' is "Host Processor".
    ''' </summary>
    Private Sub FillHostProcessorCounter(cmc As Object, objTV As TreeView, lstCountfill As Integer, CategoryName As String)

        Dim comboItem As ComboBoxItem = Nothing
        Dim lstTV As TreeViewItem = Nothing
        Dim tvtitleTW As TreeViewItem = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim tvMmTW As TreeViewItem = Nothing
        Dim chkboxhost As CheckBox = Nothing
        Dim ObjCounter


        Try

            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "HostCounters"
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            cboCounters.Items.Add(SeparatorTW)


            For Each ObjCounter In cmc
                comboItem = New ComboBoxItem
                comboItem.Margin = New Thickness(4)
                comboItem.Content = ObjCounter.CounterName
                comboItem.Tag = ObjCounter.CounterCategory & "|Host Processor"
                cboCounters.Items.Add(comboItem)

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostProcessorCounter")
        End Try

    End Sub

    ''' <summary>
    ''' Same layout as the memory filler, using key/value pairs from dicHostNetwork. The report
    ''' category in the Tag is "Host Network".
    ''' </summary>
    Private Sub FillHostNetworkCounter(cmc As Object, objTV As TreeView, lstCountfill As Integer, CategoryName As String)

        Dim comboItem As ComboBoxItem = Nothing
        Dim lstTV As TreeViewItem = Nothing
        Dim tvtitleTW As TreeViewItem = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim tvMmTW As TreeViewItem = Nothing
        Dim chkboxhost As CheckBox = Nothing
        Dim ObjCounter
        Try
            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "HostCounters"
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            cboCounters.Items.Add(SeparatorTW)

            For Each ObjCounter In cmc
                comboItem = New ComboBoxItem
                comboItem.Margin = New Thickness(4)
                comboItem.Content = ObjCounter.Key
                comboItem.Tag = ObjCounter.Value & "|Host Network"
                cboCounters.Items.Add(comboItem)

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostNetworkCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as the memory filler, using key/value pairs from dicHostStorage. The report
    ''' category in the Tag is "Host Storage".
    ''' </summary>
    Private Sub FillHostStorageCounter(cmc As Object, objTV As TreeView, lstCountfill As Integer, CategoryName As String)

        Dim comboItem As ComboBoxItem = Nothing
        Dim lstTV As TreeViewItem = Nothing
        Dim tvtitleTW As TreeViewItem = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim tvMmTW As TreeViewItem = Nothing
        Dim chkboxhost As CheckBox = Nothing
        Dim objcounter

        Try
            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "HostCounters"
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            cboCounters.Items.Add(SeparatorTW)

            For Each objcounter In cmc
                comboItem = New ComboBoxItem
                comboItem.Margin = New Thickness(4)
                comboItem.Content = objcounter.Key
                comboItem.Tag = objcounter.Value & "|Host Storage"
                cboCounters.Items.Add(comboItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostStorageCounter")
        End Try
    End Sub

    ''' <summary>
    ''' VM version of the group filler. The header and separator are indented by 10 and the counter
    ''' items by 25, so they sit under the title added by FillVMCountersIntoTreeview. Counter items
    ''' are tagged "category|VM Memory".
    ''' </summary>
    Private Sub FillVMMemoryCounters(CMC As Object, objTV As TreeViewItem, lstCountfill As Integer, CategoryName As String)
        Dim comboItem As ComboBoxItem = Nothing
        Dim lstTV As TreeViewItem = Nothing
        Dim tvtitleTW As TreeViewItem = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim tvMmTW As TreeViewItem = Nothing
        Dim chkboxhost As CheckBox = Nothing
        Dim objcounter

        Try
            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "HostCounters"
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            comboItem.Margin = New Thickness(10, 5, 0, 0)
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            SeparatorTW.Margin = New Thickness(10, 0, 0, 0)
            cboCounters.Items.Add(SeparatorTW)

            For Each objcounter In CMC
                comboItem = New ComboBoxItem
                comboItem.Content = objcounter.Key
                comboItem.Tag = objcounter.Value & "|VM Memory"
                comboItem.Margin = New Thickness(25, 5, 0, 0)

                cboCounters.Items.Add(comboItem)

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMMemoryCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Same indented layout as the VM memory filler, with counter items tagged "category|VM
    ''' Processor".
    ''' </summary>
    Private Sub FillVMProcessorCounters(CMC As Object, objTV As TreeViewItem, lstCountfill As Integer, CategoryName As String)
        Dim comboItem As ComboBoxItem = Nothing
        Dim lstTV As TreeViewItem = Nothing
        Dim tvtitleTW As TreeViewItem = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim tvMmTW As TreeViewItem = Nothing
        Dim chkboxhost As CheckBox = Nothing
        Dim objcounter

        Try
            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "HostCounters"
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            comboItem.Margin = New Thickness(10, 5, 0, 0)
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            SeparatorTW.Margin = New Thickness(10, 5, 0, 0)
            cboCounters.Items.Add(SeparatorTW)


            For Each objcounter In CMC
                comboItem = New ComboBoxItem
                comboItem.Content = objcounter.Key
                comboItem.Tag = objcounter.Value & "|VM Processor"
                comboItem.Margin = New Thickness(25, 5, 0, 0)
                cboCounters.Items.Add(comboItem)

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMProcessorCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Same indented layout as the VM memory filler, with counter items tagged "category|VM
    ''' Network".
    ''' </summary>
    Private Sub FillVMNetworkCounters(CMC As Object, objTV As TreeViewItem, lstCountfill As Integer, CategoryName As String)

        Dim comboItem As ComboBoxItem = Nothing
        Dim lstTV As TreeViewItem = Nothing
        Dim tvtitleTW As TreeViewItem = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim tvMmTW As TreeViewItem = Nothing
        Dim chkboxhost As CheckBox = Nothing
        Dim ObjCounter
        Try
            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "HostCounters"
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            comboItem.Margin = New Thickness(10, 5, 0, 0)
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            SeparatorTW.Margin = New Thickness(10, 5, 0, 0)
            cboCounters.Items.Add(SeparatorTW)

            For Each ObjCounter In CMC
                comboItem = New ComboBoxItem
                comboItem.Content = ObjCounter.Key
                comboItem.Tag = ObjCounter.Value & "|VM Network"
                comboItem.Margin = New Thickness(25, 5, 0, 0)
                cboCounters.Items.Add(comboItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMNetworkCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Same indented layout as the VM memory filler, with counter items tagged "category|VM
    ''' Storage".
    ''' </summary>
    Private Sub FillVMStorageCounters(CMC As Object, objTV As TreeViewItem, lstCountfill As Integer, CategoryName As String)
        Dim comboItem As ComboBoxItem = Nothing
        Dim lstTV As TreeViewItem = Nothing
        Dim tvtitleTW As TreeViewItem = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim tvMmTW As TreeViewItem = Nothing
        Dim chkboxhost As CheckBox = Nothing
        Dim objcounter

        Try
            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "HostCounters"
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            comboItem.Margin = New Thickness(10, 5, 0, 0)
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            SeparatorTW.Margin = New Thickness(10, 5, 0, 0)
            cboCounters.Items.Add(SeparatorTW)

            For Each objcounter In CMC
                comboItem = New ComboBoxItem
                comboItem.Content = objcounter.Key
                comboItem.Tag = objcounter.Value & "|VM Storage"
                comboItem.Margin = New Thickness(25, 5, 0, 0)
                cboCounters.Items.Add(comboItem)

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMStorageCounter")
        End Try
    End Sub


    ''' <summary>
    ''' Adds the summary header and one item per entry of the map passed in, without indenting.
    ''' </summary>
    Private Sub FillVMSummaryCounters(CMC As Dictionary(Of String, String), objTV As TreeViewItem, lstCountfill As Integer, CategoryName As String)

        Dim comboItem As ComboBoxItem = Nothing
        Dim lstTV As TreeViewItem = Nothing
        Dim tvtitleTW As TreeViewItem = Nothing
        Dim SeparatorTW As Separator = Nothing
        Dim txtBOXTW As TextBlock = Nothing
        Dim stpHostTW As StackPanel = Nothing
        Dim tvMmTW As TreeViewItem = Nothing
        Dim chkboxhost As CheckBox = Nothing

        Try

            comboItem = New ComboBoxItem
            comboItem.Content = CategoryName
            comboItem.Tag = "VMCounters"
            comboItem.IsEnabled = False
            comboItem.IsHitTestVisible = False
            comboItem.Foreground = Brushes.Black
            comboItem.FontWeight = FontWeights.Bold
            cboCounters.Items.Add(comboItem)

            SeparatorTW = New Separator
            SeparatorTW.Background = Brushes.Black
            cboCounters.Items.Add(SeparatorTW)

            For Each objcounter As KeyValuePair(Of String, String) In CMC
                comboItem = New ComboBoxItem

                comboItem.Margin = New Thickness(4)
                comboItem.Content = objcounter.Key

                ' The report category is written here as "VM Summary" without a trailing space,
                ' which is the form that GetPerfromanceTableName and GetPerfromanceTableNameForSQL
                ' match.
                comboItem.Tag = objcounter.Value & "|VM Summary"


                cboCounters.Items.Add(comboItem)

            Next

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMSummaryCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Checkbox handler that records a ticked counter. The Tag must hold at least one "|", or
    ''' indexing result(1) throws; this handler has no Try block. The checkbox Content becomes the
    ''' key in SelectedCounter, with the second Tag part as its value. The second Tag part becomes
    ''' the key in SelectedReport, with the first Tag part as its value.
    ''' </summary>
    Private Sub SummaryCounter_Load(sender As Object, e As RoutedEventArgs)

        Dim chkboxC As New CheckBox
        Dim Category_action_Summary As String
        Dim Summary_action As String = String.Empty
        Dim Counter_action_Summary As String = String.Empty

        chkboxC = e.OriginalSource
        Summary_action = CStr(chkboxC.Tag)
        Dim result() As String = Summary_action.Split("|")
        Summary_action = result(0)
        Category_action_Summary = result(1)
        Counter_action_Summary = CStr(chkboxC.Content)

        If chkboxC.IsChecked Then

            ' SelectedCounter is created on first use, because it starts as Nothing.
            If IsNothing(SelectedCounter) Then
                SelectedCounter = New Dictionary(Of String, String)
            End If

            If Not SelectedCounter.ContainsKey(CStr(chkboxC.Content)) Then
                SelectedCounter.Add(Counter_action_Summary, Category_action_Summary)
            End If

            If Not SelectedReport.ContainsKey(Category_action_Summary) Then
                SelectedReport.Add(Category_action_Summary, Summary_action)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reverses SummaryCounter_Load. SelectedCounter must already exist, which holds once a tick
    ''' has been recorded. The SelectedReport entry for the category is removed even if other ticked
    ''' counters share that category.
    ''' </summary>
    Private Sub Summary_Unchecked(sender As Object, e As RoutedEventArgs)

        Dim chkboxC As New CheckBox
        Dim Category_action_Summary As String
        Dim Summary_action As String = String.Empty
        Dim Counter_action_Summary As String = String.Empty

        chkboxC = e.OriginalSource
        Summary_action = CStr(chkboxC.Tag)
        Dim result() As String = Summary_action.Split("|")
        Summary_action = result(0)
        Category_action_Summary = result(1)
        Counter_action_Summary = CStr(chkboxC.Content)

        If chkboxC.IsChecked = False Then

            If SelectedCounter.ContainsKey(CStr(chkboxC.Content)) Then
                SelectedCounter.Remove(CStr(chkboxC.Content))
            End If

            If SelectedReport.ContainsKey(Category_action_Summary) Then
                SelectedReport.Remove(Category_action_Summary)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same recording as SummaryCounter_Load, for host counter checkboxes; the Tag is read as
    ''' "first|category".
    ''' </summary>
    Private Sub LHostPerformanceCounters(sender As Object, e As RoutedEventArgs)

        Dim chkboxC As New CheckBox
        Dim category_action As String
        Dim VM_action As String = String.Empty
        Dim counter_action As String = String.Empty

        chkboxC = e.OriginalSource
        VM_action = CStr(chkboxC.Tag)
        Dim result() As String = VM_action.Split("|")
        VM_action = result(0)
        category_action = result(1)
        counter_action = CStr(chkboxC.Content)


        If chkboxC.IsChecked Then

            If IsNothing(SelectedCounter) Then
                SelectedCounter = New Dictionary(Of String, String)
            End If


            If Not SelectedCounter.ContainsKey(CStr(chkboxC.Content)) Then
                SelectedCounter.Add(counter_action, category_action)
            End If

            If Not SelectedReport.ContainsKey(category_action) Then
                SelectedReport.Add(category_action, VM_action)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reverses LHostPerformanceCounters in the same way as Summary_Unchecked, including removing
    ''' the category even when other counters in it remain selected.
    ''' </summary>
    Private Sub HostMemory_Unchecked(sender As Object, e As RoutedEventArgs)

        Dim chkboxC As New CheckBox
        Dim category_action As String
        Dim VM_action As String = String.Empty
        Dim counter_action As String = String.Empty

        chkboxC = e.OriginalSource
        VM_action = CStr(chkboxC.Tag)
        Dim result() As String = VM_action.Split("|")
        VM_action = result(0)
        category_action = result(1)
        counter_action = CStr(chkboxC.Content)

        If chkboxC.IsChecked = False Then

            If SelectedCounter.ContainsKey(CStr(chkboxC.Content)) Then

                SelectedCounter.Remove(CStr(chkboxC.Content))
            End If

            If SelectedReport.ContainsKey(category_action) Then

                SelectedReport.Remove(category_action)
            End If

        End If

    End Sub

    Private Sub cboCounter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

    End Sub

    Private Sub cboVM_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)


        Try

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboVM_SelectionChanged")
        End Try
    End Sub


    ''' <summary>
    ''' Clears the counter list, then rebuilds cboHost's text from the items in cboHost that are
    ''' marked IsChecked. Each item is cast to SettingHost, so any other item type throws; this
    ''' handler has no Try block.
    ''' </summary>
    Private Sub cboVM_DropDownClosed(sender As Object, e As RoutedEventArgs)

        cboHost.Text = ""
        Dim lstVMNames As New List(Of String)
        Dim Loader As New Loading

        cboCounters.Items.Clear()


        For Each entry As SettingHost In cboHost.Items

            If entry.IsChecked Then

                cboHost.Text = cboHost.Text & entry.HostName & ","

            End If

        Next

        cboHost.Text = cboHost.Text.TrimEnd(","c)

    End Sub

    ''' <summary>
    ''' Same rebuild as cboVM_DropDownClosed: the counter list is emptied and cboHost's text becomes
    ''' the comma-separated names of the checked SettingHost items.
    ''' </summary>
    Private Sub VMcboHost_MouseDown(sender As Object, e As RoutedEventArgs)

        cboHost.Text = ""

        cboCounters.Items.Clear()

        Dim Loader As New Loading

        For Each entry As SettingHost In cboHost.Items

            If entry.IsChecked Then

                cboHost.Text = cboHost.Text & entry.HostName & ","

            End If

        Next

        cboHost.Text = cboHost.Text.TrimEnd(","c)

    End Sub


    ''' <summary>
    ''' Reloads host counters for the current lstHost. It resets every shared host map and category
    ''' list, clears the combo, merges each host and task's report categories and counters, then
    ''' renders the combo. UI calls go through Dispatcher.Invoke, so they run on the window's
    ''' thread.
    ''' </summary>
    Private Sub GetHostCounters()


        Dim lst_Task As New List(Of String)
        Dim objHost As PerformanceCollection

        Dim word As String

        Try

            ' New collections replace the old ones, so counters from an earlier selection do not
            ' carry over into this load.
            dicHostCounter = New Dictionary(Of String, String)
            lstHostLoad = New List(Of CounterCategoryClass)
            dicHostNetwork = New Dictionary(Of String, String)
            dicHostStorage = New Dictionary(Of String, String)
            lstHostMemoryCounters = New List(Of String)
            lstHostProcessorCounters = New List(Of String)
            lstHostNetworkCounters = New List(Of String)
            lstHsotStorageCounters = New List(Of String)

            Me.Dispatcher.Invoke(Sub()
                                     cboCounters.Items.Clear()
                                 End Sub)

            For Each objHost In lstHost

                ' lst_Task is created once and passed for every entry. Its contents after each
                ' call depend on GetSelectedReports. Each name is merged into lstReports only if
                ' it is not already there.
                mGloblive.GetSelectedReports(CStr(IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))), objHost.TaskName, objHost.HostName, lst_Task)


                LoadHostPerformanceCounters(objHost.HostName, objHost.TaskName)

                For Each word In lst_Task

                    If Not lstReports.Contains(word) Then
                        lstReports.Add(word)
                    End If

                Next
            Next
            Me.Dispatcher.Invoke(Sub()
                                     FillCounterIntoTreeview()
                                 End Sub)

            panelCounter.Visibility = System.Windows.Visibility.Visible

            Me.Dispatcher.Invoke(Sub()
                                     panelCounter.Visibility = System.Windows.Visibility.Visible
                                 End Sub)


            ' Runs after the combo has been filled, so the panel's visibility reflects the final
            ' item count.
            Me.Dispatcher.Invoke(Sub()

                                     ValidateComboBoxItems()
                                 End Sub)


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostCounters")
        Finally


        End Try

    End Sub

    ''' <summary>
    ''' VM version of GetHostCounters. It resets every VM map and category list, including the
    ''' summary ones, clears the combo, merges each selected VM's report categories and counters,
    ''' then renders the combo and sets the panel's visibility.
    ''' </summary>
    Private Sub GetVMCounters()

        Dim lstobjVM As PerformanceCollection
        Dim word As String

        Dim lst_Task As New List(Of String)

        Try

            dicVMMemoryProperty = New Dictionary(Of String, String)
            dicVMNetworkValues = New Dictionary(Of String, String)
            dicVMProcessorProperty = New Dictionary(Of String, String)
            dicVMStorageValues = New Dictionary(Of String, String)
            lstVMMemoryCounters = New List(Of String)
            lstVMProcessorCounters = New List(Of String)
            lstVMNetworkCounters = New List(Of String)
            lstVMStorageCounters = New List(Of String)
            dicVMSummaryValues = New Dictionary(Of String, String)
            lstVMSummaryCounters = New List(Of String)


            Me.Dispatcher.Invoke(Sub()
                                     cboCounters.Items.Clear()
                                 End Sub)

            For Each lstobjVM In lstVM

                mGloblive.GetSelectedReportsForVM(CStr(IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule"))), lstobjVM.TaskName, lstobjVM.HostName, lstobjVM.VMName, lst_Task)

                LoadVMPerformanceCounters(lstobjVM.TaskName, lstobjVM.HostName, lstobjVM.VMName)


                For Each word In lst_Task

                    If Not lstReports.Contains(word) Then
                        lstReports.Add(word)
                    End If

                Next

            Next

            Me.Dispatcher.Invoke(Sub()
                                     FillVMCountersIntoTreeview()
                                 End Sub)
            Me.Dispatcher.Invoke(Sub()
                                     panelCounter.Visibility = System.Windows.Visibility.Visible
                                 End Sub)

            Me.Dispatcher.Invoke(Sub()
                                     ValidateComboBoxItems()
                                 End Sub)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMCounters")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Closes the VM drop-down as soon as the mouse leaves the combo.
    ''' </summary>
    Private Sub VMComboBoxState(sender As Object, e As MouseEventArgs) Handles cboVM.MouseLeave

        cboVM.IsDropDownOpen = False

    End Sub

    ''' <summary>
    ''' Shows the counter panel only when cboCounters holds at least one item. Headers and
    ''' separators count as items too.
    ''' </summary>
    Private Sub ValidateComboBoxItems()

        Try
            If IsNothing(cboCounters.Items) Then
                panelCounter.Visibility = System.Windows.Visibility.Collapsed
                Exit Sub
            End If

            If cboCounters.Items.Count > 0 Then
                panelCounter.Visibility = System.Windows.Visibility.Visible
            Else
                panelCounter.Visibility = System.Windows.Visibility.Collapsed
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ValidateComboBoxItems")
        End Try

    End Sub

    ''' <summary>
    ''' Turns the chosen combo item into the report selection. Both selection dictionaries are
    ''' replaced on every change, so only this one counter stays selected. The item's Tag is split
    ''' on "|": index 1 is the report category and index 0 is the counter category. The available
    ''' date range is then recomputed.
    ''' </summary>
    Private Sub cboCounters_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim lblchkbx As ComboBoxItem = Nothing
        Dim action As String = ""
        Dim result() As String

        Try

            SelectedCounter = New Dictionary(Of String, String)
            SelectedReport = New Dictionary(Of String, String)


            If HostAttribute Then

                ' When the selection is cleared, for example because the combo was emptied, the
                ' dictionaries stay empty. SetdateRangeValue still runs and falls back to its
                ' default dates.
                If Not IsNothing(cboCounters.SelectedItem) Then

                    lblchkbx = CType(cboCounters.SelectedItem, ComboBoxItem)

                    action = CStr(lblchkbx.Content)

                    result = lblchkbx.Tag.ToString.Split("|")


                    If Not SelectedCounter.ContainsKey(action) Then
                        SelectedCounter.Add(action, result(1).ToString)
                    End If

                    If Not SelectedReport.ContainsKey(result(1).ToString) Then
                        SelectedReport.Add(result(1).ToString, action)
                    End If

                    ' Only host mode records the counter category. In VM mode
                    ' SelectedCounterCategory keeps its previous value.
                    SelectedCounterCategory = result(0).ToString

                End If

            ElseIf VMAttribute Then


                If Not IsNothing(cboCounters.SelectedItem) Then

                    lblchkbx = CType(cboCounters.SelectedItem, ComboBoxItem)

                    action = CStr(lblchkbx.Content)

                    result = lblchkbx.Tag.ToString.Split("|")


                    If Not SelectedCounter.ContainsKey(action) Then
                        SelectedCounter.Add(action, result(1).ToString)
                    End If

                    If Not SelectedReport.ContainsKey(result(1).ToString) Then
                        SelectedReport.Add(result(1).ToString, action)
                    End If


                End If

            End If

            ' Recomputed on every counter change, because the time span of the data depends on the
            ' counter's table.
            SetdateRangeValue()

            grpDateRange.IsEnabled = True

            lblDate.Visibility = System.Windows.Visibility.Visible
            lblAvailableDate.Visibility = System.Windows.Visibility.Visible


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboCounters_SelectionChanged")

        End Try

    End Sub

    ''' <summary>
    ''' Access only. It opens an empty recordset from a query whose WHERE clause is always false,
    ''' which supplies the table's columns without reading any rows, adds one row for the task with
    ''' its minimum and maximum dates, and saves it.
    ''' </summary>
    Private Sub StoreMinandMaxDateTime(strDBName As String, strTableName As String, strTaskName As String, dtMinDate As DateTime, dtMaxDate As DateTime)

        Dim ConnectionManager As Object = Nothing
        Dim Recordset As Object = Nothing
        Dim blnResult As Boolean = False
        Dim strQuery As String = ""

        Try

            If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                If mGloblive.OpenConnection(ConnectionManager, strDBName) Then

                    strQuery = "SELECT * FROM " & "[" & strTableName & "] " & " Where 1=2"

                    If OpenRecordSet(Recordset, strQuery, ConnectionManager, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then

                        Recordset.AddNew()

                        Recordset("Task Name") = strTaskName

                        Recordset("Maximum Date") = dtMaxDate

                        ' A zero tick count means no minimum was found, and today's date is stored
                        ' instead. The maximum is stored as given.
                        If dtMinDate.Ticks = 0 Then dtMinDate = Date.Today

                        Recordset("Minimum Date") = dtMinDate

                        If Err.Number Then

                            blnResult = False
                            Recordset.CancelUpdate()

                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreMinandMaxDateTime")

                        End If

                        Recordset.Update()

                        blnResult = True

                    End If


                    CloseRecordset(Recordset, True)


                End If

                CloseConnection(ConnectionManager)

            ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "StoreDayofWeekPropertiesIntoDB")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one row into the named table of the configured SQL database. Task name and dates are
    ''' passed as parameters, and a Nothing task name is sent as an empty string.
    ''' </summary>
    Private Sub StoreMinandMaxDateTimeInSQL(strDBName As String, strTableName As String, strTaskName As String, dtMinDate As DateTime, dtMaxDate As DateTime)

        Dim dbCn As New SqlConnection
        Dim sqlCmd As SqlCommand
        Dim blnResult As Boolean = False
        Dim strQuery As String = String.Empty
        Dim strUpdateQuery As String = String.Empty
        Dim strInsertQuery As String = String.Empty
        Dim strStoredProcedureName As String = ""
        Dim strStoredDesc As String = ""

        Try

            strQuery = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "]." & "dbo." & strTableName & " Where 1=2"

            If OpenSQLConnection(dbCn, ADConnectionManager.GetSQLDBName()) Then

                ' As in the Access version, a minimum still at zero ticks is replaced by today's
                ' date before the insert.
                If dtMinDate.Ticks = 0 Then dtMinDate = Date.Today

                strInsertQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "]." & "dbo." & strTableName & "([Task Name],[Maximum Date],[Minimum Date]) Values " & _
                    "(@TaskName,@MaximumDate,@MinimumDate)"

                sqlCmd = New SqlCommand(strInsertQuery, dbCn)

                sqlCmd.Parameters.AddWithValue("@TaskName", If(strTaskName, String.Empty))
                sqlCmd.Parameters.AddWithValue("@MaximumDate", dtMaxDate)
                sqlCmd.Parameters.AddWithValue("@MinimumDate", dtMinDate)

                sqlCmd.ExecuteNonQuery()

                If Err.Number Then

                    blnResult = False
                    sqlCmd.Cancel()

                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreMinandMaxDateTimeInSQL")

                End If

                blnResult = True

                CloseSQLConnection(dbCn, True)

            End If


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreMinandMaxDateTimeInSQL")
        End Try
    End Sub

    ''' <summary>
    ''' Prepares tblPerformanceDateTime in the PerformanceReports store before each range
    ''' calculation. It has one text task-name column and two date columns, typed for Access or SQL,
    ''' and the SQL name carries the table prefix.
    ''' </summary>
    Private Sub CreateTemporaryTable(strSourceDBPath As String)

        Dim strTableStructure As String
        Dim strSqlTableName As String


        Try


            If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                strSqlTableName = "tblPerformanceDateTime"

                strTableStructure = "[Task Name] Text(255),[Maximum Date] Date,[Minimum Date] Date"

                CreateTableForMDB(strSourceDBPath, strSqlTableName, strTableStructure)

            ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

                strSqlTableName = ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime"

                strTableStructure = "[Task Name] nvarchar(255),[Maximum Date] DateTime,[Minimum Date] DateTime"

                CreateTableForSql(strSourceDBPath, strSqlTableName, strTableStructure)

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CreateTemporaryTable")
        End Try

    End Sub

    ''' <summary>
    ''' If the table already exists, ZapTable is called on it, then a new Jet OLE DB 4.0 connection
    ''' to the file runs CREATE TABLE. If that statement fails, for example because the table still
    ''' exists, the error is logged and the calculation goes on with whatever table is there.
    ''' </summary>
    Private Sub CreateTableForMDB(strSourceDBPath As String, strSqlTableName As String, strSqlTableStructure As String)

        Dim conAdo As Object

        Try

            If mGlob.TableExists(strSourceDBPath, strSqlTableName) Then

                ZapTable(strSqlTableName, strSourceDBPath)

            End If

            conAdo = CreateObject("ADODB.Connection")

            conAdo.Open("Provider=Microsoft.Jet.OLEDB.4.0;" & _
                    "Data Source=" & strSourceDBPath)

            ' Missing.Value fills the records-affected argument, and adExecuteNoRecords tells ADO
            ' not to build a recordset for the statement.
            conAdo.execute("Create Table [" & strSqlTableName & "] (" & strSqlTableStructure & ")", Missing.Value, adExecuteNoRecords)


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CreateTableForMDB")
        End Try

    End Sub

    ''' <summary>
    ''' SQL version of CreateTableForMDB. It opens the database, calls ZapTableSQL when the table
    ''' exists, runs CREATE TABLE and closes the connection. Nothing happens if the connection does
    ''' not open.
    ''' </summary>
    Private Sub CreateTableForSql(strSourceDBPath As String, strSqlTableName As String, strSqlTableStructure As String)

        Dim ConnectionManager As Object = Nothing

        Try

            If OpenDBConnectionEx(ConnectionManager, strSourceDBPath) Then

                If mGlob.TableExistsScheduleSQL(ConnectionManager, strSqlTableName) Then

                    ZapTableSQL(strSqlTableName, strSourceDBPath)

                End If


                ConnectionManager.Execute("Create Table " & strSqlTableName & "(" & strSqlTableStructure & ")", Missing.Value, adExecuteNoRecords)

                CloseDBConnectionEx(ConnectionManager)

            End If


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CreateTableForSql")
        End Try

    End Sub

    ''' <summary>
    ''' Shows a description of the chosen summarization type under the combo. An item whose text
    ''' matches no case leaves the previous description. With no selected item, reading Content
    ''' throws and the error is logged.
    ''' </summary>
    Private Sub cboReportType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboReportType.SelectionChanged

        Dim strReportType As String

        Try

            strReportType = cboReportType.SelectedItem.Content.ToString

            Select Case strReportType

                Case "Every 15 minutes of the day"

                    lblSummarize.Text = "'Every 15 minutes of the day' option will aggregate the selected performance counter data by every 15 minutes on the clock from the given date and time. For example, all data points between 10.00 AM to 10.14 AM on January 1, 2016 will be aggregated to a single data point at 10.00 AM on January 1, 2016"

                Case "Every Half hour of the day"

                    lblSummarize.Text = "'Every Half Hour of the day' option will aggregate the selected performance counter data by every half hour on the clock from the given date and time. For example, all data points between 10.00 AM to 10.29 AM on January 1, 2016 will be aggregated to a single data point at 10.00 AM on January 1, 2016."

                Case "Every Hour of the day"

                    lblSummarize.Text = "'Every Hour of the day' option will aggregate the selected performance counter data by every hour on the clock from the given date and time. For example, all data points between 10.00 AM to 10.59 AM on January 1, 2016  will be aggregated to a single data point at 10.00 AM on January 1, 2016."

                Case "Day"
                    lblSummarize.Text = "'Day’ option will aggregate the selected performance counter by every day from the given date and time."

                Case "Day of week"
                    lblSummarize.Text = "'Day of week' option will aggregate the selected performance counter by every day of the week such as Monday, Tuesday and so on from the given date and time. For example, all data points of Mondays will be collected and aggregated as a single data point called Monday. This will help you compare performance of each day of the week with the other days of the week."

                Case "Week"
                    lblSummarize.Text = "'Week' option will aggregate the selected performance counter by the week number from the given date and time."

                Case "Month"
                    lblSummarize.Text = "'Month' option will aggregate the selected performance counter by month, such as January, February and so on, from the given date and time. This will help analyze performance of workload with respect to seasonal variations such as holiday months."

                Case "Do Not Summarize"
                    lblSummarize.Text = "'Do Not Summarize' option will show the raw data point for selected performance counter from given date and time."

            End Select

        Catch ex As Exception

            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboReportType_SelectionChanged")

        End Try

    End Sub

    ''' <summary>
    ''' After an Up or Down key in the host combo, its text is rewritten as the comma-separated
    ''' names from lstHost, or cleared when the list is empty. The duplicate test works on
    ''' substrings, as in the checkbox handlers.
    ''' </summary>
    Private Sub cboHost_KeyUp(sender As Object, e As KeyEventArgs)

        Dim VMName As String = ""

        If e.Key = Key.Up Or e.Key = Key.Down Then

            If lstHost.Count > 0 Then

                For Each entry In lstHost

                    If Not VMName.Contains(entry.HostName) Then
                        VMName = VMName + (entry.HostName) + ","
                    End If

                Next

                VMName = VMName.TrimEnd(","c)
                cboHost.Text = VMName
            Else
                cboHost.Text = ""
            End If

        End If

    End Sub

    ''' <summary>
    ''' VM version of cboHost_KeyUp: after Up or Down, the combo text is rebuilt from lstVM, or
    ''' cleared when it is empty.
    ''' </summary>
    Private Sub cboVM_KeyUp(sender As Object, e As KeyEventArgs)

        Dim VMName As String = ""

        If e.Key = Key.Up Or e.Key = Key.Down Then

            If lstVM.Count > 0 Then

                For Each entry In lstVM

                    If Not VMName.Contains(entry.VMName) Then
                        VMName = VMName + (entry.VMName) + ","
                    End If

                Next

                VMName = VMName.TrimEnd(","c)
                cboVM.Text = VMName

            Else

                cboVM.Text = ""

            End If


        End If

    End Sub

    ''' <summary>
    ''' Runs the work named in StartProcess. Cancel is turned off and a marquee progress style is
    ''' used, because the counter loads report no percentage. "HostCounters" and "VMCounters" post a
    ''' status line through the dispatcher and then load counters; "LoadServers" and any other name
    ''' do nothing.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart

        ' Disable cancel operation.
        Me.objStatusUpdater.CanCancel = False

        Me.objStatusUpdater.MarqueeStyle = True

        Try

            Dim strProcessName As String = e.ProcessName

            Select Case strProcessName

                Case "LoadServers"

                Case "HostCounters"

                    Me.Dispatcher.Invoke(Sub()

                                             objStatusUpdater.OnProcessStatusUpdate("Collecting Host Counters...")

                                         End Sub)


                    GetHostCounters()


                Case "VMCounters"

                    Me.Dispatcher.Invoke(Sub()

                                             objStatusUpdater.OnProcessStatusUpdate("Collecting VM Counters...")

                                         End Sub)

                    GetVMCounters()

            End Select

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "objStatusUpdater_ProcessStart")
        End Try

    End Sub

    Private Sub cboHost_LostFocus(sender As Object, e As RoutedEventArgs) Handles cboHost.LostFocus

    End Sub

    ''' <summary>
    ''' Finds the first and last sample time for one task in the data table of the selected
    ''' counter's report category. It reads the category from index 1 of the selected combo item's
    ''' Tag. Failures are added to lstMessages, which callers use to skip storing that task's dates.
    ''' </summary>
    Private Sub GetMinAndMaxDateTime(strTaskName As String, ByRef dMinDate As Date, ByRef dMaxDate As Date, ByRef lstMessages As List(Of String))

        Dim selectedcounter As ComboBoxItem
        Dim blnOpenConnect As Boolean = False
        Dim dtMain As DataTable = Nothing
        Dim mdbConnect As Object = Nothing
        Dim rsData As Object = Nothing
        Dim blnOpenRecordSet As Boolean = False
        Dim strTempStr As String
        Dim strCommandSQL As String
        Dim strCounterCategory As String
        Dim strMonitorType As String
        Dim TaskType() As String
        Dim OleDbCmdBuilder As System.Data.OleDb.OleDbCommandBuilder
        Dim strConnectionString As String
        Dim SqlCmd As SqlCommand
        Dim sqladp As SqlDataAdapter

        Try

            selectedcounter = CType(cboCounters.SelectedItem, ComboBoxItem)

            Dim tempTag As String

            tempTag = selectedcounter.Tag.ToString

            TaskType = tempTag.Split("|"c)

            strCounterCategory = TaskType(1).ToString


            If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                strMonitorType = GetPerfromanceTableName(strCounterCategory)

                ' For Access, each task's samples live in their own collector file, whose path
                ' GetCollectorDbPath builds from the application folder and the task name.
                strTempStr = CStr(GetCollectorDbPath(strTaskName, "DataCollector", CurrentPath("", True)))

                strCommandSQL = "Select Max([Time Stamped Recorded]) As Maximum, Min([Time Stamped Recorded]) As Minimum From " & "[" & strMonitorType & "]"

                strConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strTempStr

                Dim da As New System.Data.OleDb.OleDbDataAdapter(strCommandSQL, strConnectionString)

                OleDbCmdBuilder = New System.Data.OleDb.OleDbCommandBuilder(da)

                dtMain = New DataTable()

                da.Fill(dtMain)

            ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

                ' For SQL, the table name includes the task name, so each task is queried in its
                ' own table inside the DataCollector database.
                strMonitorType = GetPerfromanceTableNameForSQL(strCounterCategory, strTaskName)

                strTempStr = mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("DataCollector")

                strCommandSQL = "Select Max([Time Stamped Recorded]) As Maximum , Min([Time Stamped Recorded]) As Minimum From " & "[" & strMonitorType & "]"

                OpenSQLConnection(mdbConnect, strTempStr)

                SqlCmd = New SqlCommand(strCommandSQL, CType(mdbConnect, SqlConnection))

                sqladp = New SqlDataAdapter(SqlCmd)

                dtMain = New DataTable()

                sqladp.Fill(dtMain)

                CloseSQLConnection(mdbConnect, False)

            End If


            ' The aggregate query returns one row, with the maximum in column 0 and the minimum in
            ' column 1. The ByRef dates are set only when both are non-null; for an empty table
            ' they keep the values they had on entry.
            If dtMain.Rows.Count > 0 Then

                For Each dataRow As DataRow In dtMain.Rows

                    If Not IsDBNull(dataRow.Item(0)) And Not IsDBNull(dataRow.Item(1)) Then

                        dMinDate = CDate(dataRow.Item(1))

                        dMaxDate = CDate(dataRow.Item(0))

                    End If

                Next

            End If


        Catch ex As Exception

            ' Recording the message lets the caller skip the insert for this task instead of
            ' storing dates it did not read.
            lstMessages.Add(ex.Message)

            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetMinAndMaxDateTime")
        End Try

    End Sub

    ''' <summary>
    ''' Reads the overall range from tblPerformanceDateTime: the latest maximum and the earliest
    ''' minimum across all stored task rows. For example, rows spanning days 2 to 5 and days 1 to 3
    ''' give a range of day 1 to day 5.
    ''' </summary>
    Private Sub GetMinAndMaxDateTime(strSourceDBPath As String, strTableName As String, ByRef dMinDate As Date, ByRef dMaxDate As Date)

        Dim selectedcounter As ComboBoxItem
        Dim blnOpenConnect As Boolean = False
        Dim mdbConnect As Object = Nothing
        Dim rsData As Object = Nothing
        Dim blnOpenRecordSet As Boolean = False
        Dim strCommandSQL As String
        Dim strCategory As String
        Dim objmonitor() As String

        Try

            ' A counter must be selected in cboCounters; otherwise reading the Tag throws, the
            ' error is logged, and both dates keep their values on entry.
            selectedcounter = CType(cboCounters.SelectedItem, ComboBoxItem)

            Dim tempTag As String

            tempTag = selectedcounter.Tag.ToString

            objmonitor = tempTag.Split("|"c)

            strCategory = objmonitor(1).ToString


            If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                mdbConnect = CreateObject("ADODB.Connection")

                blnOpenConnect = mGloblive.OpenConnection(mdbConnect, strSourceDBPath)

                strCommandSQL = "Select Max([Maximum Date]) As Maximum, Min([Minimum Date]) As Minimum From " & strTableName

            ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

                blnOpenConnect = OpenDBConnectionEx(mdbConnect, strSourceDBPath)

                strCommandSQL = "Select Max([Maximum Date]) As Maximum , Min([Minimum Date]) As Minimum From " & strTableName

            End If


            If blnOpenConnect Then

                If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                    rsData = CreateObject("ADODB.Recordset")

                    blnOpenRecordSet = OpenRecordSet(rsData, strCommandSQL, mdbConnect, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)

                Else

                    blnOpenRecordSet = OpenRecordsetEx(mdbConnect, rsData, strCommandSQL)

                End If


                If blnOpenRecordSet Then

                    ' If the table has no rows, the aggregates come back as NULL and CDate throws.
                    ' The Catch logs the error and leaves the dates unchanged.
                    Do While Not rsData.EOF

                        dMaxDate = CDate(rsData("Maximum").Value)

                        dMinDate = CDate(rsData("Minimum").value)

                        rsData.MoveNext()

                    Loop

                    If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                        CloseRecordset(rsData, True)

                    Else

                        CloseRecordsetEx(rsData)

                    End If

                End If

                If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                    CloseConnection(mdbConnect)

                Else

                    CloseDBConnectionEx(mdbConnect)

                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetMinAndMaxDateTime")
        End Try


    End Sub

    ''' <summary>
    ''' Maps a report category to its Access data table name. Any other category, including "VM
    ''' Summary " with a trailing space, returns Nothing.
    ''' </summary>
    Private Function GetPerfromanceTableName(strCategoryName As String) As String
        Dim strTableName As String
        Select Case strCategoryName


            Case "Host Memory"

                strTableName = "tblHostMonitorMemory"

            Case "Host Processor"

                strTableName = "tblHostMonitorProcessor"

            Case "Host Network"

                strTableName = "tblHostMonitorNetwork"


            Case "Host Storage"

                strTableName = "tblHostMonitorStorage"

            Case "VM Memory"

                strTableName = "tblVMMonitorMemory"


            Case "VM Processor"

                strTableName = "tblVMMonitorProcessor"


            Case "VM Network"

                strTableName = "tblVMMonitorNetwork"


            Case "VM Storage"

                strTableName = "tblVMMonitorStorage"


            Case "VM Summary"

                strTableName = "tblVMSummaryMonitor"


        End Select

        Return strTableName

    End Function

    ''' <summary>
    ''' Maps a report category to the SQL table for one task. The name is the table prefix, then
    ''' CollectorInfo, then the task name, then "_" and the base table name. For example, prefix P,
    ''' task T1 and "Host Memory" give "PCollectorInfoT1_tblHostMonitorMemory". An unknown category
    ''' returns an empty string.
    ''' </summary>
    Private Function GetPerfromanceTableNameForSQL(strCategoryName As String, strTaskID As String) As String

        Dim strTableName As String = ""
        Select Case strCategoryName

            Case "Host Memory"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblHostMonitorMemory"

            Case "Host Processor"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblHostMonitorProcessor"

            Case "Host Network"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblHostMonitorNetwork"

            Case "Host Storage"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblHostMonitorStorage"

            Case "VM Memory"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblVMMonitorMemory"

            Case "VM Processor"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblVMMonitorProcessor"

            Case "VM Network"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblVMMonitorNetwork"

            Case "VM Storage"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblVMMonitorStorage"

            Case "VM Summary"

                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskID & "_tblVMSummaryMonitor"

        End Select

        Return strTableName

    End Function

    ''' <summary>
    ''' Returns the resource segment of SQL table names. Only "DataCollector" is mapped; any other
    ''' name returns Nothing.
    ''' </summary>
    Public Function GetTableResName(strResourceName As String) As String

        Select Case strResourceName

            Case "DataCollector"
                Return "CollectorInfo"


        End Select

    End Function

    ''' <summary>
    ''' Builds the collector file path by plain concatenation, so strFolder must already end with a
    ''' path separator. For example, folder "X\" and task "T1" give "X\T1_" followed by the fixed
    ''' file suffix.
    ''' </summary>
    Private Function GetCollectorDbPath(strResourceName As String, strModule As String, strFolder As String)

        Dim strDB As String
        strDB = strFolder & strResourceName & "_HyperVCollector.lst"

        Return strDB

    End Function

    ''' <summary>
    ''' Computes the date range shown in lblAvailableDate. It rebuilds tblPerformanceDateTime,
    ''' stores one row per selected entry with its task's first and last sample time for the chosen
    ''' counter's table, then reads the overall minimum and maximum back from that table.
    ''' </summary>
    Private Sub SetdateRangeValue()
        Dim dtMaxDate As Date
        Dim dtMinDate As Date


        Try
            ' The target is the PerformanceReports store: a file name for Access and a database
            ' name for SQL. As with every IIf here, both lookups are made.
            Dim strDB As String = IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, mGlob.GObj_Monitor_DataHandler.DbName("PerformanceReports"), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("PerformanceReports"))

            If HostAttribute Then

                CreateTemporaryTable(strDB)

                ' One row is stored per entry, so a task selected under several hosts adds several
                ' identical rows, which does not change the overall minimum or maximum.
                For Each entry In lstHost

                    Dim lstMessages As New List(Of String)

                    ' dtMinDate and dtMaxDate are shared by all iterations. A task whose table is
                    ' empty keeps the dates left by the previous task and stores them again.
                    GetMinAndMaxDateTime(entry.TaskName, dtMinDate, dtMaxDate, lstMessages)

                    If lstMessages.Count = 0 Then

                        If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                            StoreMinandMaxDateTime(strDB, "tblPerformanceDateTime", entry.TaskName, dtMinDate, dtMaxDate)

                        ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

                            StoreMinandMaxDateTimeInSQL(strDB, "[" & ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime]", entry.TaskName, dtMinDate, dtMaxDate)

                        End If

                    End If

                Next

                GetMinAndMaxDateTime(strDB, CStr(IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, "tblPerformanceDateTime", "[" & ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime]")), dtMinDate, dtMaxDate)

            ElseIf VMAttribute Then


                CreateTemporaryTable(strDB)

                For Each entry In lstVM

                    Dim lstMessages As New List(Of String)

                    GetMinAndMaxDateTime(entry.TaskName, dtMinDate, dtMaxDate, lstMessages)

                    If lstMessages.Count = 0 Then

                        If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                            StoreMinandMaxDateTime(strDB, "tblPerformanceDateTime", entry.TaskName, dtMinDate, dtMaxDate)

                        ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

                            StoreMinandMaxDateTimeInSQL(strDB, "[" & ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime]", entry.TaskName, dtMinDate, dtMaxDate)

                        End If

                    End If

                Next

                GetMinAndMaxDateTime(strDB, CStr(IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, "tblPerformanceDateTime", "[" & ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime]")), dtMinDate, dtMaxDate)

            End If

            ' Zero ticks means no date was ever assigned. The defaults are today for the end and
            ' yesterday for the start, so the label always shows a range.
            If dtMaxDate.Ticks = 0 Then dtMaxDate = Date.Today

            If dtMinDate.Ticks = 0 Then dtMinDate = Date.Today.AddDays(-1)

            lblAvailableDate.Content = String.Format("From {0} To {1}", dtMinDate.ToString, dtMaxDate.ToString)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "SetDateRangeValue")
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same store-then-aggregate calculation as SetdateRangeValue and shows the result in
    ''' a modal frmReportSelection. No defaults are applied, so a date that was never found is
    ''' passed as the zero Date value.
    ''' </summary>
    Private Sub DateRange_Click(sender As Object, e As RoutedEventArgs)

        Dim dtMaxDate As Date
        Dim dtMinDate As Date
        Dim strDB As String
        Dim frmShowDateRange As frmReportSelection

        Try

            strDB = IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, mGlob.GObj_Monitor_DataHandler.DbName("PerformanceReports"), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("PerformanceReports"))

            If HostAttribute Then

                CreateTemporaryTable(strDB)

                For Each entry In lstHost

                    Dim lstMessages As New List(Of String)

                    GetMinAndMaxDateTime(entry.TaskName, dtMinDate, dtMaxDate, lstMessages)

                    If lstMessages.Count = 0 Then

                        If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                            StoreMinandMaxDateTime(strDB, "tblPerformanceDateTime", entry.TaskName, dtMinDate, dtMaxDate)

                        ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

                            StoreMinandMaxDateTimeInSQL(strDB, "[" & ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime]", entry.TaskName, dtMinDate, dtMaxDate)

                        End If

                    End If

                Next

                GetMinAndMaxDateTime(strDB, CStr(IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, "tblPerformanceDateTime", "[" & ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime]")), dtMinDate, dtMaxDate)

            ElseIf VMAttribute Then

                CreateTemporaryTable(strDB)

                For Each entry In lstVM

                    Dim lstMessages As New List(Of String)

                    GetMinAndMaxDateTime(entry.TaskName, dtMinDate, dtMaxDate, lstMessages)

                    If lstMessages.Count = 0 Then

                        If ADConnectionManager.BackEndDatabase = BaseBackEnd.Access Then

                            StoreMinandMaxDateTime(strDB, "tblPerformanceDateTime", entry.TaskName, dtMinDate, dtMaxDate)

                        ElseIf ADConnectionManager.BackEndDatabase = BaseBackEnd.SQL Then

                            StoreMinandMaxDateTimeInSQL(strDB, "[" & ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime]", entry.TaskName, dtMinDate, dtMaxDate)

                        End If

                    End If

                Next

                GetMinAndMaxDateTime(strDB, CStr(IIf(ADConnectionManager.BackEndDatabase = BaseBackEnd.Access, "tblPerformanceDateTime", "[" & ADConnectionManager.GetSQLTablesName() & "tblPerformanceDateTime]")), dtMinDate, dtMaxDate)

            End If

            ' The range window is created and shown modally on every click, and it blocks this
            ' window until it closes.
            frmShowDateRange = New frmReportSelection

            frmShowDateRange.Text = "Available Dates"

            frmShowDateRange.StartTime = dtMinDate

            frmShowDateRange.EndTime = dtMaxDate

            frmShowDateRange.ShowDialog()

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "DateRange_Click")
        End Try

    End Sub

    ''' <summary>
    ''' PreviewKeyDown tunnels from the window down to the focused control, so Escape closes the
    ''' window whichever child has focus. IsDialogCancelled is left as it was.
    ''' </summary>
    Private Sub PerformanceWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            If e.Key = Key.Escape Then
                Me.Close()

            End If
        Catch ex As Exception

        End Try

    End Sub


End Class
