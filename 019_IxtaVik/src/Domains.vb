' Collects per-domain inventory reports and writes them as rows into database tables through
' recordsets: installed applications read from each host's remote registry, host attributes read
' over WMI and DNS, and Active Directory forest trusts. Collectdata stores the run settings in
' shared fields and shows a ProcessingDialog. PrepareReport then either starts a BackgroundWorker
' whose DoWork handler dispatches on mstrTabName, or, in schedule mode, runs the same dispatch
' inline and writes the completion status itself. Each host-based collector picks its host table
' from the scan option, walks it while updating progress and polling the dialog's cancel flag, and
' records per-host failures with SetErrorInfo. ADConnectionManager.BackEndDatabase decides,
' everywhere it is tested, whether the OpenConnection/OpenRecordSet helpers (value 0) or the Ex
' helpers are used.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports ARKWECommon.Utilities
Imports ARKWECommon.oCommon
Imports ARKWECommon.ADConnectionManager
Imports IxtaVik.ServiceBaseInfo
Imports IxtaVik.oDCBase
Imports IxtaVik.mGlobals
Imports Microsoft.Win32
Imports System.DirectoryServices.ActiveDirectory
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net
Imports System.Management
Imports System.Windows.Forms

''' <summary>
''' Most run state lives in fields this class does not declare (mstrDomainName, mstrTabName,
''' mstrReportDBName, miScanOption, the cancel and complete flags, the credentials). The property
''' setters and Collectdata write them and every collector reads them, so one instance carries the
''' settings of one report run at a time.
''' </summary>
Public Class Domains
    Inherits SELLETOCommon.DataCollectionBase
    ''' <summary>
    ''' Passed as the source argument to GetSelectedComputerinDomains and as the last-but-one
    ''' argument of SetErrorInfo; its value equals the "Domains" literal used in the log calls.
    ''' </summary>
    Const kn As String = "Domains"
    ''' <summary>
    ''' Each subkey under this path is one uninstall entry. GetInstalledApplicationsEx opens it
    ''' under whichever RegistryView it is given, and the collectors pass the same path to
    ''' IsRegistryAccessAllowed as the probe before reading.
    ''' </summary>
    Public Const INSTALLED_APPLICATION_REGISTRY_KEY As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"

    ''' <summary>
    ''' Created anew by each Collectdata call and never assigned elsewhere in this class, so every
    ''' collector that touches it assumes Collectdata has already run. WithEvents lets
    ''' ReportCollectionCanceled handle the dialog's cancel event.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' The collectors only set the progress and cancellation flags on this field. The worker that
    ''' PrepareReport actually starts is the shared ProcessingDialog.mBackGroundWorker, which
    ''' receives BackGroundCompletedHandler through AddHandler; the Handles clause on that handler
    ''' ties it to this field as well.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Used only by scan option 2, where it adds a [Profile Name] filter to the host query; it
    ''' stays empty when Collectdata gets no profile.
    ''' </summary>
    Private _scanProfileName As String = String.Empty

    ''' <summary>
    ''' Late-bound connection manager supplied through ConnectionMGRObject. Only
    ''' GetInstalledApplications_orginal reads it, calling GetConnectionObject to fetch per-domain
    ''' credentials.
    ''' </summary>
    Private objConnMGR As Object

#Region "enumerations"
    Enum RegistryRights
        ReadKey = 131097
        WriteKey = 131078
    End Enum

    ''' <summary>
    ''' Flag values named after the registry access options; None leaves the view choice to the
    ''' system.
    ''' </summary>
    Enum RegWow64Options
        None = 0
        KEY_WOW64_64KEY = &H100
        KEY_WOW64_32KEY = &H200
    End Enum
#End Region

#Region "Declarations"

    Private Const REG_SZ As Integer = 1
    ''' <summary>
    ''' Compared with the NetServerEnum return value in EnumServersInDomain as the success code.
    ''' </summary>
    Private Const ERROR_NONE As Short = 0

    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002

    Public Const MY_SUBKEY As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced"

    Private Const MAX_PATH As Long = 260

    Private Const HKEY_CLASSES_ROOT As Long = &H80000000
    Private Const KEY_MODIFY_RIGHTS As Long = 46
    Private Const KEY_NOTIFY As Long = &H10&
    Private Const MAX_VALUE_NAME As Long = 1024
    Private Const MAX_DATA_LENGTH As Long = 402

    ''' <summary>
    ''' Used by SystemFileTimeToDate; the ByRef structures are passed as pointers, so FILETIME and
    ''' SYSTEMTIME must keep their sequential layout.
    ''' </summary>
    Friend Declare Auto Function FileTimeToSystemTime Lib "kernel32.dll" (<[In]()> ByRef lpFileTime As FILETIME, <Out()> ByRef lpSystemTime As SYSTEMTIME) As Boolean
    ''' <summary>
    ''' Declared with 32-bit Integer handles, which is why GetInstallDate narrows the key handle
    ''' with CInt before RegQueryInfoKeyA.
    ''' </summary>
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegOpenKeyExA Lib "advapi32.dll" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    ''' <summary>
    ''' GetInstallDate passes Nothing for every output it does not need and keeps only the maximum
    ''' subkey name length and the last-write time.
    ''' </summary>
    Private Declare Function RegQueryInfoKeyA Lib "advapi32.dll" (ByVal hKey As Integer, ByVal lpClass As String, ByRef lpcbClass As Integer, ByVal lpreserved As Integer, ByRef lpcSubKeys As Integer, ByRef lpcbMaxSubKeyLen As Integer, ByRef lpcbMaxClassLen As Integer, ByRef lpcValues As Integer, ByRef lpcbMaxValueNameLen As Integer, _
                                                             ByRef lpcbMaxValueLen As Integer, _
                                                             ByRef lpcbSecurityDescriptor As Integer, _
                                                             ByRef lpftLastWriteTime As FILETIME) As Integer

    ''' <summary>
    ''' GetInstallDate calls this with the subkey index it receives and reads only lpftLastWriteTime
    ''' afterwards; the name buffer is not examined.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="RegEnumKeyExW")> _
    Private Shared Function RegEnumKeyEx(ByVal hkey As IntPtr, _
                                         ByVal dwIndex As UInteger, _
                                         ByRef lpName As StringBuilder, _
                                         ByRef lpcbName As UInteger, _
                                         ByVal lpReserved As IntPtr, _
                                         ByVal lpClass As IntPtr, _
                                         ByVal lpcbClass As IntPtr, _
                                         ByRef lpftLastWriteTime As FILETIME) As Integer
    End Function

    ''' <summary>
    ''' The two halves together form a 64-bit count of 100-nanosecond intervals since 1601-01-01.
    ''' MakeLong joins them when a single Long is needed.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure FILETIME
        Public dwLowDateTime As Integer
        Public dwHighDateTime As Integer
    End Structure

    ''' <summary>
    ''' Sixteen-bit fields in the Win32 SYSTEMTIME order. SystemFileTimeToDate feeds them straight
    ''' into the Date constructor, so their order here must stay as declared.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure SYSTEMTIME

        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

#End Region

#Region "BackGround Declaration"
    ''' <summary>
    ''' Read only on scan option 0. In GetInstalledApplications and GetSummaryInfo, 0 fills
    ''' tblServers through GetSelectedComputerinDomains, and 1 (schedule mode only) fills
    ''' tblADServers through ADConnectionManager. In IsDbUpdated any non-zero value reads
    ''' tblDomainSummaryHostsList instead.
    ''' </summary>
    Dim _EnumMode As Integer
    ''' <summary>
    ''' DC, Servers and Computers are passed unchanged to both enumeration helpers, which use them
    ''' to decide which kinds of computers land in the host table.
    ''' </summary>
    Dim _DC As Boolean
    Dim _Servers As Boolean
    Dim _Computers As Boolean
    ''' <summary>
    ''' Collectdata inverts this into the dialog's IsScheduleMode, and that flag decides whether
    ''' PrepareReport runs the collection on a worker thread or inline.
    ''' </summary>
    Dim _IsInteractive As Boolean

    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property

    Public Property DC() As Boolean
        Get
            Return _DC
        End Get
        Set(ByVal value As Boolean)
            _DC = value
        End Set
    End Property

    Public Property Servers() As Boolean
        Get
            Return _Servers
        End Get
        Set(ByVal value As Boolean)
            _Servers = value
        End Set
    End Property

    Public Property Computers() As Boolean
        Get
            Return _Computers
        End Get
        Set(ByVal value As Boolean)
            _Computers = value
        End Set
    End Property
#End Region

#Region "Common Properties"
    ''' <summary>
    ''' Write-only; the object is held late-bound and is never type-checked here.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            objConnMGR = value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes both the instance path and the global gstrAppPath so code reading either
    ''' sees the same folder; the getter returns only the instance copy.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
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

    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' When this stays empty, CollectTrustDetails binds with the current credentials, and
    ''' GetInstalledApplications only opens a session when both this and ConnectAsUser are
    ''' non-empty.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    'Domain to connect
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
    ''' Joins the application folder and a file name with exactly one backslash. For example,
    ''' "C:\App" and "C:\App\" both give "C:\App\r.mdb" for "r.mdb". An empty folder gives "\r.mdb",
    ''' because Right of an empty string is empty and a separator is added. The ByRef argument is
    ''' only read.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) = "\", "", "\") & strFileName
    End Function

    Public Property IsInteractive() As Boolean
        Get
            Return _IsInteractive
        End Get
        Set(ByVal value As Boolean)
            _IsInteractive = value
        End Set
    End Property

    ''' <summary>
    ''' The collectors read the scan option, database name, table key and profile name from shared
    ''' fields rather than parameters, so these must be stored before the dialog opens. The domain
    ''' they use comes from the DomainName property, not from strDomainName.
    ''' </summary>
    Public Sub Collectdata(ByVal strDomainName As String, ByVal strCollectionKey As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, Optional strScanProfileName As String = "")
        Try
            miScanOption = iScanOption

            mstrReportDBName = strDatabaseName
            _scanProfileName = strScanProfileName

            mstrTabName = strCollectionKey 'make sure this is the correct table

            ' The dialog receives this object as its data collector and a fresh ProgressDlg.
            ' ShowDialog is modal, so this method does not return until the dialog closes, after
            ' which the progress dialog is disposed.
            objProcessingDlg = New ProcessingDialog
            Dim objProgDlg As New ProgressDlg
            objProcessingDlg.ProgressDialog = objProgDlg
            objProcessingDlg.DataCollectorObject = Me
            ' Interactive runs get IsScheduleMode False, and unattended runs get True.
            objProcessingDlg.IsScheduleMode = IIf(IsInteractive = False, True, False)
            objProcessingDlg.ShowCancelButton(True)
            ' The cancel button is visible but disabled; each collector enables it once it has a
            ' host or trust list to walk.
            objProcessingDlg.CancelButtonEnabled = False
            objProcessingDlg.ShowDialog()
            objProgDlg.Dispose()

        Catch ex As Exception
            ' Failures are logged from the Err object. A failure inside ShowDialog ends the call
            ' here without rethrowing.
            WriteToLog(Err.Number, Err.Description, "Domains", "CollectData")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Handles the built-in reports. With blnDomainReport True, each list entry is a domain: its
    ''' computers are enumerated into the mstrTabName table, and StoreBuiltinInstalledAppsDetails
    ''' then reads that domain's tblServers rows. Otherwise each entry is a host name read directly.
    ''' Both paths use the default registry view and the [Server Name] filter, and hosts whose
    ''' registry probe fails are skipped without an error row.
    ''' </summary>
    Public Sub CollectBuiltinReportData(ByVal Domainlist As Object, ByVal blnDomainReport As Boolean, ByVal strDatabaseName As String, ByVal strTblName As String)
        Dim strDomainNm As String = String.Empty
        Dim strHostNm As String = String.Empty
        Dim strwalk As String
        Try
            ' The database name is resolved against the application folder before any helper opens
            ' it.
            strDatabaseName = CurrentPath(strDatabaseName)
            If blnDomainReport = True Then
                For Each strDomainNm In Domainlist
                    If strDomainNm IsNot Nothing Then

                        ' find the list of computers in the domain and store them in the database so that we can proceed to collection the other information.
                        GetComputersInDomain(strDomainNm, strDatabaseName, mstrTabName, TimeStamp)

                        StoreBuiltinInstalledAppsDetails(strDomainNm, strDatabaseName, strTblName)
                    End If
                Next

            Else
                For Each strHostNm In Domainlist
                    If strHostNm IsNot Nothing Then

                        ' Strips every "\\" occurrence, so "\\HOST01" becomes "HOST01" before it
                        ' is used as a registry machine name.
                        If strHostNm.Contains("\\") Then strHostNm = Trim(strHostNm.Replace("\\", ""))
                        strwalk = INSTALLED_APPLICATION_REGISTRY_KEY
                        ' Only hosts whose Uninstall key can be opened remotely are read; the
                        ' others produce neither rows nor an error record.
                        If IsRegistryAccessAllowed(strHostNm, strwalk, 0) Then
                            GetInstalledApplicationsEx(strHostNm, strDatabaseName, strTblName, True, RegistryView.Default)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "Update Builtin Reports for Installed Applications")
        Finally
            strDomainNm = Nothing
            strHostNm = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Called once the dialog is showing. In interactive mode it starts a new worker for the shared
    ''' ProcessingDialog.mBackGroundWorker and returns at once, and BackGroundCompletedHandler later
    ''' closes the dialog and writes the status. In schedule mode it runs the collector for
    ''' mstrTabName on the calling thread, closes the dialog and writes the status itself.
    ''' </summary>
    Public Sub PrepareReport()
        Dim strCompletedDatetime As String = String.Empty
        Dim strReportComplete As String
        Try
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            Cursor.Current = Cursors.Default

            If Not objProcessingDlg.IsScheduleMode Then

                Dim objProgDlg As ProgressDlg
                ' A new worker is created on each call, so the two AddHandler lines never attach a
                ' second copy of the handlers to the same instance.
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker 'Initializes instance of backgroundworker class
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf BackGroundRunHandler 'This event is triggered when RunAsync() is called
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf BackGroundCompletedHandler 'This event is triggered when the process in BackGroundRunHandler is complete
                If Not ProcessingDialog.mBackGroundWorker.IsBusy Then ProcessingDialog.mBackGroundWorker.RunWorkerAsync() 'Calls the BackGroundRunHandler

                objProgDlg = New ProgressDlg
                If objProgDlg.InvokeRequired Then
                    objProgDlg.Invoke(New MethodInvoker(Sub() objProgDlg = New ProgressDlg))
                Else
                    objProgDlg = New ProgressDlg
                End If

            Else

                ' Same dispatch as BackGroundRunHandler. Any other table key collects nothing, but
                ' the dialog is still closed and a status is still written.
                Select Case mstrTabName

                    Case "Applications"
                        Call GetInstalledApplications(miScanOption, mstrReportDBName)

                    Case "Summary"
                        'Collect report
                        Call GetSummaryInfo(miScanOption, mstrReportDBName)


                    Case "Trust"
                        CollectTrustDetails()

                End Select

                ' The dialog is closed before the status is computed, so the schedule path never
                ' leaves it open even when the collector stopped early.
                objProcessingDlg.CloseDialog()


                ' The run is marked complete unless the cancel flag was set, either by the dialog
                ' event or by a collector polling the dialog.
                If mblnReportCollectionCanceled = False Then
                    mblnReportCollectionComplete = True
                End If


                ' "D" is written when the complete flag is set. "C" is written when it is still
                ' False, which with these lines happens only after a cancel.
                strReportComplete = "D"
                If mblnReportCollectionComplete = False Then
                    strReportComplete = "C"
                End If

                ' Format gives a two-digit day, abbreviated month name, four-digit year and
                ' 12-hour time with an AM/PM designator.
                strCompletedDatetime = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")
                Call SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportComplete, "Domains", TimeStamp, strCompletedDatetime)

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Domains", "PrepareReport")
        End Try
        ' The wait cursor is set after the Try block, so it applies on both paths and after a
        ' logged error as well.
        Cursor.Current = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Binds to mstrDomainName, takes its forest and writes one tblTrust row for each trust
    ''' relationship of that forest. A row holds the selected domain, the target name and
    ''' Trusted/Trusting flags derived from the trust direction. The dialog's cancel flag is polled
    ''' before each row, and a cancel jumps to L1 so the recordset and connection are still closed.
    ''' Failures are written both as an error record and to the log.
    ''' </summary>
    Public Sub CollectTrustDetails()
        Dim intCurrentApp_No As Integer
        Dim ResCode As Boolean
        Dim context As DirectoryContext
        Dim totalTrustedDomainsCount As Integer
        Dim con As Object = Nothing
        Dim recd As Object = Nothing
        context = Nothing
        Dim blnOpened As Boolean
        Dim selectedDomain As Domain = Nothing
        Dim trustcoll As TrustRelationshipInformationCollection = Nothing
        Try

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")

            ' With no password the DirectoryContext uses the current credentials; otherwise the
            ' stored user name and password are passed.
            If String.IsNullOrEmpty(mstrPassword) Then
                context = New DirectoryContext(DirectoryContextType.Domain, mstrDomainName)
            Else
                ' The log records the domain and user name but not the password.
                SELLETOCommon.mGlob.WriteToLog(Err.Number, "Selected Domain: " & mstrDomainName, "Domains", "CollectTrustDetails")
                SELLETOCommon.mGlob.WriteToLog(Err.Number, "UserName: " & mstrUserName, "Domains", "CollectTrustDetails")
                context = New DirectoryContext(DirectoryContextType.Domain, mstrDomainName, mstrUserName, mstrPassword)
            End If

            selectedDomain = Domain.GetDomain(context)

            SELLETOCommon.mGlob.WriteToLog(Err.Number, "Selected Forest: " & selectedDomain.Forest.Name, "Domains", "CollectTrustDetails")

            ' GetAllTrustRelationships is called on the forest, so the rows describe the forest's
            ' trusts rather than only those of the selected domain.
            trustcoll = selectedDomain.Forest.GetAllTrustRelationships()

            SELLETOCommon.mGlob.WriteToLog(Err.Number, "Forest trust: " & trustcoll.Count, "Domains", "CollectTrustDetails")

            ' The count sets the progress maximum and decides between the write loop and a
            ' log-only branch when it is zero.
            totalTrustedDomainsCount = trustcoll.Count

            ' These flags are set on this instance's own worker, not on the shared dialog worker
            ' that PrepareReport starts.
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True

            If ADConnectionManager.BackEndDatabase = 0 Then
                ResCode = SELLETOCommon.mGlob.OpenConnection(con, Me.mstrReportDBName)
            Else
                ResCode = SELLETOCommon.mGlob.OpenDBConnectionEx(con, mstrReportDBName)
            End If

            If ResCode Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' "WHERE 1=2" never matches, so the recordset opens with the table's columns
                    ' and no rows, which AddNew can append to without loading existing data.
                    blnOpened = SELLETOCommon.mGlob.OpenRecordSet(recd, "SELECT * FROM tblTrust WHERE 1=2", con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                Else
                    ' The Ex backend uses a table name built from
                    ' GetSQLTablesPrefixName("Domains", TimeStamp) plus "tblTrust", bracketed
                    ' because the prefix can contain characters that need quoting.
                    blnOpened = SELLETOCommon.mGlob.OpenRecordsetEx(con, recd, "SELECT * FROM [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblTrust] WHERE 1=2")

                End If
                If blnOpened = True Then

                    'Set the Max Criteria Value 
                    'Note: No data is collected via the API calls in this step.
                    objProcessingDlg.SetMaxProgressBarValue(totalTrustedDomainsCount)
                    ' Cancelling becomes possible only after the trust list has been fetched and
                    ' the target recordset is open.
                    objProcessingDlg.EnableCancelButton(True)

                    If totalTrustedDomainsCount > 0 Then
                        Dim TrustedDomain As TrustRelationshipInformation
                        For Each TrustedDomain In trustcoll
                            ' The dialog's own cancel flag is copied before each row, so a click
                            ' takes effect between two trusts rather than in the middle of writing
                            ' one.
                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If mblnReportCollectionCanceled = False Then
                                recd.Addnew()
                                recd.Fields("DomainName").Value = mstrDomainName
                                recd.Fields("Domain Names").Value = TrustedDomain.TargetName

                                ' Bidirectional writes Yes/Yes, Inbound writes Trusted No and
                                ' Trusting Yes, and Outbound writes Trusted Yes and Trusting No.
                                ' Any other direction value leaves both columns unset on the new
                                ' row.
                                If TrustedDomain.TrustDirection = TrustDirection.Bidirectional Then
                                    recd.Fields("Trusted").Value = "Yes"
                                    recd.Fields("Trusting").Value = "Yes"
                                ElseIf TrustedDomain.TrustDirection = TrustDirection.Inbound Then
                                    recd.Fields("Trusted").Value = "No"
                                    recd.Fields("Trusting").Value = "Yes"
                                ElseIf TrustedDomain.TrustDirection = TrustDirection.Outbound Then
                                    recd.Fields("Trusted").Value = "Yes"
                                    recd.Fields("Trusting").Value = "No"
                                End If

                                recd.Update()
                                intCurrentApp_No = intCurrentApp_No + 1
                                objProcessingDlg.SetProgress(totalTrustedDomainsCount, intCurrentApp_No)

                            Else
                                WriteToLog(Err.Number, Err.Description, "Domains", "CollectTrustDetails-CollectionCancelled by User")
                                ' Jumping to L1 skips the remaining trusts but still runs the
                                ' recordset close.
                                GoTo L1
                            End If
                        Next
                    Else
                        WriteToLog(0, "Trusted domain count: " & totalTrustedDomainsCount, "Domains", "CollectTrustDetails")
                    End If

' Both the normal end of the loop and a cancel arrive here, and the recordset is closed with the
' helper that matches the backend.
L1:
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(recd, True)
                    Else
                        CloseRecordsetEx(recd)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(con)
                Else
                    CloseDBConnectionEx(con)
                End If

            End If
        Catch ex As Exception
            ' The error record goes to the report database under the domain and tab name, so the
            ' report shows why trust data is missing.
            SetErrorInfo(mstrReportDBName, mstrDomainName, mstrTabName, "Trusted domain information", Err.Number, Err.Description, "Domains", "CollectTrustDetails", "Domains", TimeStamp)
            WriteToLog(Err.Number, Err.Description, "Domains", "CollectTrustDetails")
        Finally
            ' Only references are cleared here; connection and recordset closing happens inside
            ' the Try.
            intCurrentApp_No = 0
            totalTrustedDomainsCount = 0
            trustcoll = Nothing
            selectedDomain = Nothing
            context = Nothing
            con = Nothing
            recd = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Raised by the dialog when the user cancels. The flag it sets stops the host loops at their
    ''' next iteration test.
    ''' </summary>
    Private Sub ReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Chooses the host table from the scan option, opens an empty tblApplicationSummary recordset
    ''' on one connection and the host rows read-only on a second, and then handles each host in
    ''' turn. For each host it pings, optionally opens a session, probes the registry and reads one
    ''' or both registry views through GetInstalledApplicationsEx, which writes the rows through its
    ''' own connection. Hosts that fail the ping or probe get an error record, and the progress bar
    ''' advances for every host.
    ''' </summary>
    Public Sub GetInstalledApplications(ByVal iScanoption As Long, ByVal strDatabaseName As String)
        '  This collects installed application information. The data collected is stored in the  
        '  table tblApplicationSummary in the database specified by the strDatabaseName parameter.
        On Error Resume Next
        Dim blnBlankHostFound As Boolean
        Dim curStatus As ConMGRConnectionStatusEnum
        Dim intCurrentApps As Integer
        Dim intTotalNumberOfProfileHosts As Integer
        Dim con1 As Object
        Dim con As Object = Nothing
        con1 = Nothing
        Dim tempconnsrc As Object
        Dim recs As Object
        Dim rs As Object = Nothing
        recs = Nothing
        Dim ostypebit As String
        Dim blnProcessComputerRowset, blnProcessConnection, blnProcessStoreRowset, blnProcessHostRowset As Boolean
        Dim strWhereClause As String
        Dim strDomainNm As String
        Dim strComputerDBName As String
        Dim strComputerTablename As String = ""
        Dim strHostNm As String
        Dim strCurrQuery As String
        Dim varTemp As Object = Nothing
        tempconnsrc = Nothing
        ostypebit = String.Empty
        blnProcessComputerRowset = False
        blnProcessConnection = False
        blnProcessStoreRowset = False
        blnProcessHostRowset = False
        curStatus = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected

        mBackGroundWorker.WorkerReportsProgress = True
        mBackGroundWorker.WorkerSupportsCancellation = True

        ' Every scan option filters hosts by domain; option 2 adds the profile name below.
        strWhereClause = "DomainName = " & Quotes(mstrDomainName)

        ' Option 0 builds the host list now (tblServers, or tblADServers for a scheduled run with
        ' EnumMode 1). Option 1 reads a stored domain summary host list, and option 2 reads the
        ' profile's computer list. The table names get the Domains prefix from
        ' GetSQLTablesPrefixName.
        If iScanoption = 0 Then
            If objProcessingDlg.IsScheduleMode Then
                If Me.EnumMode = 0 Then
                    GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, kn, TimeStamp, Me.DC, Me.Servers, Me.Computers)
                    strComputerDBName = strDatabaseName
                    strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblServers"
                ElseIf Me.EnumMode = 1 Then
                    ' Scheduled AD enumeration first loads the saved connection details from
                    ' Settings\ConnectionDetails.xml under the configured data folder, then writes
                    ' the domain's computers into the prefixed tblADServers table.
                    SELLETOCommon.mGlob.ReadExistingConnection(IO.Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                    ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp), Me.DC, Me.Servers, Me.Computers)

                    strComputerDBName = strDatabaseName
                    strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblADServers"
                End If
            Else
                GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, kn, TimeStamp, Me.DC, Me.Servers, Me.Computers)
                strComputerDBName = strDatabaseName
                strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblServers"
            End If

        ElseIf iScanoption = 1 Then
            strComputerDBName = strDatabaseName
            strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanoption = 2 Then
            strComputerDBName = strDatabaseName
            strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblProfileComputerList"
            ' Only scan option 2 narrows the rows further, to the profile named in Collectdata.
            strWhereClause = strWhereClause & " AND [Profile Name] = " & Quotes(_scanProfileName)

        End If
        strCurrQuery = "SELECT * from " & strComputerTablename & " WHERE " & strWhereClause

        blnBlankHostFound = True
        ' The count filters by domain only, while the query for option 2 also filters by profile,
        ' so for that option the progress maximum can be larger than the number of rows walked.
        intTotalNumberOfProfileHosts = GetRecordCount(strComputerTablename, strDatabaseName, mstrTabName, "DomainName= " & Quotes(mstrDomainName))
        objProcessingDlg.SetMaxProgressBarValue(intTotalNumberOfProfileHosts)

        Dim lngLastUsedSeconds As Long
        Dim strwalk As String
        Dim intRmtRegErrorNo As Integer

        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        ' Shows zero progress against the total before any host is touched.
        objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)

        If ADConnectionManager.BackEndDatabase = 0 Then
            blnProcessComputerRowset = SELLETOCommon.mGlob.OpenConnection(con1, strDatabaseName)
        Else
            blnProcessComputerRowset = SELLETOCommon.mGlob.OpenDBConnectionEx(con1, strDatabaseName)
        End If

        If blnProcessComputerRowset = True Then

            'synchronize recordset.
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The write recordset uses the 1=2 query so it opens empty; its successful opening
                ' is what lets the host walk go ahead.
                blnProcessStoreRowset = SELLETOCommon.mGlob.OpenRecordSet(recs, "SELECT * FROM tblApplicationSummary WHERE 1=2", con1, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnProcessStoreRowset = SELLETOCommon.mGlob.OpenRecordsetEx(con1, recs, "SELECT * FROM [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblApplicationSummary] WHERE 1=2")
            End If
            If blnProcessStoreRowset = True Then

                'create another connection to enable nested recordset.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnProcessConnection = SELLETOCommon.mGlob.OpenConnection(con, strDatabaseName)
                Else
                    blnProcessConnection = SELLETOCommon.mGlob.OpenDBConnectionEx(con, strDatabaseName)
                End If

                If blnProcessConnection Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnProcessHostRowset = SELLETOCommon.mGlob.OpenRecordSet(rs, strCurrQuery, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                    Else
                        blnProcessHostRowset = SELLETOCommon.mGlob.OpenRecordsetEx(con, rs, strCurrQuery)
                    End If

                    If blnProcessHostRowset Then
                        ' The cancel button is enabled only once the host rows are open.
                        objProcessingDlg.EnableCancelButton(True)

                        'make sure tblServer List Exists and is not empty---------
                        If rs.EOF Then
                            Call SELLETOCommon.mGlob.WriteToLog(0, "Server list is empty", "Domains", "GetSummaryInfo")
                        End If

                        ' The loop ends at the end of the host rows or as soon as the cancel flag
                        ' is set, whether by the dialog event or by GetInstalledApplicationsEx
                        ' polling the dialog.
                        Do While Not mblnReportCollectionCanceled And Not rs.EOF

                            ' Pumps pending window messages only when input is waiting, which
                            ' keeps the dialog responsive when this runs on the UI thread in
                            ' schedule mode.
                            If GetInputState() Then System.Windows.Forms.Application.DoEvents()

                            ' The host and domain are read from the "Host Name" and "DomainName"
                            ' columns, which every host table chosen above must provide.
                            strHostNm = rs.fields("Host Name").value
                            strDomainNm = rs.fields("DomainName").value

                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostNm))

                            lngLastUsedSeconds = 0
                            ' lngLastUsedSeconds is reset for each host, and whatever
                            ' IsHostPinging leaves in it is recorded as the error number when the
                            ' ping fails.
                            If IsHostPinging(strHostNm, lngLastUsedSeconds) Then
                                strwalk = INSTALLED_APPLICATION_REGISTRY_KEY
                                intRmtRegErrorNo = 0

                                ' A session is opened only when both credentials are present; any
                                ' error number it reports blocks the registry read below.
                                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                                    EstablishSession(strHostNm, mstrUserName, mstrPassword, intRmtRegErrorNo, 0)
                                End If

                                ' The read goes ahead only if the session step left no error and
                                ' the Uninstall key can be opened remotely; otherwise one "No
                                ' Access to the Remote Registry" record is written for the host.
                                If intRmtRegErrorNo = 0 And IsRegistryAccessAllowed(strHostNm, strwalk, 0) Then
                                    ostypebit = GetOSInstallBit(strHostNm)
                                    ' An "x86" result, compared case-insensitively, reads only the
                                    ' 32-bit view. Any other result, including an empty one, reads
                                    ' the 32-bit view and then the 64-bit view, each pass
                                    ' appending its own rows.
                                    If String.Compare(ostypebit, "x86", True) = 0 Then
                                        GetInstalledApplicationsEx(strHostNm, strDatabaseName, SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblApplicationSummary", False, RegistryView.Registry32)
                                    Else
                                        GetInstalledApplicationsEx(strHostNm, strDatabaseName, SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblApplicationSummary", False, RegistryView.Registry32)
                                        GetInstalledApplicationsEx(strHostNm, strDatabaseName, SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblApplicationSummary", False, RegistryView.Registry64)
                                    End If

                                Else
                                    SetErrorInfo(strDatabaseName, strHostNm, mstrTabName, mstrTabName, intRmtRegErrorNo, "No Access to the Remote Registry", "Domains", "GetInstalledApplications", kn, TimeStamp)
                                End If

                                ' Called for every host that answered the ping, including hosts
                                ' for which no session was opened.
                                RemoveSession(strHostNm, intRmtRegErrorNo)

                            Else
                                'record individual errors
                                SetErrorInfo(strDatabaseName, strHostNm, mstrTabName, mstrTabName, lngLastUsedSeconds, "Unable to Bind to computer", "Domains", "GetInstalledApplications", kn, TimeStamp)

                            End If
                            ' Progress advances for every host, whether it was read, refused or
                            ' unreachable.
                            intCurrentApps = intCurrentApps + 1
                            objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)

                            rs.MoveNext()

                        Loop
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(rs, True)
                        Else
                            CloseRecordsetEx(rs)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(con)
                    Else
                        CloseDBConnectionEx(con)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(recs, True)
                Else
                    CloseRecordsetEx(recs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(con1)
            Else
                CloseDBConnectionEx(con1)
            End If
        End If

        ' These closes repeat the nested ones for any object still referenced, covering paths
        ' where an earlier failure skipped them; under On Error Resume Next an error from closing
        ' an object that is already closed does not stop the method.
        If Not recs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(recs, True)
            Else
                CloseRecordsetEx(recs)
            End If
        End If

        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not con1 Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(con1)
            Else
                CloseDBConnectionEx(con1)
            End If
        End If

        If Not con Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(con)
            Else
                CloseDBConnectionEx(con)
            End If
        End If

        If Not IsNothing(varTemp) Then
            varTemp = Nothing
        End If
        tempconnsrc = Nothing

    End Sub

    ''' <summary>
    ''' Reads every uninstall entry on strComputerName in the given registry view and appends one
    ''' row per entry that has a DisplayName. The recordset is opened over this host's existing
    ''' rows, filtered by [Host Name] when noFilterByHostName is False and by [Server Name]
    ''' otherwise, and new rows are added to it. The cancel flag is copied from the dialog before
    ''' each entry, and any exception is logged with the open connection and recordset closed in
    ''' Finally.
    ''' </summary>
    Private Sub GetInstalledApplicationsEx(ByVal strComputerName As String, ByVal strDatabaseName As String, ByVal strResultTableName As String, ByVal noFilterByHostName As Boolean, ByVal view As RegistryView)
        Dim strinstalledAppName, path As String
        Dim bOK As Boolean
        Dim iCount As Integer
        Dim intdat, strProgramPath As String
        Dim lstIPAddress As List(Of String)
        Dim regSubKey, appPathSubKey1 As Microsoft.Win32.RegistryKey
        Dim lngTotalTimeUsedSeconds As Long
        Dim con As Object = Nothing
        Dim rs As Object = Nothing
        Dim strcomments, strReadme As String
        Dim blnRsOpened As Boolean
        Dim strIPAddresses As String
        Dim strSQL As String = String.Empty
        regSubKey = Nothing
        appPathSubKey1 = Nothing
        Dim regProgramKey As Microsoft.Win32.RegistryKey = Nothing
        strcomments = String.Empty
        strinstalledAppName = String.Empty
        Dim strVersion As String = String.Empty
        strProgramPath = String.Empty
        intdat = String.Empty
        strReadme = String.Empty
        lngTotalTimeUsedSeconds = 0
        path = String.Empty
        bOK = False
        blnRsOpened = False
        lstIPAddress = New List(Of String)
        strIPAddresses = String.Empty
        Dim SubkeyNames() As String

        ' Collects installed application information. The data collected is stored in the
        '  table specified by the strResultTableName parameter.

        Try
            ' If the Uninstall key is missing, OpenSubKey returns Nothing and the next line
            ' throws, so the host ends in the Catch with nothing written.
            regSubKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, strComputerName, view).OpenSubKey(INSTALLED_APPLICATION_REGISTRY_KEY, False)
            ' Subkey names are read once here and indexed by position in the loop below.
            SubkeyNames = regSubKey.GetSubKeyNames()

            If ADConnectionManager.BackEndDatabase = 0 Then
                bOK = SELLETOCommon.mGlob.OpenConnection(con, strDatabaseName)
            Else
                bOK = SELLETOCommon.mGlob.OpenDBConnectionEx(con, strDatabaseName)
            End If
            If bOK Then
                If noFilterByHostName = False Then
                    ' The filter column only decides which existing rows the recordset loads;
                    ' every appended row sets "Host Name" itself.
                    strSQL = "Select * from [" & strResultTableName & "] where [Host Name]=" & Quotes(strComputerName)
                Else
                    strSQL = "Select * from [" & strResultTableName & "] where [Server Name]=" & Quotes(strComputerName)
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnRsOpened = SELLETOCommon.mGlob.OpenRecordSet(rs, strSQL, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnRsOpened = SELLETOCommon.mGlob.OpenRecordsetEx(con, rs, strSQL)
                End If

                If blnRsOpened Then
                    ' Addresses are resolved once per host and joined with commas, so addresses A
                    ' and B become "A,B" on every row for this host; a failed lookup leaves the
                    ' column empty.
                    lstIPAddress = GetIPAddress(strComputerName)
                    If Not lstIPAddress Is Nothing And lstIPAddress.Count > 0 Then
                        For Each strIP As String In lstIPAddress
                            strIPAddresses = strIPAddresses & strIP & ","
                        Next
                        strIPAddresses = strIPAddresses.TrimEnd(","c)
                    End If

                    ' Walks positions 0 to SubKeyCount-1 and looks each name up in SubkeyNames
                    ' captured above.
                    For iCount = 0 To regSubKey.SubKeyCount - 1
                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                        If mblnReportCollectionCanceled Then Exit For

                        ' The remote base key is reopened for each entry before opening the
                        ' entry's subkey read-only.
                        regProgramKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, strComputerName, view).OpenSubKey(INSTALLED_APPLICATION_REGISTRY_KEY & "\" & SubkeyNames(iCount), False)
                        strcomments = String.Empty
                        strVersion = String.Empty
                        strProgramPath = String.Empty
                        intdat = String.Empty
                        strReadme = String.Empty
                        lngTotalTimeUsedSeconds = 0
                        ' A missing DisplayName comes back as Nothing, which VB string comparison
                        ' treats as equal to String.Empty, so entries without one are skipped.
                        strinstalledAppName = regProgramKey.GetValue("DisplayName")

                        If strinstalledAppName <> String.Empty Then
                            strVersion = regProgramKey.GetValue("DisplayVersion")
                            strProgramPath = regProgramKey.GetValue("InstallLocation")

                            ' With no InstallLocation, the path comes from the App Paths default
                            ' value for the program's executable. The executable name is
                            ' ApplicationName plus ".exe", or the text after the last backslash of
                            ' DisplayIcon.
                            If String.IsNullOrEmpty(strProgramPath) Then
                                path = regProgramKey.GetValue("DisplayIcon")
                                If Not String.IsNullOrWhiteSpace(path) Then
                                    Dim appname As String = String.Empty
                                    appname = regProgramKey.GetValue("ApplicationName")
                                    If Not String.IsNullOrWhiteSpace(appname) Then
                                        appname = appname + ".exe"
                                    Else
                                        ' For example, a DisplayIcon ending in "\tool.exe" with no
                                        ' ApplicationName leads to the App Paths subkey
                                        ' "tool.exe".
                                        appname = path.Substring(path.LastIndexOf("\") + 1)
                                    End If
                                    Dim appPathSubKey As String = String.Empty
                                    appPathSubKey = "SOFTWARE\MICROSOFT\WINDOWS\CURRENTVERSION\App Paths\" + appname

                                    appPathSubKey1 = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, strComputerName, view).OpenSubKey(appPathSubKey, False)

                                    If appPathSubKey1 IsNot Nothing Then
                                        ' An empty name reads the key's default value; if the App
                                        ' Paths key is absent, the path stays as it was.
                                        strProgramPath = appPathSubKey1.GetValue("")
                                    End If
                                End If

                            End If
                            strcomments = regProgramKey.GetValue("Publisher")
                            strReadme = regProgramKey.GetValue("Readme")
                            strVersion = regProgramKey.GetValue("DisplayVersion")

                            ' A missing EstimatedSize converts to 0, and a 0 leaves the "Size
                            ' (KB)" column unset on the row.
                            lngTotalTimeUsedSeconds = regProgramKey.GetValue("EstimatedSize")
                            intdat = regProgramKey.GetValue("InstallDate")

                            ' InstallDate is expected as eight digits, year then month then day.
                            ' If it does not parse, ConvertRegistryDate leaves the empty string it
                            ' was given, and the fallback below applies.
                            If Not String.IsNullOrWhiteSpace(intdat) Then
                                Dim ConvertRegDate As String = String.Empty
                                ConvertRegistryDate(intdat, ConvertRegDate)
                                intdat = ConvertRegDate
                            End If

                            rs.Addnew()

                            rs.Fields("DomainName").Value = mstrDomainName
                            rs.Fields("Host Name").Value = strComputerName
                            rs.Fields("Application Name").Value = strinstalledAppName
                            rs.Fields("Version").Value = strVersion
                            rs.Fields("Path").Value = strProgramPath
                            rs.Fields("Publisher").Value = strcomments
                            rs.Fields("Readme").Value = strReadme
                            rs.Fields("IP Address").Value = strIPAddresses
                            If lngTotalTimeUsedSeconds <> 0 Then rs.Fields("Size (KB)").Value = lngTotalTimeUsedSeconds

                            If String.IsNullOrEmpty(intdat) Then
                                ' Without a usable InstallDate, the date comes from
                                ' GetInstallDate, which passes iCount and this entry key's handle
                                ' to RegEnumKeyEx and formats the last-write time it returns.
                                intdat = GetInstallDate(iCount, regProgramKey.Handle)
                            End If
                            rs.Fields("Installed Date").Value = intdat

                            rs.Update()
                            ' A non-zero Err.Number after Update cancels the pending row and logs
                            ' it, so one bad entry does not block the rest.
                            If Err.Number <> 0 Then
                                rs.CancelUpdate()
                                WriteToLog(Err.Number, Err.Description, "Domains", "GetRegistryInstallDetails")
                            End If

                        End If

                    Next
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(con)
                Else
                    CloseDBConnectionEx(con)
                End If
            End If

        Catch ex As Exception
            ' The Catch ends the whole host, so entries after the one that failed are not read.
            WriteToLog(Err.Number, Err.Description, "Domains", "StoreApplicationInstallDetails")
        Finally
            If Not con Is Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(con)
                Else
                    CloseDBConnectionEx(con)
                End If
            End If

            If Not rs Is Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Always uses the OpenConnection/OpenRecordSet helpers and the unprefixed tblServers table,
    ''' whatever the backend setting. For each listed host whose Uninstall key can be opened, it
    ''' calls GetInstalledApplicationsEx with the default view and the [Server Name] filter. Hosts
    ''' with a failed probe are passed over without an error record.
    ''' </summary>
    Public Sub StoreBuiltinInstalledAppsDetails(ByVal StrDomainName As String, ByVal strDatabaseName As String, ByVal strResultTableName As String)
        'This segment of code is used to collect the software details for server list based domain report
        Dim con As Object = Nothing
        Dim rs As Object = Nothing
        Dim strCurrQuery As String = String.Empty
        Dim strHostNm As String = String.Empty
        Dim strwalk As String
        Try
            If SELLETOCommon.mGlob.OpenConnection(con, strDatabaseName) Then
                ' Only the rows for the given domain are walked.
                strCurrQuery = "Select * from [tblServers] where DomainName=" & Quotes(StrDomainName)
                If (SELLETOCommon.mGlob.OpenRecordSet(rs, strCurrQuery, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)) Then

                    Do While Not rs.eof
                        strHostNm = rs.Fields("Host Name").value
                        ' Hosts with no name are skipped without a log entry.
                        If Not strHostNm Is Nothing Then
                            strwalk = INSTALLED_APPLICATION_REGISTRY_KEY
                            If IsRegistryAccessAllowed(strHostNm, strwalk, 0) Then
                                GetInstalledApplicationsEx(strHostNm, strDatabaseName, strResultTableName, True, RegistryView.Default)
                            End If
                        End If


                        rs.MoveNext()
                    Loop
                    CloseRecordset(rs, True)
                End If

                CloseConnection(con)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "Storebyuiltininstalledappsdetails")
        Finally
            If Not con Is Nothing Then
                CloseConnection(con)
            End If
            If Not rs Is Nothing Then
                CloseRecordset(rs, True)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Updates rows already in strTableName for this host instead of adding new ones. It reads the
    ''' Wow6432Node Uninstall key in the default view and, for each table row, scans every uninstall
    ''' entry. When an entry's DisplayName equals the row's application name, it writes Publisher,
    ''' Readme and Size. The work is rows times entries, with each entry reopened remotely every
    ''' time.
    ''' </summary>
    Private Sub StoreInstalledAppsDetailsX64(ByVal strComputerName As String, ByVal strDatabasename As String, ByVal strTableName As String, ByVal noFilterByHostName As Boolean)
        Dim iCount As Integer
        Dim regSubKey As Microsoft.Win32.RegistryKey
        Dim lngTotalTimeUsedSeconds As Long
        Dim con As Object = Nothing
        Dim rs As Object = Nothing
        Dim strinstalledAppName, strAppSize, strinstalledAppPath, strcomments, strProgramPath As String
        Dim strSQL As String = String.Empty
        strcomments = String.Empty
        strinstalledAppName = String.Empty
        Dim strVersion As String = String.Empty
        strinstalledAppPath = String.Empty
        strAppSize = String.Empty
        strProgramPath = String.Empty
        lngTotalTimeUsedSeconds = 0
        Dim regProgramKey As Microsoft.Win32.RegistryKey
        Dim SubkeyNames() As String
        Dim strApplicationName As String

        ' Collects installed application information. The data collected is stored in the
        '  table specified by the strTableName parameter.

        Try
            WriteToLog(Err.Number, "Inside x64 function", "Test", "GetInstalled applications-5")
            ' No RegistryView is passed here, so the remote key opens in the default view, and the
            ' Wow6432Node path is named explicitly.
            regSubKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, strComputerName).OpenSubKey("SOFTWARE\Wow6432Node\MICROSOFT\WINDOWS\CURRENTVERSION\UNINSTALL", False)
            WriteToLog(Err.Number, "Inside x64 function", regSubKey.Name, "GetInstalled applications-5")
            SubkeyNames = regSubKey.GetSubKeyNames()

            If SELLETOCommon.mGlob.OpenConnection(con, strDatabasename) Then

                If noFilterByHostName = False Then
                    strSQL = "Select * from [" & strTableName & "] where [Host Name]=" & Quotes(strComputerName)
                Else
                    strSQL = "Select * from [" & strTableName & "] where [Server Name]=" & Quotes(strComputerName)

                End If

                If SELLETOCommon.mGlob.OpenRecordSet(rs, strSQL, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                    WriteToLog(Err.Number, "After Record set open", "Test", "GetInstalled applications-4")
                    Do While Not rs.eof
                        For iCount = 0 To regSubKey.SubKeyCount - 1

                            WriteToLog(Err.Number, "Inside Index count", "Test", "GetInstalled applications-5")
                            regProgramKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, strComputerName).OpenSubKey("SOFTWARE\Wow6432Node\MICROSOFT\WINDOWS\CURRENTVERSION\UNINSTALL\" & SubkeyNames(iCount), False)
                            strcomments = String.Empty
                            strVersion = String.Empty
                            strinstalledAppPath = String.Empty
                            strAppSize = String.Empty
                            strProgramPath = String.Empty
                            lngTotalTimeUsedSeconds = 0
                            strinstalledAppName = regProgramKey.GetValue("DisplayName")

                            strApplicationName = String.Empty

                            ' The application-name column is "Application Name" when filtering by
                            ' host and "ApplicationName" when filtering by server, so strTableName
                            ' must have the matching column.
                            If noFilterByHostName = False Then
                                strApplicationName = rs.fields("Application Name").value
                            Else
                                strApplicationName = rs.fields("ApplicationName").value
                            End If

                            ' The row's values change only when the entry's DisplayName equals the
                            ' row's application name exactly; Readme is held in strProgramPath
                            ' before it is stored.
                            If strinstalledAppName <> "" AndAlso strApplicationName = strinstalledAppName Then
                                strcomments = regProgramKey.GetValue("Publisher")
                                rs.fields("Publisher").value = strcomments
                                strProgramPath = regProgramKey.GetValue("Readme")
                                rs.fields("Readme").value = strProgramPath

                                lngTotalTimeUsedSeconds = regProgramKey.GetValue("EstimatedSize")
                                ' A zero or missing EstimatedSize stores the text "Unknown" in the
                                ' size column instead of a number.
                                If lngTotalTimeUsedSeconds <> 0 Then
                                    rs.fields("Size (KB)").value = lngTotalTimeUsedSeconds
                                Else
                                    rs.fields("Size (KB)").value = "Unknown"
                                End If

                                WriteToLog(Err.Number, "Before update recordset", "Test", "GetInstalled applications-4")

                                rs.Update()
                                If Err.Number <> 0 Then
                                    rs.CancelUpdate()
                                    WriteToLog(Err.Number, Err.Description, "Domains", "GetRegistryInstallDetailsX64")
                                End If

                            End If

                        Next
                        rs.Movenext()
                    Loop
                    CloseRecordset(rs, True)
                End If
                CloseConnection(con)
            End If
        Catch ex As Exception

            WriteToLog(Err.Number, Err.Description, "Domains", "StoreApplicationInstallDetails")
        Finally
            If Not con Is Nothing Then
                CloseConnection(con)
            End If
            If Not rs Is Nothing Then
                CloseRecordset(rs, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uses only the OpenConnection/OpenRecordSet helpers and unprefixed table names, and reads the
    ''' domain from a "Domain Name" column. For each host that IsHostAvailable accepts, it replaces
    ''' the shared user name and password with those from objConnMGR for that host's domain, then
    ''' reads the Uninstall key in the default view. The cancel button stays disabled for the whole
    ''' run, so only the shared flag can stop the loop.
    ''' </summary>
    Public Sub GetInstalledApplications_orginal(ByVal iScanoption As Long, ByVal strDatabaseName As String)
        '  This collects installed application information. The data collected is stored in the  
        '  table tblApplicationSummary in the database specified by the strDatabaseName parameter.
        On Error Resume Next
        Dim intCurrentApps As Integer
        Dim strWhereClause As String
        Dim blnBlankHostFound As Boolean
        Dim varTemp As Object = Nothing
        Dim rs As Object = Nothing
        Dim recs As Object = Nothing
        Dim intTotalNumberOfProfileHosts As Integer
        Dim blnRmtRegAvailable As Boolean
        Dim intRmtRegErrorNo As Integer
        Dim con As Object = Nothing
        Dim con1 As Object = Nothing
        Dim strComputerDBName As String
        Dim strComputerTablename As String = ""
        Dim tempconnsrc As Object = Nothing
        Dim strCurrQuery As String
        Dim strHostNm As String
        Dim strwalk As String
        Dim strDomainNm As String

        Dim curStatus As ConMGRConnectionStatusEnum = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected

        strWhereClause = "DomainName = " & Quotes(mstrDomainName)

        If iScanoption = 0 Then
            ' Option 0 fills the host table through GetComputersInDomain rather than
            ' GetSelectedComputerinDomains, so the DC, Servers and Computers flags play no part
            ' here.
            GetComputersInDomain(mstrDomainName, strDatabaseName, mstrTabName, TimeStamp)
            strComputerDBName = strDatabaseName
            strComputerTablename = "tblServers"
        ElseIf iScanoption = 1 Then
            strComputerDBName = strDatabaseName
            strComputerTablename = "tblDomainSummaryHostsList"
        ElseIf iScanoption = 2 Then
            strComputerDBName = strDatabaseName
            strComputerTablename = "tblProfileComputerList"
            strWhereClause = strWhereClause & " AND [Profile Name] = " & Quotes(_scanProfileName)

        End If
        strCurrQuery = "SELECT * from " & strComputerTablename & " WHERE " & strWhereClause

        blnBlankHostFound = True

        intTotalNumberOfProfileHosts = GetRecordCount(strComputerTablename, strDatabaseName, mstrTabName, "DomainName = " & Quotes(mstrDomainName))
        objProcessingDlg.SetMaxProgressBarValue(intTotalNumberOfProfileHosts)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)
        ' Cancelling is disabled before the loop and never enabled in this method.
        objProcessingDlg.EnableCancelButton(False)

        If SELLETOCommon.mGlob.OpenConnection(con1, strDatabaseName) Then

            'synchronize recordset.
            If SELLETOCommon.mGlob.OpenRecordSet(recs, "SELECT * FROM tblApplicationSummary WHERE 1=2", con1, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then

                'create another connection to enable nested recordset.
                If SELLETOCommon.mGlob.OpenConnection(con, strDatabaseName) Then
                    'second recordset.
                    If SELLETOCommon.mGlob.OpenRecordSet(rs, strCurrQuery, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then

                        Do While Not mblnReportCollectionCanceled And Not rs.EOF

                            If GetInputState() Then System.Windows.Forms.Application.DoEvents()
                            strHostNm = rs.fields("Host Name").value
                            strDomainNm = rs.fields("Domain Name").value


                            ' Availability is checked before credentials are looked up, so
                            ' unreachable hosts never query the connection manager.
                            blnRmtRegAvailable = IsHostAvailable(strHostNm, intRmtRegErrorNo, varTemp)


                            If blnRmtRegAvailable Then

                                ' The credentials fetched here overwrite mstrUserName and
                                ' mstrPassword, so every later host and every later collector on
                                ' this instance sees them.
                                If objConnMGR.GetConnectionObject(strDomainNm, tempconnsrc) Then 'getting connection object
                                    mstrUserName = tempconnsrc.GetInfo(ConMGRPropertyEnum.ConMGRPropertyUserName)
                                    mstrPassword = tempconnsrc.GetInfo(ConMGRPropertyEnum.ConMGRPropertyPassword)


                                    tempconnsrc = Nothing
                                End If

                            End If

                            If blnRmtRegAvailable Then


                                If Not IsNothing(varTemp) Then
                                    varTemp = Nothing
                                End If

                                strwalk = INSTALLED_APPLICATION_REGISTRY_KEY 'install Key

                                If IsRegistryAccessAllowed(strHostNm, strwalk, 0) Then
                                    GetInstalledApplicationsEx(strHostNm, strDatabaseName, "tblApplicationSummary", False, RegistryView.Default)
                                Else
                                    SetErrorInfo(strDatabaseName, strHostNm, mstrTabName, "RemoteregistryAcces-Domains", varTemp(0), varTemp(1), "Domains", "GetPrinterInfo", mstrTabName, TimeStamp)
                                    varTemp = Nothing
                                End If

                            End If
                            intCurrentApps = intCurrentApps + 1

                            objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)

                            rs.MoveNext()


                        Loop


                        CloseRecordset(rs, True)

                    End If
                    CloseConnection(con)

                End If

                CloseRecordset(recs, True)

            End If

            CloseConnection(con1)

        End If

        If Not recs Is Nothing Then
            CloseRecordset(recs, True)
        End If

        If Not rs Is Nothing Then
            CloseRecordset(rs, True)
        End If

        If Not con1 Is Nothing Then
            CloseConnection(con1)
        End If

        If Not con Is Nothing Then
            CloseConnection(con)
        End If

        If Not IsNothing(varTemp) Then
            varTemp = Nothing
        End If

        tempconnsrc = Nothing

    End Sub

    ''' <summary>
    ''' Writes two attribute rows per host into tblDomainSummary: the processor architecture from
    ''' StoreDomainSummaryArchitecture and the processor identifier from
    ''' StoreDomainSummaryIdentifier. The host list is chosen by scan option as in
    ''' GetInstalledApplications_orginal, the registry probe uses the Uninstall key path, and the
    ''' cancel flag is also checked after each host's progress update.
    ''' </summary>
    Public Sub GetDomainSummary22(ByVal iScanoption As Long, ByVal strDatabaseName As String)
        '  This collects the domain summary information. The data collected is stored in the  
        '  table tblDomainSummary in the database specified by the strDatabaseName parameter.

        On Error Resume Next
        Dim blnBlankHostFound As Boolean
        Dim intCurrentApps As Integer
        Dim intTotalNumberOfProfileHosts As Integer
        Dim con1 As Object
        Dim con As Object = Nothing
        con1 = Nothing
        Dim tempconnsrc As Object
        Dim recs As Object
        Dim rs As Object = Nothing
        recs = Nothing
        Dim strWhereClause As String
        Dim strDomainNm As String
        Dim strComputerDBName As String
        Dim strComputerTablename As String = ""
        Dim strHostNm As String
        Dim strCurrQuery As String
        Dim varTemp As Object = Nothing
        tempconnsrc = Nothing
        Dim regposKey As String

        Dim curStatus As ConMGRConnectionStatusEnum = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected

        strWhereClause = "DomainName = " & Quotes(mstrDomainName)

        If iScanoption = 0 Then
            GetComputersInDomain(mstrDomainName, strDatabaseName, mstrTabName, TimeStamp)
            strComputerDBName = strDatabaseName
            strComputerTablename = "tblServers"
        ElseIf iScanoption = 1 Then
            strComputerDBName = strDatabaseName
            strComputerTablename = "tblDomainSummaryHostsList"
        ElseIf iScanoption = 2 Then
            strComputerDBName = strDatabaseName
            strComputerTablename = "tblProfileComputerList"
            strWhereClause = strWhereClause & " AND [Profile Name] = " & Quotes(_scanProfileName)

        End If

        strCurrQuery = "SELECT * from " & strComputerTablename & " WHERE " & strWhereClause

        blnBlankHostFound = True

        intTotalNumberOfProfileHosts = GetRecordCount(strComputerTablename, strDatabaseName, mstrTabName, "DomainName = " & Quotes(mstrDomainName))

        objProcessingDlg.SetMaxProgressBarValue(intTotalNumberOfProfileHosts)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)
        objProcessingDlg.EnableCancelButton(False)

        If SELLETOCommon.mGlob.OpenConnection(con1, strDatabaseName) Then

            'synchronize recordset.

            If SELLETOCommon.mGlob.OpenRecordSet(recs, "SELECT * FROM [tblDomainSummary] WHERE 1=2", con1, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then


                'create another connection to enable nested recordset.
                If SELLETOCommon.mGlob.OpenConnection(con, strDatabaseName) Then

                    'second recordset.
                    If SELLETOCommon.mGlob.OpenRecordSet(rs, strCurrQuery, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then


                        ' Each host row needs "Host Name" and "Domain Name" columns.
                        Do While Not mblnReportCollectionCanceled And Not rs.EOF

                            If GetInputState() Then System.Windows.Forms.Application.DoEvents()

                            strHostNm = rs.fields("Host Name").value
                            strDomainNm = rs.fields("Domain Name").value

                            regposKey = INSTALLED_APPLICATION_REGISTRY_KEY

                            If IsRegistryAccessAllowed(strHostNm, regposKey, 0) Then
                                StoreDomainSummaryArchitecture(strDomainNm, strHostNm, strDatabaseName, "tblDomainSummary", False)

                                StoreDomainSummaryIdentifier(strDomainNm, strHostNm, strDatabaseName, "tblDomainSummary", False)

                            Else
                                SetErrorInfo(strDatabaseName, strHostNm, mstrTabName, "RemoteregistryAcces-Domains", varTemp(0), varTemp(1), "Domains", "GetPrinterInfo", mstrTabName, TimeStamp)
                                varTemp = Nothing
                            End If


                            intCurrentApps = intCurrentApps + 1
                            objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)

                            ' A cancel is logged and ends the loop before MoveNext.
                            If mblnReportCollectionCanceled = True Then
                                WriteToLog(Err.Number, Err.Description, "Domains", "GetDomainSummary22-CollectionCancelled by User")
                                Exit Do
                            End If
                            rs.MoveNext()


                        Loop

                        CloseRecordset(rs, True)


                    End If
                    CloseConnection(con)
                End If
                CloseRecordset(recs, True)

            End If
            CloseConnection(con1)
        End If

        If Not recs Is Nothing Then
            CloseRecordset(recs, True)
        End If

        If Not rs Is Nothing Then
            CloseRecordset(rs, True)
        End If

        If Not con1 Is Nothing Then
            CloseConnection(con1)
        End If

        If Not con Is Nothing Then
            CloseConnection(con)
        End If

        If Not IsNothing(varTemp) Then
            varTemp = Nothing
        End If

        tempconnsrc = Nothing
    End Sub

    ''' <summary>
    ''' Reads PROCESSOR_ARCHITECTURE from the remote Session Manager\Environment key and appends one
    ''' tblDomainSummary row. With an architecture value of x86 the Attribute becomes "System Type :
    ''' x86- based PC". The recordset is opened over the whole table, so every existing row is
    ''' loaded before the append. If the value is missing, ToString throws after AddNew and control
    ''' goes to the Catch without Update, and Finally closes the connection, recordset and key.
    ''' </summary>
    Private Sub StoreDomainSummaryArchitecture(ByVal DomainName As String, ByVal Host_Name As String, ByVal strDatabaseName As String, ByVal strTableName As String, ByVal noFilterByHostName As Boolean)
        Dim regkey As Microsoft.Win32.RegistryKey
        Dim con As Object = Nothing
        Dim rs As Object = Nothing
        Dim strUnistallKey As String
        Dim strSQL As String = String.Empty
        regkey = Nothing
        strUnistallKey = String.Empty
        Dim strArchitecutre As String
        Try

            ' Opened without a RegistryView argument, so the default view of the remote machine is
            ' read.
            regkey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Host_Name).OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Environment", False)

            If SELLETOCommon.mGlob.OpenConnection(con, strDatabaseName) Then

                ' The table name is fixed here; the strTableName argument does not change where
                ' the row goes.
                strSQL = "Select * from tblDomainSummary"

                If SELLETOCommon.mGlob.OpenRecordSet(rs, strSQL, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                    rs.Addnew()

                    rs.Fields("Domain Name").Value = DomainName
                    rs.Fields("Host Name").Value = Host_Name
                    strArchitecutre = "System Type :" & Space(1) & regkey.GetValue("PROCESSOR_ARCHITECTURE").ToString & "- based PC"
                    rs.Fields("Attribute").Value = strArchitecutre


                    rs.Update()
                    If Err.Number <> 0 Then
                        rs.CancelUpdate()
                        WriteToLog(Err.Number, Err.Description, "Domains", "StoreDomainSummaryArchitecture-Update Failed")
                    End If
                    CloseRecordset(rs, True)

                End If
                CloseConnection(con)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "StoreDomainSummaryArchitecture")

        Finally
            If Not con Is Nothing Then
                CloseConnection(con)
            End If
            If Not rs Is Nothing Then
                CloseRecordset(rs, True)
            End If
            If regkey IsNot Nothing Then
                regkey.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as StoreDomainSummaryArchitecture, but the Attribute is "Processor : " followed by
    ''' PROCESSOR_IDENTIFIER; a missing value throws in ToString and the row is not updated.
    ''' </summary>
    Private Sub StoreDomainSummaryIdentifier(ByVal DomainName As String, ByVal Host_Name As String, ByVal strDatabaseName As String, ByVal strTableName As String, ByVal noFilterByHostName As Boolean)
        Dim regkey As Microsoft.Win32.RegistryKey
        Dim con As Object = Nothing
        Dim rs As Object = Nothing
        Dim strArchitecutre As String
        Dim strSQL As String = String.Empty
        regkey = Nothing
        strArchitecutre = String.Empty
        Try

            regkey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Host_Name).OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Environment", False)

            If SELLETOCommon.mGlob.OpenConnection(con, strDatabaseName) Then

                strSQL = "Select * from tblDomainSummary"

                If SELLETOCommon.mGlob.OpenRecordSet(rs, strSQL, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                    rs.Addnew()

                    rs.Fields("Domain Name").Value = DomainName
                    rs.Fields("Host Name").Value = Host_Name
                    rs.Fields("Attribute").Value = "Processor :" & Space(1) & regkey.GetValue("PROCESSOR_IDENTIFIER").ToString

                    rs.Update()
                    If Err.Number <> 0 Then
                        rs.CancelUpdate()
                        WriteToLog(Err.Number, Err.Description, "Domains", "StoreDomainSummaryIdentifier-UpdateFailed")
                    End If
                    CloseRecordset(rs, True)

                End If
                CloseConnection(con)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "StoreDomainSummaryIdentifier")

        Finally
            If Not con Is Nothing Then
                CloseConnection(con)
            End If
            If Not rs Is Nothing Then
                CloseRecordset(rs, True)
            End If
            If regkey IsNot Nothing Then
                regkey.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Walks the same host lists as the summary collectors, probes the Environment key on each
    ''' host, and on success writes the architecture and identifier rows; refused hosts are only
    ''' logged, with code 5. Its Boolean result is not assigned anywhere in the body, so callers
    ''' receive False. Unlike the other collectors, the host count here uses the full where clause,
    ''' including the profile filter.
    ''' </summary>
    Private Function IsDbUpdated(ByVal iScanoption As Integer, ByVal strDatabaseName As String) As Boolean
        Dim curStatus As ConMGRConnectionStatusEnum
        Dim intCurrentApps, intTotalNumberOfProfileHosts As Integer
        Dim con, rs As Object
        Dim varTemp As Object = Nothing
        con = Nothing
        rs = Nothing
        Dim strWhereClause As String
        Dim strDomainNm As String
        Dim strComputerDBName As String = String.Empty
        Dim strComputerTablename As String = ""
        Dim strHostNm As String = String.Empty
        strDomainNm = String.Empty
        Dim blnBlankHostFound As Boolean = False
        Dim strCurrQuery As String = Nothing
        intTotalNumberOfProfileHosts = 0
        intCurrentApps = 0
        Dim strwalk As String
        Try
            curStatus = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected
            strWhereClause = "DomainName = " & Quotes(mstrDomainName)
            If iScanoption = 0 Then
                ' For scan option 0, EnumMode 0 enumerates the domain now into tblServers, and any
                ' other value reads the stored tblDomainSummaryHostsList instead.
                If Me.EnumMode = 0 Then
                    GetComputersInDomain(mstrDomainName, strDatabaseName, mstrTabName, TimeStamp)
                    strComputerDBName = strDatabaseName
                    strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblServers"
                Else
                    strComputerDBName = strDatabaseName
                    strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblDomainSummaryHostsList"
                End If
            ElseIf iScanoption = 1 Then
                strComputerDBName = strDatabaseName
                strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanoption = 2 Then
                strComputerDBName = strDatabaseName
                strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblProfileComputerList"
                strWhereClause = strWhereClause & " AND [Profile Name] = " & Quotes(_scanProfileName)
            End If
            strCurrQuery = "SELECT * from " & strComputerTablename & " WHERE " & strWhereClause
            blnBlankHostFound = True
            ' The count and the query share strWhereClause, so the progress maximum matches the
            ' rows walked.
            intTotalNumberOfProfileHosts = GetRecordCount(strComputerTablename, strDatabaseName, mstrTabName, strWhereClause)
            objProcessingDlg.SetMaxProgressBarValue(intTotalNumberOfProfileHosts)
            objProcessingDlg.SetReportDescription("Collecting" & Space(1) & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)
            objProcessingDlg.EnableCancelButton(False)

            If SELLETOCommon.mGlob.OpenConnection(con, strComputerDBName) Then
                If SELLETOCommon.mGlob.OpenRecordSet(rs, strCurrQuery, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                    Do While Not mblnReportCollectionCanceled And Not rs.EOF
                        If GetInputState() Then System.Windows.Forms.Application.DoEvents()

                        strHostNm = rs.Fields("Host Name").Value
                        strDomainNm = rs.Fields("Domain Name").Value

                        objProcessingDlg.EnableCancelButton(True)

                        ' The probe path is the same key the two store methods read.
                        strwalk = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"
                        If IsRegistryAccessAllowed(strHostNm, strwalk, 0) Then
                            ' Each store call opens its own connection, so the host recordset on
                            ' con stays untouched while rows are appended.
                            StoreDomainSummaryArchitecture(strDomainNm, strHostNm, strDatabaseName, " tblDomainSummary", False)
                            StoreDomainSummaryIdentifier(strDomainNm, strHostNm, strDatabaseName, " tblDomainSummary", False)
                        Else
                            SELLETOCommon.mGlob.WriteToLog(5, "No Access to the Remote Registry", "Domains", "GetSummaryInfo")
                        End If

                        intCurrentApps = intCurrentApps + 1
                        rs.MoveNext()
                        objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)
                    Loop
                    CloseRecordset(rs, True)
                End If
                CloseConnection(con)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "GetSummaryInfo")
        Finally
            If Not con Is Nothing Then
                CloseConnection(con)
                con = Nothing
            End If
            If Not rs Is Nothing Then
                CloseRecordset(rs, True)
                rs = Nothing
            End If
            varTemp = Nothing
        End Try
    End Function

    Private Sub DomainLevelSecuritySummaryPrepareReports(strDomainName As String, strHostName As String)
        Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "PrepareSummaryReports")
        End Try

    End Sub

    Private Sub EnumSelectedServersInDomain(strDomainName As String)
        Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "EnumSelectedServersInDomain")
        End Try
    End Sub

    ''' <summary>
    ''' Calls NetServerEnum at level 101 for mstrDomainName, then walks the returned buffer as an
    ''' array of SERVER_INFO_101 records. For each record with bit 2048 set in sv101_type it
    ''' advances a counter shown as dialog progress. The outcome is reduced to a status code, and
    ''' the buffer is released through NetApiBufferFree in the inner Finally.
    ''' </summary>
    Private Sub EnumServersInDomain(domainname As String)
        Dim entriesread As Integer
        Dim bufPtr As IntPtr
        Dim entriesleft As Integer
        Dim serverName As IntPtr
        Dim r As SERVER_INFO_101
        Dim found As Boolean
        Dim enumDepth, level, enumEntry As Integer
        Dim maxCriteria As Integer = -1
        level = 101
        Dim enumRetVal As Integer
        Dim status As Integer = 0
        Dim currentCriteria As Integer
        Dim currentItem, totalentries As Long
        Dim seenBefore As Boolean
        Dim intResult As Integer = 0
        enumDepth = 0
        currentCriteria = 0
        found = False
        seenBefore = False
        totalentries = 0
        currentItem = 0

        Try
            Try
                bufPtr = IntPtr.Zero
                ' The domain string is copied to unmanaged memory for the call and freed
                ' immediately afterwards.
                Dim ptrDomain As IntPtr = Marshal.StringToHGlobalAuto(mstrDomainName)
                enumRetVal = NetServerEnum(serverName, level, bufPtr, maxCriteria, entriesread, entriesleft, 2, ptrDomain, IntPtr.Zero)
                Marshal.FreeHGlobal(ptrDomain)
                ' A return of ERROR_NONE or 234 lets the entries read so far be processed; any
                ' other value is kept as the status and logged.
                If enumRetVal = ERROR_NONE OrElse enumRetVal = 234 Then

                    Try
                        Dim ptr As New IntPtr
                        ptr = bufPtr
                        totalentries = entriesread


                        objProcessingDlg.SetMaxProgressBarValue(totalentries)

                        For enumEntry = 0 To entriesread - 1
                            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
                            r = CType(Marshal.PtrToStructure(ptr, GetType(SERVER_INFO_101)), SERVER_INFO_101)
                            ' Only records with bit 2048 set move the progress bar; the others are
                            ' stepped over.
                            If (Not (r.sv101_type And 2048) = 0) Then
                                currentItem = currentItem + 1
                                objProcessingDlg.SetProgress(currentItem, totalentries)

                            End If
                            ' Steps to the next record by the managed size of SERVER_INFO_101, so
                            ' record k is read at bufPtr + k times that size; the arithmetic goes
                            ' through Long to handle 64-bit pointers.
                            ptr = CType(CType(ptr, Long) + Marshal.SizeOf(r), IntPtr)

                        Next

                        If (Not (IntPtr.Zero = ptr)) Then Utilities.NetApiBufferFree(ptr)

                    Catch ex As Exception
                        status = Err.Number

                    End Try
                Else

                    status = enumRetVal
                    WriteToLog(Err.Number, Err.Description, "Domains", "EnumServersInDomain")
                End If


            Catch ex As Exception
                status = Err.Number
            Finally
                If (Not (IntPtr.Zero = bufPtr)) Then
                    Utilities.NetApiBufferFree(bufPtr)
                End If
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "EnumServersInDomain")
        End Try

        If status = 0 Then
            intResult = 1
        Else
            intResult = 0
        End If


    End Sub

    ''' <summary>
    ''' Joins two 32-bit halves into one 64-bit value; masking the low half keeps its sign bit from
    ''' spreading. For example, lo = -1 and hi = 1 give 4294967296 Or 4294967295 = 8589934591.
    ''' </summary>
    Public Function MakeLong(ByVal lo As Int32, ByVal hi As Int32) As Long
        MakeLong = hi * 4294967296L Or lo And 4294967295L
    End Function

    ''' <summary>
    ''' Returns the last-write time, as a short date, of the subkey at position index beneath the
    ''' key behind handle. RegQueryInfoKeyA first supplies the longest subkey name length, which
    ''' becomes the buffer size for RegEnumKeyEx. The FILETIME it fills is then formatted by
    ''' SystemFileTimeToDate. Any exception is logged and an empty string is returned.
    ''' </summary>
    Public Function GetInstallDate(ByVal index As Integer, ByRef handle As Microsoft.Win32.SafeHandles.SafeRegistryHandle) As String
        Dim maxSubKeyLength As Integer
        Dim fileTime As FILETIME
        Dim ret As Integer
        Dim lastUpdate As String = String.Empty
        Dim res As Long
        Dim enumResult As Long
        Dim installDateString As String
        Dim result As String = String.Empty
        installDateString = String.Empty
        res = index
        Dim registryLastWriteTime As String
        Dim registryInstallDate As String = String.Empty
        registryLastWriteTime = String.Empty

        Try

            ' Only maxSubKeyLength and fileTime are taken from this call; the return code is kept
            ' in ret but not tested.
            ret = RegQueryInfoKeyA(CInt(handle.DangerousGetHandle()), Nothing, Nothing, Nothing, Nothing, maxSubKeyLength, Nothing, Nothing, Nothing, Nothing, Nothing, fileTime)

            Dim stringBuilder As New StringBuilder()

            enumResult = RegEnumKeyEx(handle.DangerousGetHandle(), res, stringBuilder, maxSubKeyLength, IntPtr.Zero, Nothing, Nothing, fileTime)

            ' The FILETIME filled by the enumeration call, or the one from the query if the
            ' enumeration left it unchanged, is what gets formatted.
            lastUpdate = SystemFileTimeToDate(fileTime)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "RegQueryInfoKey")
        Finally
        End Try

        Return lastUpdate
    End Function

    ''' <summary>
    ''' Formats a FILETIME as a short date. A zero FILETIME and the 1601 epoch year both come back
    ''' as an uninitialised string, which is Nothing. Otherwise DateTime.FromFileTime converts to
    ''' local time before formatting.
    ''' </summary>
    Private Function FileTimeToDate(ByRef fileTime As FILETIME) As String
        Dim result As String
        Dim dteTime As Date
        Dim fileTimeComTypes As System.Runtime.InteropServices.ComTypes.FILETIME
        Dim longFileTime As Long
        Dim ptrFileTime, ptrSystemTime As IntPtr
        Try
            ptrSystemTime = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(SYSTEMTIME)))
            ptrFileTime = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(System.Runtime.InteropServices.ComTypes.FILETIME)))

            fileTimeComTypes.dwHighDateTime = fileTime.dwHighDateTime
            fileTimeComTypes.dwLowDateTime = fileTime.dwLowDateTime

            ' MakeLong rebuilds the 64-bit tick count that FromFileTime expects from the two
            ' halves.
            longFileTime = MakeLong(fileTime.dwLowDateTime, fileTime.dwHighDateTime)
            If longFileTime = 0 Then
                dteTime = New Date(1601, 1, 1)
            Else
                dteTime = DateTime.FromFileTime(longFileTime).ToShortDateString
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "FileTimeToDate")
        End Try

        ' Year 1601 is treated as "no date", which covers the zero case above.
        If dteTime.Year = 1601 Then
            Return result
        Else
            Return dteTime.ToShortDateString()
        End If
    End Function

    ''' <summary>
    ''' Converts a FILETIME through the Win32 FileTimeToSystemTime call and formats the result as a
    ''' short date. The 1601 epoch, which a zero FILETIME converts to, returns Nothing. If the Date
    ''' constructor throws, dteTime keeps its default year-1 value, and that value's short date
    ''' string is returned.
    ''' </summary>
    Private Function SystemFileTimeToDate(ByRef fileTime As FILETIME) As String
        Dim result As String
        Dim strDate As String = Nothing
        Dim dteTime As Date
        Try
            Dim sysTime As SYSTEMTIME
            Dim blnConverted As Boolean = FileTimeToSystemTime(fileTime, sysTime)
            ' The SYSTEMTIME fields map one to one onto the Date constructor; wDayOfWeek is not
            ' needed.
            dteTime = New Date(sysTime.wYear, sysTime.wMonth, sysTime.wDay, sysTime.wHour, sysTime.wMinute, sysTime.wSecond, sysTime.wMilliseconds)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "FileTimeToDate")
        End Try

        If dteTime.Year = 1601 Then
            Return result
        Else
            Return dteTime.ToShortDateString()
        End If
    End Function

    ''' <summary>
    ''' Parses regDateStr strictly as yyyyMMdd in the invariant culture and writes the result back
    ''' as a short date in the current culture. On a FormatException it logs and leaves convDateStr
    ''' as the caller passed it. A null input raises a different exception type that this Catch does
    ''' not handle, which is why the caller checks for whitespace first.
    ''' </summary>
    Private Sub ConvertRegistryDate(ByVal regDateStr As String, ByRef convDateStr As String)

        Dim dateInputString As String
        Dim dateFormatString As String
        Dim Culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        dateInputString = regDateStr
        dateFormatString = "yyyyMMdd"

        Try
            Dim resultDate As Date = Date.ParseExact(dateInputString, _
                                               dateFormatString, _
                                               Culture)

            convDateStr = resultDate.ToShortDateString
        Catch FormatException As FormatException
            ' Only format failures are caught here; any other exception goes back to the caller.
            WriteToLog(Err.Number, Err.Description, "Domains", "ConvertRegistryDate")
        End Try
    End Sub

    Private Sub ReadDomainSummaryArchitecture(ByVal DomainName As String, Host_Name As String, ByVal strDatabaseName As String, ByVal strTableName As String, ByVal noFilterByHostName As Boolean)
        Dim regkey As Microsoft.Win32.RegistryKey
        Dim con As Object = Nothing
        Dim rs As Object = Nothing
        Dim strArchitecutre As String
        Dim strSQL As String = String.Empty
        regkey = Nothing
        strArchitecutre = String.Empty
        Try
            regkey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Host_Name).OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Environment", False)
            Dim strSystemType As String = "System Type :" & Space(1) & regkey.GetValue("PROCESSOR_ARCHITECTURE").ToString & "- based PC"
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "StoreDomainSummaryArchitecture")
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Walks the same host lists as GetInstalledApplications. For each host that answers a ping it
    ''' connects to WMI at \\host\root\cimv2 and writes attribute rows into the empty
    ''' tblDomainSummary recordset through StoreHostAttributeInDB. Those rows cover system type,
    ''' server type, each role, an OS line, the OS install date and the Windows directory, followed
    ''' by one row per DNS address. A per-host Try turns any failure into an error record and moves
    ''' on to the next host.
    ''' </summary>
    Public Sub GetSummaryInfo(ByVal iScanoption As Long, ByVal strDatabaseName As String)
        '  This collects the host summary information. The data collected is stored in the  
        '  table tblDomainSummary in the database specified by the strDatabaseName parameter.

        Dim intCurrentApps As Integer
        Dim strHostNm As String
        Dim blnProcessComputerRowset, blnProcessConnection As Boolean
        Dim curStatus As ConMGRConnectionStatusEnum
        Dim lstofip As List(Of String)
        Dim intTotalNumberOfProfileHosts As Integer
        Dim objInfoCollection As ManagementObjectCollection
        Dim objSearcher As ManagementObjectSearcher
        Dim con1 As Object
        Dim con As Object = Nothing
        con1 = Nothing
        Dim tempconnsrc, recs As Object
        Dim rs As Object = Nothing
        recs = Nothing
        Dim strWhereClause As String
        Dim objObjectQuery As ObjectQuery
        Dim blnProcessStoreRowset, blnProcessHostRowset As Boolean
        Dim objManagementScope As ManagementScope
        Dim strDomainNm As String
        Dim strComputerDBName As String
        Dim strComputerTablename As String = ""
        tempconnsrc = Nothing
        Dim strCurrQuery As String
        Dim lngLastUsedSeconds As Long
        blnProcessComputerRowset = False
        blnProcessConnection = False
        blnProcessStoreRowset = False
        blnProcessHostRowset = False
        objManagementScope = Nothing
        objObjectQuery = Nothing
        objSearcher = Nothing
        objInfoCollection = Nothing
        Try
            ' Worker flags are set only for interactive runs, which are the ones that run on a
            ' background worker.
            If objProcessingDlg.IsScheduleMode = False Then
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            curStatus = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected
            strWhereClause = "DomainName = " & Quotes(mstrDomainName)

            ' Host-table choice matches GetInstalledApplications: enumerate now for option 0,
            ' stored hosts list for 1, profile list filtered by profile name for 2.
            If iScanoption = 0 Then
                If objProcessingDlg.IsScheduleMode Then
                    If Me.EnumMode = 0 Then

                        GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, kn, TimeStamp, Me.DC, Me.Servers, Me.Computers)
                        strComputerDBName = strDatabaseName
                        strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblServers"
                    ElseIf Me.EnumMode = 1 Then
                        SELLETOCommon.mGlob.ReadExistingConnection(IO.Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                        ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp), Me.DC, Me.Servers, Me.Computers)

                        strComputerDBName = strDatabaseName
                        strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblADServers"
                    End If
                Else
                    GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, kn, TimeStamp, Me.DC, Me.Servers, Me.Computers)
                    strComputerDBName = strDatabaseName
                    strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblServers"

                End If

            ElseIf iScanoption = 1 Then
                strComputerDBName = strDatabaseName
                strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanoption = 2 Then
                strComputerDBName = strDatabaseName
                strComputerTablename = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblProfileComputerList"
                strWhereClause = strWhereClause & " AND [Profile Name] = " & Quotes(_scanProfileName)

            End If
            strCurrQuery = "SELECT * from " & strComputerTablename & " WHERE " & strWhereClause

            ' The count filters by domain only, so for scan option 2 the progress maximum can
            ' exceed the rows walked.
            intTotalNumberOfProfileHosts = GetRecordCount(strComputerTablename, strDatabaseName, mstrTabName, "DomainName= " & Quotes(mstrDomainName))
            objProcessingDlg.SetMaxProgressBarValue(intTotalNumberOfProfileHosts)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)
            ' Cancelling stays disabled until the first host is being processed.
            objProcessingDlg.EnableCancelButton(False)


            If ADConnectionManager.BackEndDatabase = 0 Then
                blnProcessComputerRowset = SELLETOCommon.mGlob.OpenConnection(con1, strDatabaseName)
            Else
                blnProcessComputerRowset = SELLETOCommon.mGlob.OpenDBConnectionEx(con1, strDatabaseName)
            End If

            If blnProcessComputerRowset = True Then

                'synchronize recordset.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnProcessStoreRowset = SELLETOCommon.mGlob.OpenRecordSet(recs, "SELECT * FROM tblDomainSummary WHERE 1=2", con1, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnProcessStoreRowset = SELLETOCommon.mGlob.OpenRecordsetEx(con1, recs, "SELECT * FROM [" & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Domains", TimeStamp) & "tblDomainSummary] WHERE 1=2")
                End If
                If blnProcessStoreRowset = True Then

                    'create another connection to enable nested recordset.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnProcessConnection = SELLETOCommon.mGlob.OpenConnection(con, strDatabaseName)
                    Else
                        blnProcessConnection = SELLETOCommon.mGlob.OpenDBConnectionEx(con, strDatabaseName)
                    End If

                    If blnProcessConnection = True Then

                        'second recordset.

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            blnProcessHostRowset = SELLETOCommon.mGlob.OpenRecordSet(rs, strCurrQuery, con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                        Else
                            blnProcessHostRowset = SELLETOCommon.mGlob.OpenRecordsetEx(con, rs, strCurrQuery)
                        End If

                        'make sure tblServer List Exists and is not empty---------
                        If blnProcessHostRowset = True Then

                            If rs.EOF Then
                                Call SELLETOCommon.mGlob.WriteToLog(0, "Server list is empty", "Domains", "GetSummaryInfo")
                            End If

                            Do While Not mblnReportCollectionCanceled And Not rs.EOF
                                ' The per-host Try keeps one unreachable or malformed host from
                                ' ending the whole report.
                                Try

                                    strHostNm = rs.Fields("Host Name").Value
                                    strDomainNm = rs.Fields("DomainName").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostNm))

                                    objProcessingDlg.EnableCancelButton(True)

                                    lngLastUsedSeconds = 0

                                    ' Hosts that do not answer get an "Unable to Bind to computer"
                                    ' record and no attribute rows.
                                    If IsHostPinging(strHostNm, lngLastUsedSeconds) Then

                                        objManagementScope = New ManagementScope("\\" & strHostNm & "\root\cimv2")


                                        ' Credentials are applied only when both are set and the
                                        ' host is not this machine, since WMI rejects explicit
                                        ' credentials on local connections.
                                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostNm.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                            objManagementScope.Options.Username = mstrUserName
                                            objManagementScope.Options.Password = mstrPassword
                                        End If


                                        ' Connect throws when the host refuses or cannot be
                                        ' reached, which sends the host to the per-host Catch.
                                        objManagementScope.Connect()

                                        If objManagementScope.IsConnected Then
                                            ' Win32_ComputerSystem supplies the system type, the
                                            ' numeric DomainRole that GetServerType turns into
                                            ' text, and the Roles string array.
                                            objObjectQuery = New ObjectQuery("Select SystemType, DomainRole, Roles from Win32_ComputerSystem")
                                            objSearcher = New ManagementObjectSearcher(objManagementScope, objObjectQuery)
                                            objInfoCollection = objSearcher.Get

                                            ' The cancel flag is copied from the dialog inside
                                            ' each WMI result loop, so a cancel stops further
                                            ' attribute rows for the current host as well as the
                                            ' host loop.
                                            For Each computerInfo As ManagementObject In objInfoCollection
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                If mblnReportCollectionCanceled Then Exit For

                                                StoreHostAttributeInDB(recs, strDomainNm, strHostNm, "System Type: " & computerInfo.Properties("SystemType").Value)


                                                StoreHostAttributeInDB(recs, strDomainNm, strHostNm, "Server Type: " & GetServerType(computerInfo.Properties("DomainRole").Value))

                                                ' Underscores in role names become spaces, so
                                                ' "LM_Workstation" is stored as "Role: LM
                                                ' Workstation".
                                                For Each role As String In computerInfo.Properties("Roles").Value
                                                    If role.Contains("_") Then
                                                        role = role.Replace("_", " ")
                                                    End If
                                                    StoreHostAttributeInDB(recs, strDomainNm, strHostNm, "Role: " & role)
                                                Next
                                            Next


                                            objObjectQuery = Nothing
                                            objSearcher = Nothing
                                            objInfoCollection = Nothing

                                            ' Win32_OperatingSystem supplies the parts of the
                                            ' single "OS:" attribute together with the install
                                            ' date and Windows directory rows.
                                            objObjectQuery = New ObjectQuery("Select Name, Version, ServicePackMajorVersion, ServicePackMinorVersion, BuildNumber, InstallDate, WindowsDirectory from Win32_OperatingSystem")
                                            objSearcher = New ManagementObjectSearcher(objManagementScope, objObjectQuery)
                                            objInfoCollection = objSearcher.Get

                                            For Each computerInfo As ManagementObject In objInfoCollection

                                                'store initial host details in the data base
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                If mblnReportCollectionCanceled Then Exit For
                                                Dim bin_47 As StringBuilder = New StringBuilder()
                                                Dim strtemp, strServicePackMajor, strServicePackMinor, strServicePack, strBuildnumber, strOSName As String
                                                strOSName = String.Empty
                                                strtemp = String.Empty
                                                strServicePackMajor = String.Empty
                                                strServicePackMinor = String.Empty
                                                strServicePack = String.Empty
                                                strBuildnumber = String.Empty

                                                strOSName = computerInfo.Properties("Name").Value
                                                ' The Name property holds several "|"-separated
                                                ' parts, and only the text before the first "|" is
                                                ' kept. A name without "|" makes IndexOf return -1,
                                                ' so Remove throws and the host ends in the per-host
                                                ' Catch.
                                                Dim bin As Integer = strOSName.IndexOf("|")
                                                strOSName = strOSName.Remove(bin, Trim(strOSName).Length - bin)


                                                strtemp = computerInfo.Properties("Version").Value
                                                strServicePackMajor = computerInfo.Properties("ServicePackMajorVersion").Value
                                                strServicePackMinor = computerInfo.Properties("ServicePackMinorVersion").Value
                                                ' Major 0 and minor 0 give no service pack, major 2
                                                ' and minor 0 give "2", and major 1 and minor 1 give
                                                ' "1.1".
                                                If strServicePackMinor = 0 AndAlso strServicePackMajor = 0 Then
                                                    strServicePack = String.Empty
                                                Else
                                                    If strServicePackMinor = 0 Then
                                                        strServicePack = strServicePackMajor
                                                    Else
                                                        strServicePack = strServicePackMajor & "." & strServicePackMinor
                                                    End If
                                                End If

                                                strBuildnumber = computerInfo.Properties("BuildNumber").Value
                                                ' The OS row reads "<name> Build <n>" without a
                                                ' service pack and "<name> Service Pack <sp> Build
                                                ' <n>" with one.
                                                If String.IsNullOrWhiteSpace(strServicePack) Then
                                                    bin_47.Append(strOSName & " Build " & strBuildnumber)
                                                Else
                                                    bin_47.Append(strOSName & " Service Pack " & strServicePack & " Build " & strBuildnumber)
                                                End If
                                                StoreHostAttributeInDB(recs, strDomainNm, strHostNm, "OS: " & bin_47.ToString())
                                                bin_47 = Nothing

                                                ' ManagementDateTimeConverter turns the WMI datetime
                                                ' string into a DateTime before it is written in
                                                ' local time.
                                                Dim instalDate As DateTime = System.Management.ManagementDateTimeConverter.ToDateTime(computerInfo.Properties("InstallDate").Value)
                                                StoreHostAttributeInDB(recs, strDomainNm, strHostNm, "OS Install Date: " & instalDate.ToLocalTime.ToString())
                                                StoreHostAttributeInDB(recs, strDomainNm, strHostNm, "Windows Directory: " & computerInfo.Properties("WindowsDirectory").Value)
                                            Next

                                        End If

                                        ' Addresses come from DNS, not WMI, so they are written
                                        ' even when the WMI scope did not report itself connected.
                                        lstofip = GetIPAddress(strHostNm)

                                        If Not lstofip Is Nothing And lstofip.Count > 0 Then
                                            For Each outputstr As String In lstofip
                                                StoreHostAttributeInDB(recs, strDomainNm, strHostNm, "IP Address: " & outputstr)
                                            Next

                                        End If

                                    Else
                                        SetErrorInfo(strDatabaseName, strHostNm, mstrTabName, mstrTabName, lngLastUsedSeconds, "Unable to Bind to computer", "Domains", "GetSummaryInfo", kn, TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' The error record carries the host name and the exception's
                                    ' number and description, and the loop then continues with
                                    ' progress and MoveNext.
                                    SetErrorInfo(strDatabaseName, strHostNm, mstrTabName, mstrTabName, Err.Number, Err.Description, "Domains", "GetSummaryInfo", kn, TimeStamp)

                                End Try

                                ' Progress advances once per host on every path, including
                                ' failures caught above.
                                intCurrentApps = intCurrentApps + 1

                                objProcessingDlg.SetProgress(intCurrentApps, intTotalNumberOfProfileHosts)

                                rs.MoveNext()


                            Loop

                            If ADConnectionManager.BackEndDatabase = 0 Then
                                CloseRecordset(rs, True)
                            Else
                                CloseRecordsetEx(rs)
                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(con)
                        Else
                            CloseDBConnectionEx(con)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(recs, True)
                    Else
                        CloseRecordsetEx(recs)
                    End If

                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(con1)
                Else
                    CloseDBConnectionEx(con1)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "GetSummaryInfo")
        Finally
            ' The Finally repeats the closes for any object still referenced, so an exception that
            ' ends the method outside the per-host Try still releases the connections.
            objManagementScope = Nothing

            If Not recs Is Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(recs, True)
                Else
                    CloseRecordsetEx(recs)
                End If
            End If

            If Not rs Is Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If Not con1 Is Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(con1)
                Else
                    CloseDBConnectionEx(con1)
                End If
            End If

            If Not con Is Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(con)
                Else
                    CloseDBConnectionEx(con)
                End If
            End If

            tempconnsrc = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Turns a Win32_ComputerSystem DomainRole value into text: 0 and 1 are workstations, 2 and 3
    ''' are servers, 4 and 5 are domain controllers.
    ''' </summary>
    Public Function GetServerType(ByVal domainRole As Integer) As String
        Select Case domainRole
            Case 0
                Return "Standalone Workstation"
            Case 1
                Return "Member Workstation"
            Case 2
                Return "Standalone Server"
            Case 3
                Return "Member Server"
            Case 4
                Return "Backup Domain Controller"
            Case 5
                Return "Primary Domain Controller"
            ' Any other value returns Nothing, which the caller's concatenation turns into a bare
            ' "Server Type: " attribute.
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Resolves hostName through DNS and returns every address as text, in the order DNS lists
    ''' them. On failure it logs and returns the empty list, so callers always get a list and never
    ''' Nothing.
    ''' </summary>
    Public Function GetIPAddress(ByVal hostName As String) As List(Of String)
        ' getting ip address of a system
        Dim iplist As New List(Of String)()
        Try

            Dim _hostEntry As IPHostEntry = Dns.GetHostEntry(hostName)
            For Each _ipAddress As IPAddress In _hostEntry.AddressList
                iplist.Add(_ipAddress.ToString())
            Next

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Domains", "GetIPAddress")
        End Try
        Return iplist
    End Function

    ''' <summary>
    ''' Returns True when the service control manager on mstrHostName can be opened and the named
    ''' service can be opened through it, which shows the service exists and is reachable with the
    ''' requested access, not that it is running. Both handles are closed in Finally whenever they
    ''' were obtained.
    ''' </summary>
    Public Function IsService(ByVal ServiceName As String) As Boolean
        Dim result As Boolean
        Dim hSCM As IntPtr = New IntPtr(0)
        Dim hService As IntPtr = New IntPtr(0)
        result = False
        Try
            ' The host comes from the HostName property, not from an argument, so that property
            ' must be set before calling.
            hSCM = OpenSCManager(Me.mstrHostName, Nothing, 1)

            If Not hSCM = System.IntPtr.Zero Then
                hService = OpenService(hSCM, ServiceName, 5)
                If Not hService = System.IntPtr.Zero Then
                    result = True

                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "IsService")
        Finally
            If Not (hService = System.IntPtr.Zero) Then CloseServiceHandle(hService)
            If Not (hSCM = System.IntPtr.Zero) Then CloseServiceHandle(hSCM)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Appends one DomainName/Host Name/Attribute row to the recordset the caller keeps open. A
    ''' failed AddNew or Update is logged and swallowed, so the caller's loop goes on to the next
    ''' attribute.
    ''' </summary>
    Public Sub StoreHostAttributeInDB(ByRef objrecd As Object, ByVal DomainName As String, ByVal HostName As String, ByVal Attribute As String)
        Try
            objrecd.AddNew()

            objrecd.Fields("DomainName").Value = DomainName
            objrecd.Fields("Host Name").Value = HostName
            objrecd.Fields("Attribute").Value = Attribute


            objrecd.Update()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "Exception in StoreHostAttributeInDB")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for IISADMIN, MSFTPSVC or W3SVC, matched case-insensitively, when
    ''' IsService finds them; Output then reads "Running with : " plus a label, for example "TCP
    ''' service" for W3SVC. A service that exists under any other name returns False with Output set
    ''' to "Running with : ", and a missing service returns False with Output empty.
    ''' </summary>
    Public Function CheckWorkStationsForService(ByVal ServiceName As String, ByRef Output As String) As Boolean
        Dim result As Boolean
        Dim builder As New StringBuilder()
        result = False
        Try
            If IsService(ServiceName) Then
                builder.Append("Running with : ")
                If String.Compare(ServiceName, "IISADMIN", True) = 0 Then
                    builder.Append("IIS")
                    result = True
                ElseIf String.Compare(ServiceName, "MSFTPSVC", True) = 0 Then
                    builder.Append("FTP service")
                    result = True
                ElseIf String.Compare(ServiceName, "W3SVC", True) = 0 Then
                    builder.Append("TCP service")
                    result = True
                End If
            End If
            Output = builder.ToString()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Domains", "CheckWorkStationsForService")
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Runs after the DoWork handler returns. The dialog is closed in both cases, but a cancelled
    ''' worker writes no collection status. Otherwise the status is "D" or "C" under the same rule
    ''' as the schedule path in PrepareReport, and the cancel button is disabled last.
    ''' </summary>
    Private Sub BackGroundCompletedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted
        Dim recs As Object = Nothing
        Dim rs As Object = Nothing
        Dim strCompletedDatetime As String = String.Empty
        Dim strReportComplete As String

        If e.Cancelled Then
            objProcessingDlg.CloseDialog()
        Else
            objProcessingDlg.CloseDialog()

            If mblnReportCollectionCanceled = False Then
                mblnReportCollectionComplete = True
            End If


            ' "D" is written when the complete flag was set above; "C" is written when it is still
            ' False, which here happens only after a cancel.
            strReportComplete = "D"
            If mblnReportCollectionComplete = False Then
                strReportComplete = "C"
            End If

            strCompletedDatetime = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")
            Call SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportComplete, "Domains", TimeStamp, strCompletedDatetime)


        End If
        objProcessingDlg.EnableCancelButton(False)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It stores the sender into the shared
    ''' ProcessingDialog.mBackGroundWorker and then runs the collector for mstrTabName, the same
    ''' dispatch the schedule path uses. CancellationPending is checked only once, before the
    ''' collector starts; after that, cancelling depends on each collector polling the dialog's
    ''' flag.
    ''' </summary>
    Private Sub BackGroundRunHandler(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ProcessingDialog.mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        ' A cancel requested before the work starts sets the shared flag and returns, so
        ' BackGroundCompletedHandler sees that flag and writes "C".
        If ProcessingDialog.mBackGroundWorker.CancellationPending Then
            mblnReportCollectionCanceled = True
            Exit Sub
        Else
            Select Case mstrTabName
                Case "Applications"
                    Call GetInstalledApplications(miScanOption, mstrReportDBName)

                Case "Summary"

                    'Collect report
                    Call GetSummaryInfo(miScanOption, mstrReportDBName)

                Case "Trust"
                    CollectTrustDetails()
            End Select


        End If
    End Sub

End Class
