' Copies Windows event log entries from a host into a report database, one row per entry, and then
' records whether the run finished or was canceled. CollectData stores the server, tab and
' database names and shows a modal ProcessingDialog with this object as its collector.
' PrepareReport uses that dialog, so CollectData must run first. In interactive mode PrepareReport
' starts a BackgroundWorker, and its completion handler writes the status. In schedule mode
' PrepareReport does the work itself and writes the status. Either way, a tab named "Saved Logs"
' reads a saved log file, and any other tab reads the live log of that name. The cancel flag
' mblnReportCollectionCanceled is shared by the dialog event handler and both collection loops.
' ADConnectionManager.BackEndDatabase chooses between two sets of database helpers and two
' table-name forms.
Imports System.Data.OleDb
Imports ARKWECommon
Imports ARKWECommon.Utilities
Imports System.Management
Imports System.Diagnostics
Imports System.Diagnostics.Eventing.Reader
Imports System.Globalization
Imports IxtaVik.DataComGlobals
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.Windows.Forms

Imports ARKWECommon.ADConnectionManager

''' <summary>
''' Host name, credentials, paths and report identifiers live in fields not declared here, which the
''' properties set and the collection methods read.
''' </summary>
Public Class Events
    Inherits DataCollectionBase
    ''' <summary>
    ''' Filled by GetEventDetails with the entries of the live log and left set after that method
    ''' returns.
    ''' </summary>
    Public eventEntryColl As EventLogEntryCollection = Nothing
    ''' <summary>
    ''' Log name passed to WriteToLog by CollectData and PrepareReport.
    ''' </summary>
    Const strLogFile As String = "EventsDataCom"
    Dim objProcessInfo As New ProcessDetailInfo
    ''' <summary>
    ''' Created in CollectData; all progress, description text, cancel-button state and the
    ''' per-entry cancel check go through this dialog.
    ''' </summary>
    WithEvents objProcessingDlg As ProcessingDialog
    WithEvents objProcessingDlg1 As ProcessingDialog1
    Private mConnectionMGRObject As Object
    Private mstrData As String
    Private _EnumMode As Integer
    Private _IsInteractive As String

    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mConnectionMGRObject = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter also copies the path into DataComGlobals.gstrAppPath, so module-level code sees
    ''' the same value.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(value As String)
            mstrAppPath = value
            DataComGlobals.gstrAppPath = value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property


    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            mstrDomainName = Value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    Public Function CurrentPath(ByRef strFileName As String) As String
        ' Adds a backslash only when the path lacks one, so "C:\App" and "C:\App\" with "x.log"
        ' both give "C:\App\x.log". The ByRef argument is read but never changed.
        CurrentPath = mstrAppPath & IIf(Not Strings.Right(mstrAppPath, 1) = "\", "\", "") & strFileName
    End Function

    ''' <summary>
    ''' CollectData turns on schedule mode only for the exact value "N". Any other value, including
    ''' Nothing, means interactive.
    ''' </summary>
    Public Property IsInteractive() As String
        Get
            Return _IsInteractive
        End Get
        Set(ByVal value As String)
            _IsInteractive = value
        End Set
    End Property

    ''' <summary>
    ''' Path of the saved event log file. GetEventDetailsFromSavedLogs writes no rows when this is
    ''' empty.
    ''' </summary>
    Private _SavedLogFileName As String
    Public Property SavedLogFileName() As String
        Get
            Return _SavedLogFileName
        End Get
        Set(ByVal value As String)
            _SavedLogFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Assigns and returns in one expression, so a While condition can both store ReadEvent's
    ''' result and test it for Nothing.
    ''' </summary>
    Public Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    Public Sub CollectData(ByVal ServerName As String, ByVal TabName As String, ByVal DatabaseName As String)
        ' Any failure in setup or while the dialog is open jumps to ErrHandler, which logs it
        ' under "CollectData".
        On Error GoTo ErrHandler
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        mstrReportDBName = DatabaseName
        mstrTabName = TabName
        mstrHostName = ServerName
        objProcessingDlg = New ProcessingDialog
        Dim objProgress As New ProgressDialog
        'ProcessingDialog interacts with ProgressDialog to display status information
        objProcessingDlg.ProgressDialog = objProgress
        objProcessingDlg.DataCollectorObject = Me
        ' The dialog's schedule flag later decides whether PrepareReport runs on a worker or
        ' synchronously.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is visible but disabled until a collection method has opened its
        ' recordset.
        objProcessingDlg.CancelButtonEnabled = False
        ' ShowDialog blocks until the dialog is closed, either by PrepareReport in schedule mode
        ' or by the worker completion handler.
        objProcessingDlg.ShowDialog()
        objProgress.Dispose()
        Return
ErrHandler:
        WriteToLog(Err.Number, Err.Description, strLogFile, "CollectData")
    End Sub

    '--------------------------------------------------------------------------------
    ' Method: Prepares the report.
    '--------------------------------------------------------------------------------
    Public Sub PrepareReport()
        Dim strReportDateTime As String
        Dim strReportEndTime As String
        Try
            strReportDateTime = String.Empty
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            System.Windows.Forms.Cursor.Current = Cursors.Default
            ' Interactive branch: creates a fresh shared BackgroundWorker, hooks its handlers and
            ' starts it, then returns at once. Collection and the status write happen on the
            ' worker's events.
            If Not objProcessingDlg.IsScheduleMode Then
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_Dowork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted
                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()
                Dim objProgress As New ProgressDialog
                If objProgress.InvokeRequired Then
                    objProgress.Invoke(New MethodInvoker(Sub() objProgress = New ProgressDialog))
                Else
                    objProgress = New ProgressDialog
                End If
            Else
                ' Schedule branch: runs the matching collection method on the calling thread, then
                ' closes the dialog and writes the status here.
                If mstrTabName = "Saved Logs" Then
                    GetEventDetailsFromSavedLogs()
                Else
                    GetEventDetails()
                End If
                objProcessingDlg.CloseDialog()
                ' The complete flag is set only if no cancel was seen. The end code is "D" when
                ' complete and "C" otherwise, so a user cancel that leaves the flag false records
                ' "C".
                If mblnReportCollectionCanceled = False Then
                    mblnReportCollectionComplete = True
                End If
                strReportEndTime = "D"
                If mblnReportCollectionComplete = False Then
                    strReportEndTime = "C"
                End If
                ' Completion time is written as day, short month name, year and 12-hour time with
                ' AM/PM.
                strReportDateTime = Format$(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
                DataComUtilities.SetReportCollectionStatus("", mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportEndTime, "Events", TimeStamp, strReportDateTime)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, strLogFile, "PrepareReport")
        End Try
        ' Reached on every path, including after the Catch, so the wait cursor replaces the
        ' Default cursor set during setup.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reads every entry of the live log named mstrTabName on mstrHostName and appends one row per
    ''' entry. A failure on one entry cancels only that row and records an error, and the loop goes
    ''' on. A failure outside the loop records an error, and Finally releases the session, log,
    ''' recordset and connection.
    ''' </summary>
    Sub GetEventDetails()
        Dim i As Integer = 0I
        Dim strQry As String = String.Empty
        Dim recordSet As Object = Nothing
        Dim nReturn As Boolean = False
        Dim connection As Object = Nothing
        Dim nRecCount As Integer
        Dim lngSessionNumber As Integer
        Dim blnRecordsetCreated As Boolean = False
        Dim logEvents As EventLog = Nothing
        Try
            ' A session is opened only when both user name and password are set. Otherwise the
            ' current credentials are used, and lngSessionNumber stays 0 when passed to
            ' RemoveSession.
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
                Utilities.EstablishSession(mstrHostName, mstrUserName, mstrPassword, lngSessionNumber)
            End If
            ' The tab name is used directly as the log name, for example "System" or
            ' "Application".
            logEvents = New EventLog(mstrTabName, mstrHostName)
            eventEntryColl = logEvents.Entries
            ' The count is read once and becomes the progress bar maximum.
            nRecCount = eventEntryColl.Count
            If Not objProcessingDlg.IsScheduleMode Then
                ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
                ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            End If
            objProcessingDlg.SetMaxProgressBarValue(nRecCount)
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' "where 1=2" matches no rows, so the recordset only supplies the table's columns
                ' for AddNew. With backend 0 and tab "System" this is "Select * from tblSystem
                ' where 1=2". Otherwise the bracketed name carries the prefix from
                ' GetSQLTablesPrefixName.
                strQry = "Select * from tbl" & mstrTabName & " where 1=2"
                nReturn = mGlob.OpenConnection(connection, mstrReportDBName)
            Else
                strQry = "Select * from [" & GetSQLTablesPrefixName("Events", TimeStamp) & "tbl" & mstrTabName & "] where 1=2"
                nReturn = mGlob.OpenDBConnectionEx(connection, mstrReportDBName)
            End If
            If nReturn Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnRecordsetCreated = mGlob.OpenRecordSet(recordSet, strQry, connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                Else
                    blnRecordsetCreated = mGlob.OpenRecordsetEx(connection, recordSet, strQry)
                End If
                If blnRecordsetCreated Then
                    objProcessingDlg.EnableCancelButton(True)
                    ' The dialog's cancel flag is checked before each entry. Exiting keeps every
                    ' row already updated.
                    For Each Evt As EventLogEntry In eventEntryColl
                        Try
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled Then
                                Exit For
                            End If
                            i += 1I
                            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " events data for " & mstrHostName & "...")
                            recordSet.AddNew()
                            recordSet("Host Name") = mstrHostName
                            ' Backend 1 stores the date as a "yyyy-MM-dd" string built through
                            ' culture-dependent string conversions, and formats the time from
                            ' TimeGenerated as read. Backend 0 stores a Date value and the local
                            ' time.
                            If ADConnectionManager.BackEndDatabase = 1 Then
                                Dim evtDate As String = String.Empty
                                evtDate = Date.Parse(Evt.TimeGenerated.ToLocalTime().Date)
                                recordSet("Event Date") = Convert.ToDateTime(evtDate).ToString("yyyy-MM-dd")
                                recordSet("Event Time") = Format$(Evt.TimeGenerated, "hh:mm:ss tt")
                            Else
                                recordSet("Event Date") = Evt.TimeGenerated.ToLocalTime().Date
                                recordSet("Event Time") = Format$(Evt.TimeGenerated.ToLocalTime(), "hh:mm:ss tt")
                            End If
                            recordSet("Description") = Evt.Message
                            recordSet("Source") = Evt.Source
                            ' Keeps the low 16 bits of InstanceId. For example, 1073742824
                            ' (&H400003E8) becomes &H3E8, which is 1000.
                            recordSet("Event ID") = (Evt.InstanceId And &HFFFFI)
                            recordSet("Computer Name") = Evt.MachineName
                            ' An empty or null user becomes "N/A".
                            recordSet("User Name") = IIf(String.IsNullOrEmpty(Evt.UserName), "N/A", Evt.UserName)
                            ' An entry type of value 0 has no enum name, so ToString gives "0",
                            ' which is stored as "Unknown".
                            recordSet("Event Type") = IIf(Evt.EntryType.ToString = "0", "Unknown", Evt.EntryType.ToString)
                            ' A category string of "(0)" is stored as "None".
                            recordSet("Category") = IIf(Evt.Category = "(0)", "None", Evt.Category)
                            recordSet.UpDate()
                            objProcessingDlg.SetProgress(i, nRecCount)
                        Catch ex As Exception
                            ' Cancels the pending AddNew so the next entry starts from a clean
                            ' row. The tab name is passed for both the section and the item
                            ' arguments.
                            recordSet.CancelUpdate()
                            DataComUtilities.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "EventsDataCom", "GetEventDetails", "Events", TimeStamp)
                        End Try
                    Next
                End If
                Utilities.RemoveSession(mstrHostName, lngSessionNumber)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseRecordset(recordSet, True)
                Else
                    mGlob.CloseRecordsetEx(recordSet)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseConnection(connection)
            Else
                mGlob.CloseDBConnectionEx(connection)
            End If
        Catch ex As Exception
            DataComUtilities.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "EventsDataCom", "GetEventDetails", "Events", TimeStamp)
        Finally
            Utilities.RemoveSession(mstrHostName, lngSessionNumber)
            If Not logEvents Is Nothing Then logEvents.Dispose()
            ' The helpers take Nothing and already-closed objects, so this only closes what an
            ' exception left open.
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseRecordset(recordSet, True)
                mGlob.CloseConnection(connection)
            Else
                mGlob.CloseRecordsetEx(recordSet)
                mGlob.CloseDBConnectionEx(connection)
            End If
            If Not recordSet Is Nothing Then recordSet = Nothing
            If Not connection Is Nothing Then connection = Nothing
        End Try
    End Sub

    Sub GetEventDetailsFromSavedLogs()
        ' With Resume Next, a failing statement is skipped and the next one runs. A failed field
        ' assignment therefore still reaches UpDate, and a failed open leaves its flag False.
        On Error Resume Next
        Dim i As Integer = 0I
        Dim strQry As String = String.Empty
        Dim recordSet As Object = Nothing
        Dim nReturn As Boolean = False
        Dim connection As Object = Nothing
        Dim lngSessionNumber As Integer
        Dim blnRecordsetCreated As Boolean = False
        Dim pEventRecords As EventLogReader = Nothing
        Dim nCount As Integer = 0I
        Dim eventRecord As EventRecord = Nothing
        Dim nCount1 As Integer
        Dim strUserName As String = String.Empty
        Dim strDomainName As String = String.Empty
        Dim pEventRecords1 As EventLogReader
        Dim pEventRecord As EventRecord = Nothing
        Dim strTablePrefix As String = String.Empty
        Dim strCultureDateTimeFormat As String = String.Empty
        nCount = 0I
        strUserName = String.Empty
        strDomainName = String.Empty
        strTablePrefix = String.Empty
        ' Rows go to the Saved_Logs table only when the tab is "Saved Logs". The query forms match
        ' GetEventDetails.
        If mstrTabName = "Saved Logs" Then
            strTablePrefix = "Saved_Logs"
        End If
        If Not String.IsNullOrEmpty(mstrUserName) AndAlso Not String.IsNullOrEmpty(mstrPassword) Then
            Utilities.EstablishSession(mstrHostName, mstrUserName, mstrPassword, lngSessionNumber)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            strQry = "Select * from tbl" & strTablePrefix & " where 1=2"
            nReturn = mGlob.OpenConnection(connection, mstrReportDBName)
        Else
            strQry = "Select * from [" & GetSQLTablesPrefixName("Events", TimeStamp) & "tbl" & strTablePrefix & "] where 1=2"
            nReturn = mGlob.OpenDBConnectionEx(connection, mstrReportDBName)
        End If
        If nReturn Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnRecordsetCreated = mGlob.OpenRecordSet(recordSet, strQry, connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
            Else
                blnRecordsetCreated = mGlob.OpenRecordsetEx(connection, recordSet, strQry)
            End If
            If blnRecordsetCreated Then
                objProcessingDlg.EnableCancelButton(True)
                ' Reads the file twice. The first reader only counts records to set the progress
                ' maximum. The second reader, opened fresh because reading is forward-only, writes
                ' the rows.
                If Not DataComUtilities.ISEmpty(SavedLogFileName) Then
                    pEventRecords = New EventLogReader(SavedLogFileName, PathType.FilePath)
                    While (InlineAssignHelper(eventRecord, pEventRecords.ReadEvent()) IsNot Nothing)
                        If Not IsNothing(eventRecord) Then
                            nCount = nCount + 1I
                        Else
                            Exit Sub
                        End If
                    End While
                    pEventRecords.Dispose()
                    nCount1 = nCount
                    objProcessingDlg.SetMaxProgressBarValue(nCount1)
                    pEventRecords1 = New EventLogReader(SavedLogFileName, PathType.FilePath)
                    While (InlineAssignHelper(pEventRecord, pEventRecords1.ReadEvent()) IsNot Nothing)
                        If Not IsNothing(pEventRecord) Then
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled Then
                                Exit While
                            End If
                            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " events data for " & mstrHostName & "...")
                            ' The event date uses the current culture's short date pattern, such
                            ' as "M/d/yyyy", unlike the live-log path.
                            strCultureDateTimeFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
                            recordSet.AddNew()
                            recordSet("Host Name") = mstrHostName
                            recordSet("Event Date") = Format$(pEventRecord.TimeCreated, strCultureDateTimeFormat) ' Keep the same format of Windows logs DataCom
                            recordSet("Event Time") = Format$(pEventRecord.TimeCreated, "hh:mm:ss tt")
                            ' Description is set only when a formatted message is available.
                            If Not IsNothing(pEventRecord.FormatDescription) Then recordSet("Description") = pEventRecord.FormatDescription
                            recordSet("Source") = pEventRecord.ProviderName
                            recordSet("Event ID") = (pEventRecord.Id And &HFFFFI)
                            recordSet("Computer Name") = pEventRecord.MachineName
                            ' A record with a user SID is translated to an account name against
                            ' the host. A record without one stores "N/A".
                            If Not IsNothing(pEventRecord.UserId) Then
                                DataComUtilities.TranslateAccountSid(pEventRecord.UserId, mstrHostName, strUserName, strDomainName)
                                recordSet("User Name") = strUserName
                            Else
                                recordSet("User Name") = "N/A"
                            End If
                            ' Event Type takes the level's display name.
                            If Not IsNothing(pEventRecord.LevelDisplayName.ToString) Then recordSet("Event Type") = pEventRecord.LevelDisplayName.ToString
                            recordSet("Category") = IIf(pEventRecord.Task = "(0)", "None", pEventRecord.Task)
                            ' Category column stores the Task value. Naming it category to be consistent with Windows Event Logs
                            recordSet.UpDate()
                            ' The progress counter advances only after the row is updated.
                            i = i + 1I
                            objProcessingDlg.SetProgress(i, nCount1)
                        End If
                    End While
                    pEventRecords1.Dispose()
                End If
            End If
            ' The session is removed on both the opened and the failed connection paths.
            Utilities.RemoveSession(mstrHostName, lngSessionNumber)
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseRecordset(recordSet, True)
            Else
                mGlob.CloseRecordsetEx(recordSet)
            End If
        Else
            Utilities.RemoveSession(mstrHostName, lngSessionNumber)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            mGlob.CloseConnection(connection)
        Else
            mGlob.CloseDBConnectionEx(connection)
        End If
        If Not recordSet Is Nothing Then recordSet = Nothing
        If Not connection Is Nothing Then connection = Nothing
    End Sub

    ''' <summary>
    ''' Raised by the dialog when the user cancels. The collection loops also read the dialog's own
    ''' mblnCollectionCanceled flag before each entry.
    ''' </summary>
    Public Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Closes the dialog in both cases. e.Cancelled is true only when DoWork saw a pending
    ''' cancellation before starting, and then no status is written. Otherwise the "D"/"C" status is
    ''' written as in schedule mode.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim strReportDateTime As String = String.Empty
        If e.Cancelled Then
            objProcessingDlg.CloseDialog()
        Else
            objProcessingDlg.CloseDialog()
            If mblnReportCollectionCanceled = False Then
                mblnReportCollectionComplete = True
            End If
            Dim strReportEndTime As String = "D"
            If mblnReportCollectionComplete = False Then
                strReportEndTime = "C"
            End If
            strReportDateTime = Format$(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            DataComUtilities.SetReportCollectionStatus("", mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportEndTime, "Events", TimeStamp, strReportDateTime)
        End If
        ' The cancel button is disabled again on both paths.
        objProcessingDlg.EnableCancelButton(False)
    End Sub

    Public Sub mBackGroundWorker_Dowork(ByVal sender As Object, ByVal events As System.ComponentModel.DoWorkEventArgs)
        ' Reuses the shared worker reference as the sender, so dialog code reading the shared
        ' field reaches this worker.
        ProcessingDialog.mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        ' Cancellation is checked only once, before collection. A cancel during collection goes
        ' through the dialog flag, so the run finishes normally and records "C".
        If ProcessingDialog.mBackGroundWorker.CancellationPending Then
            mblnReportCollectionCanceled = True
            events.Cancel = True
            ProcessingDialog.mBackGroundWorker.ReportProgress(0)
        Else
            If mstrTabName = "Saved Logs" Then
                GetEventDetailsFromSavedLogs()
            Else
                GetEventDetails()
            End If
        End If
    End Sub

End Class
