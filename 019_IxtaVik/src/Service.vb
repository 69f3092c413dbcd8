' Gathers the Windows service inventory of one host over WMI and writes one row per service, plus
' one row per service it depends on, into report tables, then records a "D" (done) or "C"
' (cancelled) status row for the Services report. There are two paths. CollectData opens
' ProcessingDialog, and PrepareReport() works against that dialog, either inline in schedule mode
' or through BackgroundWorker events that end in GetServiceDetails. CollectDataEX opens
' ProcessingDialog1, and PrepareReport(bckWorker) runs GetServiceDetailsThread, which reports
' progress through mDataCom. Both paths share the target host, database and tab fields, the
' credentials, and the mblnReportCollectionCanceled flag that the dialogs' cancel events set and
' the collection loops read.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Forms
Imports ARKWECommon
Imports System.Management
Imports System.ServiceProcess

Public Class Service
    Inherits DataCollectionBase
    ''' <summary>
    ''' Source name passed with every log entry and every error-info record written by this class.
    ''' </summary>
    Private Const sc As String = "ServiceDataCom"


    ''' <summary>
    ''' Progress payload that mDataCom.GetProcessInfo fills and UpdateBackGroundWorker forwards.
    ''' PrepareReport(bckWorker) creates it, and GetServiceDetailsThread relies on it already
    ''' existing.
    ''' </summary>
    Private objServiceDetails As ProcessDetailInfo
    ''' <summary>
    ''' WithEvents field, so assigning a different worker moves the Handles-bound DoWork and
    ''' RunWorkerCompleted handlers below onto that worker.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As BackgroundWorker
    ''' <summary>
    ''' Dialog for the CollectData path. GetServiceDetails and both PrepareReport-related handlers
    ''' dereference it, so CollectData must have run before them.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Dialog for the CollectDataEX path. Its cancel event writes the "C" status row directly.
    ''' </summary>
    Private WithEvents objProcessingDlg1 As ProcessingDialog1

    Private mstrSQL As String
    Private mconBaseDB As Object

#Region "Declaration Of Public Properties"



    Public Property EnumMode As Integer


    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mconBaseDB = Value
        End Set
    End Property
    ''' <summary>
    ''' Both the getter and CurrentPath read mstrAppPath.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            gstrAppPath = Value 'ID-1065: Added this line for log file path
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
    ''' <summary>
    ''' The user name and password are applied to the WMI connection only when both are non-empty
    ''' and the host is not this machine. WMI refuses explicit credentials on a local connection.
    ''' </summary>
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
    ''' <summary>
    ''' Adds a backslash only when the path lacks one. "C:\App" with "x.log" gives "C:\App\x.log",
    ''' and "C:\App\" gives the same result. An empty app path yields "\x.log".
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Not Right(mstrAppPath, 1) = "\", "\", "") & strFileName
    End Function
    Private _IsInteractive As String
    ''' <summary>
    ''' Only the exact value "N" switches the dialogs into schedule mode. Any other value, including
    ''' Nothing, counts as interactive.
    ''' </summary>
    Public Property IsInteractive() As String
        Get
            Return _IsInteractive
        End Get
        Set(ByVal value As String)
            _IsInteractive = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Stores the target host, report database and tab in fields before building the dialog,
    ''' because the collection methods read them from there rather than from parameters. Errors are
    ''' logged and swallowed.
    ''' </summary>
    Public Sub CollectData(ByVal ServerName As String, ByVal TabName As String, ByVal DatabaseName As String)
        On Error GoTo Handler

        mstrReportDBName = DatabaseName
        mstrTabName = TabName
        mstrHostName = ServerName
        Me.objProcessingDlg = New ProcessingDialog()
        Dim objProgressDlg As New frmProgressDialog2()
        Dim objFrmProgressDlg As frmProgressDialog2 = objProgressDlg
        objProcessingDlg.ProgressDialog = objFrmProgressDlg
        Me.objProcessingDlg.DataCollectorObject = Me
        ' Schedule mode decides later whether PrepareReport collects inline or on a background
        ' worker.
        Me.objProcessingDlg.IsScheduleMode = IIf(Me.IsInteractive = "N", True, False)
        Me.objProcessingDlg.ShowCancelButton(True)
        ' The cancel button stays visible but disabled until GetServiceDetails has opened both
        ' recordsets and enables it.
        Me.objProcessingDlg.CancelButtonEnabled = False
        ' ShowDialog is modal and blocks here until the dialog closes. Only then is the progress
        ' form disposed.
        Me.objProcessingDlg.ShowDialog()
        objFrmProgressDlg.Dispose()
        Exit Sub
Handler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "CollectData")

    End Sub

    ''' <summary>
    ''' Same setup as CollectData, but with ProcessingDialog1 and a progress bar. Here the schedule
    ''' flag is passed to ShowDialog rather than set as a property.
    ''' </summary>
    Public Sub CollectDataEX(ByVal ServerName As String, ByVal TabName As String, ByVal DatabaseName As String)
        On Error GoTo Handler

        mstrReportDBName = DatabaseName
        mstrTabName = TabName
        mstrHostName = ServerName
        Me.objProcessingDlg1 = New ProcessingDialog1()
        Dim objProgressDlg As New frmProgressDialog1()
        objProgressDlg.IncludeProgressBar = True
        Dim objFrmProgressDlg As frmProgressDialog1 = objProgressDlg
        objProcessingDlg1.ProgressDialog = objFrmProgressDlg
        Me.objProcessingDlg1.DataCollectorObject = Me
        Me.objProcessingDlg1.ShowCancelButton(True)
        Me.objProcessingDlg1.CancelButtonEnabled = False
        ' "N" gives True here, matching the IsScheduleMode rule in CollectData.
        Me.objProcessingDlg1.ShowDialog(IIf(Me.IsInteractive = "N", True, False))
        Exit Sub
Handler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "CollectData")

    End Sub

    ''' <summary>
    ''' Requires objProcessingDlg from CollectData. Any exception is logged with its message and not
    ''' rethrown.
    ''' </summary>
    Public Sub PrepareReport()
        Dim strIsCompleted As String
        Dim AsOf As String
        AsOf = String.Empty


        Try
            ' The cancel button is disabled while preparing, so a click cannot arrive before the
            ' recordsets exist.
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            Cursor.Current = Cursors.Default
            'call CollectServiceData to start the report generation
            If ((Not Me.objProcessingDlg.IsScheduleMode)) Then
                ' Interactive mode hands collection to a BackgroundWorker, and
                ' mBackGroundWorker_RunWorkerCompleted writes the status row afterwards.
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker()
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted
                mBackGroundWorker.RunWorkerAsync()
                Dim objProgressDlg As New frmProgressDialog2()
                Dim objFrmProgressDlg As frmProgressDialog2 = objProgressDlg
                If (objFrmProgressDlg.InvokeRequired) Then
                    objFrmProgressDlg.Invoke(New MethodInvoker(Sub()
                                                                   objFrmProgressDlg = New frmProgressDialog2()
                                                               End Sub))
                Else
                    objFrmProgressDlg = New frmProgressDialog2()
                End If

            Else
                ' Schedule mode collects on this thread, so the status row below is written only
                ' after every service has been processed or the loop has stopped.
                GetServiceDetails()
                Me.objProcessingDlg.CloseDialog()
                ' An uncancelled run sets the completion flag and yields "D". A cancelled run does
                ' not set the flag here, so strIsCompleted falls back to "C".
                If ((Not mblnReportCollectionCanceled)) Then
                    mblnReportCollectionComplete = True
                End If
                strIsCompleted = "D"
                If ((Not mblnReportCollectionComplete)) Then
                    strIsCompleted = "C"
                End If

                ' The timestamp shows the two-digit day, abbreviated month, four-digit year and
                ' 12-hour time with an AM/PM marker.
                AsOf = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
                ' The host is stored with a leading "\\", matching the Host Name column written
                ' for each service row.
                mDataCom.SetReportCollectionStatus("", "\\" & Me.mstrHostName, Me.mstrReportID, Me.mstrTabName, Me.mstrReportDBName, strIsCompleted, "Services", Me.TimeStamp, AsOf) 'Insert entry for Services in tblReportCollectionStatus
            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, ex.Message, sc, "PrepareReport")

        End Try
        ' Runs after the Try block, so it applies whether collection succeeded or failed.
        Cursor.Current = Cursors.WaitCursor
    End Sub


    ''' <summary>
    ''' Worker-driven overload for the CollectDataEX path. It stores the caller's worker, posts an
    ''' initial progress message, collects, and writes "D" only for an uncancelled run.
    ''' </summary>
    Public Sub PrepareReport(ByRef bckWorker As System.ComponentModel.BackgroundWorker)
        On Error GoTo Handler
        ' A fresh progress object is created on each run, before GetServiceDetailsThread reuses it
        ' for every update.
        objServiceDetails = New ProcessDetailInfo()
        Dim strIsCompleted As String
        Dim AsOf As String = String.Empty
        ' Because mBackGroundWorker is WithEvents, this assignment also attaches this class's
        ' DoWork and RunWorkerCompleted handlers to the passed worker.
        mBackGroundWorker = bckWorker
        ' The last argument, 0, is the total for this first message, before the service count is
        ' known.
        mDataCom.GetProcessInfo("Preparing to collect report...", "", False, objServiceDetails, 0)
        mDataCom.UpdateBackGroundWorker(Me.mBackGroundWorker, objServiceDetails, 0)

        Cursor.Current = Cursors.Default

        ' Runs synchronously on the caller's thread, which is the worker's thread when called from
        ' its DoWork.
        GetServiceDetailsThread()
        ' A cancelled run writes nothing here, because
        ' objProcessingDlg1_onReportCollectionCanceled has already written the "C" row.
        If ((Not mblnReportCollectionCanceled)) Then
            strIsCompleted = "D"
            AsOf = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            mDataCom.SetReportCollectionStatus("", "\\" & Me.mstrHostName, Me.mstrReportID, Me.mstrTabName, Me.mstrReportDBName, strIsCompleted, "Services", Me.TimeStamp, AsOf)

            'Insert entry for Services in tblReportCollectionStatus
            mblnReportCollectionComplete = True
        End If
ExitHandler:
        Cursor.Current = Cursors.WaitCursor
        Exit Sub
Handler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "PrepareReport")
        ' Resuming at ExitHandler makes the cursor reset run on the error path too.
        Resume ExitHandler
    End Sub
    ''' <summary>
    ''' Sets the flag, but GetServiceDetails overwrites it from the dialog's own
    ''' mblnCollectionCanceled field on every loop pass.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        'Set the ReportCollection canceled property to True
        mblnReportCollectionCanceled = True
    End Sub
    ''' <summary>
    ''' Connects to root\cimv2 on mstrHostName, reads every Win32_BaseService instance, and appends
    ''' rows through empty recordsets opened on the services and dependencies tables, driving
    ''' objProcessingDlg for progress and cancellation. Any failure is recorded through
    ''' mDataCom.SetErrorInfo instead of being thrown.
    ''' </summary>
    Public Sub GetServiceDetails()
        ''' <summary>
        ''' This way of opening the Service DB object works when the object is Activated locally (i.e.
        ''' the local machine is intended to be scanned) as well as when invoked remotely on the 
        ''' remote machine. This is accomplished via WMI.
        ''' </summary>
        Dim objManagmentScope As ManagementScope = Nothing

        '' Setup up a query to be performed using WMI against the
        Dim objQuery As ObjectQuery = Nothing

        ' Setup query to be performed against the WMI 
        Dim objQrySearcher As ManagementObjectSearcher = Nothing

        ' Setup up a result collection which will hold the info about the installed services
        ' collected from the remote machine.
        Dim objEnumInstances As ManagementObjectCollection = Nothing
        ' Setup up a result which holds the total number of qurey returned 

        Dim objResultCount As UInteger = Nothing
        Dim strSQL As String, strDepSQL As String
        strSQL = String.Empty
        strDepSQL = String.Empty

        Dim objrsServices As Object = Nothing
        Dim objrsDependencies As Object = Nothing
        Dim sqlConn As Object = Nothing
        Dim blnOpen As Boolean = False
        Dim blnOpenRS As Boolean = False
        Dim blnOpenRSDep As Boolean = False
        Dim ObjRelServices As ManagementObjectCollection

        Try
            'Initialize the Management scope to connect to "\\(HostName)\root\cimv2"
            objManagmentScope = New ManagementScope("\\" & mstrHostName & "\root\cimv2")

            ' Check to see if the impersonation had to be done for not local ReportDBServer
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not String.Equals(mstrHostName, Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                ' Explicit credentials are set before Connect, so they apply to this scope's
                ' connection.
                objManagmentScope.Options.Username = mstrUserName
                objManagmentScope.Options.Password = mstrPassword
            End If

            ' Connect to the CimoV2 Namespace
            objManagmentScope.Connect()

            ' If Connect leaves the scope unconnected without throwing, nothing is queried and no
            ' rows are written.
            If objManagmentScope.IsConnected Then
                ' Selects only the eight properties copied into the services row. Reading any
                ' other property from these objects would fail.
                objQuery = New ObjectQuery("Select DisplayName,Name,ServiceType,ErrorControl,PathName,StartMode,StartName,State from Win32_BaseService")

                objQrySearcher = New ManagementObjectSearcher(objManagmentScope, objQuery)
                objEnumInstances = objQrySearcher.Get()
                ' The service count sets the progress-bar maximum and the denominator of each
                ' progress update.
                objResultCount = objEnumInstances.Count


                ' Interactive mode only, because the worker exists then. The constructor
                ' guarantees the field is never Nothing.
                If ((Not Me.objProcessingDlg.IsScheduleMode)) Then
                    Me.mBackGroundWorker.WorkerReportsProgress = True
                    Me.mBackGroundWorker.WorkerSupportsCancellation = True
                End If
                ' The maximum is set before any row is written, so SetProgress calls stay within
                ' range.
                objProcessingDlg.SetMaxProgressBarValue(objResultCount)

                ' The backend type selects both the connection helper and the table names. The
                ' non-zero backend uses table names prefixed by GetSQLTablesPrefixName for this
                ' TimeStamp.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' "where 1=2" is never true, so the recordset has the table's columns and no
                    ' rows, ready for AddNew.
                    strSQL = "Select * from [tblServices] where 1=2"
                    blnOpen = OpenConnection(sqlConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Services", Me.TimeStamp) & "tblServices] where 1=2"
                    blnOpen = OpenDBConnectionEx(sqlConn, mstrReportDBName)
                End If


                Dim iCount1 As Integer = 0
                If (blnOpen = True) Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnOpenRS = OpenRecordSet(objrsServices, strSQL, sqlConn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                        strDepSQL = "Select * from [tblDependencies] where 1=2"
                        blnOpenRSDep = OpenRecordSet(objrsDependencies, strDepSQL, sqlConn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                    Else
                        blnOpenRS = OpenRecordsetEx(sqlConn, objrsServices, strSQL)
                        strDepSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Services", Me.TimeStamp) & "tblDependencies] where 1=2"
                        blnOpenRSDep = OpenRecordsetEx(sqlConn, objrsDependencies, strDepSQL)
                    End If
                    ' Both recordsets must open. Otherwise no rows are written, but both are still
                    ' closed below.
                    If (blnOpenRS And blnOpenRSDep) Then

                        ' Cancelling becomes possible only now, once the loop is about to run.
                        objProcessingDlg.EnableCancelButton(True)
                        For Each objServiceProperty As ManagementObject In objEnumInstances

                            ' The dialog's flag is polled once per service, so a cancel takes
                            ' effect before the next row and rows already updated stay written.
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If (mblnReportCollectionCanceled) Then Exit For
                            iCount1 += 1
                            objProcessingDlg.SetReportDescription("Collecting Service Details for '" & mstrHostName & "'...")

                            ' AddNew starts a row, the property values are copied field by field,
                            ' and UpDate writes it.
                            objrsServices.AddNew()
                            objrsServices("Host Name") = "\\" & mstrHostName
                            objrsServices("Display Name") = objServiceProperty.Properties("DisplayName").Value
                            objrsServices("Service Name") = objServiceProperty.Properties("Name").Value
                            objrsServices("Service Type") = objServiceProperty.Properties("ServiceType").Value
                            objrsServices("Current State") = objServiceProperty.Properties("State").Value
                            objrsServices("Startup") = objServiceProperty.Properties("StartMode").Value
                            objrsServices("Error Control") = objServiceProperty.Properties("ErrorControl").Value
                            objrsServices("Account") = objServiceProperty.Properties("StartName").Value
                            objrsServices("Path") = objServiceProperty.Properties("PathName").Value
                            ' A service can belong to load-order groups through this association.
                            ' The Group column is filled only when at least one group is found.
                            ObjRelServices = objServiceProperty.GetRelated("Win32_LoadOrderGroup")
                            If (ObjRelServices.Count > 0) Then
                                Dim sb As New StringBuilder()

                                For Each objLoadOrder As ManagementObject In ObjRelServices
                                    sb.Append(objLoadOrder.Properties("Name").Value & ", ")

                                Next

                                ' Each name is followed by ", ", so the last two characters are
                                ' trimmed. For groups A and B, "A, B, " becomes "A, B". The Count
                                ' check guarantees at least one append.
                                sb = sb.Remove(sb.Length - 2, 2)
                                objrsServices("Group") = sb.ToString()
                                sb = Nothing
                                ObjRelServices = Nothing
                            End If
                            ' The service row is written before its dependencies, so a dependency
                            ' failure cannot undo it.
                            objrsServices.UpDate()

                            'processing dependencies
                            Dim ListDeps As New List(Of String)
                            ListDeps.Clear()

                            ' GetDependentServices fills the list in place. On failure it logs the
                            ' error and leaves whatever was added.
                            Call GetDependentServices(objServiceProperty, ListDeps)


                            ' Each dependency gets its own row, keyed by host and the service's
                            ' display name.
                            If (ListDeps.Count > 0) Then
                                If (blnOpenRSDep) Then
                                    For Each item As String In ListDeps
                                        objrsDependencies.AddNew()
                                        objrsDependencies("Host Name") = "\\" & mstrHostName
                                        objrsDependencies("Display Name") = objServiceProperty.Properties("DisplayName").Value
                                        objrsDependencies("Dependencies") = item
                                        objrsDependencies.UpDate()
                                    Next

                                End If
                            End If

                            ' iCount1 counts only services processed before any cancel, so a
                            ' cancelled run leaves the bar short of full.
                            objProcessingDlg.SetProgress(iCount1, objResultCount)

                        Next
                    End If

                    ' Dependencies are closed before services, and both before the connection
                    ' below.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objrsDependencies, True)
                    Else
                        CloseRecordsetEx(objrsDependencies)
                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' Now close the Recordset
                        CloseRecordset(objrsServices, True)
                    Else
                        ' Now close the Recordset
                        CloseRecordsetEx(objrsServices)
                    End If
                End If
                ' The connection is closed whenever the scope connected, even if it failed to
                ' open.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Close the SQL Connection 
                    CloseConnection(sqlConn)
                Else
                    CloseDBConnectionEx(sqlConn)
                End If

            End If
        Catch ex As Exception
            ' Every exception from connecting, querying or writing is recorded with the same
            ' "Connection Failed" label and the current error number, and the run continues to the
            ' Finally cleanup.
            mDataCom.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, "Connection Failed", Err.Number, Err.Description, sc, "GetServiceDetails", "Services", Me.TimeStamp)


        Finally
            ' The helpers skip Nothing and closed objects, so this acts only after an exception.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objrsDependencies, True)
                CloseRecordset(objrsServices, True)
                CloseConnection(sqlConn)
            Else
                CloseRecordsetEx(objrsDependencies)
                CloseRecordsetEx(objrsServices)
                CloseDBConnectionEx(sqlConn)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Same collection as GetServiceDetails, but progress goes through mDataCom and
    ''' mBackGroundWorker instead of a dialog. Cancellation is read from
    ''' mblnReportCollectionCanceled, which objProcessingDlg1's cancel event sets.
    ''' </summary>
    Public Sub GetServiceDetailsThread()
        ''' <summary>
        ''' This way of opening the Service DB object works when the object is Activated locally (i.e.
        ''' the local machine is intended to be scanned) as well as when invoked remotely on the 
        ''' remote machine. This is accomplished via WMI.
        ''' </summary>
        Dim objManagmentScope As ManagementScope = Nothing

        '' Setup up a query to be performed using WMI against the
        Dim objQuery As ObjectQuery = Nothing

        ' Setup query to be performed against the WMI 
        Dim objQrySearcher As ManagementObjectSearcher = Nothing

        ' Setup up a result collection which will hold the info about the installed services
        ' collected from the remote machine.
        Dim objEnumInstances As ManagementObjectCollection = Nothing
        ' Setup up a result which holds the total number of qurey returned 

        Dim objResultCount As UInteger = Nothing
        Dim strSQL As String, strDepSQL As String
        strSQL = String.Empty
        strDepSQL = String.Empty

        Dim objrsServices As Object = Nothing
        Dim objrsDependencies As Object = Nothing
        Dim sqlConn As Object = Nothing
        Dim blnOpen As Boolean = False
        Dim blnOpenRS As Boolean = False
        Dim blnOpenRSDep As Boolean = False
        Dim ObjRelServices As ManagementObjectCollection

        Try
            'Initialize the Management scope to connect to "\\(HostName)\root\cimv2"
            objManagmentScope = New ManagementScope("\\" & mstrHostName & "\root\cimv2")

            ' Check to see if the impersonation had to be done for not local ReportDBServer
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not String.Equals(mstrHostName, Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objManagmentScope.Options.Username = mstrUserName
                objManagmentScope.Options.Password = mstrPassword
            End If

            ' Connect to the CimoV2 Namespace
            objManagmentScope.Connect()

            If objManagmentScope.IsConnected Then
                objQuery = New ObjectQuery("Select DisplayName,Name,ServiceType,ErrorControl,PathName,StartMode,StartName,State from Win32_BaseService")

                objQrySearcher = New ManagementObjectSearcher(objManagmentScope, objQuery)
                objEnumInstances = objQrySearcher.Get()
                ' The count feeds the "Finished n of total" text and the percentage passed to the
                ' worker.
                objResultCount = objEnumInstances.Count

                If ADConnectionManager.BackEndDatabase = 0 Then
                    strSQL = "Select * from [tblServices] where 1=2"
                    blnOpen = OpenConnection(sqlConn, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Services", Me.TimeStamp) & "tblServices] where 1=2"
                    blnOpen = OpenDBConnectionEx(sqlConn, mstrReportDBName)
                End If


                Dim iCount1 As Integer = 0
                If (blnOpen = True) Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnOpenRS = OpenRecordSet(objrsServices, strSQL, sqlConn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                        strDepSQL = "Select * from [tblDependencies] where 1=2"
                        blnOpenRSDep = OpenRecordSet(objrsDependencies, strDepSQL, sqlConn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                    Else
                        blnOpenRS = OpenRecordsetEx(sqlConn, objrsServices, strSQL)
                        strDepSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Services", Me.TimeStamp) & "tblDependencies] where 1=2"
                        blnOpenRSDep = OpenRecordsetEx(sqlConn, objrsDependencies, strDepSQL)
                    End If
                    If (blnOpenRS And blnOpenRSDep) Then
                        ' The first progress update after both recordsets open. It uses a total of
                        ' 0 because no service has been counted yet.
                        mDataCom.GetProcessInfo("Preparing to Collect report...", "", True, objServiceDetails, 0)
                        Call mDataCom.UpdateBackGroundWorker(mBackGroundWorker, objServiceDetails, 0)

                        For Each objServiceProperty As ManagementObject In objEnumInstances

                            ' A cancel skips the body for the remaining services, but the loop
                            ' still walks the rest of the WMI collection without writing rows.
                            If (Not mblnReportCollectionCanceled) Then
                                iCount1 += 1
                                ' With 120 services, the third pass shows "Finished 3 of 120".
                                mDataCom.GetProcessInfo("Collecting Service Details for '" & mstrHostName & "'...", "Finished " & iCount1 & " of " & objResultCount, True, objServiceDetails, objResultCount)

                                objrsServices.AddNew()
                                objrsServices("Host Name") = "\\" & mstrHostName
                                objrsServices("Display Name") = objServiceProperty.Properties("DisplayName").Value
                                objrsServices("Service Name") = objServiceProperty.Properties("Name").Value
                                objrsServices("Service Type") = objServiceProperty.Properties("ServiceType").Value
                                objrsServices("Current State") = objServiceProperty.Properties("State").Value
                                objrsServices("Startup") = objServiceProperty.Properties("StartMode").Value
                                objrsServices("Error Control") = objServiceProperty.Properties("ErrorControl").Value
                                objrsServices("Account") = objServiceProperty.Properties("StartName").Value
                                objrsServices("Path") = objServiceProperty.Properties("PathName").Value
                                ObjRelServices = objServiceProperty.GetRelated("Win32_LoadOrderGroup")
                                If (ObjRelServices.Count > 0) Then
                                    Dim sb As New StringBuilder()

                                    For Each objLoadOrder As ManagementObject In ObjRelServices
                                        sb.Append(objLoadOrder.Properties("Name").Value & ", ")

                                    Next

                                    sb = sb.Remove(sb.Length - 2, 2)
                                    objrsServices("Group") = sb.ToString()
                                    sb = Nothing
                                    ObjRelServices = Nothing
                                End If
                                objrsServices.UpDate()

                                'processing dependencies
                                Dim ListDeps As New List(Of String)
                                ListDeps.Clear()

                                Call GetDependentServices(objServiceProperty, ListDeps)


                                If (ListDeps.Count > 0) Then
                                    If (blnOpenRSDep) Then
                                        For Each item As String In ListDeps
                                            objrsDependencies.AddNew()
                                            objrsDependencies("Host Name") = "\\" & mstrHostName
                                            objrsDependencies("Display Name") = objServiceProperty.Properties("DisplayName").Value
                                            objrsDependencies("Dependencies") = item
                                            objrsDependencies.UpDate()
                                        Next

                                    End If
                                End If

                                ' The percentage comes from mDataCom.Percentage with the total and
                                ' the count processed so far.
                                mDataCom.UpdateBackGroundWorker(mBackGroundWorker, objServiceDetails, mDataCom.Percentage(objResultCount, iCount1))
                            End If
                        Next

                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objrsDependencies, True)
                    Else
                        CloseRecordsetEx(objrsDependencies)
                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' Now close the Recordset
                        CloseRecordset(objrsServices, True)
                    Else
                        ' Now close the Recordset
                        CloseRecordsetEx(objrsServices)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Close the SQL Connection 
                    CloseConnection(sqlConn)
                Else
                    CloseDBConnectionEx(sqlConn)
                End If

            End If
        Catch ex As Exception
            ' This path records -1 instead of Err.Number, so its error rows can be told apart from
            ' those of GetServiceDetails.
            mDataCom.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, "Connection Failed", -1, Err.Description, sc, "GetServiceDetails", "Services", Me.TimeStamp)


        Finally
            ' The helpers skip Nothing and closed objects, so this acts only after an exception.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objrsDependencies, True)
                CloseRecordset(objrsServices, True)
                CloseConnection(sqlConn)
            Else
                CloseRecordsetEx(objrsDependencies)
                CloseRecordsetEx(objrsServices)
                CloseDBConnectionEx(sqlConn)
            End If
        End Try

    End Sub

    ' Process the Service Information 
    Private Function GetServiceTypeString(ByRef dwService As UInteger) As String
        ' Tests the type bits in a fixed order, so a value carrying several kinds gets the first
        ' match. A value matching none of the bits returns an empty string, and so does any
        ' exception.
        Dim TypeString As String = String.Empty
        Try
            'Determine the type of service here
            If (dwService And ServiceBaseInfo.SERVICE_WIN32_OWN_PROCESS) <> 0 Then
                If (dwService And ServiceBaseInfo.SERVICE_INTERACTIVE_PROCESS) <> 0 Then
                    TypeString = "Normal (Win32 Own - Interactive)"
                Else
                    TypeString = "Normal (Win32 Own)"
                End If

            ElseIf (dwService And ServiceBaseInfo.SERVICE_WIN32_SHARE_PROCESS) <> 0 Then
                If (dwService And ServiceBaseInfo.SERVICE_INTERACTIVE_PROCESS) <> 0 Then
                    TypeString = "Normal (Win32 Shared - Interactive)"
                Else
                    TypeString = "Normal (Win32 Shared)"
                End If

            ElseIf (dwService And ServiceBaseInfo.SERVICE_KERNEL_DRIVER) <> 0 Then
                TypeString = "Driver (Kernel)"
            ElseIf (dwService And ServiceBaseInfo.SERVICE_FILE_SYSTEM_DRIVER) <> 0 Then
                TypeString = "Driver (File System)"
            ElseIf (dwService And ServiceBaseInfo.SERVICE_ADAPTER) <> 0 Then
                TypeString = "Adapter"
            ElseIf (dwService And ServiceBaseInfo.SERVICE_RECOGNIZER_DRIVER) <> 0 Then
                TypeString = "Driver (Recognizer)"
            Else
                TypeString = String.Empty

            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "GetServiceTypeString")

        End Try
        Return TypeString
    End Function

    ''' <summary>
    ''' Matches the startup code exactly against the five known constants. Any other value gives an
    ''' empty string.
    ''' </summary>
    Private Function GetStartupTypeString(ByRef lngStartup As UInteger) As String
        Dim StartString As String = String.Empty
        Try
            Select Case lngStartup

                Case ServiceBaseInfo.SERVICE_BOOT_START
                    StartString = "Boot"
                Case ServiceBaseInfo.SERVICE_SYSTEM_START
                    StartString = "System"
                Case ServiceBaseInfo.SERVICE_AUTO_START
                    StartString = "Automatic"
                Case ServiceBaseInfo.SERVICE_DEMAND_START
                    StartString = "Manual"
                Case ServiceBaseInfo.SERVICE_DISABLED
                    StartString = "Disabled"
                Case Else
                    StartString = ""
            End Select
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "GetStartupTypeString")
        End Try
        Return StartString
    End Function

    ''' <summary>
    ''' Maps one exact state code to its label. Unknown codes give an empty string, as the other
    ''' helpers do.
    ''' </summary>
    Private Function GetServiceStateString(ByRef lngState As UInteger) As String
        Dim ServicString As String = String.Empty
        Try
            Select Case lngState
                Case ServiceBaseInfo.SERVICE_STOPPED
                    ServicString = "Stopped"
                Case ServiceBaseInfo.SERVICE_START_PENDING
                    ServicString = "Start-pending"
                Case ServiceBaseInfo.SERVICE_STOP_PENDING
                    ServicString = "Stop-pending"
                Case ServiceBaseInfo.SERVICE_RUNNING
                    ServicString = "Running"
                Case ServiceBaseInfo.SERVICE_CONTINUE_PENDING
                    ServicString = "Continue-pending"
                Case ServiceBaseInfo.SERVICE_PAUSE_PENDING
                    ServicString = "Pause-pending"
                Case ServiceBaseInfo.SERVICE_PAUSED
                    ServicString = "Paused"
                Case Else
                    ServicString = ""
            End Select
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "GetServiceStateString")
        End Try
        Return ServicString
    End Function
    ''' <summary>
    ''' Reads only dwErrorControl from the structure. Unlisted values give an empty string.
    ''' </summary>
    Private Function GetErrorControlString(ByRef rQueryServiceConfig As ServiceBaseInfo.QUERY_SERVICE_CONFIG) As String
        Dim strError As String = String.Empty
        Try
            Select Case rQueryServiceConfig.dwErrorControl
                Case ServiceBaseInfo.SERVICE_ERROR_IGNORE '0 'Error is ignored
                    strError = "Ignore"
                Case ServiceBaseInfo.SERVICE_ERROR_NORMAL '1 'option NORMAL an error message box is printed
                    strError = "Normal"
                Case ServiceBaseInfo.SERVICE_ERROR_SEVERE '2 ' The startup program restarts the system with the
                    strError = "Severe" ' last configuration
                Case ServiceBaseInfo.SERVICE_ERROR_CRITICAL '3 ' Same like SERVICE_ERROR_SEVERE. If it fails
                    strError = "Critical" ' again nothing will be done (fallback startup)
                Case Else
                    strError = ""

            End Select
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "GetErrorControlString")
        End Try
        Return strError
    End Function


    ''' <summary>
    ''' Adds each service that serCtlr depends on to the caller's list. ServDep is a reference type,
    ''' so additions made before any exception remain visible to the caller.
    ''' </summary>
    Private Sub GetServDependencies(ByRef serCtlr As ServiceController, ByVal _
    ServDep As List(Of String))

        Try

            For Each srvCntl As ServiceController In serCtlr.ServicesDependedOn
                If Not ServDep.Contains(srvCntl.DisplayName) Then
                    ServDep.Add(srvCntl.ServiceName)
                End If
            Next
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "GetServicesDependency")

        End Try
    End Sub

    ''' <summary>
    ''' Appends to the caller's list the names of services related to manObj through
    ''' Win32_DependentService. Any exception is logged, and the list keeps what was added.
    ''' </summary>
    Private Sub GetDependentServices(ByRef manObj As System.Management.ManagementObject, ByVal ServiceNames As List(Of String))

        Dim col As System.Management.ManagementObjectCollection = Nothing

        Try
            ' The related role is "Antecedent" and this object's role is "Dependent", so the
            ' result is the set of services that manObj depends on.
            col = manObj.GetRelated("Win32_BaseService", "Win32_DependentService", Nothing, Nothing, "Antecedent", "Dependent", False, Nothing)

            If (col.Count > 0) Then
                For Each mngObj As System.Management.ManagementObject In col
                    ' Names are appended without a duplicate check, so one service related twice
                    ' would produce two dependency rows.
                    ServiceNames.Add(mngObj.Properties("Name").Value)
                Next
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "GetServicesDependency")
        End Try

    End Sub


    ''' <summary>
    ''' Uses the usual two-call pattern: one call to learn the buffer size, then one to fill the
    ''' buffer. Every return inside the Try closes hService, so the caller gives up the handle. On
    ''' failure it returns a default structure.
    ''' </summary>
    Private Function GetServiceStatus(ByRef hService As IntPtr) As ServiceBaseInfo.QUERY_SERVICE_CONFIG
        Dim dwBytesNeeded As Integer
        Dim cbBufSize As Integer = 0
        Dim dwError As Integer = 0
        Dim pServiceConfig As IntPtr = New IntPtr
        Dim nStatus As Boolean = False
        Dim qscTemp As New ServiceBaseInfo.QUERY_SERVICE_CONFIG
        Try
            'The first call to QueryServiceConfig() calls to detect the necessary 
            'buffer size the function try to determine the size with a NULL 
            ' buffer.
            nStatus = ServiceBaseInfo.QueryServiceConfig(hService, pServiceConfig, cbBufSize, cbBufSize)
            ' With a zero-size buffer the call is expected to fail with ERROR_INSUFFICIENT_BUFFER
            ' and write the needed size into cbBufSize. Both size arguments share that variable.
            If Not nStatus Then
                ' Any other error means the service config cannot be read. The method logs it,
                ' closes the handle and returns the empty structure.
                If Marshal.GetLastWin32Error() <> ServiceBaseInfo.ERROR_INSUFFICIENT_BUFFER Then
                    Dim str As String
                    str = "QueryServiceConfig() failed with error " &
                        Marshal.GetLastWin32Error()
                    SELLETOCommon.mGlob.WriteToLog(Err.Number, str, sc, "ServiceDetails6")
                    ServiceBaseInfo.CloseServiceHandle(hService)
                    Return qscTemp
                End If
            End If
            'Using the size determined above to allocate the buffer and calling 
            'QueryServiceConfig().
            pServiceConfig = Marshal.AllocHGlobal(cbBufSize)
            ' The second call reuses cbBufSize as both the buffer size and the bytes-needed
            ' output.
            nStatus = ServiceBaseInfo.QueryServiceConfig(hService, pServiceConfig, cbBufSize, cbBufSize)
            If Not nStatus Then
                Dim str As String
                str = "QueryServiceConfig() failed with error " &
                    Marshal.GetLastWin32Error()
                SELLETOCommon.mGlob.WriteToLog(Err.Number, str, sc, "ServiceDetails7")
                Marshal.FreeHGlobal(pServiceConfig)
                pServiceConfig = Nothing
                ServiceBaseInfo.CloseServiceHandle(hService)
                Return qscTemp
            End If
            ' Marshal the memory area at pServiceConfig to the structure
            ' QUERY_SERVICE_CONFIG which is returned by 
            ' QueryServiceConfig().
            Dim objQeryConfig As Object = Marshal.PtrToStructure(pServiceConfig, GetType(ServiceBaseInfo.QUERY_SERVICE_CONFIG))
            ' The structure is taken from the buffer before FreeHGlobal, and the buffer is freed
            ' on both the success and the failure return.
            qscTemp = CType(objQeryConfig, ServiceBaseInfo.QUERY_SERVICE_CONFIG)
            Marshal.FreeHGlobal(pServiceConfig)
            ' Close the service's handle
            ServiceBaseInfo.CloseServiceHandle(hService)
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, sc, "GetServiceStatus")
        End Try
        Return qscTemp
    End Function

    ''' <summary>
    ''' Creating the worker here keeps mBackGroundWorker non-Nothing, so GetServiceDetails can set
    ''' its flags before any worker is supplied.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Setup up the constructor of this class.
        mBackGroundWorker = New BackgroundWorker()

    End Sub

    ''' <summary>
    ''' Sets the flag that GetServiceDetailsThread checks for each service, and writes the "C"
    ''' status row at once, because PrepareReport(bckWorker) writes a row only for uncancelled runs.
    ''' </summary>
    Private Sub objProcessingDlg1_onReportCollectionCanceled() Handles objProcessingDlg1.onReportCollectionCanceled
        'Set the ReportCollection canceled property to True
        mblnReportCollectionCanceled = True
        Dim AsOf As String
        AsOf = String.Empty

        AsOf = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
        mDataCom.SetReportCollectionStatus("", "\\" & Me.mstrHostName, Me.mstrReportID, Me.mstrTabName, Me.mstrReportDBName, "C", "Services", Me.TimeStamp, AsOf) 'Insert entry for Services in tblReportCollectionStatus

    End Sub

    ''' <summary>
    ''' A cancelled worker only closes the dialog and writes no status row. A normal finish applies
    ''' the same "D"/"C" rule as PrepareReport's schedule branch. Either way, the cancel button is
    ''' disabled at the end.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted
        Dim FSO As Object = Nothing
        Dim fsoFile As Object = Nothing
        Dim strIsCompleted As String
        Dim AsOf As String
        AsOf = String.Empty
        ' e.Cancelled reflects only whether DoWork set e.Cancel, not mblnReportCollectionCanceled.
        ' A user cancel therefore arrives through the Else branch and yields "C".
        If (e.Cancelled = True) Then
            Me.objProcessingDlg.CloseDialog()
        Else
            Me.objProcessingDlg.CloseDialog()
            If ((Not mblnReportCollectionCanceled)) Then
                mblnReportCollectionComplete = True
            End If
            strIsCompleted = "D"
            If ((Not mblnReportCollectionComplete)) Then
                strIsCompleted = "C"
            End If

            AsOf = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            mDataCom.SetReportCollectionStatus("", "\\" & Me.mstrHostName, Me.mstrReportID, Me.mstrTabName, Me.mstrReportDBName, strIsCompleted, "Services", Me.TimeStamp, AsOf) 'Insert entry for Services in tblReportCollectionStatus

        End If


        ' Uses objProcessingDlg, so this handler needs the CollectData dialog to exist.
        objProcessingDlg.EnableCancelButton(False)
    End Sub
    ''' <summary>
    ''' Runs on the worker's thread. If cancellation is already pending it sets the flag and skips
    ''' collection, which RunWorkerCompleted then reports as "C".
    ''' </summary>
    Private Sub mBackGroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mBackGroundWorker.DoWork
        ' Reassigning the WithEvents field to the sender keeps mBackGroundWorker pointing at the
        ' worker that is actually running, which GetServiceDetails then configures.
        mBackGroundWorker = CType(sender, BackgroundWorker)
        Me.mBackGroundWorker.WorkerReportsProgress = True
        Me.mBackGroundWorker.WorkerSupportsCancellation = True
        If mBackGroundWorker.CancellationPending Then
            Me.mblnReportCollectionCanceled = True
        Else
            GetServiceDetails()
        End If
    End Sub

End Class
