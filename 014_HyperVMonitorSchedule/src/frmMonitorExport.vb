Imports Hyper_V_Suite_Monitor_Analyzer
Imports Hyper_V_Suite_Monitor_Analyzer.DataHandler
Imports Hyper_V_Suite_Monitor_Analyzer.VMMonitor
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ResourcePool
Imports Hyper_V_Suite_Common.LicensingManager
Imports Hyper_V_Suite_Common.ValidatorStreamInfo
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.ProfileManagment


Public Class frmMonitorExport
    Inherits System.Windows.Forms.Form
    Private IsActivated As Boolean
    Private mstr_SrcTaskType As String
    Private mobj_Cn As Object
    Private mblnContinue As Boolean
    Private mobjScheduledReportsRs As Object
    Private mobj_DataHandler As New Hyper_V_Suite_Monitor_Analyzer.DataHandler
    Private gstr_EvalMesg As String
    Private blnfrmLoaded As Boolean
    Private mstr_SrcTask As String
    Private mstrFieldDisplayName As String
    Private gblnEvalExpired As Boolean
    Public Property ValidatorInfo As ARKWECommon.ValidatorStreamInfo
    Private Export As Boolean
    Private ReportName As String
    Private ReportGenerated As Date
    Private ReportValue As New List(Of String)
    Private objGlob As New mGlob
    Private interval As Integer
    Private units As String
    Private hours As Integer
    Private minutes As Integer
    Private seconds As Integer
    Private lstHost As New Dictionary(Of String, String)
    Private watch As System.Diagnostics.Stopwatch
    Private strTaskFolderPath As String

    Private Declare Function HideCaret Lib "user32" (ByVal hwnd As Integer) As Integer
    Const CP_NOCLOSE_BUTTON As Integer = &H200


    Private WithEvents objbgworker As System.ComponentModel.BackgroundWorker
    Private lstCounterPath As New List(Of String)
    Private lstCounterInstance As New List(Of Hyper_V_Suite_Common.CounterInstance)
    Private CounterCategory As New Dictionary(Of String, String)
    Private lstVMSummaryCounter As New List(Of String)

    Private strUser As String = String.Empty
    Private strPassword As String = String.Empty
    Private strDomain As String = String.Empty
    Private lstVMs As New List(Of String)

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams

            cp.ClassStyle = cp.ClassStyle Or CP_NOCLOSE_BUTTON

            Return cp

        End Get

    End Property

    Private Sub frmMonitorExport_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strThisInstance As String = String.Empty
        strThisInstance = Command()
        mstr_SrcTask = strThisInstance.Replace("""", "")
        ReportGenerated = Now
        Hyper_V_Suite_Common.mGlob.WriteToLog(5, "Schedule Start -" & mstr_SrcTask, "MonitorSchedule", "frmMonitorExport_Load")
        Dim strDBName As String
        Dim blnIsDBCreatedNow As Boolean
        Dim IsSingleDB As Boolean
        Dim strTemp As String
        If Not IO.Directory.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Collector Tasks", True)) Then
            MkDir(Hyper_V_Suite_Common.mGlob.CurrentPath("Collector Tasks", True))
        End If

        strTaskFolderPath = Hyper_V_Suite_Common.mGlob.CurrentPath("Collector Tasks\" & mstr_SrcTask, True)
        If Len(Dir(strTaskFolderPath, vbReadOnly + vbHidden + vbSystem + vbDirectory)) = 0 Then
            If Not objGlob.CreateFolder(strTaskFolderPath) Then
                Exit Sub
            End If
        End If
        objGlob.ReportExportPath = strTaskFolderPath
        objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                               5,
                               mstr_SrcTask,
                               "",
                               "",
                               "")
        Me.Text = "Data Collector Task - " & mstr_SrcTask
        Hyper_V_Suite_Common.mGlob.WriteToLog(0, "Start Time " & Date.Now, "Monitor", "frmMonitorExport_Load")
        If Not New CommonProject.LicenseInfo().CheckEval(False, "Hyper-V", "2.0.0") Then
            mblnContinue = False
            Me.Close()
            Exit Sub
        End If
        mblnContinue = True

        strDBName = String.Empty
        blnIsDBCreatedNow = False
        If Len(Dir(CurrentPath("MonitorSchedules.XML", True), vbNormal)) = 0 Then
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                   0,
                                   "Could not find the Schedule database information(XML).",
                                   "Monitor-Schedule",
                                   "form_load",
                                   Nothing)
            mblnContinue = False
            Exit Sub
        End If

        strDBName = FindTaskBackEndDB(CurrentPath("MonitorSchedules.XML", True), mstr_SrcTask, blnIsDBCreatedNow)
        objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", 0, "DB " & strDBName, "Monitor", "frmMonitorExport_Load", "")
        If String.IsNullOrEmpty(strDBName) Then
            mblnContinue = False
            Exit Sub
        End If
        If Len(Dir(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), vbNormal)) = 0 Then
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                   0,
                                   "Could not find the Schedule database information(XML).",
                                   "Monitor-Schedule",
                                   "form_load",
                                   Nothing)
            mblnContinue = False
            Exit Sub
        End If

        IsSingleDB = False

        If strDBName = "MDB" Then
            objGlob.BackEndDatabase = DatabaseOption.MDB
        Else
            objGlob.BackEndDatabase = DatabaseOption.SQL
        End If

        If objGlob.BackEndDatabase = DatabaseOption.SQL Then
            BackEndDatabase = DatabaseOption.SQL
            ADConnectionManager.SQLDatabaseCreation = If(blnIsDBCreatedNow = True, ARKWECommon.mGlob.SQLDatabaseCreation.SingleDB, ARKWECommon.mGlob.SQLDatabaseCreation.MultipleDB)

            strTemp = objGlob.FindDatabase(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"),
                                           IsSingleDB,
                                           objGlob.SQLServerName,
                                           objGlob.SQLServerUserName)
            If IsSingleDB Then
                objGlob.CurrentAuthMode = AuthenticationMode.WindowsAuthentication
                CurrentAuthMode = AuthenticationMode.SQLAuthentication
            Else
                objGlob.CurrentAuthMode = AuthenticationMode.SQLAuthentication
                objGlob.SQLServerUserPassword = GetPasswordForProfile(objGlob.SQLServerUserName)
                CurrentAuthMode = AuthenticationMode.SQLAuthentication
                SQLServerUserPassword = GetPasswordForProfile(objGlob.SQLServerUserName)
                SQLServerUserName = objGlob.SQLServerUserName
            End If
            SQLServerName = objGlob.SQLServerName
            VIRTUALIZATIONSQLDBNAME = GetDBNameForSQL(ADConnectionManager.SQLDatabaseCreation)
        End If

        If objGlob.BackEndDatabase = DatabaseOption.MDB Then
            If Len(Dir(CurrentPath("HyperVInfo.src", True), vbNormal)) = 0 Then
                objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                       0,
                                       "Could not find the Schedule information database.",
                                       "Monitor-Schedule",
                                       "form_load",
                                       Nothing)
                mblnContinue = False
                Exit Sub
            End If
        End If

        LblStatus.Text = "Initializing..."

        objGlob.FindScheduleInterval(IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                      mstr_SrcTask,
                                      interval,
                                      units)
        SetIntervalForSchedule(interval, units)
        objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", Err.Number, interval & "-" & units, "Monitor", "Load", "")
        If objGlob.BackEndDatabase = DatabaseOption.MDB Then
            If Not HasData("Select * from tblScheduleMain where lcase(TaskName) = " & Quotes(LCase(mstr_SrcTask)),
                           CurrentPath("ScheduleMonitor.lst", True)) Then
                objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                       Err.Number, "No data FOund",
                                       "Monitor",
                                       "Load",
                                       "")
                End
            End If
        Else
            If Not HasData("Select * from [" & ADConnectionManager.GetSQLTablesName() & "MonitorInfotblScheduleMain] where LOWER(TaskName) = " & Quotes(LCase(mstr_SrcTask)),
                           ADConnectionManager.GetSQLDBName) Then
                objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                       Err.Number,
                                       "No data FOund",
                                       "Monitor",
                                       "Load",
                                       "")
                End
            End If
        End If

        vssProgBar.Visible = True
        vssProgBar.Style = ProgressBarStyle.Marquee

        LblStatus.Visible = True

    End Sub

    Private Sub frmMonitorExport_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try

            If Not mblnContinue Then
                End
            End If
            If IsActivated Then
                Exit Sub
            End If

            IsActivated = True
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", 0, "Schedule Start - " & mstr_SrcTask, "Monitor-Schedule", "Activate", Nothing)
            mobj_DataHandler = New Hyper_V_Suite_Monitor_Analyzer.DataHandler
            BackEndDatabase = objGlob.BackEndDatabase
            SQLServerName = objGlob.SQLServerName
            SQLServerUserName = objGlob.SQLServerUserName
            SQLServerUserPassword = objGlob.SQLServerUserPassword
            CurrentAuthMode = objGlob.CurrentAuthMode
            GenerateReport()
        Catch ex As Exception
            WriteToLog(Err.Number,
                        ex.Message,
                        gstrModuleName,
                        "frmMonitorExport_Activated")
        End Try
    End Sub

    Private Sub frmMonitorExport_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        WriteToLog(Err.Number, "Schedule End - " & mstr_SrcTask, "MonitorSchedule", "frmMonitorExport_FormClosed")
        objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", 0, "Schedule End - " & mstr_SrcTask, "Monitor-Schedule", "frmMonitorExport_FormClosed", Nothing)
    End Sub

    Private Sub GenerateReport()
        Try

            If IsNothing(objbgworker) Then
                objbgworker = New System.ComponentModel.BackgroundWorker
            End If

            objbgworker.RunWorkerAsync()

        Catch ex As Exception
            WriteToLog(Err.Number,
                       ex.Message,
                       gstrModuleName,
                       "GenerateReport-FrmMonitor")
        End Try
    End Sub

    Private Sub objbgworker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles objbgworker.DoWork
        Try
            AnalyzeHostUsingSelectedPerformanceCounters()
        Catch ex As Exception
            WriteToLog(Err.Number,
                       ex.Message,
                       gstrModuleName,
                       "objbgworker_Dowork")
        End Try
    End Sub

    Private Sub SetIntervalForSchedule(interval As Integer, units As String)
        Select Case units
            Case "Seconds"
                seconds = interval
                hours = 0
                minutes = 0
            Case "Minutes"
                seconds = 0
                hours = 0
                minutes = interval
            Case "Hours"
                seconds = 0
                hours = interval
                minutes = 0

        End Select
    End Sub

    Private Function FindTaskBackEndDB(ByVal FilePath As String, ByVal TaskName As String, ByRef IsSingleDB As Boolean) As String
        Dim strBackEndDB As String = String.Empty
        Dim BackEndDBXML As New DataSet("Schedules")
        Dim strTaskName As String = String.Empty
        Dim xRows() As DataRow
        Try
            strTaskName = TaskName

            If System.IO.File.Exists(FilePath) Then

                BackEndDBXML.ReadXml(FilePath)

                If BackEndDBXML.Tables.Count > 0 Then
                    xRows = BackEndDBXML.Tables("Database Details").Select("[TaskName]=" & Quotes(strTaskName))

                    For Each objRow As DataRow In xRows
                        strBackEndDB = objRow("BackEnd").ToString()

                        If BackEndDBXML.Tables("Database Details").Columns.Count <= 2 Then
                            IsSingleDB = False
                            Exit For
                        End If

                        IsSingleDB = CBool(objRow("IsSingleDatabaseSupported").ToString())
                        Exit For

                    Next

                End If

            End If

        Catch ex As Exception
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                  Err.Number,
                                  Err.Description,
                                  "Exporter",
                                  "FindTaskBackEndDB",
                                  "")
        Finally
        End Try

        Return strBackEndDB

    End Function

    Private Sub AnalyzeHostUsingSelectedPerformanceCounters()

        Dim strHost As String
        Dim lstHost As New Dictionary(Of String, String)

        Try
            objGlob.GetSelectedHosts(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                      "",
                                      mstr_SrcTask,
                                      lstHost)

            If Not IsNothing(lstHost) Then
                If lstHost.Count > 0 Then

                    Me.lstHost = lstHost
                    watch = Stopwatch.StartNew()

                    For Each strHost In lstHost.Keys
                        MonitorPerformanceCounterForHost(strHost)
                    Next
                End If
            Else
                watch.Stop()

                Dim timespan As New TimeSpan(hours, minutes, seconds)
                Threading.Thread.Sleep(timespan)
                AnalyzeHostUsingSelectedPerformanceCounters()
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub MonitorPerformanceCounterForHost(strHost As String)
        Dim alreadyrunning As Boolean = False
        Dim objvsmd As Object = Nothing
        Dim myMonitor As Hyper_V_Suite_Monitor_Analyzer.VMMonitor
        Dim strTaskType As String = ""
        Dim tspDiff As TimeSpan = Nothing

        Try

            CheckInstanceofTask()
            If LblStatus.InvokeRequired Then
                LblStatus.Invoke(Sub()
                                     LblStatus.Text = "Collecting data..."
                                 End Sub)
            Else
                LblStatus.Text = "Collecting data..."
            End If


            If IsNothing(mobj_DataHandler) Then
                mobj_DataHandler = New Hyper_V_Suite_Monitor_Analyzer.DataHandler
            End If

            With mobj_DataHandler
                .GStr_Path = CurrentPath("", True)
                .GStr_Interactive = "N"
                .GFrm = Me

                BackEndDatabase = objGlob.BackEndDatabase
                SQLServerName = objGlob.SQLServerName
                SQLServerUserName = objGlob.SQLServerUserName
                SQLServerUserPassword = objGlob.SQLServerUserPassword
                CurrentAuthMode = objGlob.CurrentAuthMode

                myMonitor = New VMMonitor
                myMonitor = New Hyper_V_Suite_Monitor_Analyzer.VMMonitor()

                myMonitor.ErrorLogFilePath = strTaskFolderPath & "\SELLETOHyperVErrorLog.Log"

                objGlob.GetSelectedHostVMS(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                             "",
                                             mstr_SrcTask,
                                             strHost,
                                             lstVMs)

                objGlob.GetHsotDomain(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                      mstr_SrcTask,
                                      strHost,
                                      strDomain)

                objGlob.GetDomainCredential(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("Schedule")),
                                        mstr_SrcTask,
                                        strDomain,
                                        strUser,
                                        strPassword)


                objGlob.GetSelectedCounterForHostAndVM(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("Schedule")),
                                      Me.mstr_SrcTask,
                                      strHost,
                                      lstCounterPath,
                                      lstCounterInstance,
                                      CounterCategory,
                                      lstVMSummaryCounter)


                .GStr_Host = strHost
                myMonitor.GObj_DataHandler = mobj_DataHandler
                myMonitor.CollectDataofPerformanceCounter(mstr_SrcTask,
                                                        strDomain,
                                                        strHost,
                                                        strUser,
                                                        strPassword,
                                                        lstVMs,
                                                        lstCounterPath,
                                                        lstCounterInstance,
                                                        CounterCategory,
                                                        lstVMSummaryCounter)

                myMonitor = Nothing
            End With

            watch.Stop()
            Dim tspElapsedTimeSpan = New TimeSpan(watch.Elapsed.Hours, watch.Elapsed.Minutes, watch.Elapsed.Seconds)
            Dim tspInterval = New TimeSpan(hours, minutes, seconds)
            If tspElapsedTimeSpan > tspInterval Then
                CollectPerformanceCounterForHost(strHost)
            Else
                tspDiff = tspInterval - tspElapsedTimeSpan
                Threading.Thread.Sleep(tspDiff)
                CollectPerformanceCounterForHost(strHost)
            End If

        Catch ex As Exception
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                  Err.Number,
                                  ex.Message,
                                  "Monitor -Schedule",
                                  "MonitorPerformanceCounterForHost",
                                  "")
        End Try

    End Sub

    Private Sub CollectPerformanceCounterForHost(strHost As String)
        Dim myMonitor As Hyper_V_Suite_Monitor_Analyzer.VMMonitor
        Dim tspDiff As TimeSpan = Nothing

        Try
            watch = Stopwatch.StartNew()
            CheckInstanceofTask()
            If LblStatus.InvokeRequired Then
                LblStatus.Invoke(Sub()
                                     LblStatus.Text = "Collecting data..."
                                 End Sub)
            Else
                LblStatus.Text = "Collecting data..."

            End If

            If IsNothing(mobj_DataHandler) Then
                mobj_DataHandler = New Hyper_V_Suite_Monitor_Analyzer.DataHandler
            End If

            With mobj_DataHandler
                .GStr_Path = CurrentPath("", True)
                .GStr_Interactive = "N"
                .GFrm = Me

                BackEndDatabase = objGlob.BackEndDatabase
                SQLServerName = objGlob.SQLServerName
                SQLServerUserName = objGlob.SQLServerUserName
                SQLServerUserPassword = objGlob.SQLServerUserPassword
                CurrentAuthMode = objGlob.CurrentAuthMode

                myMonitor = New Hyper_V_Suite_Monitor_Analyzer.VMMonitor()
                myMonitor.ErrorLogFilePath = strTaskFolderPath & "\SELLETOHyperVErrorLog.Log"
                .GStr_Host = strHost
                myMonitor.GObj_DataHandler = mobj_DataHandler
                myMonitor.CollectDataofPerformanceCounter(mstr_SrcTask,
                                                        strDomain,
                                                        strHost,
                                                        strUser,
                                                        strPassword,
                                                        lstVMs,
                                                        lstCounterPath,
                                                        lstCounterInstance,
                                                        CounterCategory,
                                                        lstVMSummaryCounter)

                myMonitor = Nothing
            End With

            watch.Stop()
            Dim tspElapsedTimeSpan = New TimeSpan(watch.Elapsed.Hours, watch.Elapsed.Minutes, watch.Elapsed.Seconds)
            Dim tspInterval = New TimeSpan(hours, minutes, seconds)
            If tspElapsedTimeSpan > tspInterval Then
                CollectPerformanceCounterForHost(strHost)
            Else
                tspDiff = tspInterval - tspElapsedTimeSpan
                Threading.Thread.Sleep(tspDiff)
                CollectPerformanceCounterForHost(strHost)
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub CheckInstanceofTask()
        Dim objService As Object = Nothing
        Dim objFolder As Object = Nothing
        Dim objTask As Object = Nothing

        Dim taskStatus As String = ""

        Try
            objService = CreateObject("Schedule.Service")
            objService.Connect()

            objFolder = objService.GetFolder("\")
            objTask = objFolder.GetTask("\" & mstr_SrcTask)

            taskStatus = GetTaskStatus(objTask.State.ToString())
            If Not String.Equals(taskStatus, "Running", StringComparison.InvariantCultureIgnoreCase) Then
                If InvokeRequired Then
                    Invoke(CType(Sub()
                                     Close()
                                 End Sub, Windows.Forms.MethodInvoker))
                Else
                    Me.Close()
                End If


            End If

        Catch ex As Exception
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                   Err.Number, ex.Message, "Monitor-Schedule", "CollectReportData-ScheduleService", "")
            If InvokeRequired Then
                Invoke(CType(Sub()
                                 Close()
                             End Sub, Windows.Forms.MethodInvoker))
            Else
                Me.Close()
            End If
        Finally
            objService = Nothing
            objTask = Nothing
            objFolder = Nothing
        End Try
    End Sub

    Private Sub CollectReport()
        Dim lstHost As New Dictionary(Of String, String)

        Try

            AnalyzeHostUsingSelectedPerformanceCounters()

            Dim strHost As String

            With mobj_DataHandler

                Err.Clear()
                Dim reportCount As Integer = 0
                objGlob.GetSelectedHosts(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                     "",
                                     mstr_SrcTask,
                                     lstHost)

                If Not IsNothing(lstHost) Then
                    If lstHost.Count > 0 Then
                        For Each strHostName In lstHost.Keys
                            Dim strReportTitle As New List(Of String)
                            objGlob.GetSelectedReports(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                                       mstr_SrcTask,
                                                       strHostName,
                                                       strReportTitle,
                                                       0,
                                                       True)

                            reportCount += strReportTitle.Count
                        Next


                        Me.lstHost = lstHost
                        watch = Stopwatch.StartNew()

                        For Each strHost In lstHost.Keys
                            CollectReportData(strHost)
                        Next

                    End If
                Else
                    watch.Stop()

                    Dim timespan As New TimeSpan(hours, minutes, seconds)
                    Threading.Thread.Sleep(timespan)
                    CollectReport()
                End If

            End With

        Catch ex As Exception
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log",
                                   Err.Number,
                                   ex.Message, "Monitor -Schedule", "Collect Report", "")
        End Try
    End Sub

    Private Sub CollectSubReport()
        Try
            watch = New Stopwatch()
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", Err.Number, "Schedule Start", "Monitor-Schedule", "CollectSubReport", "")
            watch.Start()

            If Not IsNothing(lstHost) Then
                For Each strHost In lstHost.Keys
                    CollectReportData(strHost)
                Next
            End If
        Catch ex As Exception
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", Err.Number, ex.Message, "Monitor-Schedule", "CollectSubReport", "")
        End Try

    End Sub

    Private Sub CallCollect(ByVal host As String)
        System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                         CollectReportData(host)
                                                     End Sub)
    End Sub

    Private Sub CollectReportData(host As String)

        Dim objvsmd As Object = Nothing

        Dim objFolder As Object = Nothing
        Dim objTask As Object = Nothing
        Dim bolIsIncludesubsystems As Boolean = False
        Dim strVMMasterSummaryTitle As String = ""

        Dim strReportTitle As New List(Of String)
        Dim tspDiff As TimeSpan = Nothing

        Dim strTaskStatus As String = ""
        Dim tspElapsedTimeSpan As TimeSpan
        Dim tspInterval As TimeSpan
        Dim objService As Object = Nothing

        Try
            Dim myMonitor As Object

            Try
                objService = CreateObject("Schedule.Service")
                objService.Connect()
                objFolder = objService.GetFolder("\")
                objTask = objFolder.GetTask("\" & mstr_SrcTask)

                strTaskStatus = GetTaskStatus(objTask.State.ToString())
                If Not String.Equals(strTaskStatus, "Running", StringComparison.InvariantCultureIgnoreCase) Then
                    Me.Close()
                End If

            Catch ex As Exception
                objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", Err.Number, ex.Message, "Monitor-Schedule", "CollectReportData-ScheduleService", "")
                Me.Close()
            End Try

            '''Show the status
            If LblStatus.InvokeRequired Then
                LblStatus.Invoke(Sub()
                                     LblStatus.Text = "Collecting report settings..."
                                 End Sub)
            Else
                LblStatus.Text = "Collecting report settings..."
            End If

            If IsNothing(mobj_DataHandler) Then
                mobj_DataHandler = New Hyper_V_Suite_Monitor_Analyzer.DataHandler
            End If

            With mobj_DataHandler

                .GStr_Path = CurrentPath("", True)
                .GStr_Interactive = "N"
                .GFrm = Me
                BackEndDatabase = objGlob.BackEndDatabase
                SQLServerName = objGlob.SQLServerName
                SQLServerUserName = objGlob.SQLServerUserName
                SQLServerUserPassword = objGlob.SQLServerUserPassword
                CurrentAuthMode = objGlob.CurrentAuthMode

                myMonitor = New VMMonitor

                objGlob.GetSelectedReports(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                           mstr_SrcTask, host,
                                           strReportTitle,
                                           0,
                                           True)

                Dim strIncludeVMs As String = String.Empty
                lstHost.TryGetValue(host, strIncludeVMs)

                Dim blnIncludeVm As Boolean = False
                '''Get the vm based on the setting of includeVM in module database.   
                Dim lstVMFinal As New List(Of String)
                myMonitor.ErrorLogFilePath = strTaskFolderPath & "\SELLETOHyperVErrorLog.Log"
                If strIncludeVMs = "Y" Then
                    blnIncludeVm = True
                    objGlob.GetSelectedHostVMS(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                               "",
                                          mstr_SrcTask,
                                          host,
                                          lstVMFinal)

                ElseIf strIncludeVMs = "N" Then
                    blnIncludeVm = False
                    objGlob.GetSelectedHostVMS(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                               "",
                                          mstr_SrcTask,
                                          host,
                                          lstVMFinal)
                End If

                For Each strReportname In strReportTitle

                    .GStr_Host = host

                    Dim strDomain As String = String.Empty
                    Dim strUserName As String = String.Empty
                    Dim strPassword As String = String.Empty
                    objGlob.GetHsotDomain(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("MonitorSchedule")),
                                          mstr_SrcTask,
                                          host,
                                          strDomain)

                    objGlob.GetDomainCredential(IIf(objGlob.BackEndDatabase = DatabaseOption.MDB, CurrentPath("ScheduleMonitor.lst", True), mobj_DataHandler.SingleSQLDbName("Schedule")),
                                                mstr_SrcTask,
                                                strDomain,
                                                strUserName,
                                                strPassword)

                    myMonitor.GObj_DataHandler = mobj_DataHandler

                    Dim strStatus As String = String.Empty
                    Dim strGeneratedDate As String = String.Empty

                    If LblStatus.InvokeRequired Then
                        LblStatus.Invoke(Sub()
                                             LblStatus.Text = "Collecting " & strReportname & " report for " & host & " host..."
                                         End Sub)
                    Else
                        LblStatus.Text = "Collecting " & strReportname & " report for " & host & " host..."
                    End If

                    strVMMasterSummaryTitle = strReportname
                    Hyper_V_Suite_Common.mGlob.IsSchedule = True
                    myMonitor.Collect(strStatus,
                                      True,
                                      0,
                                      host,
                                      strDomain,
                                      strReportname,
                                      bolIsIncludesubsystems,
                                      strUserName,
                                      strPassword,
                                      lstVMFinal,
                                      blnIncludeVm,
                                      mstr_SrcTask,
                                      ,
                                      strGeneratedDate)


                Next

            End With

            watch.Stop()

            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", 15, "Collected Time - " & watch.Elapsed.Hours & watch.Elapsed.Minutes & watch.Elapsed.Seconds, "Monitor-Schedule", "Activate", Nothing)

            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", 0, "Schedule End - " & mstr_SrcTask, "Monitor-Schedule", "Activate", Nothing)

            tspElapsedTimeSpan = New TimeSpan(watch.Elapsed.Hours, watch.Elapsed.Minutes, watch.Elapsed.Seconds)
            tspInterval = New TimeSpan(hours, minutes, seconds)
            If tspElapsedTimeSpan > tspInterval Then
                CollectSubReport()
            Else
                tspDiff = tspInterval - tspElapsedTimeSpan
                Threading.Thread.Sleep(tspDiff)
                CollectSubReport()
            End If

        Catch ex As Exception
            objGlob.WriteToLogFile(strTaskFolderPath & "\SELLETOHyperVErrorLog.Log", Err.Number, ex.Message, "Monitor-Schedule", "CollectReportData", "")
        Finally
            objService = Nothing

        End Try
    End Sub

    Private Function GetTaskStatus(ByVal State As String) As String
        Dim Status As String
        Select Case State
            Case "0"
                Status = "Unknown"
            Case "1"
                Status = "Disabled"
            Case "2"
                Status = "Queued"
            Case "3"
                Status = "Ready"
            Case "4"
                Status = "Running"
        End Select


        Return Status
    End Function

    Private Sub frmMonitorExport_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
        If Windows.Forms.FormWindowState.Minimized = Me.WindowState Then
            HYPERVMNotification.Visible = True
            Me.Hide()
        ElseIf Windows.Forms.FormWindowState.Normal = Me.WindowState Then
            HYPERVMNotification.Visible = False

        End If
    End Sub

    Private Sub HYPERVMNotification_Click(sender As Object, e As System.EventArgs) Handles HYPERVMNotification.Click
        Me.Show()
        Me.ShowInTaskbar = True
        Me.WindowState = FormWindowState.Normal
    End Sub
End Class
