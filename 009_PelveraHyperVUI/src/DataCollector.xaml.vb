' Drives a three-page wizard window that gathers hosts, monitors and schedule options for a
' data-collection task, and on Finish stores per-host collector data and registers the schedule.
' Window_Loaded shows the host page first and, in edit mode, ticks the monitor checkboxes that
' match the stored report list. btnNext_Click moves intCurrentControl forward until the last page,
' where its Finish branch checks the task name, saves VM details for each key of dicHostCred,
' probes remote endpoints and writes the task, status, purge and mail settings. The dictionaries
' dicHostCred, dicVMCol and dicVMDeatils carry host credentials and VM selections into that
' branch; if dicHostCred is empty, no VM details are saved. When run-at-startup is ticked,
' SetScheduleAtStartUp writes a temporary schedule XML and starts an elevated evaluator process;
' otherwise the user is asked for credentials and CreateSchedule is called.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Pelvera.Windows.Application.UI
Imports Microsoft.Win32
Imports System.IO
Imports System.Net.Mail
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Xml
Imports System.Xml.XPath
Imports System.Security.AccessControl
Imports Pelvera.Windows.Management
Imports System.DirectoryServices
Imports System.Security.Cryptography
Imports Pelvera.Hyper_V.Common
Imports System.Threading.Tasks
Imports System.Management
Imports Pelvera.Windows.Management.ManagementClasses
Imports System.Windows
Imports System.Windows.Controls
Imports obj=Pelvera.Windows.Management.Win32ProcessPerformanceCounters
Imports System.Management.Automation

''' <summary>
''' Interaction logic for DataCollector.xaml
''' </summary>
''' <remarks></remarks>

Partial Public Class DataCollector
    Inherits Window



#Region "New Code For Wizard Scheduling"
    Private WithEvents objStatusUpdater As ProcessStatusUpdater = New ProcessStatusUpdater(False)     'Progress status updater object
    ''' <summary>
    ''' Passed as the source name to every WriteToLog call in this class, so log entries from this
    ''' window can be grouped.
    ''' </summary>
    Private Const tsVirtualizationHost As String = "Hyper-V_Suite-Main-DataCollector"
    ''' <summary>
    ''' SetScheduleAtStartUp reads the start date, the end-date flag and value, the repeat settings
    ''' and the selected months from this object for every schedule type except the startup, logon
    ''' and idle cases.
    ''' </summary>
    Private objScheduleInfo As New ScheduleInfo
    Private blnFlag As Boolean
    ''' <summary>
    ''' Backing list for lstReport; GetAlreadyDataCollectorConfigDetails fills it with stored report
    ''' names, and the Finish loop replaces it with a new empty list for each host.
    ''' </summary>
    Public _lstReport As New List(Of String)
    Dim wizError As DeliverySettings = New DeliverySettings
    ''' <summary>
    ''' Task Settings Object
    ''' </summary>
    ''' <remarks></remarks>
    Public gTaskSettings As New ScheduledTask
    Dim myForm As frmAdditionalMailSettings = New frmAdditionalMailSettings
    Dim pgExport As pgExport = New pgExport
    Dim PgDataCollectorSettings As PgDataCollectorSettings = New PgDataCollectorSettings
    ''' <summary>
    ''' The Mode test runs in the field initializer, while gTaskSettings is still the freshly
    ''' created object, so Window_Loaded builds this page again once a caller has set Mode and
    ''' TaskName.
    ''' </summary>
    Dim pgAdditionalHosts As PgHostSelection = New PgHostSelection(IIf(gTaskSettings.Mode = "Edit", True, False), gTaskSettings.TaskName)
    Dim pgAdditionalHyperVServer As pgMonitorSelection = New pgMonitorSelection(IIf(gTaskSettings.Mode = "Edit", True, False), gTaskSettings.TaskName)
    Dim pgAdditionalCounters As PgCounterSelection = New PgCounterSelection
    Dim pgMasterScheduleViewer As pgCollectorSummary = New pgCollectorSummary
    ''' <summary>
    ''' Total Number of controls
    ''' </summary>
    ''' <remarks></remarks>
    Dim intTotalControls As Int16 = 3
    ''' <summary>
    ''' Current User Control
    ''' </summary>
    ''' <remarks></remarks>
    Dim intCurrentControl As Int16
    ''' <summary>
    ''' Backing store for Intervals; it is copied from the settings page on Finish and handed to
    ''' CreateScheduler together with Units.
    ''' </summary>
    Dim intGlobRepeatDur As Integer
    Dim strGlobRepeatDurUnit As String
    Public Property lstReport() As List(Of String)
        Get
            Return _lstReport
        End Get
        Set(ByVal value As List(Of String))
            _lstReport = value
        End Set
    End Property
    Public Property Intervals() As Integer
        Get
            Intervals = intGlobRepeatDur
        End Get
        Set(ByVal value As Integer)
            intGlobRepeatDur = value
        End Set
    End Property
    Public Property Units() As String
        Get
            Units = strGlobRepeatDurUnit
        End Get
        Set(ByVal value As String)
            strGlobRepeatDurUnit = value
        End Set
    End Property
    ''' <summary>
    ''' Variable to store taskname
    ''' </summary>
    ''' <remarks></remarks>
    Private strTaskName As String
    ''' <summary>
    ''' FormTableCreateQuery fills this per host, and Finish filters it with DataTable.Select on
    ''' HostName and VMName to find host-level rows and VM lists.
    ''' </summary>
    Private dtDatacollectorInfo As New DataTable

    Private strStartDate As String
    Private strEndDate As String
    Private strStartTime As String
    Private bRepeatStatus As Boolean
    Private blnStatus As Boolean
    Private strVMValue As String
    Private strVMList As String
    Public hostVMlist As List(Of String)
    ''' <summary>
    ''' Each value must contain at least one '|', because the second Finish loop passes elements 0
    ''' and 1 of the split value to CheckIsEndPointAvailable.
    ''' </summary>
    Dim dicVMDeatils As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by host name; Finish takes the entries whose key equals the current host, and because
    ''' dictionary keys are unique that yields zero or one filter host.
    ''' </summary>
    Dim dicVMCol As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps host name to password; its keys drive both Finish loops, and the value is passed as the
    ''' password when VM details are saved.
    ''' </summary>
    Dim dicHostCred As New Dictionary(Of String, String)


    ''' <summary>
    ''' Declares the Win32 CredWriteW entry point with Unicode marshalling; SetLastError lets
    ''' Marshal.GetLastWin32Error report the reason when it returns False.
    ''' </summary>
    <DllImport("Advapi32.dll", EntryPoint:="CredWriteW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CredWrite(<[In]()> ByRef userCredential As CREDENTIALS, <[In]()> ByVal flags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Only loads the XAML, so a caller must set gTaskSettings after construction and before the
    ''' Loaded event for edit mode to take effect.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub


    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim strMethodName As String = ""
        Try
            ' Set inside the Try so the catch block can name the method in the log entry.
            strMethodName = "Window_Loaded"
            If gTaskSettings.Mode = "Edit" Then
                Me.Title = Me.Title & " (" & gTaskSettings.TaskName & ")"
                GetAlreadyDataCollectorConfigDetails()
                pgAdditionalHosts = New PgHostSelection(IIf(gTaskSettings.Mode = "Edit", True, False), gTaskSettings.TaskName)
                ' The name identifies the stored task being edited, so it is shown but locked.
                PgDataCollectorSettings.txtTaskName.IsReadOnly = True
                PgDataCollectorSettings.txtTaskName.Text = gTaskSettings.TaskName
            End If

            ' Page index 1 is the host page; btnNext_Click advances it up to intTotalControls.
            intCurrentControl = 1
            Me.Frame1.Navigate(pgAdditionalHosts)
            Pgtransmission()
            UpdateButtonStatus()
        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so the window still opens, possibly with
            ' only part of the edit-mode state loaded.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message & " -" & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""), tsVirtualizationHost, strMethodName)
        End Try
    End Sub

    Private Sub GetAlreadyDataCollectorConfigDetails()
        If Not String.IsNullOrWhiteSpace(gTaskSettings.TaskName) Then
            ' With BackEndDatabase 0 the reports come from a list file under the application path;
            ' any other value reads them from the SQL database name for MonitorSchedule.
            GetSelectedReports(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), gTaskSettings.TaskName, lstReport)
            For Each strReport In lstReport
                ' Report names become checkbox names by dropping dashes and spaces, e.g. "Memory -
                ' Usage" becomes "Memory  Usage" and then "MemoryUsage".
                Dim strText = strReport.Replace("-", "").Trim
                strText = strText.Replace(" ", "")
                Dim col As Object = pgAdditionalHyperVServer.FindName(strText)
                ' FindName returns Nothing when no element has that name, and TypeOf Nothing is
                ' False, so unmatched reports are skipped; col is Object, so IsChecked is set
                ' late-bound.
                If TypeOf col Is CheckBox Then
                    col.IsChecked = True
                End If
            Next
        End If


    End Sub


#Region "Next Button Click"
    ''' <summary>
    ''' Click event for next & finish button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        ' The underscore is the WPF access-key marker, so this branch runs only on the last page,
        ' whose button reads Finish.
        If btnNext.Content = "_Finish" Then
            Dim chkruntask As Boolean = False
            ' IsChecked is a nullable Boolean, and an unset (Nothing) value counts as False here.
            If PgDataCollectorSettings.chkRunComputerHealth.IsChecked Then
                chkruntask = True
            Else
                chkruntask = False
            End If
            If String.IsNullOrEmpty(PgDataCollectorSettings.txtTaskName.Text.Trim()) Then

                MsgBox("Enter a Task Name", MsgBoxStyle.Information, "SELLETO")
                Exit Sub
            Else
                If Not IsvalidTaskName(Trim(PgDataCollectorSettings.txtTaskName.Text), gTaskSettings.Mode) Then
                    MsgBox("Enter a valid Task Name", MsgBoxStyle.Information, "SELLETO")
                    Exit Sub
                End If
            End If

            ' The shared data handler gets the task name before any per-host database calls, which
            ' work from its global state.
            mGlob.GObj_Monitor_DataHandler.GstrTaskName = PgDataCollectorSettings.txtTaskName.Text.Trim()
            strTaskName = PgDataCollectorSettings.txtTaskName.Text.Trim()
            Me.Units = PgDataCollectorSettings.Units
            Me.Intervals = PgDataCollectorSettings.Intervals
            Dim dbLocation As String = ""
            Dim lstHosts As List(Of String)
            Dim lstHosts1 As IEnumerable(Of KeyValuePair(Of String, String))
            Dim lstVMHosts As List(Of String)
            Dim dthostVm() As DataRow
            Dim CheckVMAvailablity As Boolean
            Me.Cursor = System.Windows.Input.Cursors.Wait
            ' Earlier saved rows and stored details for this task are cleared first, so saving
            ' again replaces them instead of adding duplicates.
            m_SavedTaskRows.Clear()
            ClearTaskDetailsRows(PgDataCollectorSettings.txtTaskName.Text.Trim())
            For Each tempstrhost In dicHostCred.Keys.Distinct()
                lstReport = New List(Of String)
                mGlob.GObj_Monitor_DataHandler.GStr_Host = tempstrhost
                ' 0 selects the file database and 1 the SQL backend; each makes sure the
                ' DataCollector store exists for the current host before its location is read.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.GObj_Monitor_DataHandler.CheckDb("DataCollector")
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                    mGlob.GObj_Monitor_DataHandler.CheckSQLDBTables("DataCollector")
                End If
                ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called
                ' whichever backend is chosen.
                dbLocation = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, mGlob.GObj_Monitor_DataHandler.DbName("DataCollector"), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("DataCollector"))
                'Storinghosts
                FormTableCreateQuery(dbLocation, tempstrhost, dtDatacollectorInfo)
                lstHosts = New List(Of String)
                lstHosts1 = From c In dicVMCol Where c.Key.Equals(tempstrhost) Select c
                For Each tmp In lstHosts1
                    If Not String.IsNullOrWhiteSpace(tmp.Key) Then
                        lstHosts.Add(tmp.Key)
                    End If
                Next

                dthostVm = Nothing
                ' Quotes are doubled for the DataTable filter syntax, e.g. host a'b becomes
                ' 'a''b'.
                dthostVm = dtDatacollectorInfo.Select("HostName ='" & tempstrhost.Replace("'", "''") & "' AND VMName ='" & String.Empty & "'")
                ' CheckVMAvailablity is True only when the host has a row with an empty VMName,
                ' and that flag is passed to every save for this host.
                If dthostVm.Length = 0 Then
                    CheckVMAvailablity = False
                Else
                    CheckVMAvailablity = True
                End If
                Dim dbPassword As String = String.Empty
                ' The key comes from dicHostCred itself, so the lookup always succeeds here.
                dicHostCred.TryGetValue(tempstrhost, dbPassword)
                lstVMHosts = New List(Of String)
                ' VMs are saved first with an empty filter host, then once more for each entry
                ' from dicVMCol with that host as the filter.
                GetVMCollInDataSet(lstVMHosts, tempstrhost, dtDatacollectorInfo)
                For Each name As String In lstVMHosts
                    SaveDataCollectorVMDetails(PgDataCollectorSettings.txtTaskName.Text.Trim(), name, dbPassword, tempstrhost, "", CheckVMAvailablity, False)
                Next
                If (lstHosts.Count > 0) Then
                    For Each strHost In lstHosts
                        lstVMHosts = New List(Of String)
                        GetFilterVMCollInDataSet(lstVMHosts, tempstrhost, strHost, dtDatacollectorInfo)
                        For Each name As String In lstVMHosts
                            SaveDataCollectorVMDetails(PgDataCollectorSettings.txtTaskName.Text.Trim(), name, dbPassword, tempstrhost, strHost, CheckVMAvailablity, False)
                        Next
                    Next
                End If

            Next

            ' Every host is paired with every VM entry, and the local machine is skipped by a
            ' case-insensitive name match; e.g. two hosts and three VMs give six probes, or three
            ' if one host is local.
            For Each tempstrhost In dicHostCred.Keys
                Dim vmList As String
                Dim password As String = String.Empty
                dicHostCred.TryGetValue(tempstrhost, password)
                For Each tempVM In dicVMDeatils.Keys
                    vmList = String.Empty
                    dicVMDeatils.TryGetValue(tempVM, vmList)
                    Dim tempvVMlist As String() = vmList.Split("|")
                    If Not String.Equals(tempstrhost, System.Environment.MachineName, StringComparison.InvariantCultureIgnoreCase) Then
                        CheckIsEndPointAvailable(tempstrhost, tempvVMlist(0), tempvVMlist(1))
                    End If
                Next
            Next

            ' The interval and unit come from the settings page and were copied into Intervals and
            ' Units above.
            CreateScheduler(PgDataCollectorSettings.txtTaskName.Text.Trim(), Me.Intervals, Me.Units, chkruntask)
            Dim strEvent As String = String.Empty
            Dim blnCreateDB As Boolean = False
            ' strEvent tags the backend type for the task settings; blnCreateDB is True only for
            ' SQL with SQLDatabaseCreation 0.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                strEvent = "MDB"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                strEvent = "SQL"
                If Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation = 0 Then
                    blnCreateDB = True
                Else
                    blnCreateDB = False
                End If
            End If
            ' Status settings are written only for new tasks, so edits keep the stored status.
            If gTaskSettings.Mode <> "Edit" Then
                CheckSetTaskStatusSettings(PgDataCollectorSettings.txtTaskName.Text.Trim())
            End If
            ' Any non-zero EnumerationMode is stored as 1, so only 0 and 1 are written.
            Hyper_V_Suite_Common.mGlob.CheckandCreateTaskSettings(Hyper_V_Suite_Common.mGlob.CurrentPath("MonitorSchedules.XML", True), Trim(PgDataCollectorSettings.txtTaskName.Text.Trim()), strEvent, blnCreateDB, IIf(Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = 0, 0, 1))

            CheckSetTaskPurgeDataSettings(PgDataCollectorSettings.txtTaskName.Text.Trim())
            CheckSetTaskMailSettings(PgDataCollectorSettings.txtTaskName.Text.Trim())
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            ' The run-at-startup path registers through the evaluator process instead of asking
            ' for account credentials.
            If chkruntask Then
                SetScheduleAtStartUp()
                ' The window closes only when the marker file exists; deleting it keeps a later
                ' run from seeing a stale marker.
                If System.IO.File.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("TaskCreated.txt", True)) Then
                    System.IO.File.Delete(Hyper_V_Suite_Common.mGlob.CurrentPath("TaskCreated.txt", True))
                    Me.Close()
                End If
            Else
                Dim credential As New frmTaskScheduler
                Dim strUsername As String = ""
                Dim strPwd As String = ""
                ' A Windows Forms dialog collects the account under which the scheduled task will
                ' run; cancelling leaves the wizard open.
                Dim result As System.Windows.Forms.DialogResult = credential.ShowDialog()
                If (result = System.Windows.Forms.DialogResult.OK) Then
                    strUsername = credential.UserName
                    strPwd = credential.PassWord
                    CreateSchedule(PgDataCollectorSettings.txtTaskName.Text.Trim(), strUsername, strPwd)
                    ' If the task is still not registered, the method returns without a message
                    ' and the window stays open.
                    If Not mGlob.IsTaskExist(strTaskName) Then Exit Sub
                    If gTaskSettings.Mode = "Edit" Then
                        MsgBox("Task has been updated successfully.", MsgBoxStyle.Information, "SELLETO")
                    Else
                        MsgBox("Task created successfully.", MsgBoxStyle.Information, "SELLETO")
                    End If
                    Me.Close()
                End If
            End If
        End If
        ' Also runs after the Finish branch, but on the last page intCurrentControl already equals
        ' 3, so only pages 1 to 2 and 2 to 3 advance here.
        If intCurrentControl < intTotalControls Then
            intCurrentControl = intCurrentControl + 1
            UpdateUI()
        End If
    End Sub
#End Region


#Region "Update Indicator for TaskScheduler"
    ''' <summary>
    ''' Modified routine for Newer Taskscheduler
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetScheduleAtStartUp()
        Dim strstarttime As String = ""
        Dim strenddate As String = ""
        Dim strstartdate As String = ""
        Dim lngmnt As Integer
        Dim intRepeatInt As Integer
        Dim intRepeatdur As Integer
        Dim blnRepeatStatus As Boolean
        Dim strTaskMode As String = ""
        Dim blnMonthly As Boolean
        Dim MonthlyNum As Integer
        Dim MonthlyDayInt As Integer
        Dim MonthlyDayText As Integer
        Dim dtObj As DateTime
        Try
            ' The old temporary schedule file is removed so the evaluator reads only the settings
            ' written in this call.
            If System.IO.File.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True)) Then
                System.IO.File.Delete(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True))
            End If
            If gTaskSettings.Mode = "Edit" Then
                strTaskMode = "Edit"
            Else
                strTaskMode = "Create"
            End If
            ' The repeat combo text selects both the Case branch and the interval name written to
            ' the XML.
            Dim strTaskInterval As String = PgDataCollectorSettings.cboRepeatSchedule.Text

            Select Case PgDataCollectorSettings.cboRepeatSchedule.Text
                Case "Daily"
                    ' Integer.Parse throws on a non-numeric value; the catch logs it and the
                    ' evaluator is not started.
                    lngmnt = Integer.Parse(PgDataCollectorSettings.UDDay.Text.ToString())
                    dtObj = PgDataCollectorSettings.dtpStartTime.Value
                    ' "HH:mm" is 24-hour, e.g. 2:05 PM becomes "14:05".
                    strstarttime = dtObj.ToString("HH:mm")
                    strstartdate = objScheduleInfo.m_strStartDate
                    If objScheduleInfo.m_blnEndDate Then
                        strenddate = objScheduleInfo.m_strEndDate
                    Else
                        strenddate = ""
                    End If
                    ' Repeat values are copied only when repeat is enabled; otherwise they stay
                    ' False and 0.
                    If objScheduleInfo.m_blnRepeat Then
                        blnRepeatStatus = objScheduleInfo.m_blnRepeat
                        intRepeatdur = objScheduleInfo.m_varRepeatDur
                        intRepeatInt = objScheduleInfo.m_varRepeatCnt
                    End If

                    mGlob.CheckandCreateTaskSettingForDaily(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True), Trim(PgDataCollectorSettings.txtTaskName.Text.Trim()), strTaskInterval, lngmnt, strstartdate, strenddate, strstarttime, blnRepeatStatus, intRepeatInt, intRepeatdur, strTaskMode)
                Case "Weekly"
                    lngmnt = Integer.Parse(PgDataCollectorSettings.UDWeek.Text.ToString())
                    Dim strday As String = String.Empty
                    ' Checked days are joined with " | ", e.g. Monday and Friday give "Monday |
                    ' Friday"; no checked day gives an empty string.
                    strday = If(PgDataCollectorSettings.Sunday.IsChecked, "Sunday", "")
                    strday &= If(PgDataCollectorSettings.Monday.IsChecked, If(strday = String.Empty, "", " | ") & "Monday", "")
                    strday &= If(PgDataCollectorSettings.Tuesday.IsChecked, If(strday = String.Empty, "", " | ") & "Tuesday", "")
                    strday &= If(PgDataCollectorSettings.Wednesday.IsChecked, If(strday = String.Empty, "", " | ") & "Wednesday", "")
                    strday &= If(PgDataCollectorSettings.Thursday.IsChecked, If(strday = String.Empty, "", " | ") & "Thursday", "")
                    strday &= If(PgDataCollectorSettings.Friday.IsChecked, If(strday = String.Empty, "", " | ") & "Friday", "")
                    strday &= If(PgDataCollectorSettings.Saturday.IsChecked, If(strday = String.Empty, "", " | ") & "Saturday", "")
                    dtObj = PgDataCollectorSettings.dtpStartTime.Value
                    strstarttime = dtObj.ToString("HH:mm")
                    strstartdate = objScheduleInfo.m_strStartDate
                    If objScheduleInfo.m_blnEndDate Then
                        strenddate = objScheduleInfo.m_strEndDate
                    Else
                        strenddate = ""
                    End If
                    If objScheduleInfo.m_blnRepeat Then
                        blnRepeatStatus = objScheduleInfo.m_blnRepeat
                        intRepeatdur = objScheduleInfo.m_varRepeatDur
                        intRepeatInt = objScheduleInfo.m_varRepeatCnt
                    End If
                    mGlob.CheckandCreateTaskSettingForWeekly(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True), Trim(PgDataCollectorSettings.txtTaskName.Text.Trim()), strTaskInterval, lngmnt, strday, strstartdate, strenddate, strstarttime, blnRepeatStatus, intRepeatInt, intRepeatdur, strTaskMode)
                Case "Monthly"
                    ' The day-number option sends a fixed day of the month; otherwise the week and
                    ' weekday combo indexes are sent, which are -1 when nothing is selected.
                    If PgDataCollectorSettings.optDay.IsChecked Then
                        blnMonthly = True
                        MonthlyNum = Integer.Parse(PgDataCollectorSettings.UDMonthDay.Text.ToString())
                    Else
                        MonthlyDayInt = PgDataCollectorSettings.cboWeek.SelectedIndex
                        MonthlyDayText = PgDataCollectorSettings.cboday.SelectedIndex
                    End If
                    Dim strMonths As String = objScheduleInfo.m_varMonthsSel
                    dtObj = PgDataCollectorSettings.dtpStartTime.Value
                    strstarttime = dtObj.ToString("HH:mm")
                    strstartdate = objScheduleInfo.m_strStartDate
                    If objScheduleInfo.m_blnEndDate Then
                        strenddate = objScheduleInfo.m_strEndDate
                    Else
                        strenddate = ""
                    End If
                    If objScheduleInfo.m_blnRepeat Then
                        blnRepeatStatus = objScheduleInfo.m_blnRepeat
                        intRepeatdur = objScheduleInfo.m_varRepeatDur
                        intRepeatInt = objScheduleInfo.m_varRepeatCnt
                    End If
                    mGlob.CheckandCreateTaskSettingForMontly(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True), Trim(PgDataCollectorSettings.txtTaskName.Text.Trim()), strTaskInterval, blnMonthly, MonthlyNum, MonthlyDayInt, MonthlyDayText, strMonths, strstartdate, strenddate, strstarttime, blnRepeatStatus, intRepeatInt, intRepeatdur, strTaskMode)
                Case "Once"
                    ' Unlike the other branches, the start date comes from the run-once date
                    ' picker, converted from its nullable Date to a string.
                    Dim strDate As String = PgDataCollectorSettings.DtpOnce.SelectedDate
                    dtObj = PgDataCollectorSettings.dtpStartTime.Value
                    strstarttime = dtObj.ToString("HH:mm")
                    If objScheduleInfo.m_blnEndDate Then
                        strenddate = objScheduleInfo.m_strEndDate
                    Else
                        strenddate = ""
                    End If
                    If objScheduleInfo.m_blnRepeat Then
                        blnRepeatStatus = objScheduleInfo.m_blnRepeat
                        intRepeatdur = objScheduleInfo.m_varRepeatDur
                        intRepeatInt = objScheduleInfo.m_varRepeatCnt
                    End If
                    mGlob.CheckandCreateTaskSettingForRunOnce(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True), Trim(PgDataCollectorSettings.txtTaskName.Text.Trim()), strTaskInterval, strDate, strenddate, strstarttime, blnRepeatStatus, intRepeatInt, intRepeatdur, strTaskMode)
                ' No settings are written for this choice, but the evaluator process below still
                ' runs.
                Case "At System startup"
                Case "At Logon"
                    mGlob.CheckandCreateTaskSettingForAtlogon(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True), Trim(PgDataCollectorSettings.txtTaskName.Text.Trim()), strTaskInterval, strTaskMode)
                Case "When idle"
                    ' The idle wait in minutes comes from its own spinner and throws the same way
                    ' on non-numeric text.
                    Dim Idleint As Integer = Integer.Parse(PgDataCollectorSettings.UDMin.Text.ToString())
                    mGlob.CheckandCreateTaskSettingForIdle(Hyper_V_Suite_Common.mGlob.CurrentPath("TempMonitorSchedule.XML", True), Trim(PgDataCollectorSettings.txtTaskName.Text.Trim()), strTaskInterval, Idleint, strTaskMode)
            End Select
            ' Using disposes the process handle once the evaluator has exited.
            Using objProcess As New Process

                objProcess.StartInfo = New ProcessStartInfo(System.Windows.Forms.Application.StartupPath & "\HyperVDataCollectorEvaluator.exe")
                ' The RunAs verb asks for elevation; if the user declines, Start throws, and the
                ' exception is logged below.
                objProcess.StartInfo.Verb = "RunAs"
                objProcess.Start()
                ' WaitForExit blocks the UI thread, so the wizard cannot respond until the
                ' evaluator finishes and the Finish code checks for its marker file.
                objProcess.WaitForExit()
            End Using
        Catch ex As Exception
            ' Only the message is logged here, and any failure leaves the temporary XML in
            ' whatever state it reached.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, tsVirtualizationHost, "SetScheduleAtStartUp")
        End Try
    End Sub

#End Region


#End Region
End Class
