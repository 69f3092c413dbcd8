' Collects one category of a Windows host's security policy, writes it as rows into a report
' database table, and then records how the collection ended. A caller sets credentials and paths
' through the properties. CollectData then stores the host, tab, database and domain and shows a
' ProcessingDialog bound to this object. PrepareReport uses that dialog and either runs the
' collector for mstrTabName directly in schedule mode or hands it to a BackgroundWorker, whose
' completion handler writes the status. Each Get* collector may open a session with the stored
' credentials, reads the host through NetUserModalsGet, the LSA policy API, the remote registry or
' the RSOP WMI namespace, and appends rows to an empty recordset on the table chosen for the
' Access or SQL back end.
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Environment
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Globalization
Imports ARKWECommon

''' <summary>
''' The target host, tab name and report database live in fields that CollectData sets. Every
''' collector and the completion handler read those same fields, so they must be set before
''' PrepareReport or any collector is called. Cancellation is shared through
''' mblnReportCollectionCanceled, which the dialog event and the collectors both write.
''' </summary>
Public Class Policy
    Inherits SELLETOCommon.DataCollectionBase

    ''' <summary>
    ''' Passed as the module name to every WriteToLog and SetErrorInfo call in this class, so log
    ''' entries and stored error rows from these collectors carry the same source label.
    ''' </summary>
    Private Const mstrCommonModuleName As String = "PolicyDataCom"
    Private WithEvents objProcessingDlg As ProcessingDialog
    Private WithEvents objProcessingDlg1 As ProcessingDialog1
    ''' <summary>
    ''' Declared WithEvents, so the Handles clauses on mBackGroundWorker_RunWorkerCompleted and
    ''' Class1TimeConsumingJob follow whatever worker this field holds. Class1TimeConsumingJob
    ''' assigns the worker that raised DoWork back into it, so the collectors' WorkerReportsProgress
    ''' and WorkerSupportsCancellation settings land on the running worker.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker
    Private mstrProductPath As String
    Private m_ConnectionMGRObject As Object

    Private Const mlngNotConfigured As Integer = -1
    Private mstrAllDomainsDefaultNamingContext As String = String.Empty
    Private mobjADDomains As List(Of String) = Nothing
    Private mintSelectedComputersCount As Integer

    Public Property EnumMode As Integer

    Public Property IsDc As Boolean

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            m_ConnectionMGRObject = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the path writes both this instance's mstrAppPath and the global gstrAppPath, so code
    ''' reading either sees the same folder; CurrentPath builds file paths from mstrAppPath.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            gstrAppPath = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    ''' <summary>
    ''' CollectData overwrites mstrHostName with its ServerName argument, so a host set through this
    ''' property is replaced once CollectData runs.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' Used together with ConnectAsUser. Collectors open a session only when both the user name and
    ''' the password are non-empty, and the WMI lookups pass them only when the host differs from
    ''' the local machine name.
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

    '***********************************************************************
    'Procedure Name    :CurrentPath
    'Purpose           :to return the full path of a file in the application folder
    'Parameters        :strFileName -- name of the file
    'Returns           :full path of the file
    'Date Created      :5/5/98
    'Date Last Modified:6/11/98
    '***********************************************************************
    Public Function CurrentPath(ByRef strFileName As String) As String
        ' Adds a backslash between folder and file name only when mstrAppPath does not already end
        ' in one, so "Tools" and "Tools\" both give "Tools\a.log" for "a.log". An empty
        ' mstrAppPath yields "\a.log" because Right of an empty string is not "\".
        CurrentPath = mstrAppPath & IIf(Not Right(mstrAppPath, 1) = "\", "\", "") & strFileName
    End Function


    ''' <summary>
    ''' Compared with "N" in CollectData. "N" turns on schedule mode, which makes PrepareReport run
    ''' the collector on the calling thread. Any other value, including Nothing, takes the
    ''' interactive path through the BackgroundWorker.
    ''' </summary>
    Public Property IsInteractive As String

    '**************************************************************
    '* Procedure: CollectData
    '* Purpose  : Collects a group policy data
    'Date Created     :4th Nov 2007
    'Date Last Modified:8th Nov 2007
    '**************************************************************
    Public Sub CollectData(ByVal ServerName As String, ByVal TabName As String, ByVal DatabaseName As String, ByVal DomainName As String)
        'CHG20050423 START
        On Error GoTo ErrHandler

        ' These four fields are the shared input of every collector and of the status write, so
        ' they are set before the dialog is created. ServerName becomes the host that the
        ' NetUserModalsGet, LSA, registry and WMI calls target, and TabName picks which collector
        ' runs.
        mstrReportDBName = DatabaseName
        mstrTabName = TabName
        mstrHostName = ServerName
        mstrDomainName = DomainName

        ' The dialog receives this object as its DataCollectorObject and is kept in
        ' objProcessingDlg. PrepareReport and every collector use that field for titles, progress
        ' and the cancel flag, so PrepareReport depends on CollectData having run first.
        objProcessingDlg = New ProcessingDialog
        Dim objProgressDlg As New frmProcessing
        objProcessingDlg.ProgressDialog = objProgressDlg
        objProcessingDlg.DataCollectorObject = Me 'CWE20050406
        ' The IIf gives True only for "N". The cancel button is shown but starts disabled, and the
        ' collectors enable it once they begin writing rows.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = False
        ' ShowDialog is modal, so CollectData does not return until the dialog is closed, which
        ' PrepareReport and the worker completion handler do through CloseDialog. The
        ' frmProcessing instance is disposed only after that.
        objProcessingDlg.ShowDialog()
        objProgressDlg.Dispose()
        Exit Sub

' Any runtime error in the setup above jumps here and is only logged under the procedure name; the
' caller gets no exception.
ErrHandler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "CollectData")
        'END

    End Sub


    '**************************************************************
    '* Procedure: PrepareReport
    '* Purpose  : Prepare a Group Policy Report
    'Date Created     :4th Nov 2007
    'Date Last Modified:8th Nov 2007
    '**************************************************************
    Public Sub PrepareReport()
        'CHG20050423 START
        Dim strDateDataCollectionCompleted As String
        ' Needs objProcessingDlg from CollectData. The cancel button and progress bar are switched
        ' off while setup runs, and the collectors turn the cancel button back on when they start
        ' writing.
        Try

            strDateDataCollectionCompleted = String.Empty
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.ShowProgressBar(False)

            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            Cursor.Current = Cursors.Default

            'CHG20050502
            If Not objProcessingDlg.IsScheduleMode Then

                ' In interactive mode a new BackgroundWorker is stored in
                ' ProcessingDialog.mBackGroundWorker, with DoWork and RunWorkerCompleted bound to
                ' this class's handlers. This class's own mBackGroundWorker is then started, and
                ' its DoWork runs Class1TimeConsumingJob off the calling thread.
                ProcessingDialog.mBackGroundWorker = New BackgroundWorker()
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf Class1TimeConsumingJob
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted
                mBackGroundWorker.RunWorkerAsync()

                Dim objProgressDlg1 As New frmProcessing
                If objProgressDlg1.InvokeRequired Then
                    objProgressDlg1.Invoke(New MethodInvoker(Sub()
                                                                 objProgressDlg1 = New frmProcessing
                                                             End Sub))
                Else
                    objProgressDlg1 = New frmProcessing

                End If
                ' Exit Try skips the closing, status and timestamp steps below, which
                ' mBackGroundWorker_RunWorkerCompleted performs once the collector finishes. The
                ' cursor line after End Try still runs.
                Exit Try

            Else


                ' In schedule mode the collector runs synchronously on this thread. A tab name
                ' matching none of the six cases collects nothing, yet still reaches the status
                ' write below as complete unless the run was canceled.
                Select Case mstrTabName
                    Case "Password"
                        GetPasswordPolicy()
                    Case "Account Lockout"
                        GetAccountLockoutPolicy()
                    Case "Audit"
                        GetAuditPolicy()
                    Case "User Rights Assignment"
                        GetUserRightsAssignmentPolicy()
                    Case "Security Options"
                        GetSecurityOptions()
                    Case "IP Security"
                        GetIPSecurityPolicy()
                End Select

            End If

            ' Closing the dialog here ends the modal ShowDialog in CollectData.
            objProcessingDlg.CloseDialog()

            'CWE20050406
            If Not mblnReportCollectionCanceled Then
                ' Complete is set only when no cancel was seen; this flag then decides the end
                ' status letter.
                mblnReportCollectionComplete = True
            End If

            ' "D" is written when the collection completed. "C" is written when it did not, for
            ' example after the cancel event set mblnReportCollectionCanceled.
            Dim strEndStatus As String = "D"
            If Not mblnReportCollectionComplete Then
                strEndStatus = "C"
            End If

            ' The format gives a two-digit day, the abbreviated month name, a four-digit year and
            ' a 12-hour clock with the AM/PM designator, all in the current culture.
            strDateDataCollectionCompleted = Format$(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            'CWE20050406
            'CHG20050512
            Dim strReportCollectionId As String = ""
            ' The host is stored with a leading "\\", the same form each collector writes into its
            ' "Host Name" column. "Policies" together with TimeStamp identifies the table set, as
            ' in the SQL table prefix built by GetSQLTablesPrefixName.
            mDataCom.SetReportCollectionStatus(strReportCollectionId, "\\" & mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strEndStatus, "Policies", TimeStamp, strDateDataCollectionCompleted)
            'END


        Catch exException As Exception

            ' Only logged; the status write above is skipped when an earlier step throws.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, exException.Message, mstrCommonModuleName, "PrepareReport")
        End Try
        ' Runs on both the success and the failure path, including after Exit Try.
        Cursor.Current = Cursors.WaitCursor
        'END

    End Sub

    ''' <summary>
    ''' Raised by the processing dialog. Each collector also copies
    ''' objProcessingDlg.mblnCollectionCanceled into the same flag before writing, so either source
    ''' can stop a collection.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled

        mblnReportCollectionCanceled = True

    End Sub

    ''' <summary>
    ''' Password collector. It reads password settings with NetUserModalsGet at level 0 from
    ''' mstrHostName and writes one row to tblPasswordPolicy, prefixed on SQL. Before the row is
    ''' saved, GetAdditionalPasswordInfo fills the complexity and reversible-encryption columns from
    ''' RSOP.
    ''' </summary>
    Public Sub GetPasswordPolicy()

        Dim strSQL As String = String.Empty
        Dim objCN As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnReturn As Boolean = False
        Dim blnResult As Boolean = False
        Dim lngErrNo As Integer
        Dim bufPtr As IntPtr
        Dim usrmod0 = New Utilities.USER_MODALS_INFO_0()
        Dim connHandle As Integer

        objProcessingDlg.SetTitle("Collecting data...")

        Try

            ' A session is attempted only when both user name and password are set.
            ' EstablishSession fills connHandle, which RemoveSession later receives.
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso
                Not String.IsNullOrEmpty(mstrPassword) Then

                EstablishSession(mstrHostName, mstrUserName, mstrPassword, connHandle, 0)
            End If


            ' mBackGroundWorker is in use only in interactive mode, so its progress and
            ' cancellation support are switched on here.
            If Not objProcessingDlg.IsScheduleMode Then 'CHG20050502
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            ' A non-zero return means the call failed; the database work is skipped and the Else
            ' branch turns the code into a message with Win32Exception. On success bufPtr points
            ' to a buffer that the Finally releases with NetApiBufferFree.
            lngErrNo = NetUserModalsGet(mstrHostName, 0, bufPtr)

            If lngErrNo = 0 Then

                ' The back end decides both the table name and the connection routine. Access uses
                ' the plain table name and OpenConnection. SQL prefixes the name from
                ' GetSQLTablesPrefixName("Policies", TimeStamp) and uses OpenDBConnectionEx.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    ' The condition 1=2 matches no rows, so the recordset opens empty but carries
                    ' the table's columns, ready for AddNew without reading existing data.
                    strSQL = "Select * from [tblPasswordPolicy] where 1=2"
                    blnReturn = mGlob.OpenConnection(objCN, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Policies", TimeStamp) & "tblPasswordPolicy] where 1=2"
                    blnReturn = mGlob.OpenDBConnectionEx(objCN, mstrReportDBName)
                End If

                If blnReturn Then

                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        blnResult = mGlob.OpenRecordSet(objRS, strSQL, objCN, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResult = mGlob.OpenRecordsetEx(objCN, objRS, strSQL)
                    End If


                    ' Rows are written only when both the connection and the recordset opened. If
                    ' either fails, nothing is stored and no error row is recorded here.
                    If blnResult Then

                        ' Copies the native buffer into the managed USER_MODALS_INFO_0 structure.
                        ' The buffer itself stays allocated until the Finally frees it.
                        usrmod0 = Marshal.PtrToStructure(bufPtr, GetType(Utilities.USER_MODALS_INFO_0))

                        ' The dialog's cancel flag is copied just before writing, so a cancel
                        ' pressed during the network call skips the row entirely.
                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                        If Not mblnReportCollectionCanceled Then

                            objProcessingDlg.EnableCancelButton(True)
                            objProcessingDlg.SetReportDescription("Collecting password information of " & mstrHostName)

                            objRS.AddNew()
                            objRS("Host Name") = "\\" & mstrHostName
                            objRS("Enforce password history (passwords remembered)") = usrmod0.usrmod0_password_hist_len
                            ' The age is held in seconds and divided by 86400 to give days, so
                            ' 3628800 becomes 42; a value not above -1 stores 0 instead. IIf
                            ' evaluates both branches, so the division is computed either way.
                            objRS("Maximum password age (days)") = IIf((usrmod0.usrmod0_max_passwd_age) > -1, usrmod0.usrmod0_max_passwd_age / 86400, 0)
                            ' Same seconds-to-days conversion, without the check. 86400 gives 1,
                            ' and since the result is a Double, 43200 stores 0.5.
                            objRS("Minimum password age (days)") = usrmod0.usrmod0_min_passwd_age / 86400
                            objRS("Minimum password length (characters)") = usrmod0.usrmod0_min_passwd_len

                            ' Must run between AddNew and Update because it writes two columns of
                            ' the pending row. Its errors are recorded through SetErrorInfo and do
                            ' not stop this row from being saved.
                            GetAdditionalPasswordInfo(objRS)


                            ' When RSOP returned no matching setting the column is still empty, so
                            ' "Not defined" is written in its place.
                            If IsNothing(objRS("Password must meet complexity requirements").Value) Then

                                objRS("Password must meet complexity requirements") = "Not defined"

                            End If

                            If IsNothing(objRS("Store password using reversible encryption for all domain users").Value) Then

                                objRS("Store password using reversible encryption for all domain users") = "Not defined"

                            End If
                            objRS.Update()

                        End If

                    End If

                    ' The session is removed here after the row is written, and RemoveSession is
                    ' called again in the Finally.
                    RemoveSession(mstrHostName, connHandle)

                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If

                End If  'If blnReturn Then

                ' The connection is closed whenever NetUserModalsGet succeeded, including when
                ' opening it failed.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    SELLETOCommon.mGlob.CloseConnection(objCN)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objCN)
                End If


            Else
                ' Win32Exception maps the return code to the system message text, which is stored
                ' with the code under this tab.
                Dim stError As New Win32Exception(lngErrNo)


                mDataCom.SetErrorInfo(mstrReportDBName,
                               mstrHostName,
                               mstrTabName,
                               mstrTabName,
                               lngErrNo,
                                 stError.Message,
                                 mstrCommonModuleName,
                                 "GetPasswordPolicy",
                                 "Policies",
                                 TimeStamp)
                stError = Nothing

            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetPasswordPolicy")
        Finally
            ' The native buffer is released only when the call set it, and resetting the pointer
            ' to IntPtr.Zero prevents a second release.
            If (IntPtr.Zero <> bufPtr) Then
                NetApiBufferFree(bufPtr)
                bufPtr = IntPtr.Zero
            End If
            usrmod0 = Nothing
            If Not (objRS Is Nothing) Then
                objRS = Nothing
            End If
            If Not (objCN Is Nothing) Then
                objCN = Nothing
            End If
            ' Runs on every path, also after an exception. It receives the handle filled by
            ' EstablishSession, which stays 0 when no session was requested.
            RemoveSession(mstrHostName, connHandle)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the boolean security settings with precedence 1 from the host's RSOP computer
    ''' namespace. It copies PasswordComplexity and ClearTextPassword into the pending password row
    ''' as "Enabled" or "Disabled". Settings that RSOP does not return leave their columns
    ''' untouched, and GetPasswordPolicy fills those with "Not defined".
    ''' </summary>
    Public Sub GetAdditionalPasswordInfo(ByRef objRecordSet As Object)

        Dim objQuery As ObjectQuery = Nothing
        Dim objSearcher1 As ManagementObjectSearcher = Nothing
        Dim objResults As ManagementObjectCollection = Nothing
        Dim objMSConnect As ManagementScope = Nothing
        Dim objComputerNames As Object = Nothing

        Try

            objMSConnect = New ManagementScope("\\" & mstrHostName & "\root\RSOP\Computer")

            ' Credentials are set only for a remote host, because System.Management rejects user
            ' credentials on a local connection; a host equal to this machine's name connects with
            ' the current identity. These And operators do not short-circuit, so all three tests
            ' are evaluated.
            If Not String.IsNullOrEmpty(mstrUserName) And
                Not String.IsNullOrEmpty(mstrPassword) And
                Not mstrHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objMSConnect.Options.Username = mstrUserName
                objMSConnect.Options.Password = mstrPassword
            End If


            ' A failed Connect throws into the Catch, which records an error row for this tab
            ' instead of stopping the password row.
            objMSConnect.Connect()


            If objMSConnect.IsConnected Then
                objQuery = New ObjectQuery("Select * from RSOP_SecuritySettingBoolean where precedence = 1")
                objSearcher1 = New ManagementObjectSearcher(objMSConnect, objQuery)
                objResults = objSearcher1.Get()

                ' Late-bound query that projects each result to its KeyName and Setting values and
                ' then filters them. objComputerNames holds only entries whose KeyName is one of
                ' the two password keys.
                objComputerNames = From secSettings In objResults.Cast(Of Object)()
                                   Select objKeyName = secSettings.Properties("KeyName").Value,
                                          objSetting = secSettings.Properties("Setting").Value
                                   Where objKeyName = "PasswordComplexity" Or objKeyName = "ClearTextPassword"

                For Each objItem In objComputerNames

                    Select Case objItem.objKeyName

                        Case "PasswordComplexity"
                            ' Setting is a boolean: True gives "Enabled" and False gives
                            ' "Disabled". If a key appears more than once, the last entry wins.
                            objRecordSet("Password must meet complexity requirements") = IIf(objItem.objSetting, "Enabled", "Disabled")

                        Case "ClearTextPassword"
                            objRecordSet("Store password using reversible encryption for all domain users") = IIf(objItem.objSetting, "Enabled", "Disabled")

                    End Select

                Next

            End If 'If objMSConnect.IsConnected Then
        Catch ex As Exception
            ' Errors are stored against the current tab using the Err values of the caught
            ' exception.
            mDataCom.SetErrorInfo(mstrReportDBName,
                                mstrHostName,
                                mstrTabName,
                                mstrTabName,
                                Err.Number,
                                  Err.Description,
                                  mstrCommonModuleName,
                                  "GetAdditionalPasswordInfo",
                                  "Policies",
                                  TimeStamp)
        End Try
    End Sub

    ''' <summary>
    ''' Lockout collector, built the same way as GetPasswordPolicy. NetUserModalsGet at level 3
    ''' supplies the lockout duration, threshold and observation window, which become one row in
    ''' tblLockoutPolicy, prefixed on SQL.
    ''' </summary>
    Public Sub GetAccountLockoutPolicy()

        Dim strSQL As String = String.Empty
        Dim objCN As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnReturn As Boolean = False
        Dim blnResult As Boolean = False
        Dim lngErrNo As Integer

        Dim bufPtr As IntPtr
        Dim usrmod3 = New Utilities.USER_MODALS_INFO_3()
        Dim connHandle As Integer

        objProcessingDlg.SetTitle("Collecting data...")

        Try

            If Not String.IsNullOrEmpty(mstrUserName) AndAlso
                Not String.IsNullOrEmpty(mstrPassword) Then
                EstablishSession(mstrHostName, mstrUserName, mstrPassword, connHandle, 0)
            End If

            'Get the Account Lockout Policy of the selected machine/domain
            lngErrNo = NetUserModalsGet(mstrHostName, 3, bufPtr)

            ' Here the NetUserModalsGet call comes before the worker settings. The order does not
            ' change the result, because the return code is checked only below.
            If Not objProcessingDlg.IsScheduleMode Then 'CHG20050502
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If


            If lngErrNo = 0 Then

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    strSQL = "Select * from [tblLockoutPolicy] where 1=2"
                    blnReturn = mGlob.OpenConnection(objCN, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Policies", TimeStamp) & "tblLockoutPolicy] where 1=2"
                    blnReturn = mGlob.OpenDBConnectionEx(objCN, mstrReportDBName)
                End If


                If blnReturn Then

                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        blnResult = mGlob.OpenRecordSet(objRS, strSQL, objCN, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResult = mGlob.OpenRecordsetEx(objCN, objRS, strSQL)
                    End If


                    If blnResult Then

                        usrmod3 = Marshal.PtrToStructure(bufPtr, GetType(Utilities.USER_MODALS_INFO_3))

                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                        If Not mblnReportCollectionCanceled Then

                            objProcessingDlg.EnableCancelButton(True)
                            objProcessingDlg.SetReportDescription("Collecting Account Lockout information of " & mstrHostName)

                            objRS.AddNew()
                            objRS("Host Name") = "\\" & mstrHostName
                            ' Duration and window are stored in seconds and divided by 60 to give
                            ' minutes, so 1800 gives 30. The threshold is a count and is stored as
                            ' it is.
                            objRS("Account lockout duration (minutes)") = usrmod3.usrmod3_lockout_duration / 60
                            objRS("Account lockout threshold (invalid logon attempts)") = usrmod3.usrmod3_lockout_threshold
                            objRS("Reset Account Lockout Counter After (minutes)") = usrmod3.usrmod3_lockout_observation_window / 60
                            objRS.Update()


                        End If

                    End If 'If blnResult Then
                    RemoveSession(mstrHostName, connHandle)
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If

                End If 'If blnReturn Then


                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    SELLETOCommon.mGlob.CloseConnection(objCN)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objCN)
                End If
            Else
                ' Same error path as the password collector, with this method's name.
                Dim stError As New Win32Exception(lngErrNo)


                mDataCom.SetErrorInfo(mstrReportDBName,
                               mstrHostName,
                               mstrTabName,
                               mstrTabName,
                               lngErrNo,
                                 stError.Message,
                                 mstrCommonModuleName,
                                 "GetAccountLockoutPolicy",
                                 "Policies",
                                 TimeStamp)
                stError = Nothing
            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetAccountLockoutPolicy")
        Finally
            ' Releases the level-3 buffer under the same rule as in GetPasswordPolicy.
            If (IntPtr.Zero <> bufPtr) Then
                NetApiBufferFree(bufPtr)
                bufPtr = IntPtr.Zero
            End If
            usrmod3 = Nothing
            If Not (objRS Is Nothing) Then
                objRS = Nothing
            End If
            If Not (objCN Is Nothing) Then
                objCN = Nothing
            End If
            RemoveSession(mstrHostName, connHandle)
        End Try

    End Sub

    ''' <summary>
    ''' Audit collector. It opens the host's LSA policy, queries the audit event information, and
    ''' writes one row per audit category name from GetAuditPolicies into tblAuditPolicy. Each row
    ''' carries "Yes" or "No" for success logging and for failure logging.
    ''' </summary>
    Public Sub GetAuditPolicy()


        Dim strSQL As String = String.Empty
        Dim objCN As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnReturn As Boolean = False
        Dim blnResult As Boolean = False
        Dim strAuditPolicies() As String
        Dim plsLSAServer As Utilities.LSA_UNICODE_STRING = New Utilities.LSA_UNICODE_STRING()
        Dim loa As Utilities.LSA_OBJECT_ATTRIBUTES = New Utilities.LSA_OBJECT_ATTRIBUTES()
        Dim intStatus As Integer
        Dim policyHandle As IntPtr
        Dim auditInfoArray As Int32()
        Dim auditInfo As Utilities.Policy_Audit_Events_Info
        Dim historyCount As Int32 = 0
        Dim connHandle As Integer
        Dim buffPol As IntPtr
        strAuditPolicies = Nothing
        auditInfo = New Utilities.Policy_Audit_Events_Info()

        objProcessingDlg.SetTitle("Collecting data...")
        Try

            ' Category names are matched to the native option array by position, so the order of
            ' GetAuditPolicies must match the order of EventAuditingOptions.
            strAuditPolicies = GetAuditPolicies

            ' Length is set to the structure's marshaled size; the other members keep their
            ' default values.
            loa.Length = Marshal.SizeOf(GetType(Utilities.LSA_OBJECT_ATTRIBUTES))
            ' InitLsaString wraps the host name as an LSA_UNICODE_STRING, so LsaOpenPolicy targets
            ' that machine.
            plsLSAServer = InitLsaString(mstrHostName)
            If Not String.IsNullOrEmpty(mstrUserName) AndAlso
                 Not String.IsNullOrEmpty(mstrPassword) Then
                EstablishSession(mstrHostName, mstrUserName, mstrPassword, connHandle, 0)
            End If
            ' A zero status means success. Any other status skips the database work, and the Else
            ' branch converts it with LsaNtStatusToWinError.
            intStatus = LsaOpenPolicy(plsLSAServer,
                               loa,
                               2,
                               policyHandle)

            If Not objProcessingDlg.IsScheduleMode Then 'CHG20050502
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            If intStatus = 0 Then

                ' Fills buffPol with the audit event information, which is unpacked below once the
                ' recordset is open.
                intStatus = LsaQueryInformationPolicy(policyHandle, 2, buffPol)


                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    strSQL = "Select * from [tblAuditPolicy] where 1=2"
                    blnReturn = mGlob.OpenConnection(objCN, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Policies", TimeStamp) & "tblAuditPolicy] where 1=2"
                    blnReturn = mGlob.OpenDBConnectionEx(objCN, mstrReportDBName)
                End If

                If blnReturn Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        blnResult = mGlob.OpenRecordSet(objRS, strSQL, objCN, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResult = mGlob.OpenRecordsetEx(objCN, objRS, strSQL)
                    End If


                    If blnResult Then


                        ' MaximumAuditEventCount tells how many entries the native
                        ' EventAuditingOptions array holds.
                        auditInfo = Marshal.PtrToStructure(buffPol, GetType(Utilities.Policy_Audit_Events_Info))

                        ' ReDim takes an upper bound, so the array gets one slot more than is
                        ' copied, for example 10 slots for a count of 9. Only the first count
                        ' entries are filled.
                        ReDim auditInfoArray(auditInfo.MaximumAuditEventCount)

                        ' Copies count Int32 values from the native pointer into the managed
                        ' array.
                        Marshal.Copy(auditInfo.EventAuditingOptions, auditInfoArray, 0, auditInfo.MaximumAuditEventCount)

                        historyCount = strAuditPolicies.GetLength(0)
                        ' historyCount becomes the smaller of the name count and the native count.
                        ' With 9 names and 12 native entries 9 rows are written; with 12 names and
                        ' 9 entries only the first 9 names are used.
                        historyCount = IIf(historyCount > auditInfo.MaximumAuditEventCount,
                                          auditInfo.MaximumAuditEventCount,
                                          historyCount)

                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                        If Not mblnReportCollectionCanceled Then
                            objProcessingDlg.SetReportDescription("Collecting Audit Policy information of " & mstrHostName)
                            objProcessingDlg.EnableCancelButton(True)
                            ' Writes one row per category and advances the dialog's progress after
                            ' each row. Cancel is read only once, before the loop, so a cancel
                            ' during the loop does not stop it.
                            For i = 0 To historyCount - 1 'loop through each audit policy categories

                                objProcessingDlg.SetReportItemDescription("Processing: " & strAuditPolicies(i))

                                objRS.AddNew()
                                objRS("Host Name") = "\\" & mstrHostName
                                objRS("Policy Name") = strAuditPolicies(i)

                                'For each selected policy category there can be 
                                '4 combinations
                                '1)No operation being audited, i.e. neither success nor failures need to be audited
                                '2)Audit only successful operations
                                '3)Audit only failed(unsuccessful) attempts at operations
                                '4)Audit both successful operations and failures
                                Select Case auditInfoArray(i)

                                    ' Values 0 to 3 cover the four combinations; any other value
                                    ' leaves both logging columns unset in the saved row.
                                    Case 0
                                        objRS("Log Success") = "No"
                                        objRS("Log Failure") = "No"

                                    Case 1
                                        objRS("Log Success") = "Yes"
                                        objRS("Log Failure") = "No"

                                    Case 2
                                        objRS("Log Success") = "No"
                                        objRS("Log Failure") = "Yes"

                                    Case 3
                                        objRS("Log Success") = "Yes"
                                        objRS("Log Failure") = "Yes"

                                End Select
                                objRS.Update()

                                ' On the last row the progress reaches historyCount - 1 of
                                ' historyCount.
                                objProcessingDlg.SetProgress(i, historyCount)

                            Next
                        End If 'If Not mblnReportCollectionCanceled Then

                        ' The query buffer and the policy handle are released after the rows are
                        ' written.
                        LsaFreeMemory(buffPol)
                        LsaClose(policyHandle)
                    End If 'If blnResult Then
                    RemoveSession(mstrHostName, connHandle)
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If


                End If

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    SELLETOCommon.mGlob.CloseConnection(objCN)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objCN)
                End If
            Else
                ' The status is converted to a Win32 code only to get the message; the error
                ' number stored is the raw status.
                Dim stError As New Win32Exception(LsaNtStatusToWinError(intStatus))


                mDataCom.SetErrorInfo(mstrReportDBName,
                               mstrHostName,
                               mstrTabName,
                               mstrTabName,
                               intStatus,
                                 stError.Message,
                                 mstrCommonModuleName,
                                 "GetAuditPolicy",
                                 "Policies",
                                 TimeStamp)
                stError = Nothing
            End If

        Catch ex As Exception

            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetAuditPolicy")
        Finally

            If (IntPtr.Zero <> buffPol) Then
                buffPol = IntPtr.Zero
            End If
            If (IntPtr.Zero <> policyHandle) Then
                policyHandle = IntPtr.Zero
            End If


            auditInfoArray = Nothing
            auditInfo = Nothing
            If Not (objRS Is Nothing) Then
                objRS = Nothing
            End If
            If Not (objCN Is Nothing) Then
                objCN = Nothing
            End If
            RemoveSession(mstrHostName, connHandle)
        End Try

    End Sub


    ''' <summary>
    ''' User rights collector. It opens the host's LSA policy and, for each right from
    ''' GetUserRigths, lists the accounts holding it. It writes one tblPrivileges row per account,
    ''' or a row without an account name for one specific status. Other failures are recorded only
    ''' when access was denied.
    ''' </summary>
    Public Sub GetUserRightsAssignmentPolicy()

        Dim strSQL As String = String.Empty
        Dim objCN As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnReturn As Boolean = False
        Dim blnResult As Boolean = False
        Dim ulngStatus As Integer
        Dim plsLSAServer As Utilities.LSA_UNICODE_STRING = New Utilities.LSA_UNICODE_STRING()
        Dim loa As Utilities.LSA_OBJECT_ATTRIBUTES = New Utilities.LSA_OBJECT_ATTRIBUTES()
        Dim intStatus As Integer
        Dim enumBuff As IntPtr
        Dim lsaPrivileges As Utilities.LSA_UNICODE_STRING = New Utilities.LSA_UNICODE_STRING()
        Dim userRightsAssignments As Dictionary(Of String, String()) = Nothing
        Dim EnumBuffer As IntPtr
        Dim countReturned As Integer
        Dim connHandle As Integer
        Dim listAccounts As List(Of String) = Nothing
        Dim buff As IntPtr

        objProcessingDlg.SetTitle("Collecting data...")

        Try


            ' Each entry's value array holds the privilege name passed to LSA at index 0 and the
            ' display text written to the report at index 1.
            userRightsAssignments = GetUserRigths
            loa.Length = Marshal.SizeOf(GetType(Utilities.LSA_OBJECT_ATTRIBUTES))
            plsLSAServer = InitLsaString(mstrHostName)

            If Not String.IsNullOrEmpty(mstrUserName) AndAlso
                Not String.IsNullOrEmpty(mstrPassword) Then
                EstablishSession(mstrHostName, mstrUserName, mstrPassword, connHandle, 0)
            End If

            If Not objProcessingDlg.IsScheduleMode Then 'CHG20050502
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            ' The returned handle is kept in buff and used for every enumeration below; the
            ' Finally closes it with LsaClose.
            ulngStatus = LsaOpenPolicy(plsLSAServer,
                                       loa,
                                       &H801,
                                       buff)

            If ulngStatus = 0 Then

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    strSQL = "Select * from [tblPrivileges] where 1=2"
                    blnReturn = mGlob.OpenConnection(objCN, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Policies", TimeStamp) & "tblPrivileges] where 1=2"
                    blnReturn = mGlob.OpenDBConnectionEx(objCN, mstrReportDBName)
                End If

                If blnReturn Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        blnResult = mGlob.OpenRecordSet(objRS, strSQL, objCN, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResult = mGlob.OpenRecordsetEx(objCN, objRS, strSQL)
                    End If


                    If blnResult Then

                        objProcessingDlg.EnableCancelButton(True)

                        ' The dialog's cancel flag is read before each right, so a cancel stops at
                        ' the next right boundary. Rows already written stay.
                        For Each userRight In userRightsAssignments

                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled Then Exit For

                            objProcessingDlg.SetReportDescription("Collecting User Rights Assignment Policy information of " & mstrHostName)
                            objProcessingDlg.SetReportItemDescription("Processing: " & userRight.Value(1))
                            ' Builds the LSA string for this right's privilege name.
                            lsaPrivileges = InitLsaString(userRight.Value(0))

                            ' On success EnumBuffer points to countReturned
                            ' LSA_ENUMERATION_INFORMATION entries allocated by LSA.
                            intStatus = LsaEnumerateAccountsWithUserRight(buff, lsaPrivileges, EnumBuffer, countReturned)

                            If intStatus = 0 Then
                                ' A copy of the pointer is passed because GetAccountsWithRight
                                ' advances its ByRef argument across the array. EnumBuffer keeps
                                ' the start address that LsaFreeMemory needs below.
                                enumBuff = EnumBuffer
                                listAccounts = GetAccountsWithRight(enumBuff, countReturned)

                                ' If GetAccountsWithRight stopped on an exception, the list holds
                                ' only the names resolved up to that point, and rows are still
                                ' written for those.
                                For Each accountName In listAccounts
                                    objRS.AddNew()
                                    objRS("Host Name") = "\\" & mstrHostName
                                    objRS("Privilege") = userRight.Value(1)
                                    objRS("Account Name") = accountName
                                    objRS.Update()

                                Next
                                enumBuff = Nothing
                                listAccounts = Nothing
                            ElseIf intStatus = -2147483622 Then

                                ' For this status the right is still reported, as a row with host
                                ' and privilege but no account name.
                                objRS.AddNew()
                                objRS("Host Name") = "\\" & mstrHostName
                                objRS("Privilege") = userRight.Value(1)
                                objRS.Update()

                            Else

                                ' Other failures are recorded only when the system message text
                                ' equals "Access is denied", ignoring case. Any other code
                                ' produces neither a row nor an error entry.
                                Dim stError = New Win32Exception(LsaNtStatusToWinError(intStatus))


                                'CHG20050512
                                If (String.Equals(stError.Message, "Access is denied", StringComparison.CurrentCultureIgnoreCase)) Then
                                    mDataCom.SetErrorInfo(mstrReportDBName,
                                           mstrHostName,
                                           mstrTabName,
                                           "Privilege: " & userRight.Value(1),
                                           stError.ErrorCode,
                                           stError.Message,
                                           mstrCommonModuleName,
                                           "GetUserRightsAssignmentPolicy",
                                           "Policies",
                                           TimeStamp)
                                End If
                                stError = Nothing


                            End If

                            ' The enumeration buffer is freed after each right and the pointer
                            ' reset to zero, so the Finally does not free it again.
                            countReturned = Nothing
                            LsaFreeMemory(EnumBuffer)
                            EnumBuffer = IntPtr.Zero
                            lsaPrivileges = Nothing
                        Next

                    End If 'If blnResult Then
                    RemoveSession(mstrHostName, connHandle)
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If


                End If

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    SELLETOCommon.mGlob.CloseConnection(objCN)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objCN)
                End If


            Else
                ' Opening the policy failed, so the converted code and its message are stored
                ' against the tab.
                Dim stError = New Win32Exception(LsaNtStatusToWinError(ulngStatus))


                mDataCom.SetErrorInfo(mstrReportDBName,
                                   mstrHostName,
                                   mstrTabName,
                                   mstrTabName,
                                   stError.ErrorCode,
                                   stError.Message,
                                   mstrCommonModuleName,
                                   "GetUserRightsAssignmentPolicy",
                                   "Policies",
                                   TimeStamp)
                stError = Nothing
            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetUserRightsAssignment")
        Finally



            ' Frees an enumeration buffer only when an exception left one allocated mid-loop, then
            ' closes the policy handle if one was opened.
            If (IntPtr.Zero <> EnumBuffer) Then
                LsaFreeMemory(EnumBuffer)
                EnumBuffer = IntPtr.Zero
            End If

            If (IntPtr.Zero <> buff) Then
                LsaClose(buff)
                buff = IntPtr.Zero
            End If
            plsLSAServer = Nothing
            userRightsAssignments = Nothing
            listAccounts = Nothing
            If Not (objRS Is Nothing) Then
                objRS = Nothing
            End If
            If Not (objCN Is Nothing) Then
                objCN = Nothing
            End If
            RemoveSession(mstrHostName, connHandle)

        End Try

    End Sub

    ''' <summary>
    ''' Walks countReturned consecutive LSA_ENUMERATION_INFORMATION structures starting at
    ''' accountsBuffer. Each PSid becomes a SecurityIdentifier and is resolved to a name on
    ''' mstrHostName through ConvertSIDToAccountName. Because accountsBuffer is ByRef, the caller's
    ''' pointer ends just past the last entry.
    ''' </summary>
    Public Function GetAccountsWithRight(ByRef accountsBuffer As IntPtr,
                                         ByRef availableAccounts As Integer) As List(Of String)
        Dim accountName As String = Nothing
        Dim listAccounts As List(Of String) = Nothing
        Dim enumInfo As Utilities.LSA_ENUMERATION_INFORMATION = New Utilities.LSA_ENUMERATION_INFORMATION()
        Dim sid As SecurityIdentifier = Nothing
        Dim buffer As Object

        Try
            listAccounts = New List(Of String)()

            ' Zero accounts gives an empty list; after an exception, the names gathered so far are
            ' returned.
            For count As Integer = 0 To availableAccounts - 1

                buffer = Marshal.PtrToStructure(accountsBuffer, GetType(Utilities.LSA_ENUMERATION_INFORMATION))
                enumInfo = buffer

                sid = New SecurityIdentifier(enumInfo.PSid)
                ConvertSIDToAccountName(sid, mstrHostName, accountName)
                listAccounts.Add(accountName)
                ' Steps by the marshaled structure size: with an 8-byte structure, the third entry
                ' starts 16 bytes after the first.
                accountsBuffer = accountsBuffer + Marshal.SizeOf(GetType(Utilities.LSA_ENUMERATION_INFORMATION))
                sid = Nothing
                accountName = Nothing
                enumInfo = Nothing

            Next
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetAccountsWithRight")
        End Try
        Return listAccounts
    End Function


    ''' <summary>
    ''' IP security collector. It reads the IPsec policy container under HKLM on the host through
    ''' the remote registry and writes one tblIpPolicy row per subkey whose ClassName is
    ''' ipsecPolicy. Each row records whether the policy's name appears in the ActivePolicy value.
    ''' </summary>
    Public Sub GetIPSecurityPolicy()

        Dim strSQL As String = String.Empty
        Dim objCN As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnReturn As Boolean = False
        Dim blnResult As Boolean = False
        Dim intStatus As Integer = 0
        Dim intErrNum As Integer = 0
        Dim activePolicy As String = Nothing
        Dim strBase As String = "SOFTWARE\POLICIES\MICROSOFT\WINDOWS\IPSEC\POLICY\LOCAL"
        Dim rootmachineIpsecPolicy As RegistryKey = Nothing
        Dim keymachineIpsecPolicy As RegistryKey = Nothing
        Dim subKeyNames() As String = Nothing
        Dim subKeyCount As Integer = 0

        objProcessingDlg.SetTitle("Collecting data...")

        Try


            If Not String.IsNullOrEmpty(mstrUserName) AndAlso
                Not String.IsNullOrEmpty(mstrPassword) Then
                ' intErrNum receives what EstablishSession fills in and is also the value handed
                ' to RemoveSession. The collection below runs only while it is zero.
                EstablishSession(mstrHostName, mstrUserName, mstrPassword, intErrNum, 0)
            End If


            If Not objProcessingDlg.IsScheduleMode Then 'CHG20050502
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            ' The And does not short-circuit, so IsRegistryAccessAllowed runs and sets intStatus
            ' even when intErrNum is non-zero. Both tests must pass for any rows to be written.
            If (intErrNum = 0) And mDataCom.IsRegistryAccessAllowed(mstrHostName, strBase, intStatus) Then

                objProcessingDlg.SetReportDescription(String.Format("Collecting IpSecurity information of {0}", mstrHostName))

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    strSQL = "Select * from [tblIpPolicy] where 1=2"
                    blnReturn = mGlob.OpenConnection(objCN, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Policies", TimeStamp) & "tblIpPolicy] where 1=2"
                    blnReturn = mGlob.OpenDBConnectionEx(objCN, mstrReportDBName)
                End If

                If blnReturn Then
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        blnResult = mGlob.OpenRecordSet(objRS, strSQL, objCN, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResult = mGlob.OpenRecordsetEx(objCN, objRS, strSQL)
                    End If


                    If blnResult Then

                        ' Opens the host's HKLM hive over the remote registry with the default
                        ' view. The policy container is then opened read-only.
                        rootmachineIpsecPolicy = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine,
                                                                               mstrHostName,
                                                                               RegistryView.Default)

                        keymachineIpsecPolicy = rootmachineIpsecPolicy.OpenSubKey(strBase, False)
                        ' When ActivePolicy is absent, activePolicy stays Nothing, and the branch
                        ' below treats that as no policy assigned.
                        activePolicy = keymachineIpsecPolicy.GetValue("ActivePolicy")
                        subKeyNames = keymachineIpsecPolicy.GetSubKeyNames
                        subKeyCount = keymachineIpsecPolicy.SubKeyCount

                        mGlob.WriteToLog(0, "RegistryKey Count: " & subKeyCount, mstrCommonModuleName, "GetIPSecurityPolicy")
                        Dim strKeyClassName As String = Nothing
                        Dim keySubCheck As RegistryKey = Nothing
                        ' Each subkey is opened and checked by its ClassName value; subkeys of
                        ' other classes get no row.
                        For i As Integer = 0 To subKeyCount - 1
                            keySubCheck = keymachineIpsecPolicy.OpenSubKey(subKeyNames(i), False)
                            strKeyClassName = keySubCheck.GetValue("ClassName")

                            'we need to select only those subkeys which store the properties of the ipsec policies
                            'i.e. key class name would be ipsecIsakmpPolicy OR [ipsecPolicy]

                            If String.Compare(strKeyClassName, "ipsecPolicy", True) = 0 Then

                                ' The compare ignores case, so "IPSECPOLICY" matches as well.
                                objProcessingDlg.SetReportItemDescription(String.Format("Processing: {0}", keySubCheck.GetValue("ipsecName")))
                                objRS.AddNew()
                                objRS("Host Name") = "\\" & mstrHostName
                                objRS("Policy Name") = keySubCheck.GetValue("ipsecName")
                                objRS("Description") = keySubCheck.GetValue("description")

                                If Not String.IsNullOrEmpty(activePolicy) Then

                                    'The active policy whenever assigned gets stored in the registry in the form [guidstr]name
                                    'e.g  active policy will get stored as in the registry as [2B242BCD-CF52-43f4-AC3B-5D9FF332A79E]ipsec-policy1 
                                    'the GetValue("name") would return ipsec-policy1, so just search for the name present in the activePolicy var.
                                    'If found assign policy to the local computer else it is not assigned

                                    If activePolicy.Contains(keySubCheck.GetValue("name")) Then

                                        ' Contains is an ordinal, case-sensitive substring test of
                                        ' the subkey's name value within the ActivePolicy text.
                                        objRS("Policy Assigned") = "Yes"

                                    Else

                                        objRS("Policy Assigned") = "No"
                                    End If
                                Else
                                    objRS("Policy Assigned") = "No"
                                End If

                                ' whenChanged is optional. When present,
                                ' ConvertREG_DWORDToDateTime treats it as seconds and turns it
                                ' into local date-time text.
                                If Not IsNothing(keySubCheck.GetValue("whenChanged")) Then
                                    objRS("Last Modified") = ConvertREG_DWORDToDateTime(keySubCheck.GetValue("whenChanged"))

                                End If
                                objRS.Update()
                                strKeyClassName = Nothing
                            End If
                        Next

                    End If 'If blnResult Then
                    RemoveSession(mstrHostName, intErrNum)
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If


                End If 'If blnReturn Then

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    SELLETOCommon.mGlob.CloseConnection(objCN)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objCN)
                End If
            Else
                ' When the session step succeeded, the error reported is the status from
                ' IsRegistryAccessAllowed; otherwise the session value is reported.
                If intErrNum = 0 Then intErrNum = intStatus
                Dim stError = New Win32Exception(intErrNum)


                mDataCom.SetErrorInfo(mstrReportDBName,
                                mstrHostName,
                                mstrTabName,
                                mstrTabName,
                                intErrNum,
                                  stError.Message,
                                  mstrCommonModuleName,
                                  "GetIPSecurityPolicy",
                                  "Policies",
                                  TimeStamp)
                stError = Nothing

            End If 'If mDataCom.IsRegistryAccessAllowed(mstrHostName, strBase, intStatus) Then

        Catch ex As Exception

            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetIPSecurityPolicy")
        Finally

            keymachineIpsecPolicy = Nothing
            rootmachineIpsecPolicy = Nothing
            subKeyNames = Nothing
            If Not (objRS Is Nothing) Then
                objRS = Nothing
            End If
            If Not (objCN Is Nothing) Then
                objCN = Nothing
            End If
            RemoveSession(mstrHostName, intErrNum)
        End Try


    End Sub

    ''' <summary>
    ''' Security options collector. It walks the subkeys under SeCEdit\Reg Values on the host and,
    ''' for each one listed in GetSecEditKeysDisplayNames, reads the value it names, converts it to
    ''' display text and writes a tblSecPolicy row. Afterwards it appends account-related and
    ''' RSOP-based options to the same recordset.
    ''' </summary>
    Public Sub GetSecurityOptions()

        Dim strSQL As String = String.Empty
        Dim objCN As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnReturn As Boolean = False
        Dim blnResult As Boolean = False
        Dim rkSubKey As RegistryKey = Nothing
        Dim rootmachineKey As RegistryKey = Nothing
        ' Subkey names under this container are treated as registry paths with "/" separators. The
        ' loop converts them to "\" so they match the dictionary keys.
        Dim strBase As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\SeCEdit\Reg Values"
        Dim lngErrNumber As Integer = 0
        Dim lngStatus As Integer = 0
        Dim securityOptions As Dictionary(Of String, String()) = Nothing
        Dim strSeleItem As String = Nothing
        Dim strSubKeyNames() As String = Nothing
        Dim subKeyCount As Integer = 0
        Dim keySubKeyItem As RegistryKey = Nothing
        Dim rkSubKey1 As RegistryKey = Nothing
        Dim strSubKeyItem As String = Nothing
        Dim strSubKeyItem1 As String = Nothing
        Dim strValueNames() As String = Nothing
        Dim strArrayData() As String = Nothing
        Dim regvaluekind As Integer
        Dim strValue As String = Nothing
        Dim regvaluedisplaytype As Utilities.PolicyDisplayType
        Dim strSecurityItemValue As String = Nothing
        Dim strSearchString As String = Nothing

        objProcessingDlg.SetTitle("Collecting data...")

        Try

            If Not String.IsNullOrEmpty(mstrUserName) AndAlso
                 Not String.IsNullOrEmpty(mstrPassword) Then
                EstablishSession(mstrHostName, mstrUserName, mstrPassword, lngErrNumber, 0)
            End If


            If Not objProcessingDlg.IsScheduleMode Then 'CHG20050502
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If


            ' Same non-short-circuit gate as in the IP security collector: the session value and
            ' the registry access check must both pass.
            If (lngErrNumber = 0) And mDataCom.IsRegistryAccessAllowed(mstrHostName, strBase, lngStatus) Then

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    strSQL = "Select * from [tblSecPolicy] where 1=2"
                    blnReturn = mGlob.OpenConnection(objCN, mstrReportDBName)
                Else
                    strSQL = "Select * from [" & mGlob.GetSQLTablesPrefixName("Policies", TimeStamp) & "tblSecPolicy] where 1=2"
                    blnReturn = mGlob.OpenDBConnectionEx(objCN, mstrReportDBName)
                End If

                If blnReturn Then

                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                        blnResult = mGlob.OpenRecordSet(objRS, strSQL, objCN, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                    Else
                        blnResult = mGlob.OpenRecordsetEx(objCN, objRS, strSQL)
                    End If

                    If blnResult Then

                        ' The dictionary is keyed by backslash path. Index 0 of each value array
                        ' is a path whose text after the first backslash is opened under HKLM,
                        ' index 1 is the display name, and index 2 is the display type.
                        securityOptions = GetSecEditKeysDisplayNames()

                        ' The Registry64 view is requested so that 64-bit registry locations are
                        ' read whatever the bitness of this process.
                        rootmachineKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine,
                                                                       mstrHostName,
                                                                        RegistryView.Registry64)
                        rkSubKey = rootmachineKey.OpenSubKey(strBase, False)
                        strSubKeyNames = rkSubKey.GetSubKeyNames
                        subKeyCount = rkSubKey.SubKeyCount

                        objProcessingDlg.EnableCancelButton(True)
                        objProcessingDlg.SetReportDescription("Collecting Security Options information of " & mstrHostName)

                        ' Each subkey is handled in its own Try, so a failure on one option is
                        ' recorded and the loop moves on.
                        For i As Integer = 0 To subKeyCount - 1 'for each sub key in the registry container specified by strBase

                            Try

                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                If mblnReportCollectionCanceled Then Exit For

                                keySubKeyItem = rkSubKey.OpenSubKey(strSubKeyNames(i), False)
                                ' For example,
                                ' "MACHINE/System/CurrentControlSet/Control/Lsa/MSV1_0/NTLMMinClientSec"
                                ' becomes the same path with backslashes. strSubKeyItem1 below
                                ' then takes "NTLMMinClientSec", the value name to look up; a name
                                ' with no slash is used whole.
                                strSubKeyItem = strSubKeyNames(i).Replace("/", "\")

                                'strSubKeyItem1 will contain the lastkeyname
                                'for eg: MACHINE\Software\Microsoft\Windows NT\CurrentVersion
                                'lastkeyname will be CurrentVersion

                                strSubKeyItem1 = strSubKeyItem.Substring(strSubKeyItem.LastIndexOf("\") + 1)

                                ' Subkeys not in the dictionary produce no row but still advance
                                ' the progress.
                                If securityOptions.ContainsKey(strSubKeyItem) Then

                                    'Retrieve value from the array present inside the generic list
                                    strArrayData = securityOptions.Item(strSubKeyItem)

                                    strSeleItem = strArrayData(1)
                                    objProcessingDlg.SetReportItemDescription("Processing: " & strSeleItem)
                                    ' The text up to and including the first backslash is dropped,
                                    ' so "A\B\C" becomes "B\C". With no backslash, IndexOf returns
                                    ' -1 and Remove(0, 0) leaves the text unchanged.
                                    strSearchString = strArrayData(0)
                                    'strSubKeyItem will be like this machine/software/microsoft/unicodePwd
                                    strSearchString = strSearchString.Remove(0, strSearchString.IndexOf("\", 0) + 1)
                                    ' The display type decides how GetActualDisplayValue formats
                                    ' the raw value.
                                    regvaluedisplaytype = CType(strArrayData(2), Utilities.PolicyDisplayType)

                                    'check for the specific value being searched for under this key
                                    'if match appears then flow goes inside the if block Else
                                    'the corresponding value should be registered as NOT - DEFINED
                                    'STEP1 Open the registry key as in case that key is not configured then default value for it is not defined
                                    'STEP2 since the key got opened check for the value in the valuenames collection, if present extract their value else print as not defined    

                                    'STEP - 1 Check whether key is opened, in case it is opened proceed for other steps else print such settings as not
                                    'defined
                                    rkSubKey1 = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine,
                                                                       mstrHostName,
                                                                        RegistryView.Registry64).OpenSubKey(strSearchString, False)

                                    ' A missing key and a missing value both produce a "Not
                                    ' Defined" row, so every listed option the loop reaches
                                    ' appears once in the report.
                                    If (Not IsNothing(rkSubKey1)) Then  'STEP-1 check for opening of key
                                        strValueNames = rkSubKey1.GetValueNames()
                                        ' Value names are matched ignoring case; GetValueKind then
                                        ' looks the value up by the strSubKeyItem1 spelling.
                                        If strValueNames.Contains(strSubKeyItem1, StringComparer.CurrentCultureIgnoreCase) Then

                                            regvaluekind = rkSubKey1.GetValueKind(strSubKeyItem1)
                                            'Select the specific type of value for registry key, in order to perform the correct typcasting


                                            Select Case regvaluekind

                                                ' These empty cases (Unknown, ExpandString and,
                                                ' below, None) assign nothing to strValue.
                                                Case CInt(RegistryValueKind.Unknown)

                                                Case CInt(RegistryValueKind.String)

                                                    Dim strStringValue As String = Nothing
                                                    strStringValue = rkSubKey1.GetValue(strSubKeyItem1)
                                                    strValue = strStringValue

                                                Case CInt(RegistryValueKind.ExpandString)

                                                Case CInt(RegistryValueKind.Binary)
                                                    Dim strBinaryValue As String = Nothing
                                                    Dim objHexData As Object = Nothing
                                                    objHexData = rkSubKey1.GetValue(strSubKeyItem1)
                                                    ' BitConverter.ToString renders the bytes as
                                                    ' hyphen-separated hex pairs, so bytes 1 and 10
                                                    ' become "01-0A".
                                                    strBinaryValue = BitConverter.ToString(objHexData)
                                                    strValue = strBinaryValue


                                                ' The DWORD becomes its decimal text, for example
                                                ' "537395200"; display types that need a number
                                                ' parse it back.
                                                Case CInt(RegistryValueKind.DWord)
                                                    Dim strDwordVal As String = Nothing
                                                    strDwordVal = rkSubKey1.GetValue(strSubKeyItem1)
                                                    strValue = strDwordVal

                                                Case CInt(RegistryValueKind.MultiString)

                                                    strValue = Nothing
                                                    Dim vsArrValue() As String = Nothing
                                                    vsArrValue = rkSubKey1.GetValue(strSubKeyItem1)
                                                    Dim sb As StringBuilder = New StringBuilder()

                                                    ' Each string is followed by a line break, so the
                                                    ' stored text ends with a newline.
                                                    For Each item As String In vsArrValue
                                                        sb.AppendLine(item)
                                                    Next

                                                    strValue = sb.ToString()
                                                    sb = Nothing
                                                    vsArrValue = Nothing

                                                Case CInt(RegistryValueKind.QWord)

                                                    Dim strqwordVal As String = Nothing
                                                    strqwordVal = rkSubKey1.GetValue(strSubKeyItem1)
                                                    strValue = strqwordVal

                                                ' After this Select, GetActualDisplayValue turns
                                                ' strValue into display text using the key path and
                                                ' the display type, and StoreSecPolicyData writes
                                                ' one row with it.
                                                Case CInt(RegistryValueKind.None)

                                            End Select

                                            'Convert the actual value into display value
                                            strSecurityItemValue = GetActualDisplayValue(strSubKeyItem, strValue, regvaluedisplaytype)

                                            'Store the value thus retrieved into table
                                            StoreSecPolicyData(objRS, mstrHostName, strSeleItem, strSecurityItemValue)

                                        Else
                                            StoreSecPolicyData(objRS, mstrHostName, strSeleItem, "Not Defined")
                                        End If ' When value is not present it is displayed as not defined

                                    Else
                                        StoreSecPolicyData(objRS, mstrHostName, strSeleItem, "Not Defined")
                                    End If 'When key is not present it is displayed as not defined

                                End If

                                ' Progress uses the subkey index, and skipped subkeys advance it
                                ' too.
                                objProcessingDlg.SetProgress(i, subKeyCount)

                            Catch ex As Exception

                                ' The error is stored with the option's display name appended to
                                ' the tab name when that name had been read. The number is
                                ' lngErrNumber from the session step, not the exception's number.
                                mDataCom.SetErrorInfo(mstrReportDBName,
                                        mstrHostName,
                                        mstrTabName,
                                        mstrTabName & " - " & strSeleItem,
                                        lngErrNumber,
                                      Err.Description,
                                      mstrCommonModuleName,
                                      "GetSecurityOptions",
                                      "Policies",
                                      TimeStamp)

                            Finally
                                ' Per-item fields are cleared on every pass, so the next item's
                                ' error text cannot carry this item's display name.
                                rkSubKey1 = Nothing
                                strValueNames = Nothing
                                strSeleItem = Nothing
                                strArrayData = Nothing
                                regvaluekind = 0
                                regvaluedisplaytype = Nothing
                                strSubKeyItem = Nothing
                                strSubKeyItem1 = Nothing
                                strSearchString = Nothing
                                keySubKeyItem = Nothing
                            End Try
                        Next

                        'WIN SRV 2008 has been closed for outbound port 139/445 by default
                        If Not mblnReportCollectionCanceled Then
                            ' Skipped after a cancel. Otherwise these calls add the renamed
                            ' administrator and guest account rows and the two RSOP boolean
                            ' options.
                            GetAccountsPolices(mstrHostName, objRS)
                            GetAdditionalSecurityOptionInfo(mstrHostName, objRS)
                        End If

                    End If 'If blnResult Then

                End If 'If blnReturn Then

                ' Session and recordset clean-up run whenever the access check passed, whether or
                ' not the recordset opened.
                RemoveSession(mstrHostName, lngErrNumber)
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                End If

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndType.BE_MSAccess Then
                    SELLETOCommon.mGlob.CloseConnection(objCN)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objCN)
                End If


            Else  'If mDataCom.IsRegistryAccessAllowed(mstrHostName, strBase, lngStatus) Then
                ' Same choice as in the IP collector: the session value when it is non-zero,
                ' otherwise the access-check status.
                If lngErrNumber = 0 Then lngErrNumber = lngStatus
                Dim stError = New Win32Exception(lngErrNumber)

                mDataCom.SetErrorInfo(mstrReportDBName,
                               mstrHostName,
                               mstrTabName,
                               mstrTabName,
                               lngErrNumber,
                                 stError.Message,
                                 mstrCommonModuleName,
                                 "GetSecurityOptions",
                                 "Policies",
                                 TimeStamp)

                stError = Nothing

            End If 'If mDataCom.IsRegistryAccessAllowed(mstrHostName, strBase, lngStatus) Then

        Catch ex As Exception

            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetSecurityOptions")
        Finally

            strSubKeyNames = Nothing
            rkSubKey = Nothing
            keySubKeyItem = Nothing
            rkSubKey1 = Nothing
            securityOptions = Nothing

            If Not (objRS Is Nothing) Then

                objRS = Nothing
            End If
            If Not (objCN Is Nothing) Then
                objCN = Nothing
            End If
            RemoveSession(mstrHostName, lngErrNumber)


        End Try

    End Sub

    ''' <summary>
    ''' Turns the raw registry text of one security option into report text according to its display
    ''' type, then appends a unit from GetPolicyValueDisplayUnit when the key has one. A conversion
    ''' failure is logged, and the text built so far, possibly Nothing, is returned.
    ''' </summary>
    Private Function GetActualDisplayValue(ByVal pstrKeyName As String, ByVal pobjValue As String, ByVal plngDisplayUnit As Integer) As String

        Dim strActualValue As String = Nothing
        Dim securitychoices As Dictionary(Of String, String()) = Nothing
        Dim dictPolicyDisplayData As Dictionary(Of String, String) = Nothing


        Try
            'First retrieve the values in the display value format converting from
            'this display format to actual values need some processing done

            dictPolicyDisplayData = GetPolicyValueDisplayUnit

            'Depending upon the display type, perform the conversion to the
            'actual values for the display
            Select Case plngDisplayUnit
                ' Any non-zero number reads as "Enabled" and "0" gives "Disabled"; non-numeric
                ' text throws and is logged.
                Case 1 '1 enable/disable

                    strActualValue = IIf(System.Convert.ToInt32(pobjValue) = 0, "Disabled", "Enabled")

                ' The value is used as an index into the key's choice array, so "2" picks the
                ' third choice. A key without choices leaves the text Nothing.
                Case 4 '4 dropdown choice, select from min - max

                    securitychoices = GetSecurityOptionsValueChoices()

                    If securitychoices.ContainsKey(pstrKeyName) Then
                        Dim strActualvalueChoice() As String = Nothing
                        strActualvalueChoice = CType(securitychoices.Item(pstrKeyName), String())
                        strActualValue = strActualvalueChoice(CType(pobjValue, Integer))
                        strActualvalueChoice = Nothing
                        securitychoices = Nothing

                    End If

                ' Only the three named keys are formatted; any other key with this type leaves
                ' strActualValue Nothing.
                Case 6 'Binary Data

                    ' The decimal DWORD text is parsed back to an integer inside the helpers.
                    If pstrKeyName.Equals("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\NTLMMinClientSec", StringComparison.CurrentCultureIgnoreCase) Or
                        pstrKeyName.Equals("MACHINE\System\CurrentControlSet\Control\Lsa\MSV1_0\NTLMMinServerSec", StringComparison.CurrentCultureIgnoreCase) Then
                        'Network security: Minimum session security for NTLM SSP based (including secure RPC) clients
                        strActualValue = GetMinimumSessionSecurityPoliciesAptValue(pobjValue)
                    ElseIf pstrKeyName.Equals("MACHINE\Software\Microsoft\Windows\CurrentVersion\Policies\System\Kerberos\Parameters\SupportedEncryptionTypes", StringComparison.CurrentCultureIgnoreCase) Then
                        'Network security: Configure encryption types allowed for Kerberos
                        strActualValue = GetConfigureEncryptionPolicyValue(pobjValue)
                    End If

                ' Types 2, 3 and 5 pass the raw text through unchanged.
                Case 5
                    strActualValue = pobjValue   '5 number

                Case 2 '2 text
                    strActualValue = pobjValue '2 text

                Case 3
                    strActualValue = pobjValue  '3 number
            End Select


            'Append the display unit when the key name is found in this list
            If dictPolicyDisplayData.ContainsKey(pstrKeyName) Then
                ' If the dictionary held "days" for this key, a value of "90" would become "90
                ' days".
                Dim strMoreValue As String = Nothing
                strMoreValue = dictPolicyDisplayData.Item(pstrKeyName)
                strActualValue = strActualValue + " " + strMoreValue
                strMoreValue = Nothing
            End If


        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetActualDisplayValue")

        Finally
            securitychoices = Nothing
            dictPolicyDisplayData = Nothing

        End Try
        Return strActualValue

    End Function

    'WIN SRV 2008 has been closed for outbound port 139/445 by default
    'Called from GetSecurityOption, converts reg_DWORD to readable form
    Private Function GetMinimumSessionSecurityPoliciesAptValue(ByVal pobjValue As Object) As String
        ' Builds a comma-separated list of the session-security labels whose flag bits (&H10,
        ' &H20, &H80000, &H20000000) are set in the DWORD. For example, 537395200 (&H20080000)
        ' gives "Require NTLMv2 session security,Require 128-bit encryption", and 0 gives "No
        ' minimum".
        Dim numValue As Integer
        Dim objStrBuilder As System.Text.StringBuilder
        Dim strActualValue As String
        'Initialize the variables
        numValue = Convert.ToInt32(pobjValue)
        objStrBuilder = Nothing
        strActualValue = Nothing

        Try

            'Detremine the min.. session security policy value, which is nothing but a
            'sum of individual policy
            'configuration options
            If numValue = 0 Then
                strActualValue = "No minimum"
            Else

                objStrBuilder = New System.Text.StringBuilder()

                If (numValue And &H10) <> 0 Then
                    objStrBuilder.Append("Require message integrity")
                    objStrBuilder.Append(",")
                End If

                If (numValue And &H20) <> 0 Then
                    objStrBuilder.Append("Require message confidentiality")
                    objStrBuilder.Append(",")
                End If


                If (numValue And &H80000) <> 0 Then
                    objStrBuilder.Append("Require NTLMv2 session security")
                    objStrBuilder.Append(",")
                End If

                If (numValue And &H20000000) <> 0 Then
                    objStrBuilder.Append("Require 128-bit encryption")
                    objStrBuilder.Append(",")
                End If

                'Append the required policy
                objStrBuilder = objStrBuilder.Remove(objStrBuilder.Length - 1, 1)
                ' The trailing comma is removed before returning. A non-zero value with none of
                ' the four bits leaves the builder empty, so Remove throws, the Catch logs it, and
                ' Nothing is returned.
                strActualValue = objStrBuilder.ToString()

            End If


        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetMinimumSessionSecurityPoliciesAptValue")
        Finally
            objStrBuilder = Nothing
        End Try

        Return strActualValue

    End Function

    'WIN SRV 2008 has been closed for outbound port 139/445 by default
    'Called from GetSecurityOption, converts reg_DWORD to readable form
    Private Function GetConfigureEncryptionPolicyValue(ByVal pobjValue As Object) As String

        ' Lists, in bit order and separated by commas, the Kerberos encryption types whose bits
        ' are set; any bit from &H20 up to bit 30 adds a single "Future encryption types" entry.
        ' For example, 24 gives "AES128_HMAC_SHA1,AES256_HMAC_SHA1" and 0 gives "No minimum".
        Dim numValue As Integer
        Dim objStrBuilder As System.Text.StringBuilder
        Dim strActualValue As String

        'Initialize the variables
        numValue = Convert.ToInt32(pobjValue)
        objStrBuilder = Nothing
        strActualValue = Nothing


        Try

            'Detremine the min.. session security policy value, which is nothing but a sum of
            'individual policy configuration options
            If numValue = 0 Then

                strActualValue = "No minimum"

            Else

                objStrBuilder = New System.Text.StringBuilder()

                'DES_CBC_CRC, DES_CBC_MD5, RC4_HMAC_MD5, AES128_HMAC_SHA1, AES256_HMAC_SHA1 or
                'Future encryption types
                'DES_CBC_CRC = 1 (2^0)
                'DES_CBC_MD5 = 2 (2^1)
                'RC4_HMAC_MD5 = 4 (2^2)
                'AES128_HMAC_SHA1 = 8 (2^3)
                'AES256_HMAC_SHA1 = 16 (2^4)
                'Future encryption types = 2147483616

                If (numValue And 1) <> 0 Then
                    objStrBuilder.Append("DES_CBC_CRC")
                    objStrBuilder.Append(",")
                End If

                If (numValue And 2) <> 0 Then
                    objStrBuilder.Append("DES_CBC_MD5")
                    objStrBuilder.Append(",")
                End If

                If (numValue And 4) <> 0 Then
                    objStrBuilder.Append("RC4_HMAC_MD5")
                    objStrBuilder.Append(",")
                End If


                If (numValue And 8) <> 0 Then
                    objStrBuilder.Append("AES128_HMAC_SHA1")
                    objStrBuilder.Append(",")
                End If

                If (numValue And 16) <> 0 Then
                    objStrBuilder.Append("AES256_HMAC_SHA1")
                    objStrBuilder.Append(",")
                End If

                ' The mask covers bits 5 to 30, so &H7FFFFFF8 gives
                ' "AES128_HMAC_SHA1,AES256_HMAC_SHA1,Future encryption types". The sign bit on its
                ' own sets no label, which leaves the builder empty, and the Remove below then
                ' throws into the Catch.
                If (numValue And &H7FFFFFE0) <> 0 Then
                    objStrBuilder.Append("Future encryption types")
                    objStrBuilder.Append(",")
                End If

                'Append the required policy
                objStrBuilder = objStrBuilder.Remove(objStrBuilder.Length - 1, 1)
                strActualValue = objStrBuilder.ToString()

            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetConfigureEncryptionPolicyValue")
        Finally
            objStrBuilder = Nothing
        End Try

        Return strActualValue

    End Function


    'Called from getAdditional Security Option Info, inserts the record in the report table
    Private Sub StoreSecPolicyData(ByRef objRS As Object, ByVal pstrHostName As String, ByVal pstrPolicyName As String, ByVal pstrValue As String)
        ' Appends one row with the host prefixed by "\\", the policy name and the value to the
        ' recordset that GetSecurityOptions opened. On failure the pending AddNew is cancelled so
        ' the recordset is not left mid-edit, and the error is logged.
        Try
            objRS.AddNew()
            objRS("Host Name") = "\\" & pstrHostName
            objRS("Policy Name") = pstrPolicyName
            objRS("Value") = pstrValue
            objRS.Update()

        Catch ex As Exception
            objRS.CancelUpdate()
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "StorePolicyDetails")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the WinNT directory provider to list the host's accounts and derives the machine SID
    ''' prefix from the first user. It then resolves the SIDs ending in 500 and 501 to account
    ''' names. For each one that resolves, it writes the current name and whether the account is
    ''' disabled as two rows.
    ''' </summary>
    Private Sub GetAccountsPolices(ByVal pstrHostName As String, ByRef objRS As Object)
        Dim strBaseKey As String = "WinNT://" & pstrHostName & ""
        Dim rootKey As System.DirectoryServices.DirectoryEntry = Nothing
        Dim fileKey As System.DirectoryServices.DirectoryEntry = Nothing
        Dim usersCollection As System.DirectoryServices.DirectoryEntries = Nothing
        Dim entity As System.DirectoryServices.DirectoryEntry = Nothing
        Dim objSecurityIdentifier As SecurityIdentifier = Nothing
        Dim strDomainSID As String = Nothing
        Dim strSIDPrefix As String = Nothing
        Dim strAdmin As String = Nothing
        Dim strGuest As String = Nothing
        Dim strNewAccountName As String = Nothing
        Dim strAccountStatus As String = Nothing

        Try
            rootKey = New System.DirectoryServices.DirectoryEntry(strBaseKey)
            usersCollection = rootKey.Children
            ' The filter limits enumeration to objects of class User, so groups and other children
            ' are not visited.
            usersCollection.SchemaFilter.Add("User")

            ' Only the first user's SID is needed, so the loop exits after one pass; with no
            ' users, no rows are written.
            For Each entity In usersCollection
                objSecurityIdentifier = New SecurityIdentifier(CType(entity.Properties("ObjectSid").Value, Byte()), 0)
                Exit For
            Next

            If Not IsNothing(objSecurityIdentifier) Then
                strDomainSID = objSecurityIdentifier.Value
                ' InStrRev finds the last hyphen and Mid keeps everything up to and including it.
                ' So "S-1-5-21-11-22-33-1001" gives "S-1-5-21-11-22-33-", and strAdmin becomes
                ' "S-1-5-21-11-22-33-500".
                strSIDPrefix = Mid(strDomainSID, 1, InStrRev(strDomainSID, "-"))
                strAdmin = strSIDPrefix & "500"
                strGuest = strSIDPrefix & "501"

                'get administrator reserved account name
                If SELLETOCommon.Utilities.ConvertSIDToAccountNameEX(New System.Security.Principal.SecurityIdentifier(strAdmin), pstrHostName, strNewAccountName) Then
                    'BEGIN 20071019
                    objProcessingDlg.SetReportItemDescription("Processing: Accounts: Rename administrator account")
                    'END
                    fileKey = usersCollection.Find(strNewAccountName)

                    ' Bit &H2 of UserFlags decides the status: set gives "Disabled" and clear
                    ' gives "Enabled".
                    If CBool(fileKey.Properties("UserFlags").Value And &H2) Then
                        strAccountStatus = "Disabled"
                    Else
                        strAccountStatus = "Enabled"
                    End If

                    'BEGIN 20071019
                    objProcessingDlg.SetReportItemDescription("Processing: Accounts: Administrator account status")
                    'END
                    StoreSecPolicyData(objRS, pstrHostName, "Accounts: Rename administrator account", strNewAccountName)
                    StoreSecPolicyData(objRS, pstrHostName, "Accounts: Administrator account status", strAccountStatus)

                End If

                strNewAccountName = Nothing
                strAccountStatus = Nothing
                fileKey = Nothing

                'get guest account reserved account name
                If SELLETOCommon.Utilities.ConvertSIDToAccountNameEX(New System.Security.Principal.SecurityIdentifier(strGuest), pstrHostName, strNewAccountName) Then
                    'BEGIN 20071019
                    objProcessingDlg.SetReportItemDescription("Processing: Accounts: Rename guest account")
                    'END
                    fileKey = usersCollection.Find(strNewAccountName)

                    If CBool(fileKey.Properties("UserFlags").Value And &H2) Then
                        strAccountStatus = "Disabled"
                    Else
                        strAccountStatus = "Enabled"
                    End If

                    'BEGIN 20071019
                    objProcessingDlg.SetReportItemDescription("Processing: Accounts: Guest account status")
                    'END
                    StoreSecPolicyData(objRS, pstrHostName, "Accounts: Rename guest account", strNewAccountName)
                    StoreSecPolicyData(objRS, pstrHostName, "Accounts: Guest account status", strAccountStatus)

                End If

            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "GetAccountsPolices")
        Finally
            strNewAccountName = Nothing
            strAccountStatus = Nothing
            fileKey = Nothing
            rootKey = Nothing
            objSecurityIdentifier = Nothing
            usersCollection = Nothing
            entity = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads boolean settings with precedence 1 from the host's RSOP computer namespace, as
    ''' GetAdditionalPasswordInfo does. It keeps ForceLogoffWhenHourExpire and
    ''' LSAAnonymousNameLookup and writes each one as its own security option row through
    ''' StoreSecPolicyData.
    ''' </summary>
    Private Sub GetAdditionalSecurityOptionInfo(ByVal pstrHostName As String, ByRef objRS As Object)

        Dim objQuery As ObjectQuery = Nothing
        Dim objSearch As ManagementObjectSearcher = Nothing
        Dim objResults As ManagementObjectCollection = Nothing
        Dim objMSConnect As ManagementScope = Nothing
        Dim objComputerNames As Object = Nothing


        Try

            objMSConnect = New ManagementScope("\\" & pstrHostName & "\root\RSOP\Computer")

            ' Credentials are passed only for a remote host, as in GetAdditionalPasswordInfo.
            If Not String.IsNullOrEmpty(mstrUserName) And
                Not String.IsNullOrEmpty(mstrPassword) And
                Not pstrHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objMSConnect.Options.Username = mstrUserName
                objMSConnect.Options.Password = mstrPassword
            End If


            ' A failed Connect or query throws into the Catch, which records the error against the
            ' tab; rows already stored stay.
            objMSConnect.Connect()

            objQuery = New ObjectQuery("Select * from RSOP_SecuritySettingBoolean where precedence = 1")
            objSearch = New ManagementObjectSearcher(objMSConnect, objQuery)
            objResults = objSearch.Get()

            objComputerNames = From test In objResults.Cast(Of Object)()
                               Select objValue = test.Properties("KeyName").Value,
                                      objResult = test.Properties("Setting").Value
                               Where objValue = "ForceLogoffWhenHourExpire" Or objValue = "LSAAnonymousNameLookup"


            For Each objItem In objComputerNames

                Select Case objItem.objValue

                    Case "ForceLogoffWhenHourExpire"
                        'BEGIN 20071019
                        objProcessingDlg.SetReportItemDescription("Processing: Network security: Force logoff when logon hours expire")
                        'END
                        StoreSecPolicyData(objRS, pstrHostName, "Network security: Force logoff when logon hours expire", IIf(objItem.objResult, "Enabled", "Disabled"))

                    Case "LSAAnonymousNameLookup"
                        'BEGIN 20071019
                        objProcessingDlg.SetReportItemDescription("Processing: Network access: Allow anonymous SID/name translation")
                        'END
                        StoreSecPolicyData(objRS, pstrHostName, "Network access: Allow anonymous SID/name translation", IIf(objItem.objResult, "Enabled", "Disabled"))

                End Select

            Next


        Catch ex As Exception
            ' Errors are recorded under the procedure label "GetForceLogOffPolicyValue".
            mDataCom.SetErrorInfo(mstrReportDBName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrCommonModuleName, "GetForceLogOffPolicyValue", "Policies", TimeStamp)
        Finally
            objComputerNames = Nothing
            objResults = Nothing
            objSearch = Nothing
            objQuery = Nothing
            objMSConnect = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Treats the value as a count of seconds from the 1970 DateTime built below. It returns the
    ''' matching local date and time as text in the current culture's format, or Nothing after a
    ''' logged failure.
    ''' </summary>
    Public Function ConvertREG_DWORDToDateTime(ByRef value As Long) As String
        Dim dt As Date
        Dim strDateTime As String = Nothing
        Dim daylight As System.Globalization.DaylightTime
        Dim utcStart As Date

        Try

            Dim tz As TimeZone = TimeZone.CurrentTimeZone
            Dim st As New System.DateTime(1970, 1, 1, 0, 0, 0)
            ' ToLocalTime treats the base as UTC and shifts it by the current zone's offset, so in
            ' a zone one hour ahead of UTC the base becomes 01:00.
            utcStart = tz.ToLocalTime(st)
            ' The value is added as seconds, so 3600 moves the base forward by one hour.
            dt = utcStart + New TimeSpan(value * TimeSpan.TicksPerSecond)

            ' When the result falls in daylight saving time, that year's daylight delta is added
            ' on top.
            If TimeZone.CurrentTimeZone.IsDaylightSavingTime(dt) Then
                daylight = TimeZone.CurrentTimeZone.GetDaylightChanges(dt.Year)
                dt += daylight.Delta
            End If

            strDateTime = dt.ToString
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, mstrCommonModuleName, "ConvertREG_DWORDToDateTime")
        End Try
        Return strDateTime
    End Function


    ''' <summary>
    ''' Runs after the worker's DoWork ends and closes the dialog in every case. Unless the worker
    ''' reports cancellation, it writes the end status the same way PrepareReport does in schedule
    ''' mode. The cancel button is disabled last.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted
        Dim newObject As Object = Nothing
        Dim selectedItem As Object = Nothing
        Dim strDateDataCollectionCompleted As String = String.Empty
        If (e.Cancelled = True) Then
            objProcessingDlg.CloseDialog()

        Else
            objProcessingDlg.CloseDialog()

            'CWE20050406
            If Not mblnReportCollectionCanceled Then
                mblnReportCollectionComplete = True
            End If

            ' "D" when the collection completed, "C" when the cancel flag was set during
            ' collection.
            Dim strEndStatus As String = "D"
            If Not mblnReportCollectionComplete Then
                strEndStatus = "C"
            End If

            strDateDataCollectionCompleted = Format$(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

            'CWE20050406
            'CHG20050512
            Dim strReportCollectionId As String = ""
            mDataCom.SetReportCollectionStatus(strReportCollectionId, "\\" & mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strEndStatus, "Policies", TimeStamp, strDateDataCollectionCompleted)
            'END


        End If
        objProcessingDlg.EnableCancelButton(False)
    End Sub

    ' This event handler is where the time-consuming work is done.
    Private Sub Class1TimeConsumingJob(ByVal o As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mBackGroundWorker.DoWork


        ' Takes the sender as the worker, so the collectors' property settings apply to the
        ' running instance.
        mBackGroundWorker = CType(o, System.ComponentModel.BackgroundWorker)
        mBackGroundWorker.WorkerReportsProgress = True
        mBackGroundWorker.WorkerSupportsCancellation = True
        ' Cancellation is checked once, before the collector starts. A cancel requested later is
        ' seen only through the dialog's flag, which the collectors read.
        If mBackGroundWorker.CancellationPending = True Then

            mblnReportCollectionCanceled = True
        Else

            ' Same dispatch as the schedule branch of PrepareReport. An unmatched tab name runs
            ' nothing, and the completion handler still records "D" unless the run was canceled.
            Select Case mstrTabName
                Case "Password"
                    GetPasswordPolicy()
                Case "Account Lockout"
                    GetAccountLockoutPolicy()
                Case "Audit"
                    GetAuditPolicy()
                Case "User Rights Assignment"
                    GetUserRightsAssignmentPolicy()
                Case "Security Options"
                    GetSecurityOptions()
                Case "IP Security"
                    GetIPSecurityPolicy()
            End Select

        End If
    End Sub

End Class
