' Runs one scheduled report task with no user input, taking the task name from the command line.
' On Load it checks the license and reads Schedules.XML and SQLServerDetails.xml to choose an
' Access (Jet) or SQL Server back end. It then confirms that the task exists and opens its
' schedule rows, which size the progress bar. On the first Activated event it reads the task's
' scheduled reports in order. For each report it writes a per-report log, collects data for each
' host and exports and/or emails the result, then deletes temporary .ark files and closes the
' form. Load and Activated share the blnCanContinue flag, the ADO connection and recordset, and
' gobj_DataHandler, so Load must finish its setup before Activated runs the schedule.
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Threading
Imports System.Data
Imports Microsoft.SqlServer.Server
Imports System.IO
Imports CommonProject
Imports Pelvera.DirectoryServices
Imports Pelvera.ReportServices

Public Class frmExporter

    ''' <summary>
    ''' Holds the task log stream and the start and end times for the report being processed;
    ''' ARK_Hyper_V_ProcessSchedulesNew replaces it for every report row.
    ''' </summary>
    Public Property ValidatorInfo As ARKWECommon.ValidatorStreamInfo
    Private Declare Function HideCaret Lib "user32" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' Set on the first Activated event so later activations return at once instead of running the
    ''' schedule again.
    ''' </summary>
    Dim IsAlreadyExecuted As Boolean
    Dim ScheduleConnStr As String
    ''' <summary>
    ''' Late-bound connection shared by Load and Activated: a COM ADODB.Connection for the MDB back
    ''' end, or the object filled in by OpenDBConnectionEx for SQL Server.
    ''' </summary>
    Dim objScheduleConn As Object
    ''' <summary>
    ''' Load sets this False when the license check fails or a settings file or task entry is
    ''' missing; Activated then ends the process.
    ''' </summary>
    Dim blnCanContinue As Boolean
    ''' <summary>
    ''' Reused for two queries: Load opens it on the schedule main table only to count rows and then
    ''' closes it. Activated reopens it on the scheduled-reports table, and both
    ''' ARK_Hyper_V_ProcessSchedulesNew and the eight-argument SendEmailSchedule read its current
    ''' row.
    ''' </summary>
    Dim objScheduleRS As Object
    ''' <summary>
    ''' Carries export path, resource, tab, host and domain to the collector objects; Activated
    ''' replaces it with a fresh instance before each run.
    ''' </summary>
    Dim gobj_DataHandler As Hyper_V_Suite_Reporter_Analyzer.DataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler()
    Dim lstrDefaultDBPath As String
    Dim IsSingleDatabase As Boolean
    Private strTaskName As String
    Private dbFromScheduleDB As String
    ''' <summary>
    ''' Progress control whose Maximum is twice the schedule row count; the eight-argument
    ''' SendEmailSchedule advances it once per report.
    ''' </summary>
    Dim gOBJ_frmvssProg As VssProgressControl = Nothing
    Private ST_EXIT_AFTER_EXPORT As Boolean
    ''' <summary>
    ''' Set per report from the "Export" column and read by SendEmailSchedule to decide whether to
    ''' export.
    ''' </summary>
    Dim blnExportSelected As Boolean
    ''' <summary>
    ''' Current report name, used to build export titles and mail report names for each host.
    ''' </summary>
    Private strLogFileReportName As String

    'ST process has started
    Private Sub ST_Main(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim blnIsSingleDatabase As Boolean
        Dim l_LicenseInfo As LicenseInfo
        Dim TaskName As String = String.Empty
        l_LicenseInfo = New LicenseInfo()

        ' Command() returns the whole argument string, so a task passed as "Nightly Check" arrives
        ' with its quotes, which are stripped before it is compared with stored task names.
        TaskName = Microsoft.VisualBasic.Command()
        strTaskName = TaskName.Replace("""", "")
        Me.Text = "ARKWEHyper-V - Schedule Task - " & strTaskName
        'Check License

        If l_LicenseInfo.CheckEval(False, "Hyper-V", "2.0.0") = False Then
            ' A failed license check only clears the flag; the process is ended later by
            ' Activated.
            blnCanContinue = False
            Exit Sub
        Else
            blnCanContinue = True
        End If

        Dim strBackEnd As String = String.Empty
        blnIsSingleDatabase = False
        Dim blnIsWindows As Boolean
        Dim strSQLDatabase As String
        ' Dir returns an empty string for a missing file, so a length of 0 means Schedules.XML is
        ' absent.
        If Len(Dir(Hyper_V_Suite_Common.mGlob.CurrentPath("Schedules.XML", True))) = 0 Then
            mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), 0, "Could not find the Schedule database information(XML).", "Schedule", "form_load", Nothing)
            blnCanContinue = False
            Exit Sub
        Else
            ' Returns the task's back-end label and sets blnIsSingleDatabase by reference; an
            ' empty result means the task is not listed or the file could not be read.
            strBackEnd = FindTaskBackEndDB(Hyper_V_Suite_Common.mGlob.CurrentPath("Schedules.XML", True), strTaskName, blnIsSingleDatabase)
            If String.IsNullOrEmpty(strBackEnd) Then
                blnCanContinue = False
                Exit Sub
            End If
        End If

        ' This check runs before the back end is known, so SQLServerDetails.xml must exist even
        ' for an MDB task.
        If Len(Dir(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"))) = 0 Then
            mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), 0, "Could not find the Schedule database information(XML).", "Schedule", "form_load", Nothing)
            blnCanContinue = False
            Exit Sub
        Else
            blnIsWindows = False
            ' Only the exact label "MDB" selects Access; any other non-empty label selects SQL
            ' Server.
            If strBackEnd = "MDB" Then
                mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB
            Else
                mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL
            End If
            If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                ' ADConnectionManager is given the same settings as mGlob because its helpers
                ' (GetSQLDBName, GetSQLTablesName) build the database and table names used below.
                Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL
                If blnIsSingleDatabase = True Then
                    Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.SingleDB
                Else
                    Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.MultipleDB
                End If
                ' FindDatabase reads the settings file and fills blnIsWindows, the server name and
                ' the user name through its by-reference arguments.
                strSQLDatabase = mGlob.FindDatabase(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), blnIsWindows, mGlob.SQLServerName, mGlob.SQLServerUserName)

                ' When FindDatabase sets blnIsWindows, Windows authentication is used and no
                ' password is looked up. Otherwise the profile password for the returned user name
                ' is loaded.
                If blnIsWindows = True Then
                    mGlob.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication
                    Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = 1
                Else
                    mGlob.CurrentAuthMode = 1
                    mGlob.SQLServerUserPassword = ARKWECommon.ProfileManagment.GetPasswordForProfile(mGlob.SQLServerUserName)
                    Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = 1
                    Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword = ARKWECommon.ProfileManagment.GetPasswordForProfile(mGlob.SQLServerUserName)
                    Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName = mGlob.SQLServerUserName
                End If
                Hyper_V_Suite_Common.ADConnectionManager.SQLServerName = mGlob.SQLServerName
                ' The SQL database name depends on whether single- or multiple-database creation
                ' was chosen above.
                Hyper_V_Suite_Common.mGlob.VIRTUALIZATIONSQLDBNAME = Hyper_V_Suite_Common.mGlob.GetDBNameForSQL(Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation)
            End If
        End If

        If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            ' In MDB mode HyperVInfo.src is the Jet database that holds the schedule tables;
            ' without it the run stops.
            If Len(Dir(Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True))) = 0 Then
                mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), 0, "Could not find the Schedule information database.", "Schedule", "form_load", Nothing)
                blnCanContinue = False
                Exit Sub
            End If
        End If

        LblStatus.Text = "Initializing..."
        txtStatus.Text = "Initializing..."

        If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            ' End terminates the process at once, so a task with no row in the main schedule table
            ' exits without logging or closing the form.
            If (Hyper_V_Suite_Common.mGlob.HasData("Select * from tblScheduleMain where lcase(TaskName) = " & Hyper_V_Suite_Common.mGlob.Quotes(LCase(strTaskName)), Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True)) = False) Then
                End
            End If
        Else
            ' SQL table names carry the prefix from GetSQLTablesName; LOWER on the column and
            ' LCase on the value give the same case-insensitive match as lcase in the Jet query.
            If (Hyper_V_Suite_Common.mGlob.HasData("Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "InfotblScheduleMain] where LOWER(TaskName) = " & Hyper_V_Suite_Common.mGlob.Quotes(LCase(strTaskName)), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) = False) Then
                End
            End If
        End If

        If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            objScheduleConn = CreateObject("ADODB.Connection")
            objScheduleRS = CreateObject("ADODB.Recordset")
            objScheduleConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True))
            ' 3 is ADO's client-side cursor location; a client cursor makes RecordCount return the
            ' real row count, which the progress maximum needs.
            objScheduleRS.CursorLocation = 3
            ' In ADO, 2 and 3 are a dynamic cursor and optimistic locking.
            objScheduleRS.Open("Select * from tblScheduleMain where lcase(TaskName) = " & Hyper_V_Suite_Common.mGlob.Quotes(LCase(strTaskName)), objScheduleConn, 2, 3)
        Else
            ' OpenDBConnectionEx fills objScheduleConn by reference; if it fails, End stops the
            ' process before any recordset is used.
            If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objScheduleConn, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) Then
                Hyper_V_Suite_Common.mGlob.OpenRecordsetExWithLocation(objScheduleConn, objScheduleRS, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "InfotblScheduleMain] where LOWER(TaskName) = " & Hyper_V_Suite_Common.mGlob.Quotes(LCase(strTaskName)), Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                End
            End If
        End If

        ' Tasks Schedule List
        gOBJ_frmvssProg = New VssProgressControl
        gOBJ_frmvssProg.Initialize()

        ' For example, 3 matching schedule rows give a maximum of 6.
        gOBJ_frmvssProg.Maximum = (objScheduleRS.recordcount * 2)

        ' Only the recordset is closed; the object and the open connection are kept for Activated
        ' to reuse.
        objScheduleRS.Close()
        ' The text status fields give way to the progress bar once setup has succeeded.
        txtStatus.Visible = False
        txtFolderName.Visible = False
        vssProgBar.Visible = True

        LblStatus.Visible = True

    End Sub

    ''' <summary>
    ''' Activated can fire more than once. The IsAlreadyExecuted flag makes the schedule run only
    ''' once. An error stops the run, is logged as a failed schedule and the form still closes.
    ''' </summary>
    Private Sub Form_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        ' Errors trapped inside called methods, such as the Resume Next in
        ' ARK_Hyper_V_ProcessSchedulesNew, never reach this handler.
        On Error GoTo ActivateError

        ' Ends the process when Load failed, without writing a start or end entry to the log.
        If Not blnCanContinue Then
            End
        End If

        If IsAlreadyExecuted Then Exit Sub
        ' The flag is set before the work starts, so an activation that fires during the run
        ' cannot start a second pass.
        IsAlreadyExecuted = True

        mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), 0, "Schedule Start - " & strTaskName, "Schedule", "Activate", Nothing)

        If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            ' In ADO, 0 and 1 are a forward-only cursor and read-only locking, which fits the
            ' single in-order pass over the report rows.
            objScheduleRS.Open("Select * From tblScheduledReports Where lcase(TaskName) = " & Hyper_V_Suite_Common.mGlob.Quotes(LCase(strTaskName)), objScheduleConn, 0, 1)
        Else
            objScheduleRS.Open("Select * From [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "InfotblScheduledReports] Where LOWER(TaskName) = " & Hyper_V_Suite_Common.mGlob.Quotes(LCase(strTaskName)), objScheduleConn, 0, 1)
        End If

        gobj_DataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler()

        ' The connection settings are copied into ADConnectionManager again because export and
        ' mail read server, credentials and auth mode from it.
        Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.BackEndDatabase
        Hyper_V_Suite_Common.ADConnectionManager.SQLServerName = mGlob.SQLServerName
        Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName = mGlob.SQLServerUserName
        Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword = mGlob.SQLServerUserPassword
        Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = mGlob.CurrentAuthMode

        With gobj_DataHandler
            ' Sets the handler's interactive flag to "N" and gives it this form.
            .GStr_Interactive = "N"
            .GFrm = Me
        End With

        ARK_Hyper_V_ProcessSchedulesNew()

        ' Gstr_ExportPath is the timestamped folder set during processing; if processing exits
        ' before setting it, DeleteTempDB logs the error and returns.
        DeleteTempDB(gobj_DataHandler.Gstr_ExportPath)

        gobj_DataHandler = Nothing

        mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), 0, "Schedule End - " & strTaskName, "Schedule", "Activate", Nothing)

        ' Closing the form ends the scheduled run.
        Me.Close()
        Exit Sub
ActivateError:
        ' Logs the error number and description with the task name, so a failed run can be found
        ' in the same log as its start entry.
        mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, "Schedule Failed - " & strTaskName & " - " & Err.Description, "Schedule", "Activate", Nothing)
        gobj_DataHandler = Nothing
        Me.Close()

    End Sub

    ''' <summary>
    ''' Loads the schedule XML into a DataSet and returns the BackEnd value of the first "Database
    ''' Details" row whose TaskName matches exactly. An empty string is returned when the file is
    ''' missing, holds no tables or has no matching row, or on any exception, which is logged. With
    ''' no matching row, IsSingleDatabaseCreation keeps the value the caller passed in.
    ''' </summary>
    Private Function FindTaskBackEndDB(ByVal ScheduleDBPath As String, ByVal TaskName As String, ByRef IsSingleDatabaseCreation As Boolean) As String
        Dim dsDatabaseDetails As DataSet
        Dim drDatabaseRow() As DataRow
        Dim strBackEnd As String = String.Empty
        dsDatabaseDetails = New DataSet("Schedules")
        Dim strTaskName1 As String = String.Empty
        Try
            strTaskName1 = TaskName
            If System.IO.File.Exists(ScheduleDBPath) Then
                dsDatabaseDetails.ReadXml(ScheduleDBPath)
            Else
                Return strBackEnd
            End If

            If dsDatabaseDetails.Tables.Count > 0 Then
                ' If the "Database Details" table is absent, Tables returns Nothing and Select
                ' throws; the exception is logged and an empty back end is returned.
                drDatabaseRow = dsDatabaseDetails.Tables("Database Details").Select("[TaskName]=" & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName1))
            Else
                Return strBackEnd
            End If

            For Each drow As DataRow In drDatabaseRow
                strBackEnd = drow("BackEnd").ToString
                ' Column count is the test for the IsSingleDatabaseSupported column; a file with
                ' only two columns, such as TaskName and BackEnd, gives False.
                If dsDatabaseDetails.Tables("Database Details").Columns.Count > 2 Then
                    ' CBool accepts text such as "True" or "False"; other text throws after
                    ' strBackEnd is already set, so the back end is still returned.
                    IsSingleDatabaseCreation = CBool(drow("IsSingleDatabaseSupported").ToString)
                Else
                    IsSingleDatabaseCreation = False
                End If
                ' Only the first matching row is used, even if the XML lists the task more than
                ' once.
                Exit For
            Next
        Catch ex As Exception
            mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, "Exporter", "FindTaskBackEndDB", "")
        End Try
        Return strBackEnd
    End Function

    ''' <summary>
    ''' Deletes the *.ark files directly inside the folder, not in subfolders. A file that cannot be
    ''' deleted is logged and the loop moves on; a folder that cannot be listed, such as a missing
    ''' or empty path, is logged once.
    ''' </summary>
    Private Sub DeleteTempDB(ByRef strFolderPath As String)
        Dim StrFilePath As String
        ' Logs the folder path before any deletion so the log shows which run folder was cleaned.
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, strFolderPath, Hyper_V_Suite_Common.mGlob.gstrModuleName, "DeleteTempDB")
        Try
            For Each StrFilePath In IO.Directory.GetFiles(strFolderPath, "*.ark")
                Try
                    If IO.File.Exists(StrFilePath) Then
                        IO.File.Delete(StrFilePath)
                    End If
                Catch ex As Exception
                    Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, Hyper_V_Suite_Common.mGlob.gstrModuleName, "DeleteTempDB")
                End Try
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, Hyper_V_Suite_Common.mGlob.gstrModuleName, "DeleteTempDB")
        End Try
    End Sub

    'ST process start
    Private Sub ARK_Hyper_V_ProcessSchedulesNew()
        Dim strLastReport As String
        ' Any failing statement is skipped and the next one runs, so one bad report row does not
        ' stop the loop. An error inside a called method that has no handler returns here and
        ' execution resumes after that call.
        On Error Resume Next

        Dim ServerDomainName As Object
        Dim vssDomains As Object
        Dim strExportFolder As String
        Dim strTemp As String
        Dim strResource As String = String.Empty
        strTemp = ""
        ServerDomainName = Nothing
        vssDomains = Nothing
        Dim strTab, strEmailSelected, strEmailFormat, strFromAddress, strIsZipNeed, strBodyText, strSMTPServerName, strSubject, strToAddress As String

        With gobj_DataHandler
            ' Read once from the first row before the loop, so every report of the task goes under
            ' that row's export path; for example "D:\Exports" and task "Nightly" give
            ' "D:\Exports\Nightly".
            strExportFolder = objScheduleRS("Export Path").value & "\" & strTaskName
            ' Dir with the Directory attribute returns an empty string when the folder is missing;
            ' the extra attributes let read-only, hidden or system folders count as existing.
            If Len(Dir(strExportFolder, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Directory)) = 0 Then
                If Not mGlob.CreateFolder(strExportFolder) Then
                    Exit Sub
                End If
            End If

            ' Clears any error left by the Dir and CreateFolder calls under Resume Next.
            Err.Clear()
            ' Each run gets its own subfolder named from the date in yyyy-MM-dd form and the time;
            ' colons become dots because Windows folder names cannot contain them, so a time shown
            ' as 14:05:09 becomes 14.05.09.
            .Gstr_ExportPath = strExportFolder & "\" & Microsoft.VisualBasic.Format(Today, "yyyy-MM-dd") & " " & Replace(CStr(TimeOfDay), ":", ".")
            ' mGlob.ReportExportPath is shared with other code, and each report sets it again
            ' below.
            mGlob.ReportExportPath = .Gstr_ExportPath
            If Len(Dir(.Gstr_ExportPath, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Directory)) = 0 Then
                If Not mGlob.CreateFolder(.Gstr_ExportPath) Then
                    Exit Sub
                End If
            End If

            While Not objScheduleRS.EOF
                ' When two consecutive rows have the same report name, the loop ends instead of
                ' processing the name twice.
                If strLastReport = objScheduleRS("Report Name").Value Then
                    Exit While
                End If
                strLastReport = objScheduleRS("Report Name").Value
                strLogFileReportName = strLastReport
                ' The text before the first "-" names the resource and the text after it names the
                ' tab; for example "Memory - Host Memory" gives resource "Memory" and tab "Host
                ' Memory".
                strResource = Mid(strLastReport, 1, InStr(strLastReport, "-") - 1).Trim
                ' "Discovery" reports use the collector that CreateObjectForHyperVManager maps to
                ' "Summary".
                If strResource = "Discovery" Then
                    strResource = "Summary"
                End If
                strTab = Mid(strLastReport, InStr(strLastReport, "-") + 1).Trim

                ValidatorInfo = New ARKWECommon.ValidatorStreamInfo()
                ' Each report gets its own log "TaskInfo(<report name>).txt" in the run folder,
                ' and the True argument opens it for appending.
                ValidatorInfo.OpenStream = New StreamWriter(.Gstr_ExportPath & "\" & "TaskInfo(" & objScheduleRS("Report Name").Value & ").txt", True)
                Hyper_V_Suite_Common.mGlob.InitTaskLog(.Gstr_ExportPath & "\" & "TaskInfo(" & objScheduleRS("Report Name").Value & ").txt", ValidatorInfo.OpenStream)
                ValidatorInfo.OpenStream.WriteLine("Task Name: " & strTaskName)
                ValidatorInfo.OpenStream.WriteLine("Report Name: " & objScheduleRS("Report Name").Value)
                ValidatorInfo.TaskStartTime = DateTime.Now.ToLocalTime().ToString()
                ValidatorInfo.OpenStream.WriteLine("Started at: " & ValidatorInfo.TaskStartTime)

                ' These handler fields are read by the collector and by SendEmailSchedule for
                ' every host of this report.
                gobj_DataHandler.GStr_Resource = strResource
                .GStr_FileName = strLastReport
                .GStr_Tab = strTab
                .GStr_Path = .Gstr_ExportPath & "\"
                mGlob.ReportExportPath = .Gstr_ExportPath
                .Gstr_ExportFormat = objScheduleRS("Export Format").value
                ' Only the exact value "Y" turns on export; any other value, including an empty
                ' one, leaves it off.
                blnExportSelected = IIf(objScheduleRS("Export").value = "Y", True, False)
                strEmailSelected = objScheduleRS("Email").value
                strEmailFormat = objScheduleRS("Email Format").value
                strToAddress = objScheduleRS("To Address").value
                strFromAddress = objScheduleRS("From Address").value
                strSubject = objScheduleRS("Mail Subject").value
                strBodyText = objScheduleRS("Mail Body").value
                strSMTPServerName = objScheduleRS("SMTP Server").value
                strIsZipNeed = objScheduleRS("Is Zip").value

                ' Must run before MoveNext, because it reads "Report Name" from the current
                ' recordset row.
                SendEmailSchedule(strEmailSelected, strEmailFormat, strToAddress, strFromAddress, strSubject, strBodyText, strSMTPServerName, strIsZipNeed)

                ' The row is advanced before the end time is written, so the timing covers
                ' collection, export and mail only.
                objScheduleRS.MoveNext()
                ValidatorInfo.TaskEndTime = DateTime.Now.ToLocalTime().ToString()
                ValidatorInfo.OpenStream.WriteLine("Ended at: " & ValidatorInfo.TaskEndTime.ToString())
                ValidatorInfo.OpenStream.WriteLine("Total Time Elapsed: " & ValidatorInfo.GetTotalTimeElapsed())
                ValidatorInfo.OpenStream.Flush()
                ValidatorInfo.OpenStream.Close()
                ' Removes the temporary .ark files after each report; if there are none, Kill
                ' raises an error that Resume Next skips.
                Kill(.GStr_Path & "*.ark")
            End While
        End With

        ' The recordset is released here; Activated does not use it after this call.
        objScheduleRS.Close()
        objScheduleRS = Nothing

    End Sub

    ''' <summary>
    ''' Handles one report row. It opens a connection for the back end, creates the collector for
    ''' the current resource and loads the hosts chosen for this report and task. For each host it
    ''' sets domain, credentials and optional VM list, then runs Collect, exports if chosen and
    ''' mails if "Email" is "Y". The method has no error handler, so an error returns to
    ''' ARK_Hyper_V_ProcessSchedulesNew and skips the rest of that report's hosts.
    ''' </summary>
    Private Sub SendEmailSchedule(ByVal strEmailSelected As String, ByVal strEmailFormat As String, ByVal strToAddress As String, ByVal strFromAddress As String, ByVal strSubject As String, ByVal strBodyText As String, ByVal strSMTPServerName As String, ByVal strIsZipNeed As String)
        Dim objConn As Object = Nothing
        Dim objManager As Object
        Dim vssHosts As New Dictionary(Of String, String)
        LblStatus.Text = "Collecting report settings..."
        Dim strDomain As String
        Dim strUserName As String
        Dim strPassword As String
        Dim lstVMs As List(Of String)
        Dim strQueryOut As String
        Dim strCollectOut As String
        Dim strExportDB As String
        Dim blnIsZip As Boolean
        Dim strMailDB As String

        With gobj_DataHandler
            If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                ' In MDB mode the resource-specific database file from DbName is opened after
                ' CheckDb(".") is called.
                .CheckDb(".")
                objConn = CreateObject("ADODB.Connection")
                objConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & gobj_DataHandler.DbName(.GStr_Resource))
            Else
                .CheckSQLDBTables("Schedule")
                Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConn, gobj_DataHandler.SingleSQLDbName("Schedule"))
            End If

            ' Unknown resource names return Nothing, and the late-bound member calls on objManager
            ' below then raise errors.
            objManager = CreateObjectForHyperVManager(gobj_DataHandler.GStr_Resource)

            ' IIf evaluates both arguments, so SingleSQLDbName("Schedule") is called even in MDB
            ' mode; the chosen source fills vssHosts with each host and its flag.
            mGlob.GetSelectedHosts(IIf(mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True), gobj_DataHandler.SingleSQLDbName("Schedule")), objScheduleRS("Report Name").Value, strTaskName, vssHosts)

            For Each strHost As String In vssHosts.Keys
                Dim strSelected As String = String.Empty
                vssHosts.TryGetValue(strHost, strSelected)
                ' A "Y" flag collects with ScheduleVMCollection set to Nothing; any other flag
                ' loads the selected VMs of this host into ScheduleVMCollection.
                If strSelected = "Y" Then
                    Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST = True
                    .GStr_Host = strHost
                    strDomain = String.Empty
                    ' GetHsotDomain fills strDomain by reference; it is reset first so a missing
                    ' entry does not carry over the previous host's domain.
                    mGlob.GetHsotDomain(IIf(mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True), gobj_DataHandler.SingleSQLDbName("Schedule")), objScheduleRS("Report Name").Value, strTaskName, strHost, strDomain)
                    .GStr_Domain = strDomain
                    strUserName = String.Empty
                    strPassword = String.Empty
                    ' Credentials are looked up per task and host and reset first for the same
                    ' reason as the domain.
                    mGlob.GetDomainCredential(IIf(mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True), gobj_DataHandler.SingleSQLDbName("Schedule")), strTaskName, strHost, strUserName, strPassword)
                    objManager.ConnectAsUserName = strUserName
                    objManager.ConnectAsUserPassword = strPassword
                    objManager.ScheduleVMCollection = Nothing
                Else
                    Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST = True
                    .GStr_Host = strHost
                    strDomain = String.Empty
                    mGlob.GetHsotDomain(IIf(mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True), gobj_DataHandler.SingleSQLDbName("Schedule")), objScheduleRS("Report Name").Value, strTaskName, strHost, strDomain)
                    .GStr_Domain = strDomain
                    strUserName = String.Empty
                    strPassword = String.Empty
                    mGlob.GetDomainCredential(IIf(mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True), gobj_DataHandler.SingleSQLDbName("Schedule")), strTaskName, strHost, strUserName, strPassword)
                    objManager.ConnectAsUserName = strUserName
                    objManager.ConnectAsUserPassword = strPassword
                    lstVMs = New List(Of String)
                    mGlob.GetSelectedHostVMS(IIf(mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True), gobj_DataHandler.SingleSQLDbName("Schedule")), objScheduleRS("Report Name").Value, strTaskName, strHost, lstVMs)
                    objManager.ScheduleVMCollection = lstVMs
                End If

                ' The collector reads host, domain, paths and resource from the shared handler.
                objManager.gobj_DataHandler = gobj_DataHandler

                ' ADConnectionManager is refreshed for each host before collection, export and
                ' mail read from it.
                Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.BackEndDatabase
                Hyper_V_Suite_Common.ADConnectionManager.SQLServerName = mGlob.SQLServerName
                Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName = mGlob.SQLServerUserName
                Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword = mGlob.SQLServerUserPassword
                Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = mGlob.CurrentAuthMode

                strQueryOut = String.Empty
                strCollectOut = String.Empty
                LblStatus.Text = "Collecting report..."
                Hyper_V_Suite_Common.mGlob.IsSchedule = True
                ' Collect fills strQueryOut and strCollectOut; the export and mail steps then use
                ' objManager.Query as the report query.
                objManager.Collect(strQueryOut, True, 0, , , strCollectOut)

                LblStatus.Text = "Exporting report..."
                If blnExportSelected Then
                    strExportDB = String.Empty
                    If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        strExportDB = .DbName(".")
                    Else
                        strExportDB = .SingleSQLDbName("Schedule")
                    End If
                    ' The VMSettings resource is exported with colored section headings; every
                    ' other resource uses the plain layout.
                    If gobj_DataHandler.GStr_Resource = "VMSettings" Then
                        ' The title joins host and report name; for example host "HV01" and report
                        ' "Memory - Host Memory" give "HV01-Memory - Host Memory".
                        ExportReportInSchedule(strHost & "-" & strLogFileReportName, strLogFileReportName, objManager.Query, strExportDB, .Gstr_ExportPath, .Gstr_ExportFormat, strHost, strLogFileReportName, True)
                    Else
                        ExportReportInSchedule(strHost & "-" & strLogFileReportName, strLogFileReportName, objManager.Query, strExportDB, .Gstr_ExportPath, .Gstr_ExportFormat, strHost, strLogFileReportName, False)
                    End If
                End If

                LblStatus.Text = "Emailing report..."
                If strEmailSelected = "Y" Then
                    ' Only "Y" in the "Is Zip" column asks for a zipped attachment.
                    If strIsZipNeed = "Y" Then
                        blnIsZip = True
                    Else
                        blnIsZip = False
                    End If
                    strMailDB = String.Empty
                    If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        strMailDB = .DbName(".")
                    Else
                        strMailDB = .SingleSQLDbName(".")
                    End If
                    If gobj_DataHandler.GStr_Resource = "VMSettings" Then
                        ' The host is passed as both the server name and the title prefix, and
                        ' "Report Name" becomes the display header.
                        SendPowerMail(.Gstr_ExportPath, strToAddress, strFromAddress, strSMTPServerName, strSubject, strBodyText, .Gstr_ExportFormat, blnIsZip, strHost, strHost & "-" & strLogFileReportName, objManager.Query, strMailDB, True, objScheduleRS("Report Name").Value, Nothing, True)
                    Else
                        SendPowerMail(.Gstr_ExportPath, strToAddress, strFromAddress, strSMTPServerName, strSubject, strBodyText, .Gstr_ExportFormat, blnIsZip, strHost, strHost & "-" & strLogFileReportName, objManager.Query, strMailDB, True, objScheduleRS("Report Name").Value, Nothing, False)
                    End If
                End If
            Next

            ' Advances the progress bar once per report, after all its hosts are done.
            gOBJ_frmvssProg.Increment()
        End With

        ' ADConnectionManager's back end equals mGlob's here because it was copied before each
        ' host.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(objConn)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConn)
        End If
    End Sub

    ''' <summary>
    ''' Writes one host's report to strExportPath in strExportFormat by running strQuery against the
    ''' Jet file or SQL database. It returns at once for an empty query. Any exception is logged
    ''' with the host name, and the Finally block clears the exporter objects.
    ''' </summary>
    Private Function ExportReportInSchedule(ByVal strReportTitle As String, ByVal strReportName As String, ByVal strQuery As String, ByVal strDBName As String, ByVal strExportPath As String, ByVal strExportFormat As String, ByVal strHostName As String, Optional ByVal strDisplayName As String = "", Optional ByVal blnVMSettings As Boolean = False) As Boolean
        Dim blnIsEval As Boolean
        Dim blnResult As Boolean
        Dim dicColors As Dictionary(Of String, String)
        Dim objExportInfo As Object
        Dim objExporter As Pelvera.ReportServices.ScheduleExporter
        Dim dicHeaders As Dictionary(Of String, String) = Nothing
        objExporter = Nothing
        objExportInfo = Nothing
        blnResult = False
        dicColors = Nothing
        Try
            If Hyper_V_Suite_Common.mGlob.ISEmpty(strQuery) Then
                Exit Function
            End If

            ' ":", "/" and "=" become "-"; for example "HV01-Memory: a/b" becomes "HV01-Memory-
            ' a-b".
            strReportTitle = strReportTitle.Replace(":", "-")
            strReportTitle = strReportTitle.Replace("/", "-")
            strReportTitle = strReportTitle.Replace("=", "-")
            strReportName = strReportName.Replace(":", "-")
            strReportName = strReportName.Replace("/", "-")
            strReportName = strReportName.Replace("=", "-")

            ' A header is added only when its value is non-empty, so an empty host name leaves out
            ' "Host Name".
            dicHeaders = New Dictionary(Of String, String)
            With dicHeaders
                If Not String.IsNullOrEmpty(strReportName) Then
                    .Add("Report Name", strReportName)
                End If
                If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strHostName) Then
                    .Add("Host Name", strHostName)
                End If
            End With

            ' Reports that are not the full version are exported in evaluation mode.
            If Hyper_V_Suite_Common.mGlob.GB_ReportsFullVersion Then
                blnIsEval = False
            Else
                blnIsEval = True
            End If

            ' For VMSettings, each section name is mapped to the named color "Bisque" for the
            ' exporter's colored sections.
            If blnVMSettings Then
                dicColors = New Dictionary(Of String, String)
                With dicColors
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If

            ' The limit is derived from the stored eval value: "Unlimited" gives -1, "50" gives 50
            ' and an empty value gives 10; other text makes CLng throw, which is logged and no
            ' file is written.
            Hyper_V_Suite_Common.mGlob.strTotalUnits = CommonProject.Valuestore.HyperVEvalLimit
            If Hyper_V_Suite_Common.mGlob.strTotalUnits = "Unlimited" Then
                Hyper_V_Suite_Common.mGlob.gstrReportsRecordLimit = -1
            ElseIf Not Hyper_V_Suite_Common.mGlob.ISEmpty(Hyper_V_Suite_Common.mGlob.strTotalUnits) Then
                Hyper_V_Suite_Common.mGlob.gstrReportsRecordLimit = CLng(Hyper_V_Suite_Common.mGlob.strTotalUnits)
            Else
                Hyper_V_Suite_Common.mGlob.gstrReportsRecordLimit = 10
            End If

            ' The exporter is given the export folder, log path, evaluation flag, title, current
            ' time, format, headers, record limit and license type, and fills objExportInfo for
            ' the calls below.
            objExporter = New Pelvera.ReportServices.ScheduleExporter("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", strExportPath, Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), blnIsEval, strReportTitle, Now.ToString(), strExportFormat, objExportInfo, dicHeaders, Hyper_V_Suite_Common.mGlob.gstrReportsRecordLimit, 0, Hyper_V_Suite_Common.mGlob.gstrReportsLicenseType)
            ' MDB passes the database file path; SQL passes the database name with server, auth
            ' mode and credentials from ADConnectionManager.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                objExporter.ScheduleReportExportMDB(objExportInfo, strDBName, strQuery, blnVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dicColors, "", False)
                ' EndCustomExportprocess runs after the export in both back ends and is given the
                ' same objExportInfo.
                objExporter.EndCustomExportprocess(objExportInfo, "")
            Else
                objExporter.ScheduleReportExportSQL(objExportInfo, strQuery, strDBName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword, blnVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dicColors, "", False)
                objExporter.EndCustomExportprocess(objExportInfo, "")
            End If

            dicHeaders = Nothing
            objExporter = Nothing
        Catch ex As Exception
            mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "ExportReportInSchedule", strHostName)
            blnResult = False
        Finally
            ' Assigned in Finally so the function returns through the same path whether or not an
            ' exception occurred.
            ExportReportInSchedule = blnResult
            dicHeaders = Nothing
            objExporter = Nothing
            objExportInfo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends nothing unless the SMTP server, sender and recipient address are all non-empty.
    ''' Otherwise it makes the report name usable as a file name and calls the sixteen-argument
    ''' SendEmailSchedule. Exceptions are logged to the log file in the report export folder.
    ''' </summary>
    Public Sub SendPowerMail(ByVal Reportexportpath As String, ByVal ToAddress As String, ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, ByVal body As String, ByVal AttachmentFormat As String, ByVal IsZipNeed As Boolean, ByVal DomainOrServerName As String, ByVal Reportname As String, ByVal SQLQUERY As String, ByVal DBName As String, ByVal istablexport As Boolean, ByVal displayheader As String, Optional ByVal dtResulttable As DataTable = Nothing, Optional ByVal FrmVmSettings As Boolean = False)
        Dim strAttachments As String() = New String(-1) {}
        Dim blnMailSent As Boolean = False
        Dim strTemp As String = ""
        Dim strMessage As String = String.Empty
        Try
            If Not String.IsNullOrEmpty(smtpServerName) AndAlso Not String.IsNullOrEmpty(senderaddress) And Not String.IsNullOrEmpty(ToAddress) Then
                Dim strExportPath As String = String.Empty
                strExportPath = Reportexportpath
                Dim strServerName As String = String.Empty
                If Not String.IsNullOrEmpty(DomainOrServerName) Then
                    strServerName = DomainOrServerName
                Else
                    strServerName = DomainOrServerName
                End If

                ' Characters not allowed in file names become "_", each "<" and each ">" on its
                ' own.
                If Reportname.Contains("/") Or Reportname.Contains("\") Or Reportname.Contains("|") Or Reportname.Contains("<") Or Reportname.Contains(">") Or Reportname.Contains("*") _
                        Or Reportname.Contains("?") Or Reportname.Contains(":") Or Reportname.Contains("""") Then
                    ' For example "HV01-Mem: a/b" becomes "HV01-Mem_ a_b".
                    Reportname = Reportname.Replace("/", "_")
                    Reportname = Reportname.Replace("\", "_")
                    Reportname = Reportname.Replace("|", "_")
                    Reportname = Reportname.Replace("<", "_")
                    Reportname = Reportname.Replace(">", "_")
                    Reportname = Reportname.Replace("*", "_")
                    Reportname = Reportname.Replace("?", "_")
                    Reportname = Reportname.Replace(":", "_")
                    Reportname = Reportname.Replace("""", "_")
                End If

                ' Sixteen arguments select the public SendEmailSchedule overload. The name goes in
                ' as the title and DomainOrServerName as the host. The export path becomes the
                ' timestamp folder and displayheader the field display name, with an empty domain.
                SendEmailSchedule(Reportname, DomainOrServerName, SQLQUERY, DBName, strExportPath, AttachmentFormat, ToAddress, senderaddress, smtpServerName, Subject, body, IsZipNeed, displayheader, "", strServerName, FrmVmSettings)
            End If
        Catch ex As Exception
            mGlob.WriteToLogFile(mGlob.ReportExportFolderPath("ARKWEHyperVErrorLog.Log"), Err.Number, Err.Description, "Mglob", "SendPowerMail", "")
        End Try
    End Sub

    ''' <summary>
    ''' Mails one report through the Mailer, built from the query, the database and the SMTP
    ''' settings. The report name is the title with every "host-" removed; for example "HV01-Memory
    ''' - Host Memory" with host "HV01" gives "Memory - Host Memory". An empty query sends nothing,
    ''' and errors are logged to the export-folder log.
    ''' </summary>
    Public Function SendEmailSchedule(ByVal strReportTitle As String, ByVal hostName As String, ByVal strQuery As String, ByVal strDBFullPath As String, ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal ToAddress As String, ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, ByVal body As String, ByVal IsZipNeed As Boolean, Optional ByVal FieldDisplayName As String = "", Optional ByVal strDomainName As String = "Nothing", Optional ByVal strHostName As String = "Nothing", Optional ByVal FrmVmSettings As Boolean = False) As Boolean
        Dim blnIsEval As Boolean
        Dim intResult As Short
        Dim dicColors As Dictionary(Of String, String)
        Dim objMailer As Pelvera.DirectoryServices.Mailer
        Dim strReportName As String = ""
        intResult = 0
        blnIsEval = False
        dicColors = Nothing
        Try
            strReportName = strReportTitle
            ' Replace removes every occurrence of "host-", not only the leading one.
            strReportName = strReportName.Replace(hostName & "-", "")
            If Hyper_V_Suite_Common.mGlob.GB_ReportsFullVersion Then
                blnIsEval = False
            Else
                blnIsEval = True
            End If

            ' The VMSettings colors match those in ExportReportInSchedule so mailed and exported
            ' reports look alike.
            If FrmVmSettings Then
                dicColors = New Dictionary(Of String, String)
                With dicColors
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If

            ' Returning here still runs the Finally block, which sets the result.
            If Hyper_V_Suite_Common.mGlob.ISEmpty(strQuery) Then
                Exit Function
            End If

            ' The report name gets the same character replacements as the export title so mailed
            ' and exported names match.
            strReportName = strReportName.Replace(":", "-")
            strReportName = strReportName.Replace("/", "-")
            strReportName = strReportName.Replace("=", "-")

            ' The record limit is the shared value that ExportReportInSchedule last stored, such
            ' as -1 for "Unlimited", converted to Integer.
            objMailer = New Pelvera.DirectoryServices.Mailer("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", strReportTitle, strTimeStampFolderPath, mGlob.ReportExportFolderPath("ARKWEHyperVErrorLog.Log"), blnIsEval, CInt(Hyper_V_Suite_Common.mGlob.gstrReportsRecordLimit), smtpServerName, senderaddress)
            objMailer.AddReportHeader("Report Name", strReportName)
            objMailer.AddReportHeader("Host Name", hostName)

            ' strDBFullPath is a Jet file path in MDB mode and a database name in SQL mode, where
            ' it is used together with ADConnectionManager's server and credentials.
            If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                objMailer.SendMailInScheduleModeUsingMDB(ToAddress, Subject, body, strExportFormat, IsZipNeed, strQuery, strDBFullPath, "", FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dicColors, "", "", Nothing, Hyper_V_Suite_Common.mGlob.gstrReportsLicenseType)
            Else
                objMailer.SendMailInScheduleMode(ToAddress, Subject, body, strExportFormat, IsZipNeed, strQuery, Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode, strDBFullPath, Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword, "", FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dicColors, "", "", Hyper_V_Suite_Common.mGlob.gstrReportsLicenseType)
            End If
        Catch ex As Exception
            mGlob.WriteToLogFile(mGlob.ReportExportFolderPath("ARKWEHyperVErrorLog.Log"), Err.Number, Err.Description, "mGlob", "SendEmailSchedule", "")
            intResult = 0
        Finally
            objMailer = Nothing
            SendEmailSchedule = (intResult <> 0)
        End Try
    End Function

    ''' <summary>
    ''' SQL Server only: lists sys.objects whose names begin with the table prefix plus the
    ''' handler's table timestamp and drops each one. Nothing happens for the MDB back end, and
    ''' errors are logged while the Finally block closes the recordset and connection.
    ''' </summary>
    Public Function DropTaskSQLTables_test(ByVal strDatabase As String) As Boolean
        Dim objTempConn As Object = Nothing
        Dim objTempRS As Object = Nothing
        Dim strSQL As String = String.Empty

        Try
            If mGlob.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then

                If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objTempConn, strDatabase) Then

                    ' For example prefix "Inv" and timestamp "T1" give the pattern "InvT1%",
                    ' matching names such as "InvT1Memory"; in LIKE, "_" and "%" in the prefix
                    ' also act as wildcards.
                    strSQL = "Select name from sys.objects where name like " & Hyper_V_Suite_Common.mGlob.Quotes(Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & gobj_DataHandler.Gstr_TableTimeStamp & "%")

                    If Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objTempConn, objTempRS, strSQL) Then

                        While Not (objTempRS.Eof)

                            ' Each "]" in a name is doubled so that, for example, "a]b" is quoted
                            ' as [a]]b].
                            objTempConn.Execute("Drop table [dbo]. [" & Replace(objTempRS("name").Value, "]", "]]") & "]")

                            objTempRS.MoveNext()

                        End While

                    End If

                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objTempRS)

                End If

                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objTempConn)

            End If

        Catch ex As Exception
            mGlob.WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "DropSQLTables", "")
        Finally
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objTempRS)
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objTempConn)
        End Try

    End Function

    '   When a schedule is run for a particular task, below creates the object for the manager
    Public Function CreateObjectForHyperVManager(strClassName As String) As Object
        ' Maps the resource name taken from the report name to a collector instance; strings must
        ' match one of the cases exactly, and any other name, or an exception while constructing,
        ' returns Nothing.
        Try
            Select Case strClassName
                Case "DataHandler"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.DataHandler())

                Case "CurrentStatus"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMCurrentStatusInfo())

                Case "DVDDrive"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMDVDDriveInfo())

                Case "IntegrationServices"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMIntegerationServicesInfo())

                Case "HardDisk"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMHardDiskInfo())

                Case "Snapshots"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMSnapshotsInfo())

                Case "Replication"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMReplicationStatusInfo())
                Case "Networking"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMNetworkingStatusInfo())
                Case "Memory"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMMemoryStatusInfo())
                Case "Processor"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMProcessorInfo())

                Case "Summary"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMSummaryInfo())

                Case "VMSettings"
                    Return (New Hyper_V_Suite_Reporter_Analyzer.VMSettingsInfo())

                ' ProcessSchedulesNew turns "Discovery" into "Summary" before this lookup, so
                ' Discovery reports reach the Summary case.
                Case Else
                    Return Nothing

            End Select

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Main", "CreateObjectForManager")
            Return Nothing
        End Try

    End Function

End Class
