' Runs a three-step wizard window that sets up a data collector task for virtual machines and
' shows each step in Frame1. ToggleFrames reads VnuPage to pick the page: host and VM selection,
' collector settings with its schedule, then a summary. When a step's checks fail, it lowers
' VnuPage again. Entering the settings step copies the host page's tables into this window's
' fields. In Edit mode, SaveTaskDetails reads the existing task's schedule and fills the settings
' page controls with it. The status updater's ProcessStart handler loads a host's VM list using
' the credential fields stored here.
Imports System.IO
Imports CommonUtilities
Imports Hyper_V_Suite_Common
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports Pelvera.Windows.Application.UI
Imports System.ComponentModel
Imports Pelvera.Windows.Application.Utilities
Imports Hyper_V_Suite_ARKWE_Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Pelvera.Windows.Application.Vista.Windows
Imports System.Windows.Media.Animation
Imports PelveraTaskScheduler

Partial Public Class DataCollector
    Inherits System.Windows.Window

    ''' <summary>
    ''' Schedule for the task. It is built before the settings page is first shown and then replaced
    ''' with the settings page's objScheduleInfo after each navigation to that page.
    ''' </summary>
    Dim VlobjSchedule As ScheduleInfo
    Private VpgDataCollectorSettings As PgDataCollectorSettings
    Private VpgHostSelection As PgHostSelection
    Private VpgCollectorSummary As pgCollectorSummary
    ''' <summary>
    ''' Current wizard step read by ToggleFrames: 1 shows host selection, 2 shows settings, 3 shows
    ''' the summary.
    ''' </summary>
    Private VnuPage As Int16
    ''' <summary>
    ''' Counter selections taken from the host page when entering step 2. Nothing or zero rows keeps
    ''' the wizard on step 1.
    ''' </summary>
    Private CounterTable As DataTable
    ''' <summary>
    ''' Credentials and target host for the "LoadVMs" process. VstrIsDomain equal to "Y" marks a
    ''' domain connection, and any other value is treated as not a domain.
    ''' </summary>
    Private VstrPassword As String
    Private VstrIsDomain As String
    Private VstrUserName As String
    Private VstrHostName As String
    Private HostlistWithCrds As Dictionary(Of String, String)
    Private Hostlist As Dictionary(Of String, String)
    Private HostDomains As Dictionary(Of String, String)

    ''' <summary>
    ''' Gets the VM names for one host from mGlob.GetVMList, passing True for the domain flag only
    ''' when VstrIsDomain is "Y". An exception is logged and the list created at the start, still
    ''' empty, is returned.
    ''' </summary>
    Public Function LoadVMs(ByVal strHost As String, ByVal strUserName As String, ByVal strPassword As String) As List(Of String)
        Dim listVMs As New List(Of String)
        Try
            Dispatcher.Invoke(Sub()

                              End Sub)
            listVMs = Hyper_V_Suite_Common.mGlob.GetVMList(strHost, strUserName, strPassword, IIf(VstrIsDomain = "Y", True, False))
        Catch sExc As Exception
            WriteToLog(Err.Number, sExc.Message, "Hyper-V_Suite-Main-DataCollector", "LoadVMs")
        End Try
        Return listVMs
    End Function

    ''' <summary>
    ''' Makes the status updater non-cancellable and sets it to marquee before branching on the
    ''' process name. Because of this, even the "LoadServers" case, which returns at once, leaves
    ''' those settings in place.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(sender As Object, e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        ' Show the process information start
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try
            Select Case e.ProcessName

                Case "LoadServers"
                    Return

                Case "LoadVMs"
                    Dispatcher.Invoke(Sub()

                                      End Sub)
                    ' Uses whatever VstrHostName, VstrUserName and VstrPassword hold when the
                    ' process starts, so they must be set before it is launched.
                    hostVMlist = LoadVMs(VstrHostName, VstrUserName, VstrPassword)

                Case "ConnectDomain"
                    Dispatcher.Invoke(Sub()

                                      End Sub)
            End Select
        Catch Sysexc As Exception
            WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "objStatusUpdater_ProcessStart")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the page for the current VnuPage after checking the data the step needs. A failed
    ''' check lowers VnuPage by one and exits before the button and marker updates at the end.
    ''' </summary>
    Private Sub ToggleFrames()
        Try
            If VnuPage = 1 Then
                'Host-vm selection 
                Me.Frame1.Navigate(VpgHostSelection)

            ElseIf VnuPage = 2 Then


                Dim integer_inc As Integer
                Dim schedule_freq As String
                Dim override_schedule_present As String


                ' The new collections made here are replaced at once by the host page's own
                ' objects, so these fields share the host page's dictionaries and table rather
                ' than copies.
                hostVMlist = New List(Of String)
                Hostlist = New Dictionary(Of String, String)
                HostlistWithCrds = New Dictionary(Of String, String)
                HostDomains = New Dictionary(Of String, String)
                HostlistWithCrds = VpgHostSelection.HostsCredentials
                CounterTable = VpgHostSelection.CounterTable
                Hostlist = VpgHostSelection.Hostlist
                HostDomains = VpgHostSelection.HostDomains

                ' A missing table and an empty table give the same message and both return the
                ' wizard to step 1.
                If IsNothing(CounterTable) Then
                    MessageBox.Show("Select counter(s) for at least one Host/VM", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    VnuPage = VnuPage - 1
                    Exit Sub
                End If
                If CounterTable.Rows.Count = 0 Then

                    MessageBox.Show("Select counter(s) for at least one Host/VM", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    VnuPage = VnuPage - 1
                    Exit Sub
                End If

                ' The schedule is loaded only while cboScheduleTask has no selection, so coming back to page 2
                ' keeps what the user already changed.
                If VpgDataCollectorSettings.cboScheduleTask.SelectedIndex = -1 Then
                    VlobjSchedule = New ScheduleInfo
                    ' Edit mode rebuilds the controls from the stored task and its monitor
                    ' interval. Every other mode fills VlobjSchedule with GetDefaultSchedule.
                    Select Case gTaskSettings.Mode
                        Case "Edit"
                            schedule_freq = ""
                            override_schedule_present = ""
                            SaveTaskDetails(Trim(gTaskSettings.TaskName), VlobjSchedule)

                            ' The schedule source depends on the back end: with Access it is the
                            ' ScheduleMonitor.lst file path, otherwise the SQL name from
                            ' SingleSQLDbName("MonitorSchedule"). The three variables after the
                            ' task name are then read as the interval number, its unit and the
                            ' start-up flag.
                            FindScheduleInterval(IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), gTaskSettings.TaskName, integer_inc, schedule_freq, override_schedule_present)
                            VpgDataCollectorSettings.dtpNumericValue.Value = integer_inc
                            VpgDataCollectorSettings.cboInterval.SelectedItem = schedule_freq

                            ' Values other than "Y" or "N" leave chkStartUp as it was.
                            If override_schedule_present = "Y" Then
                                VpgDataCollectorSettings.chkStartUp.IsChecked = True
                            ElseIf override_schedule_present = "N" Then
                                VpgDataCollectorSettings.chkStartUp.IsChecked = False
                            End If
                            VpgDataCollectorSettings.objScheduleInfo = VlobjSchedule
                            Units = VpgDataCollectorSettings.Units
                            Intervals = VpgDataCollectorSettings.Intervals
                        Case Else
                            GetDefaultSchedule(VlobjSchedule)
                            VpgDataCollectorSettings.objScheduleInfo = VlobjSchedule
                    End Select
                End If
                Me.Frame1.Navigate(VpgDataCollectorSettings)
                ' Read after navigation, so steps 3 and later work on the object held by the
                ' settings page.
                VlobjSchedule = VpgDataCollectorSettings.objScheduleInfo

            ElseIf VnuPage = 3 Then
                ' A name is rejected here only when it has a character invalid in file names and
                ' also no dot. For example "a/b" is rejected, while "a/b.c" goes on to
                ' IsvalidTaskName.
                If (Not VpgDataCollectorSettings.txtTaskName.Text.Trim().IndexOfAny(Path.GetInvalidFileNameChars()) = -1) And VpgDataCollectorSettings.txtTaskName.Text.Trim().Contains(".") = False Then
                    MessageBox.Show("Task name contains some special characters. Remove them and click Next to save the task", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    VnuPage = VnuPage - 1
                    Exit Sub
                End If
                If IsvalidTaskName(Trim(VpgDataCollectorSettings.txtTaskName.Text), gTaskSettings.Mode) = False Then
                    ' An empty name gives no message but still keeps the wizard on step 2.
                    If Trim(VpgDataCollectorSettings.txtTaskName.Text) <> "" Then MsgBox("Enter a valid Task Name", MsgBoxStyle.Information, "SELLETO")
                    VnuPage = VnuPage - 1
                    Exit Sub
                End If
                ' Read again because the user may have changed units or intervals on step 2.
                Units = VpgDataCollectorSettings.Units
                Intervals = VpgDataCollectorSettings.Intervals
                VpgCollectorSummary.dxy.Content = Trim(VpgDataCollectorSettings.txtTaskName.Text)
                ' Both summary grids are built before the summary page is shown, so it opens with
                ' current data.
                ConstructHistoricalSummaryDataGrid()
                ConstructCollectorSummaryDataGrid()
                Me.Frame1.Navigate(VpgCollectorSummary)
            ElseIf VnuPage = 4 Then


            End If
            ' The Previous button is enabled once past step 1. Nothing in this method disables it
            ' again.
            If VnuPage > 1 Then
                btnprev.IsEnabled = True
            End If
            ' Step 3 is the last page, so Next becomes Finish there and reverts to Next on any
            ' other step.
            If VnuPage = 3 Then ' Summary page
                btnNext.Content = "_Finish"
            Else
                btnNext.Content = "_Next"
            End If
            AlignMarkerImage()
            SetStyleClass()
        Catch sysexc As Exception
            WriteToLog(Err.Number, sysexc.Message, "Hyper-V_Suite-Main-DataCollector", "ToggleFrames")
        End Try
    End Sub

    ''' <summary>
    ''' When chkConnectas is checked no credentials are needed and the result is True. Otherwise the user
    ''' name must be non-empty and pass IsValidAccountName, and the password must be non-empty. An
    ''' exception leaves the last value of success.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        ' Also returned as it stands when an exception is caught and logged.
        Dim success As Boolean = False
        Try
            If VpgHostSelection.chkConnectas.IsChecked = False Then
                If (String.IsNullOrEmpty(VpgHostSelection.txtUserName.Text.Trim().ToString())) Then
                    MessageBox.Show("Enter a valid user name in domain\username format.", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return (False)
                Else
                    If (Hyper_V_Suite_Common.mGlob.IsValidAccountName(VpgHostSelection.txtUserName.Text.Trim().ToString())) = True Then
                        success = True
                        If VpgHostSelection.chkConnectas.IsChecked = False Then
                            If (String.IsNullOrEmpty(VpgHostSelection.txtPassword.Password.Trim().ToString())) Then
                                MessageBox.Show("Password field cannot be empty.", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Error)
                                success = False
                                Return (False)
                            Else
                                success = True
                            End If
                        End If
                    Else
                        success = False
                        MessageBox.Show("Enter a valid user name in domain\username format.", "ARKWE", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return (False)
                    End If
                    Return (success)
                End If
            Else
                success = True
            End If
        Catch sysExcp As Exception
            WriteToLog(Err.Number, Err.Description, "Hyper-V_Suite-Main-DataCollector", "ValidateContextDetails")
        End Try
        Return (success)
    End Function


    ''' <summary>
    ''' Reads the schedule, creates the task, then copies the schedule back into the settings page
    ''' controls. Returns False only when GetScheduleInfo returns False or CreateSchedule returns Nothing.
    ''' </summary>
    Private Function SaveTaskDetails(ByRef TaskName As String, ByRef objScheduleInfo As ScheduleInfo) As Boolean
        ' Gets set to True after CreateSchedule succeeds. The value from IsTaskExists is therefore
        ' overwritten before it is used.
        Dim m_blnIsTaskExists As Boolean
        ' With Resume Next, a failing control assignment below does not stop the method. It runs
        ' on to the end and returns True.
        On Error Resume Next
        Me.Cursor = Cursors.Wait
        ' When reading the task details fails, the cursor is restored and the method returns False
        ' before any schedule is created.
        If GetTaskDetails(TaskName, objScheduleInfo) = False Then
            Me.Cursor = Cursors.Arrow
            SaveTaskDetails = False
            Exit Function
        End If
        Err.Clear()
        m_blnIsTaskExists = IsTaskExists(TaskName)
        ' A Nothing result from CreateSchedule ends with False and leaves the settings controls
        ' untouched.
        If CreateSchedule(TaskName, objScheduleInfo.m_strRunAs, objScheduleInfo.m_strPassword) Is Nothing Then
            Me.Cursor = Cursors.Arrow
            SaveTaskDetails = False
            Exit Function
        Else
            m_blnIsTaskExists = True
            objScheduleInfo.m_blnIsReCreated = Not (m_blnIsTaskExists)
            VpgDataCollectorSettings.txtTaskName.Text = objScheduleInfo.m_strTaskName
            If m_blnIsTaskExists = True Then
                ' Schedule types below 3 map straight to the cboScheduleTask index, higher ones shift down by
                ' one: type 2 gives index 2, type 4 gives index 3.
                VpgDataCollectorSettings.cboScheduleTask.SelectedIndex = IIf(objScheduleInfo.m_lScheduleType < 3, objScheduleInfo.m_lScheduleType, objScheduleInfo.m_lScheduleType - 1)

                ' Picks the fields to fill from the combo's text after its index was set just
                ' above. "At System startup" and "At Logon" fill nothing, and "When idle" fills
                ' UDMin.
                Select Case VpgDataCollectorSettings.cboScheduleTask.Text
                    Case "Daily"
                        VpgDataCollectorSettings.UDDay.Text = objScheduleInfo.m_varvnInterval
                    Case "Weekly"
                        VpgDataCollectorSettings.UDWeek.Text = objScheduleInfo.m_varvnInterval
                        ' Each weekday box is checked when its caption, with the "&" access-key
                        ' marker removed and made upper case, appears inside m_varvmsMax. For
                        ' example, "&Monday" becomes "MONDAY" and is checked if m_varvmsMax
                        ' contains "MONDAY".
                        VpgDataCollectorSettings.Sunday.IsChecked = IIf(InStr(objScheduleInfo.m_varvmsMax, UCase(Replace(VpgDataCollectorSettings.Sunday.Content, "&", ""))) > 0, True, False)

                        VpgDataCollectorSettings.Monday.IsChecked = IIf(InStr(objScheduleInfo.m_varvmsMax, UCase(Replace(VpgDataCollectorSettings.Monday.Content, "&", ""))) > 0, True, False)

                        VpgDataCollectorSettings.Tuesday.IsChecked = IIf(InStr(objScheduleInfo.m_varvmsMax, UCase(Replace(VpgDataCollectorSettings.Tuesday.Content, "&", ""))) > 0, True, False)

                        VpgDataCollectorSettings.Wednesday.IsChecked = IIf(InStr(objScheduleInfo.m_varvmsMax, UCase(Replace(VpgDataCollectorSettings.Wednesday.Content, "&", ""))) > 0, True, False)

                        VpgDataCollectorSettings.Thursday.IsChecked = IIf(InStr(objScheduleInfo.m_varvmsMax, UCase(Replace(VpgDataCollectorSettings.Thursday.Content, "&", ""))) > 0, True, False)

                        VpgDataCollectorSettings.Friday.IsChecked = IIf(InStr(objScheduleInfo.m_varvmsMax, UCase(Replace(VpgDataCollectorSettings.Friday.Content, "&", ""))) > 0, True, False)

                        VpgDataCollectorSettings.Saturday.IsChecked = IIf(InStr(objScheduleInfo.m_varvmsMax, UCase(Replace(VpgDataCollectorSettings.Saturday.Content, "&", ""))) > 0, True, False)

                    Case "Monthly"
                        ' For a monthly schedule, type 2 selects a day of the month and enables
                        ' only UDMonthDay. Otherwise, week and weekday indices come from
                        ' m_lRunWeek and m_lWeekDays.
                        If objScheduleInfo.m_lScheduleType = 2 Then
                            VpgDataCollectorSettings.optDay.IsChecked = True
                            VpgDataCollectorSettings.cboday.IsEnabled = False
                            VpgDataCollectorSettings.cboWeek.IsEnabled = False

                            VpgDataCollectorSettings.UDMonthDay.IsEnabled = True
                            VpgDataCollectorSettings.UDMonthDay.Text = objScheduleInfo.m_varvnInterval

                        Else
                            VpgDataCollectorSettings.optThe.IsChecked = True
                            VpgDataCollectorSettings.UDMonthDay.IsEnabled = False
                            VpgDataCollectorSettings.cboday.IsEnabled = True
                            VpgDataCollectorSettings.cboWeek.IsEnabled = True
                            VpgDataCollectorSettings.cboWeek.SelectedIndex = objScheduleInfo.m_lRunWeek
                            VpgDataCollectorSettings.cboday.SelectedIndex = objScheduleInfo.m_lWeekDays
                        End If
                    Case "Once"
                        VpgDataCollectorSettings.DtpOnce.SelectedDate = objScheduleInfo.m_strStartDate

                    Case "At System startup"
                    Case "At Logon"
                    Case "When idle"
                        VpgDataCollectorSettings.UDMin.Text = objScheduleInfo.m_varvnInterval
                End Select
                ' Only combo indices 0 to 3 take a start time. It is built from the start date and
                ' time joined by a space and wrapped in "#".
                Select Case VpgDataCollectorSettings.cboScheduleTask.SelectedIndex
                    Case 0, 1, 2, 3
                        VpgDataCollectorSettings.dtpStartTime.Value = "#" & objScheduleInfo.m_strStartDate & " " & objScheduleInfo.m_strStartTime & "#"
                End Select
            End If
        End If
        ' Also reached after any error skipped by Resume Next, so True does not prove every
        ' control was filled.
        SaveTaskDetails = True
        Me.Cursor = Cursors.Arrow
    End Function


End Class
