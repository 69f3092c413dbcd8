' Collects registry data from a remote computer and writes it to database tables: the subkey names
' under a chosen path, the values of a key, or the access rules on a key. A Collect* entry point
' stores the server, domain, database, output table and path in fields, then builds a
' ProcessingDialog. PrepareReport dispatches on the output table name, runs the matching collector
' and records a report status. Subkeys are read through the remote registry API, through WMI's
' StdRegProv, or through a separate helper executable whose results come back as XML files in the
' application folder. A cancel from the dialog sets a flag that the key loops check before each
' key.
Imports IxtaVik.CredentialManager
Imports ARKWECommon
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.Security.AccessControl
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Management
Imports System.Text

Public Class RegistryEnumeration
    Public Const MODULE_NAME As String = "RegistryEnumeration"
    ''' <summary>
    ''' File name of the helper's result XML. CheckRegistryKeyAlreadyEnumerated and
    ''' StoreKeys_FromXML both look for it in the application folder.
    ''' </summary>
    Public Const REGISTRY_FILE_NAME As String = "Registrykeys.xml"
    ''' <summary>
    ''' IsInteractive reads and writes this string, and it is handed to CheckSessionStatus and
    ''' CheckSessionStatusWithHandle.
    ''' </summary>
    Private m_User As String = String.Empty
    Private m_ErrorLog As String = String.Empty
    Private m_AppPath As String = String.Empty
    Private mServerName As String = String.Empty
    Private mDatabaseName As String = String.Empty
    ''' <summary>
    ''' Selects which branch PrepareReport runs and which host prefix its report status gets:
    ''' RegistryKeys means subkey enumeration, and RegistryValues means values or permissions.
    ''' </summary>
    Private mOutputTableName As String = String.Empty
    Private mDomainName As String = String.Empty
    ''' <summary>
    ''' Declared WithEvents so objProcessingDlg_onReportCollectionCanceled can set the cancel flag.
    ''' Each Collect* entry point replaces it with a new dialog before any collection runs.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Once True, the key loops in ListRegistryKeys and EnumerateSubkeys keep iterating but store
    ''' nothing more. PrepareReport also reads it to choose the report status.
    ''' </summary>
    Private mbolCancelEventFired As Boolean = False
    Private bolInsuffMemory As Boolean = False
    Private mStrReportStatus As String = String.Empty
    Private mlngMaxProgressValue As Long = 0
    Private mlngProgressBarCurrentValue As Long = 0
    ''' <summary>
    ''' PrepareReport sets this to True whenever collection ended without a cancel, which turns the
    ''' report status into C.
    ''' </summary>
    Private mbolSomeObjectNotCollected As Boolean
    ''' <summary>
    ''' These credentials are filled by GetDetails_WMIConnection from the connection manager.
    ''' ListRegistryKeys then copies them into its WMI ConnectionOptions.
    ''' </summary>
    Private m_Username As String
    Private m_Password As String
    Private m_CollectionFormOwner As Form
    Public Property CollectionFormOwner() As Form
        Get
            Return m_CollectionFormOwner
        End Get
        Set(ByVal value As Form)
            m_CollectionFormOwner = value
        End Set
    End Property
    ''' <summary>
    ''' This helper-process object is reused across LaunchSeperateProcess_X64 calls. Its Exited
    ''' event is raised because EnableRaisingEvents is set there, and that event marks
    ''' ProcessFinished.
    ''' </summary>
    Public WithEvents myProcess As New Process
    Public elapsedTime As Integer
    Public eventHandled As Boolean
    ''' <summary>
    ''' Poll flag for LaunchSeperateProcess_X64. It is set True by the myProcess event handlers, or
    ''' by GetDataCollectionStatus when the status file holds a non-empty STATUS.
    ''' </summary>
    Public Property ProcessFinished() As Boolean
        Get
            Return m_ProcessFinished
        End Get
        Set(ByVal value As Boolean)
            m_ProcessFinished = value
        End Set
    End Property
    Private m_ProcessFinished As Boolean = False
    ''' <summary>
    ''' Setting this also writes the shared gstrAppPath, so other modules see the same application
    ''' folder. CurrentPath builds every file path in this class from it.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return m_AppPath
        End Get
        Set(ByVal Value As String)
            m_AppPath = Value
            gstrAppPath = Value
        End Set
    End Property
    Public Property IsInteractive() As String
        Get
            Return m_User
        End Get
        Set(ByVal Value As String)
            m_User = Value
        End Set
    End Property
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            m_ErrorLog = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds a backslash only when AppPath lacks one. Both C:\Tool and C:\Tool\ combined with a.xml
    ''' give C:\Tool\a.xml. An empty file name yields the folder with a trailing backslash, which is
    ''' how the XML helpers receive the application folder.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = m_AppPath & IIf(Not Right(m_AppPath, 1) = "\", "\", "") & strFileName
    End Function
    Private strRegPathToEnumerate As String = String.Empty
    Public Property RegPathToEnumerate() As String
        Get
            Return strRegPathToEnumerate
        End Get
        Set(ByVal value As String)
            strRegPathToEnumerate = value
        End Set
    End Property
    Private ProcesscurrentHandle As Integer
    Public Property CurrentHandle() As Integer
        Get
            Return ProcesscurrentHandle
        End Get
        Set(ByVal value As Integer)
            ProcesscurrentHandle = value
        End Set
    End Property
    ''' <summary>
    ''' Connection manager supplied by the caller. GetDetails_WMIConnection hands it to
    ''' ConnectToComputer_WMIRegistry and asks it for the domain's connection object to read the
    ''' stored credentials.
    ''' </summary>
    Private mvntConnectionMGRObject As Object
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mvntConnectionMGRObject = value
        End Set
    End Property

    ''' <summary>
    ''' Runs GetRegistryKeys_WMI directly on the calling thread, always against the RegistryKeys
    ''' table; Displaytpe is ignored. The dialog it builds is never shown, yet it still receives the
    ''' progress and description calls made during enumeration.
    ''' </summary>
    Public Sub CollectRegistryKeys_temp_5_5_2010_1_09(ByVal strServerName As String, ByVal Currentkey As String, ByVal strDatabasename As String, ByVal Displaytpe As String, ByVal strDomainName As String)
        On Error GoTo L
        mServerName = strServerName
        mDomainName = strDomainName
        mDatabaseName = strDatabasename
        mOutputTableName = "RegistryKeys"
        RegPathToEnumerate = Currentkey
        objProcessingDlg = New ProcessingDialog
        Dim objProgressForm As New frmProgress
        objProgressForm.Text = "Working"
        objProcessingDlg.ProgressDialog = objProgressForm
        GetRegistryKeys_WMI()
        objProgressForm.Dispose()
        Exit Sub
L:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectDCGroups")
    End Sub
    ''' <summary>
    ''' Stores the target in the fields that PrepareReport and the collectors read, then shows the
    ''' cancellable dialog over CollectionFormOwner. tabname has to be RegistryKeys or
    ''' RegistryValues for PrepareReport to collect anything. Displaytpe is not stored here, so
    ''' strRegistryType keeps whatever value it already held.
    ''' </summary>
    Public Sub CollectRegistryKeys(ByVal strServerName As String, ByVal Currentkey As String, ByVal strDatabasename As String, ByVal Displaytpe As String, ByVal strDomainName As String, ByVal tabname As String)
        On Error GoTo L
        mServerName = strServerName
        mDomainName = strDomainName
        mDatabaseName = strDatabasename
        mOutputTableName = tabname

        RegPathToEnumerate = Currentkey
        objProcessingDlg = New ProcessingDialog
        Dim objProgressForm As New frmProgress
        objProgressForm.Text = "Working"
        objProcessingDlg.ProgressDialog = objProgressForm
        ' Key enumeration reports a count through the bar, so the bar is shown from the start.
        objProcessingDlg.ShowProgressBar(True)
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        objProcessingDlg.ShowDialog_WithParent(Me.CollectionFormOwner)
        objProgressForm.Dispose()
        Exit Sub
L:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectRegistryKeys")
    End Sub
    ''' <summary>
    ''' When this is Value, PrepareReport collects value data; any other text makes it collect key
    ''' permissions. Only CollectRegistryKeyValues assigns it.
    ''' </summary>
    Private strRegistryType As String = String.Empty
    ''' <summary>
    ''' Same setup as CollectRegistryKeys, but it also records Displaytpe as the value-or-permission
    ''' mode and hides the progress bar, because value and permission collection report only text
    ''' descriptions.
    ''' </summary>
    Public Sub CollectRegistryKeyValues(ByVal strServerName As String, ByVal Currentkey As String, ByVal strDatabasename As String, ByVal Displaytpe As String, ByVal strDomainName As String, ByVal tabname As String)
        On Error GoTo L
        mServerName = strServerName
        mDomainName = strDomainName
        mDatabaseName = strDatabasename
        mOutputTableName = tabname
        strRegistryType = Displaytpe
        RegPathToEnumerate = Currentkey
        objProcessingDlg = New ProcessingDialog
        Dim objProgressForm As New frmProgress
        objProgressForm.Text = "Working"
        objProcessingDlg.ProgressDialog = objProgressForm
        objProcessingDlg.ShowProgressBar(False)
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        objProcessingDlg.ShowDialog_WithParent(Me.CollectionFormOwner)
        objProgressForm.Dispose()
        Exit Sub
L:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectRegistryKeyValues")
    End Sub

    ''' <summary>
    ''' Non-cancellable variant, fixed to the RegistryKeys table. It shows the dialog without an
    ''' owner form.
    ''' </summary>
    Public Sub CollectRegistryKeys_orginal(ByVal strServerName As String, ByVal Currentkey As String, ByVal strDatabasename As String, ByVal Displaytpe As String, ByVal strDomainName As String)
        On Error GoTo L
        mServerName = strServerName
        mDomainName = strDomainName
        mDatabaseName = strDatabasename
        mOutputTableName = "RegistryKeys"

        RegPathToEnumerate = Currentkey
        objProcessingDlg = New ProcessingDialog
        Dim objProgressForm As New frmProgress
        objProgressForm.Text = "Working"
        objProcessingDlg.ProgressDialog = objProgressForm
        objProcessingDlg.ShowProgressBar(True)
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.ShowCancelButton(False)
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog()
        objProgressForm.Dispose()
        Exit Sub
L:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectDCGroups")
    End Sub
    ''' <summary>
    ''' Runs the collection chosen by mOutputTableName and records the outcome through
    ''' SetReportStatus. An unmatched table name skips collection but still closes the dialog and
    ''' writes a status. Both the normal path and the error path end at L.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo L1
        objProcessingDlg.SetReportDescription("Preparing to collect registry keys...")

        ' The default cursor stays while collecting; L sets the wait cursor on the way out,
        ' whichever path reaches it.
        Cursor.Current = Cursors.Default
        Select Case mOutputTableName
            Case "RegistryKeys"
                objProcessingDlg.ShowProgressBar(True)
                objProcessingDlg.EnableCancelButton(True)
                GetRegistryKeys_WMI()

            Case "RegistryValues"
                ' Value and permission collection disable cancelling, so those reads run to the
                ' end once started.
                objProcessingDlg.ShowProgressBar(False)
                objProcessingDlg.EnableCancelButton(False)
                objProcessingDlg.SetTitle("Collecting...")
                If strRegistryType = "Value" Then
                    GetKeyValues(strRegPathToEnumerate, mServerName)
                Else
                    GetKeyPermission(strRegPathToEnumerate, mServerName)
                End If

        End Select

        objProcessingDlg.CloseDialog()

        ' Any run that was not cancelled is marked as having uncollected objects. As a result
        ' ReportStatus is C after a completed run, and D only when the user cancelled and nothing
        ' else set the flag.
        If mbolCancelEventFired = False Then
            mbolSomeObjectNotCollected = True
        End If
        'Report status
        Dim ReportStatus As String = "D"
        If mbolSomeObjectNotCollected Then
            ReportStatus = "C"
        End If
        ' The host argument encodes the mode. For domain CORP and server SRV01 it is \\SRV01 for
        ' keys, VCORP\SRV01 for values and PCORP\SRV01 for permissions.
        If Me.mOutputTableName = "RegistryKeys" Then
            SetReportStatus("\\" + Me.mServerName, Me.mStrReportStatus, Me.RegPathToEnumerate, Me.mDatabaseName, ReportStatus)
        ElseIf Me.mOutputTableName = "RegistryValues" Then
            If strRegistryType = "Value" Then
                SetReportStatus("V" + Me.mDomainName + "\" + Me.mServerName, Me.mStrReportStatus, Me.RegPathToEnumerate, Me.mDatabaseName, ReportStatus)
            Else
                SetReportStatus("P" + Me.mDomainName + "\" + Me.mServerName, Me.mStrReportStatus, Me.RegPathToEnumerate, Me.mDatabaseName, ReportStatus)
            End If

        End If

' Reached by falling through after a normal run, and through Resume L after an error.
L:
        Cursor.Current = Cursors.WaitCursor
        Exit Sub
L1:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "PrepareReport")
        Resume L
    End Sub
    ''' <summary>
    ''' Uses the remote registry API only. It enumerates only when the session check passes and the
    ''' access probe succeeds. The probe is made on the fixed Uninstall key under HKLM, not on
    ''' RegPathToEnumerate.
    ''' </summary>
    Public Sub GetRegistryKeys()
        Try
            If CheckSessionStatus(mServerName, Me.IsInteractive) Then
                If IsRegistryAccessAllowed(mServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                    EnumerateSubkeys(RegPathToEnumerate, mServerName)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegistryKeys")
        End Try


    End Sub
    ''' <summary>
    ''' Shows its own non-cancellable dialog modally, and only afterwards runs the session, access
    ''' and architecture checks. When neither the local machine nor the target reports x86, it
    ''' writes a log entry instead of collecting.
    ''' </summary>
    Public Sub GetRegistryKeys_WMI_Temp()
        Try
            objProcessingDlg = New ProcessingDialog
            Dim objProgressForm As New frmProgress
            objProgressForm.Text = "Working"
            objProcessingDlg.ProgressDialog = objProgressForm
            objProcessingDlg.ShowProgressBar(True)
            objProcessingDlg.DataCollectorObject = Me
            objProcessingDlg.ShowCancelButton(False)
            objProcessingDlg.CancelButtonEnabled = False
            objProcessingDlg.ShowDialog()
            If CheckSessionStatusWithHandle(Me.CurrentHandle, mServerName, Me.IsInteractive) Then
                If IsRegistryAccessAllowed(mServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                    If GetOSInstallBit("") = "x86" Then
                        If GetOSInstallBit(mServerName) = "x86" Then
                            EnumerateSubkeys(RegPathToEnumerate, mServerName)
                        Else
                            ListRegistryKeys(RegPathToEnumerate, mServerName)
                        End If
                    Else
                        If GetOSInstallBit(mServerName) = "x86" Then
                            EnumerateSubkeys(RegPathToEnumerate, mServerName)
                        Else
                            WriteToLog(1, "Use the concept of seperate process for x64 platforms ", MODULE_NAME, "GetRegistryKeys_WMI")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegistryKeys_WMI")
        End Try


    End Sub

    ''' <summary>
    ''' Same decision as GetRegistryKeys_WMI except that the path is not inspected. An x86 local
    ''' machine with a non-x86 target always uses WMI, and two non-x86 machines always use the
    ''' helper process.
    ''' </summary>
    Public Sub GetRegistryKeys_WMI_6_5_2010()
        Try

            If CheckSessionStatusWithHandle(Me.CurrentHandle, mServerName, Me.IsInteractive) Then
                If IsRegistryAccessAllowed(mServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                    If GetOSInstallBit("") = "x86" Then
                        If GetOSInstallBit(mServerName) = "x86" Then
                            EnumerateSubkeys(RegPathToEnumerate, mServerName)
                        Else
                            ListRegistryKeys(RegPathToEnumerate, mServerName)
                        End If
                    Else
                        If GetOSInstallBit(mServerName) = "x86" Then
                            EnumerateSubkeys(RegPathToEnumerate, mServerName)
                        Else
                            objProcessingDlg.ShowProgressBar(False)
                            LaunchSeperateProcess_X64(mServerName, RegPathToEnumerate)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegistryKeys_WMI")
        End Try

    End Sub
    ''' <summary>
    ''' Chooses the reader from the local architecture (GetOSInstallBit with an empty name) and the
    ''' target's. An x86 target always uses EnumerateSubkeys. For a non-x86 target, paths containing
    ''' HKEY_LOCAL_MACHINE\SOFTWARE go to WMI from an x86 machine and to the helper process from any
    ''' other; all other paths still go to EnumerateSubkeys.
    ''' </summary>
    Public Sub GetRegistryKeys_WMI()
        Try

            If CheckSessionStatusWithHandle(Me.CurrentHandle, mServerName, Me.IsInteractive) Then
                If IsRegistryAccessAllowed(mServerName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                    If GetOSInstallBit("") = "x86" Then
                        If GetOSInstallBit(mServerName) = "x86" Then
                            EnumerateSubkeys(RegPathToEnumerate, mServerName)
                        Else
                            ' Contains is case-sensitive and matches anywhere in the path. For
                            ' example, HKEY_LOCAL_MACHINE\SOFTWARE\Classes from an x86 machine to
                            ' an x64 target goes to ListRegistryKeys, while HKEY_USERS\.DEFAULT
                            ' goes to EnumerateSubkeys.
                            If RegPathToEnumerate.Contains("HKEY_LOCAL_MACHINE\SOFTWARE") Then
                                ListRegistryKeys(RegPathToEnumerate, mServerName)
                            Else
                                EnumerateSubkeys(RegPathToEnumerate, mServerName)
                            End If

                        End If
                    Else
                        If GetOSInstallBit(mServerName) = "x86" Then
                            EnumerateSubkeys(RegPathToEnumerate, mServerName)

                        Else
                            If RegPathToEnumerate.Contains("HKEY_LOCAL_MACHINE\SOFTWARE") Then
                                ' The helper sends no per-key progress to this dialog, so the bar
                                ' is hidden while it runs. EnumerateSubkeys drives the bar, so it
                                ' is shown for that branch.
                                objProcessingDlg.ShowProgressBar(False)
                                LaunchSeperateProcess_X64(mServerName, RegPathToEnumerate)
                            Else
                                objProcessingDlg.ShowProgressBar(True)
                                EnumerateSubkeys(RegPathToEnumerate, mServerName)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegistryKeys_WMI")
        End Try

    End Sub
    ''' <summary>
    ''' Lists the immediate subkey names of regkeypath through StdRegProv.EnumKey and stores one row
    ''' per name. Credentials come from GetDetails_WMIConnection; when that returns False, nothing
    ''' is connected and only a log entry is written.
    ''' </summary>
    Public Sub ListRegistryKeys(ByVal regkeypath As String, ByVal ServerName As String)
        Dim objMBO As ManagementBaseObject
        Dim RegistryRootKey As String = String.Empty
        Dim KeyRelativePath As String = String.Empty
        Dim KeyDetailType As String = String.Empty
        Dim regkeypath1 As String = String.Empty
        Dim options As ConnectionOptions
        Dim objScope As ManagementScope
        Dim RegistryKey As String = String.Empty
        Dim Objectpath As ManagementPath
        Dim objMO As ManagementBaseObject
        Dim hDefKey As Long
        Dim objClass As ManagementClass
        Dim query1 As ObjectQuery
        Try
            regkeypath1 = regkeypath
            RegistryRootKey = GetRegistryRootKey(regkeypath1)
            ' Strips the root and its backslash, leaving the hive-relative name EnumKey expects.
            ' For example, HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft becomes SOFTWARE\Microsoft.
            regkeypath1 = regkeypath1.Replace(RegistryRootKey + "\", "")
            options = New ConnectionOptions
            If GetDetails_WMIConnection() Then
                options.Username = m_Username
                options.Password = m_Password
                objScope = New ManagementScope("\\" + ServerName + "\root\cimv2", options)
                objScope.Connect()

                If objScope.IsConnected Then
                    ' EnumKey returns every name in one call with no count to track, so only text
                    ' descriptions are updated.
                    Call objProcessingDlg.ShowProgressBar(False)
                    objProcessingDlg.SetTitle("Collecting...")


                    query1 = New ObjectQuery("SELECT * FROM Win32_registry")
                    Objectpath = New ManagementPath("StdRegProv")
                    objClass = New ManagementClass(objScope, New ManagementPath("StdRegProv"), Nothing)
                    objMBO = objClass.GetMethodParameters("Enumkey")

                    ' Maps the root name to the numeric hive value passed as hDefKey. An
                    ' unrecognized root leaves the default of 0.
                    hDefKey = GetRegHiveValue_WMI(regkeypath, RegistryRootKey)

                    objMBO("hDefKey") = hDefKey

                    ' A path without a backslash is a bare hive, which is enumerated with an empty
                    ' subkey name. This test and the root stored for each row both read the
                    ' RegPathToEnumerate field, so callers pass that field as regkeypath.
                    If Not RegPathToEnumerate.Contains("\") Then
                        objMBO("sSubKeyName") = ""
                    Else
                        objMBO("sSubKeyName") = regkeypath1
                    End If
                    objMO = objClass.InvokeMethod("Enumkey", objMBO, Nothing)

                    objProcessingDlg.SetReportDescription("Collecting registry keys for:" + Space(1) + RegPathToEnumerate)

                    ' sNames holds the returned subkey names. Blank entries are skipped, and after
                    ' a cancel the loop keeps running without storing anything.
                    For Each RegistryKey In objMO("sNames")
                        If Not mbolCancelEventFired Then
                            objProcessingDlg.SetReportItemDescription("Processing key:" + Space(1) + RegistryKey)
                            If RegistryKey <> "" Then
                                StoreKeyValues(RegPathToEnumerate, RegistryKey)
                            End If
                        End If
                    Next
                End If
            Else
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Check WMI connect")
            End If

            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ListRegistryKeys")
            Exit Sub
        Finally
            objScope = Nothing
            options = Nothing
            objClass = Nothing
            Objectpath = Nothing
            objMBO = Nothing
            objMO = Nothing

        End Try


    End Sub
    ''' <summary>
    ''' Opens the key through the remote registry API and stores each direct subkey name, with
    ''' regkeypath as its root. A path without a backslash opens the hive itself and leaves baseKey
    ''' as Nothing. A missing subkey makes OpenSubKey return Nothing, so nothing is stored and
    ''' nothing is logged.
    ''' </summary>
    Public Sub EnumerateSubkeys(ByVal regkeypath As String, ByVal ServerName As String)
        Dim RegistryHiveKey As Microsoft.Win32.RegistryHive
        Dim regkeypath1 As String
        Dim strKeys() As String
        regkeypath1 = String.Empty
        Dim RegistryRootKey As String = String.Empty
        Dim Registrykey As RegistryKey
        Dim baseKey As RegistryKey = Nothing
        Dim Subkeypath As String
        Dim keycount As Integer
        Try
            regkeypath1 = regkeypath
            ' GetReghivePath also fills RegistryRootKey. That text plus a backslash is then cut
            ' from the path to get the subkey path.
            RegistryHiveKey = GetReghivePath(regkeypath, RegistryRootKey)

            If (regkeypath1.Contains("\")) Then
                Subkeypath = String.Empty
                Subkeypath = regkeypath1.Replace(RegistryRootKey + "\", "")
                baseKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHiveKey, ServerName)
                Registrykey = baseKey.OpenSubKey(Subkeypath, False)
            Else
                Registrykey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(RegistryHiveKey, ServerName)

            End If
            If Registrykey IsNot Nothing Then
                strKeys = Registrykey.GetSubKeyNames
                ' Progress is reported with the zero-based index before each store. Three subkeys
                ' therefore report 0, 1 and 2 out of 3.
                mlngMaxProgressValue = strKeys.Length
                objProcessingDlg.SetMaxProgressBarValue(CInt(mlngMaxProgressValue))
                For keycount = 0 To strKeys.Length - 1
                    If Not mbolCancelEventFired Then
                        objProcessingDlg.SetProgress(keycount, CInt(mlngMaxProgressValue))
                        StoreKeyValues(regkeypath, strKeys(keycount))
                    End If
                Next
            End If
            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateSubkeys")
            Exit Sub
        Finally
            ' Both handles are closed on every exit path. For a bare hive, Registrykey is the base
            ' key itself and is closed once.
            If Registrykey IsNot Nothing Then
                Registrykey.Close()
            End If
            If baseKey IsNot Nothing Then
                baseKey.Close()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Maps the four full root names to RegistryHive and returns the matched name through rootpath.
    ''' Matching is exact and case-sensitive. Abbreviations such as HKLM, or any other root, leave
    ''' rootpath unchanged and return the enum's default value.
    ''' </summary>
    Public Function GetReghivePath(ByVal regpath As String, ByRef rootpath As String) As Microsoft.Win32.RegistryHive
        Try
            'if only root key is there
            If (regpath.Contains("\") = False) Then

                If regpath = "HKEY_LOCAL_MACHINE" Then
                    GetReghivePath = Microsoft.Win32.RegistryHive.LocalMachine
                    rootpath = "HKEY_LOCAL_MACHINE"
                    Exit Function
                End If
                If regpath = "HKEY_USERS" Then
                    GetReghivePath = Microsoft.Win32.RegistryHive.Users
                    rootpath = "HKEY_USERS"
                    Exit Function
                End If
                If regpath = "HKEY_CLASSES_ROOT" Then
                    GetReghivePath = Microsoft.Win32.RegistryHive.ClassesRoot
                    rootpath = "HKEY_CLASSES_ROOT"
                    Exit Function
                End If
                If regpath = "HKEY_CURRENT_USER" Then
                    GetReghivePath = Microsoft.Win32.RegistryHive.CurrentUser
                    rootpath = "HKEY_CURRENT_USER"
                    Exit Function
                End If


            Else
                ' For a full path only the first segment counts. For example,
                ' HKEY_USERS\.DEFAULT\Software yields RegistryHive.Users.
                If GetRegistryRootKey(regpath) = "HKEY_LOCAL_MACHINE" Then
                    GetReghivePath = Microsoft.Win32.RegistryHive.LocalMachine
                    rootpath = "HKEY_LOCAL_MACHINE"
                ElseIf GetRegistryRootKey(regpath) = "HKEY_USERS" Then
                    GetReghivePath = Microsoft.Win32.RegistryHive.Users
                    rootpath = "HKEY_USERS"
                ElseIf GetRegistryRootKey(regpath) = "HKEY_CLASSES_ROOT" Then
                    GetReghivePath = Microsoft.Win32.RegistryHive.ClassesRoot
                    rootpath = "HKEY_CLASSES_ROOT"
                ElseIf GetRegistryRootKey(regpath) = "HKEY_CURRENT_USER" Then
                    GetReghivePath = Microsoft.Win32.RegistryHive.CurrentUser
                    rootpath = "HKEY_CURRENT_USER"
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetReghivePath")

        End Try

    End Function
    ''' <summary>
    ''' Same matching as GetReghivePath, but it returns the Long value that the code pairs with each
    ''' root name, for use as StdRegProv's hDefKey. An unmatched root returns 0 and leaves rootpath
    ''' unchanged.
    ''' </summary>
    Public Function GetRegHiveValue_WMI(ByVal regpath As String, ByRef rootpath As String) As Long
        Try

            If (regpath.Contains("\") = False) Then

                If regpath = "HKEY_LOCAL_MACHINE" Then
                    GetRegHiveValue_WMI = 2147483650
                    rootpath = "HKEY_LOCAL_MACHINE"
                    Exit Function
                End If
                If regpath = "HKEY_USERS" Then
                    GetRegHiveValue_WMI = 2147483651
                    rootpath = "HKEY_USERS"
                    Exit Function
                End If
                If regpath = "HKEY_CLASSES_ROOT" Then
                    GetRegHiveValue_WMI = 2147483648
                    rootpath = "HKEY_CLASSES_ROOT"
                    Exit Function
                End If
                If regpath = "HKEY_CURRENT_USER" Then
                    GetRegHiveValue_WMI = 2147483649
                    rootpath = "HKEY_CURRENT_USER"
                    Exit Function
                End If
            Else
                If GetRegistryRootKey(regpath) = "HKEY_LOCAL_MACHINE" Then
                    GetRegHiveValue_WMI = 2147483650
                    rootpath = "HKEY_LOCAL_MACHINE"
                ElseIf GetRegistryRootKey(regpath) = "HKEY_USERS" Then
                    GetRegHiveValue_WMI = 2147483651
                    rootpath = "HKEY_USERS"
                ElseIf GetRegistryRootKey(regpath) = "HKEY_CLASSES_ROOT" Then
                    GetRegHiveValue_WMI = 2147483648
                    rootpath = "HKEY_CLASSES_ROOT"
                ElseIf GetRegistryRootKey(regpath) = "HKEY_CURRENT_USER" Then
                    GetRegHiveValue_WMI = 2147483649
                    rootpath = "HKEY_CURRENT_USER"
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegHiveValue_WMI")
        End Try

    End Function
    ''' <summary>
    ''' Returns the first non-empty backslash-separated segment, so HKEY_LOCAL_MACHINE\SOFTWARE and
    ''' \HKEY_LOCAL_MACHINE\SOFTWARE both give HKEY_LOCAL_MACHINE. For an empty or all-backslash
    ''' string there are no pieces: regroot(0) throws, the error is logged, and an empty string is
    ''' returned.
    ''' </summary>
    Public Function GetRegistryRootKey(ByVal registrypath As String) As String
        Dim regroot() As String = Nothing
        GetRegistryRootKey = String.Empty
        Try
            regroot = registrypath.Split("\", 2, StringSplitOptions.RemoveEmptyEntries)
            GetRegistryRootKey = regroot(0)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegistryRootKey")
        End Try
        Return GetRegistryRootKey
    End Function
    ''' <summary>
    ''' Appends one tblRegistryEnum row per call, opening and closing its own connection each time.
    ''' The 1=2 filter returns no rows, which gives an empty updatable recordset with the table's
    ''' columns for AddNew. Host Name gets a \\ prefix, and Key Type is always branch.
    ''' </summary>
    Public Sub StoreKeyValues(ByVal RootPath As String, ByVal currentvalue As String)
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim strSql As String = String.Empty
        Try
            If OpenConnection(objConnection, mDatabaseName) Then
                strSql = "Select * from tblRegistryEnum where 1=2"

                If OpenRecordSet(objRecordset, strSql, objConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                    objRecordset.Addnew()
                    objRecordset("Host Name") = "\\" & Me.mServerName
                    objRecordset("Root Key") = RootPath
                    objRecordset("Sub Key") = currentvalue
                    objRecordset("Key Type") = "branch"
                    objRecordset.Update()
                End If
                Call CloseRecordset(objRecordset, True)
            End If
            Call CloseConnection(objConnection)

            Exit Sub
        Catch ex As Exception
            ' On failure the recordset and connection are closed here before the row is abandoned,
            ' so one failed insert does not stop the caller's loop.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreKeyValues")
            Call CloseRecordset(objRecordset, True)
            Call CloseConnection(objConnection)
            Exit Sub
        Finally
            If Not objRecordset Is Nothing Then
                objRecordset = Nothing
            End If

            If Not objConnection = Nothing Then
                objConnection = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reads every value name of an already opened key and stores each value as text through
    ''' StoreRegistryKeyValues, using Rootpath as the key path. The handler sits outside the loop,
    ''' so one failing value ends the method and later values are not stored. Cancellation is not
    ''' checked here.
    ''' </summary>
    Public Sub GetRegkeyValues(ByVal keytobind As Microsoft.Win32.RegistryKey, ByVal ServerName As String, ByVal Rootpath As String)
        Dim strValuename As String = String.Empty
        Dim strValuedata As String = String.Empty
        Dim RegValuenames() As String
        Try
            RegValuenames = keytobind.GetValueNames
            objProcessingDlg.SetReportDescription("Collecting details of:" + Space(1) + Rootpath)
            For Each strValuename In RegValuenames
                strValuedata = String.Empty
                objProcessingDlg.SetReportItemDescription("Currently processing:" + Space(1) + strValuename)
                Dim Valuetype As RegistryValueKind = Nothing
                Valuetype = keytobind.GetValueKind(strValuename)
                Select Case Valuetype
                    ' Multi-string elements are joined with no separator. For example, the
                    ' elements a and b are stored as ab.
                    Case RegistryValueKind.MultiString
                        Dim arrStrValuedata() As String = keytobind.GetValue(strValuename)
                        Dim idx As Integer
                        For idx = 0 To arrStrValuedata.Length - 1
                            strValuedata = strValuedata & arrStrValuedata(idx)
                        Next

                    ' Bytes are appended as decimal numbers with no separator. For example, the
                    ' bytes 1 and 255 become 1255.
                    Case RegistryValueKind.Binary
                        Dim arrStrValuedata() As Byte = keytobind.GetValue(strValuename)
                        Dim idx As Integer
                        For idx = 0 To arrStrValuedata.Length - 1
                            strValuedata = strValuedata & arrStrValuedata(idx)
                        Next

                    Case Else
                        ' Other kinds go through VB's implicit conversion to String, so a DWORD of
                        ' 10 becomes 10. Expandable strings arrive with environment variables
                        ' already expanded, which is GetValue's default.
                        strValuedata = keytobind.GetValue(strValuename)
                End Select
                StoreRegistryKeyValues(Rootpath, strValuename, strValuedata)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegkeyValues")
            Exit Sub

        End Try
    End Sub
    ''' <summary>
    ''' Prompts with the Windows credential dialog for the server, then tests the credentials by
    ''' connecting to root\cimv2. It returns True and fills the ByRef outputs only when that
    ''' connection succeeds. A cancelled or failed prompt returns False and leaves the outputs
    ''' unchanged; a failed connect is logged. DomainName is not read.
    ''' </summary>
    Public Function ShowConnectAsDialog_ForWMI(ByVal ServerName As String, ByVal DomainName As String, ByVal lnghwnd As Long, ByRef EntredUsername As String, ByRef EnteredPassword As String) As Boolean
        ' Prompt user for credentials
        Dim strUsername As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim bolSavePwd As Boolean = False

        Dim objConnect As ManagementScope ' Holds connection to computer
        Dim strComputerName As String = String.Empty
        Dim ci As New CREDUI_INFO
        Dim options As New ConnectionOptions()
        Try
            strComputerName = ServerName
            ci.hwndParent = lnghwnd
            ci.cbSize = &HF
            ci.pszCaptionText = "Connect to" + Space(1) + ServerName.ToLower()
            ci.pszMessageText = "Connecting to" + Space(1) + ServerName.ToLower()
            Dim flags As CREDUI_FLAGS = CREDUI_FLAGS.SHOW_SAVE_CHECK_BOX Or CREDUI_FLAGS.VALIDATE_USERNAME _
                               Or CREDUI_FLAGS.EXPECT_CONFIRMATION Or CREDUI_FLAGS.GENERIC_CREDENTIALS

            Dim result As CredUIReturnCodes = _
                CredUI.PromptForCredentials(ci, strComputerName, 0, _
                   strUsername, strPassword, _
                          bolSavePwd, flags)
            If result = CredUIReturnCodes.NO_ERROR Then
                ci.cbSize = 0
                ' The EXPECT_CONFIRMATION flag calls for this confirmation, and it is sent before
                ' the WMI test whether or not the connection then succeeds.
                CredUI.ConfirmCredentials(strComputerName, True)
                options.Username = strUsername
                options.Password = strPassword
                objConnect = New ManagementScope("\\" + ServerName + "\root\cimv2", options)
                objConnect.Connect()
                If objConnect.IsConnected Then
                    ShowConnectAsDialog_ForWMI = True
                    EntredUsername = strUsername
                    EnteredPassword = strPassword
                End If

            ElseIf result = CredUIReturnCodes.ERROR_CANCELLED Then
            ElseIf result = CredUIReturnCodes.ERROR_INVALID_ACCOUNT_NAME Then
            ElseIf result = CredUIReturnCodes.ERROR_NOT_FOUND Then
            ElseIf result = CredUIReturnCodes.ERROR_INVALID_FLAGS Then
            ElseIf result = CredUIReturnCodes.ERROR_INSUFFICIENT_BUFFER Then

            End If
            Exit Function
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowConnectAsDialog_ForWMI")
            ShowConnectAsDialog_ForWMI = False
        Finally
            ci = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes each value of rk to the console. Multi-strings print as quoted items separated by
    ''' commas, binary data prints as two-digit hex bytes (10 and 255 print as 0A FF), and other
    ''' kinds use their default formatting.
    ''' </summary>
    Sub test(ByVal rk As Microsoft.Win32.RegistryKey)
        Dim value() As String = rk.GetValueNames()
        Dim name As String = String.Empty
        Dim rvk As Microsoft.Win32.RegistryValueKind

        For Each name In value
            rvk = rk.GetValueKind(name)
            Select Case rvk
                Case RegistryValueKind.MultiString
                    Dim s() As String = CType(rk.GetValue(name), String())
                    Console.Write(ControlChars.CrLf & " {0} ({1}) = ""{2}""", name, rvk, s(0))
                    Dim idx As Integer
                    For idx = 1 To s.Length - 1
                        Console.Write(", ""{0}""", s(idx))
                    Next
                    Console.WriteLine()

                Case RegistryValueKind.Binary
                    Dim b() As Byte = CType(rk.GetValue(name), Byte())
                    Console.Write(ControlChars.CrLf & " {0} ({1}) = {2:X2}", name, rvk, b(0))
                    Dim idx As Integer
                    For idx = 1 To b.Length - 1
                        Console.Write(" {0:X2}", b(idx))
                    Next
                    Console.WriteLine()

                Case Else
                    Console.WriteLine(ControlChars.CrLf & " {0} ({1}) = {2}", _
                          name, rvk, rk.GetValue(name))
            End Select
        Next name

    End Sub
    ''' <summary>
    ''' Calls ConnectToComputer_WMIRegistry with the current fields and credentials. If it reports a
    ''' valid session, m_Username and m_Password are replaced with those held by the domain's
    ''' connection object. Returns True when either the connect call succeeded or those stored
    ''' credentials were found; errors are logged and give False.
    ''' </summary>
    Public Function GetDetails_WMIConnection() As Boolean
        Dim mcolConnections As Object = Nothing
        Dim ConnectionMGRObject As ConMGRConnectionStatusEnum = Nothing
        Dim connectioncount As Integer = 0
        Dim bolConnected As Boolean = False
        GetDetails_WMIConnection = False
        Dim ConnObject As Object = Nothing
        Dim boolheartbeatstatus As Boolean = False
        Dim strConnMessage As Object = Nothing
        Dim isSessionValid As Boolean = False
        Try
            boolheartbeatstatus = True
            ConnectionMGRObject = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected
            bolConnected = ConnectToComputer_WMIRegistry(Me.mvntConnectionMGRObject, Me.mDomainName, Me.mServerName, "root\cimv2", Me.m_Username, Me.m_Password, mcolConnections, boolheartbeatstatus, Me.CurrentHandle, ConnectionMGRObject, isSessionValid, strConnMessage, Me.CollectionFormOwner)
            ' The stored credentials override the fields only when the session is valid and the
            ' manager has an object for mDomainName.
            If isSessionValid = True Then
                If Me.mvntConnectionMGRObject.GetConnectionObject(Me.mDomainName, ConnObject) Then
                    Me.m_Username = ConnObject.GetInfo(ConMGRPropertyEnum.ConMGRPropertyUserName)
                    Me.m_Password = ConnObject.GetInfo(ConMGRPropertyEnum.ConMGRPropertyPassword)
                    bolConnected = True
                    ConnObject = Nothing
                End If
            End If
            If bolConnected Then
                GetDetails_WMIConnection = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDetails_WMIConnection")
        End Try
    End Function

    ''' <summary>
    ''' Runs RegistryKeyEnumeration.exe from the application directory on PathToEnumerate, waits for
    ''' it, then copies the results it wrote to Registrykeys.xml into the database. If that file
    ''' already has rows for the same host and root, the run is skipped. STATUS in
    ''' DataCollection.xml is the hand-off signal: it is set on a skip or an error, polled until
    ''' non-empty, then cleared.
    ''' </summary>
    Public Sub LaunchSeperateProcess_X64(ByVal ServerName As String, ByVal PathToEnumerate As String)
        Dim strValue As String = String.Empty
        Try
            ' Any running copy of the helper is ended first, so only the one started here writes
            ' the XML files. The Finally block ends them again on every exit.
            For Each objProcess As Process In Process.GetProcessesByName("RegistryKeyEnumeration")
                objProcess.Kill()
            Next
            If CheckRegistryKeyAlreadyEnumerated(ServerName, PathToEnumerate, CurrentPath("")) = False Then
                Dim databasepath As String = CurrentPath("Arkinfo.src")
                Dim strWorkingDir As String = String.Empty
                Dim strEnumDir As String = String.Empty
                ' Removes a fixed folder-and-file suffix to get the helper's working directory.
                ' Spaces in both path arguments are replaced with ^#$*, so the three arguments
                ' stay separated by single spaces. For example, C:\Program Files\Data becomes
                ' C:\Program^#$*Files\Data.
                databasepath = databasepath.Replace("\ARKWE 7.x\Arkinfo.src", "")
                strWorkingDir = databasepath.Replace(Space(1), "^#$*")
                strEnumDir = PathToEnumerate.Replace(Space(1), "^#$*")
                myProcess.StartInfo.FileName = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "RegistryKeyEnumeration.exe")
                myProcess.StartInfo.Arguments = strEnumDir + Space(1) + ServerName + Space(1) + strWorkingDir
                myProcess.StartInfo.CreateNoWindow = True
                myProcess.EnableRaisingEvents = True
                myProcess.Start()
                ' WaitForExit blocks this thread until the helper ends, and the Exited event then
                ' sets ProcessFinished.
                myProcess.WaitForExit()
            Else
                ' Setting STATUS to True lets the polling below end on its first read.
                ' StoreKeys_FromXML then reuses the cached rows.
                SaveDataColelctionStatus(True, CurrentPath(""))
            End If
            ' strValue is the application folder without a trailing backslash; for example,
            ' C:\Tool\Arkinfo.src gives C:\Tool. The status and result files are read there, not
            ' in the helper's working directory.
            strValue = CurrentPath("Arkinfo.src")
            strValue = strValue.Replace("\Arkinfo.src", "")
            ' Polls every 5 ms. The loop ends only once ProcessFinished becomes True.
            While ProcessFinished = False
                Dim currentstatus As String = String.Empty
                Call GetDataCollectionStatus(currentstatus, strValue)
                Threading.Thread.Sleep(5)

            End While
            StoreKeys_FromXML(strValue, ServerName, PathToEnumerate)
            ' STATUS is cleared so that the next run starts from an unsignalled status file.
            RevertDataCollectionStatus("", strValue)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LaunchSeperateProcess_X64")
            For Each objProcess As Process In Process.GetProcessesByName("RegistryKeyEnumeration")
                objProcess.Kill()
            Next
            ' On error, STATUS is set so the status file does not stay in its waiting state.
            SaveDataColelctionStatus(True, strValue)
        Finally
            For Each objProcess As Process In Process.GetProcessesByName("RegistryKeyEnumeration")
                objProcess.Kill()
            Next
        End Try
    End Sub
    ''' <summary>
    ''' Loads an XML file into ds with DTD processing prohibited and no resolver. A document that
    ''' carries a DTD raises XmlException, which each caller catches and logs.
    ''' </summary>
    Private Sub ReadXmlFile(ByVal ds As DataSet, ByVal strFilePath As String)
        Dim settings As New System.Xml.XmlReaderSettings
        settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        settings.XmlResolver = Nothing
        Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(strFilePath, settings)
            ds.ReadXml(reader)
        End Using
    End Sub
    ''' <summary>
    ''' Overwrites STATUS in the first row of the DataCollection table and writes the file back. A
    ''' missing file is ignored. A missing table or an empty table throws, and the error is logged.
    ''' </summary>
    Public Sub RevertDataCollectionStatus(ByVal currentstatus As String, ByVal databasepath As String)
        Dim ds As New DataSet("Registrykeys")
        Try
            If System.IO.File.Exists(System.IO.Path.Combine(databasepath, "DataCollection.xml")) Then
                ReadXmlFile(ds, System.IO.Path.Combine(databasepath, "DataCollection.xml"))
                ds.Tables("DataCollection").Rows(0).Item("STATUS") = currentstatus
                ds.WriteXml(System.IO.Path.Combine(databasepath, "DataCollection.xml"))
                ds = Nothing

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RevertDataCollectionStatus")
        End Try

    End Sub
    ''' <summary>
    ''' Same rewrite as RevertDataCollectionStatus, but with a Boolean stored in its text form.
    ''' After any call here, GetDataCollectionStatus sees a non-empty status.
    ''' </summary>
    Public Sub SaveDataColelctionStatus(ByVal currentstatus As Boolean, ByVal databasepath As String)
        Dim ds As New DataSet("Registrykeys")
        Try
            If System.IO.File.Exists(System.IO.Path.Combine(databasepath, "DataCollection.xml")) Then
                ReadXmlFile(ds, System.IO.Path.Combine(databasepath, "DataCollection.xml"))
                ds.Tables("DataCollection").Rows(0).Item("STATUS") = currentstatus
                ds.WriteXml(System.IO.Path.Combine(databasepath, "DataCollection.xml"))
                ds = Nothing

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveDataColelctionStatus")
        End Try

    End Sub
    ''' <summary>
    ''' Reports whether the first table of Registrykeys.xml in databasepath already has a row for
    ''' this host and root. Single quotes are doubled for the DataTable filter, so a root of A'B is
    ''' matched as 'A''B'. A missing file gives False. A read or filter error is logged, sets STATUS
    ''' True in the application folder, and also gives False.
    ''' </summary>
    Public Function CheckRegistryKeyAlreadyEnumerated(ByVal ServerName As String, ByVal rootkey As String, ByVal databasepath As String) As Boolean
        Dim boolAlreadyEnumerated As Boolean = False
        Dim ds As New DataSet("Registrykeys")
        Try
            If System.IO.File.Exists(System.IO.Path.Combine(databasepath, REGISTRY_FILE_NAME)) Then
                ReadXmlFile(ds, System.IO.Path.Combine(databasepath, REGISTRY_FILE_NAME))
                Dim dbTable As DataTable = ds.Tables(0)
                Dim rows() As DataRow = dbTable.Select("HostName= '" + ServerName.ToString().Replace("'", "''") + "' and   RootKey='" + rootkey.ToString().Replace("'", "''") + "'")
                If Not rows Is Nothing Then
                    If rows.Length > 0 Then
                        boolAlreadyEnumerated = True
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckRegistryKeyAlreadyEnumerated")
            Call SaveDataColelctionStatus(True, CurrentPath(""))
        Finally
            ds = Nothing
        End Try
        Return boolAlreadyEnumerated
    End Function

    ''' <summary>
    ''' Copies helper results into tblRegistryEnum. Every row of the first table that matches host
    ''' and root is stored through StoreKeyValues, taking the root from column 1 and the subkey from
    ''' column 2 by position, so the file's column order has to keep them there. The stored Host
    ''' Name comes from mServerName, not from the row.
    ''' </summary>
    Public Sub StoreKeys_FromXML(ByVal databasepath As String, ByVal ServerName As String, ByVal rootkey As String)
        Dim bolAnyDetailsCollected As Boolean = False
        Dim ds As New DataSet("Registrykeys")
        Try
            objProcessingDlg.SetReportDescription("Collecting registry keys for:" + Space(1) + rootkey)
            If System.IO.File.Exists(System.IO.Path.Combine(databasepath, REGISTRY_FILE_NAME)) Then
                ReadXmlFile(ds, System.IO.Path.Combine(databasepath, REGISTRY_FILE_NAME))
                Dim dbTable As DataTable = ds.Tables(0)
                Dim rows() As DataRow = dbTable.Select("HostName= '" + ServerName.ToString().Replace("'", "''") + "' and   RootKey='" + rootkey.ToString().Replace("'", "''") + "'")
                If Not rows Is Nothing Then
                    If rows.Length > 0 Then
                        Dim row As DataRow
                        For Each row In rows
                            objProcessingDlg.SetReportItemDescription("Processing:" + Space(1) + row(2).ToString())
                            StoreKeyValues(row(1).ToString(), row(2).ToString())
                        Next
                    End If
                End If
            End If
            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreKeys_FromXML")

            Exit Sub
        Finally

        End Try


    End Sub
    ''' <summary>
    ''' Reads STATUS from the first row of DataCollection.xml and sets ProcessFinished when it is
    ''' non-empty. A missing file or table leaves currentstatus unchanged. A STATUS that cannot
    ''' convert to a string is logged, and the caller simply polls again.
    ''' </summary>
    Public Sub GetDataCollectionStatus(ByRef currentstatus As String, ByVal databasepath As String)
        Dim ds As New DataSet("Registrykeys")
        Try
            If System.IO.File.Exists(System.IO.Path.Combine(databasepath, "DataCollection.xml")) Then
                ReadXmlFile(ds, System.IO.Path.Combine(databasepath, "DataCollection.xml"))
                If ds.Tables.Contains("DataCollection") Then
                    currentstatus = ds.Tables("DataCollection").Rows(0).Item("STATUS")
                    If currentstatus <> "" Then
                        Me.ProcessFinished = True
                    End If
                    ds = Nothing
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDataCollectionStatus")
        End Try

    End Sub
    ''' <summary>
    ''' Inserts one tblRegistry row per value, using the same empty-recordset AddNew pattern and
    ''' per-call connection as StoreKeyValues. Here Host Name is the bare server name, and Domain
    ''' Name is stored as well.
    ''' </summary>
    Public Sub StoreRegistryKeyValues(ByVal RegistryPath As String, ByVal Valuename As String, ByVal Valuedata As String)
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim strSql As String = String.Empty
        Try
            If OpenConnection(objConnection, mDatabaseName) Then
                strSql = "Select * from tblRegistry where 1=2"
                If OpenRecordSet(objRecordset, strSql, objConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                    objRecordset.Addnew()
                    objRecordset("Host Name") = mServerName
                    objRecordset("Domain Name") = mDomainName
                    objRecordset("Key Path") = RegistryPath
                    objRecordset("Value Name") = Valuename
                    objRecordset("Value Data") = Valuedata
                    objRecordset.Update()
                End If
                Call CloseRecordset(objRecordset, True)

            End If
            Call CloseConnection(objConnection)
            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreRegistryKeyValues")
            Call CloseRecordset(objRecordset, True)
            Call CloseConnection(objConnection)
            Exit Sub
        Finally
            If Not objRecordset Is Nothing Then
                objRecordset = Nothing
            End If

            If Not objConnection = Nothing Then
                objConnection = Nothing
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Inserts one tblRegistrySecurity row per non-empty entry in permission, all through one
    ''' recordset and connection. State is A only for the exact text Allow and D for anything else,
    ''' and Security is always empty. For example, QueryValues, an empty entry and Notify yield two
    ''' rows.
    ''' </summary>
    Public Sub StoreRegistryKeySecurity(ByVal RegistryPath As String, ByVal username As String, ByVal permission As List(Of String), ByVal state As String)
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim strSql As String = String.Empty
        Try
            If OpenConnection(objConnection, mDatabaseName) Then
                strSql = "Select * from tblRegistrySecurity where 1=2"
                If OpenRecordSet(objRecordset, strSql, objConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                    For Each perission As String In permission
                        If perission <> "" Then
                            objRecordset.Addnew()
                            objRecordset("Host Name") = mServerName
                            objRecordset("Domain Name") = mDomainName
                            objRecordset("SecKey Name") = RegistryPath
                            objRecordset("User Name") = username
                            objRecordset("Permission") = perission

                            If state = "Allow" Then
                                objRecordset("State") = "A"
                            Else
                                objRecordset("State") = "D"
                            End If
                            objRecordset("Security") = String.Empty
                            objRecordset.Update()
                        End If
                    Next

                End If
                Call CloseRecordset(objRecordset, True)

            End If
            Call CloseConnection(objConnection)
            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreKeySecurity")
            Call CloseRecordset(objRecordset, True)
            Call CloseConnection(objConnection)
            Exit Sub
        Finally
            If Not objRecordset Is Nothing Then
                objRecordset = Nothing
            End If

            If Not objConnection = Nothing Then
                objConnection = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' WMI enumeration like ListRegistryKeys, but with credentials set in code instead of taken
    ''' from GetDetails_WMIConnection. It makes no dialog updates and does no cancel check before
    ''' each stored key.
    ''' </summary>
    Public Sub ListRegistryKeys_orginal_0n2_6_4_2010_12_23(ByVal regkeypath As String, ByVal ServerName As String)
        Dim objMBO As ManagementBaseObject
        Dim RegistryRootKey As String = String.Empty
        Dim regkeypath1 As String = String.Empty
        Dim options As ConnectionOptions
        Dim objScope As ManagementScope
        Dim RegistryKey As String = String.Empty
        Dim query1 As ObjectQuery
        Dim Objectpath As ManagementPath
        Dim objMO As ManagementBaseObject
        Dim hDefKey As Long
        Dim objClass As ManagementClass

        Try
            regkeypath1 = regkeypath
            RegistryRootKey = GetRegistryRootKey(regkeypath1)
            regkeypath1 = regkeypath1.Replace(RegistryRootKey + "\", "")
            options = New ConnectionOptions
            options.Username = "EXAMPLE\scanuser"
            options.Password = "<PASSWORD>"

            objScope = New ManagementScope("\\" + ServerName + "\root\cimv2", options)
            objScope.Connect()

            query1 = New ObjectQuery("SELECT * FROM Win32_registry")

            Objectpath = New ManagementPath("StdRegProv")
            objClass = New ManagementClass(objScope, New ManagementPath("StdRegProv"), Nothing)
            objMBO = objClass.GetMethodParameters("Enumkey")

            hDefKey = GetRegHiveValue_WMI(regkeypath, RegistryRootKey)
            objMBO("hDefKey") = hDefKey
            If Not RegPathToEnumerate.Contains("\") Then
                objMBO("sSubKeyName") = ""
            Else
                objMBO("sSubKeyName") = regkeypath1
            End If
            objMO = objClass.InvokeMethod("Enumkey", objMBO, Nothing)


            For Each RegistryKey In objMO("sNames")
                If RegistryKey <> "" Then
                    StoreKeyValues(RegPathToEnumerate, RegistryKey)
                End If

            Next
            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ListRegistryKeys")

            Exit Sub
        Finally
            objMBO = Nothing
            options = Nothing
            objScope = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' The data events are raised only when output is redirected and asynchronous reading has
    ''' begun, which LaunchSeperateProcess_X64 does not set up. Exited is therefore the event that
    ''' ends its polling.
    ''' </summary>
    Private Sub myProcess_ErrorDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs) Handles myProcess.ErrorDataReceived
        ProcessFinished = True
    End Sub

    Private Sub myProcess_Exited(ByVal sender As Object, ByVal e As EventArgs) Handles myProcess.Exited
        ProcessFinished = True
    End Sub

    Private Sub myProcess_OutputDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs) Handles myProcess.OutputDataReceived
        ProcessFinished = True
    End Sub

    ''' <summary>
    ''' Opens registrypath on the server through the remote registry API and passes the key to
    ''' GetRegkeyValues. The stored Key Path is the original registrypath text. When the subkey is
    ''' missing, rk is Nothing; GetRegkeyValues then fails and logs.
    ''' </summary>
    Public Sub GetKeyValues(ByVal registrypath As String, ByVal ServerName As String)
        Dim rootkey As String = String.Empty
        Dim registrypath1 As String
        Dim rk As Microsoft.Win32.RegistryKey
        Dim Reghive As Microsoft.Win32.RegistryHive
        Dim subkeypath As String = String.Empty
        Dim baseKey As Microsoft.Win32.RegistryKey = Nothing
        registrypath1 = String.Empty
        Try
            registrypath1 = registrypath
            If registrypath1.Contains("Wow6432Node") Then
                ' An inner Wow6432Node segment is removed before opening, so
                ' HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\App opens SOFTWARE\App. A path that ends
                ' in \Wow6432Node passes the Contains test but is left unchanged.
                registrypath1 = registrypath1.Replace("\Wow6432Node\", "\")
            End If
            ' Reghivepath ignores a leading My Computer\ when it matches the hive. rootkey
            ' receives the bare hive name, which is then cut from the path.
            Reghive = Reghivepath(registrypath1, rootkey)
            If registrypath1.Contains("\") Then
                subkeypath = registrypath1.Replace(rootkey + "\", "")
                baseKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Reghive, ServerName)
                rk = baseKey.OpenSubKey(subkeypath, False)
            Else
                rk = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Reghive, ServerName)
            End If

            GetRegkeyValues(rk, ServerName, registrypath)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetKeyValues")
        Finally
            If rk IsNot Nothing Then
                rk.Close()
            End If
            If baseKey IsNot Nothing Then
                baseKey.Close()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Mirrors GetKeyValues, and also trims surrounding spaces from the subkey path. It hands the
    ''' opened key to GetRegistryKeyPermission, with the original path as the stored name.
    ''' </summary>
    Public Sub GetKeyPermission(ByVal registrypath As String, ByVal ServerName As String)
        Dim rootkey As String = String.Empty
        Dim registrypath1 As String
        Dim rk As Microsoft.Win32.RegistryKey
        Dim Reghive As Microsoft.Win32.RegistryHive
        Dim subkeypath As String = String.Empty
        Dim baseKey As Microsoft.Win32.RegistryKey = Nothing

        registrypath1 = String.Empty
        Try
            registrypath1 = registrypath
            If registrypath1.Contains("Wow6432Node") Then
                registrypath1 = registrypath1.Replace("\Wow6432Node\", "\")
            End If
            Reghive = Reghivepath(registrypath1, rootkey)

            If registrypath1.Contains("\") Then

                subkeypath = registrypath1.Replace(rootkey + "\", "")
                subkeypath = Trim(subkeypath)
                baseKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Reghive, ServerName)
                rk = baseKey.OpenSubKey(subkeypath, False)
            Else
                rk = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Reghive, ServerName)
            End If

            GetRegistryKeyPermission(rk, ServerName, registrypath)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetKeyPermission")
        Finally
            If rk IsNot Nothing Then
                rk.Close()
            End If
            If baseKey IsNot Nothing Then
                baseKey.Close()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Reads the key's access rules, inherited ones included, with identities as SIDs so
    ''' TranslateAccountSid can resolve them on the target server. Each rule becomes rights rows for
    ''' its account, and rules whose rights list is empty store nothing. The account output receives
    ''' the SID usage text, which is not stored.
    ''' </summary>
    Public Sub GetRegistryKeyPermission(ByVal registrypath As Microsoft.Win32.RegistryKey, ByVal ServerName As String, ByVal rootpath As String)
        Dim account As String = String.Empty
        Dim securityDescriptor As New RegistrySecurity
        Dim accessRule As RegistryAccessRule
        Dim ractList As System.Security.AccessControl.AuthorizationRuleCollection
        Dim AccessType As String = String.Empty
        Dim domainUser As String = String.Empty
        Dim filesystemrights As List(Of String)
        Try
            ' A failure here or on any rule ends the method with one log entry, so the remaining
            ' rules are skipped.
            securityDescriptor = registrypath.GetAccessControl(AccessControlSections.All)
            ractList = securityDescriptor.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
            For Each accessRule In ractList
                domainUser = String.Empty
                account = String.Empty
                AccessType = String.Empty
                TranslateAccountSid(accessRule.IdentityReference, ServerName, domainUser, account)
                ' Any rule that is not Allow is recorded as Denied, which StoreRegistryKeySecurity
                ' stores as D.
                If accessRule.AccessControlType = AccessControlType.Allow Then
                    AccessType = "Allow"
                Else
                    AccessType = "Denied"
                End If
                filesystemrights = New List(Of String)
                filesystemrights = InterpretRegistryRights(accessRule.RegistryRights)
                If filesystemrights.Count > 0 Then
                    StoreRegistryKeySecurity(rootpath, domainUser, filesystemrights, AccessType)
                End If


            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegistryKeyPermission")
        End Try
    End Sub

    ''' <summary>
    ''' Same mapping as GetReghivePath, after My Computer\ is removed from the path. For example, My
    ''' Computer\HKEY_USERS\.DEFAULT maps to Users.
    ''' </summary>
    Public Function Reghivepath(ByVal regpath As String, ByRef rootpath As String) As Microsoft.Win32.RegistryHive
        Try
            regpath = regpath.Replace("My Computer\", "")
            'if only root key is there
            If (regpath.Contains("\") = False) Then

                If regpath = "HKEY_LOCAL_MACHINE" Then
                    Reghivepath = Microsoft.Win32.RegistryHive.LocalMachine
                    rootpath = "HKEY_LOCAL_MACHINE"
                    Exit Function
                End If
                If regpath = "HKEY_USERS" Then
                    Reghivepath = Microsoft.Win32.RegistryHive.Users
                    rootpath = "HKEY_USERS"
                    Exit Function
                End If
                If regpath = "HKEY_CLASSES_ROOT" Then
                    Reghivepath = Microsoft.Win32.RegistryHive.ClassesRoot
                    rootpath = "HKEY_CLASSES_ROOT"
                    Exit Function
                End If
                If regpath = "HKEY_CURRENT_USER" Then
                    Reghivepath = Microsoft.Win32.RegistryHive.CurrentUser
                    rootpath = "HKEY_CURRENT_USER"
                    Exit Function
                End If


            Else
                If GetRegistryKey(regpath) = "HKEY_LOCAL_MACHINE" Then
                    Reghivepath = Microsoft.Win32.RegistryHive.LocalMachine
                    rootpath = "HKEY_LOCAL_MACHINE"
                ElseIf GetRegistryKey(regpath) = "HKEY_USERS" Then
                    Reghivepath = Microsoft.Win32.RegistryHive.Users
                    rootpath = "HKEY_USERS"
                ElseIf GetRegistryKey(regpath) = "HKEY_CLASSES_ROOT" Then
                    Reghivepath = Microsoft.Win32.RegistryHive.ClassesRoot
                    rootpath = "HKEY_CLASSES_ROOT"
                ElseIf GetRegistryKey(regpath) = "HKEY_CURRENT_USER" Then
                    Reghivepath = Microsoft.Win32.RegistryHive.CurrentUser
                    rootpath = "HKEY_CURRENT_USER"
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Reghivepath")

        End Try

    End Function
    ''' <summary>
    ''' Resolves a SID to DOMAIN\account on strcmpname with LookupAccountSidW, using two calls. The
    ''' first call, with zero sizes, only reports the needed lengths. String buffers of those
    ''' lengths plus one are then allocated, and the second call fills them. Returns True on
    ''' completion; a failure is logged and returns False.
    ''' </summary>
    Private Function TranslateAccountSid(ByVal asid As Security.Principal.SecurityIdentifier, ByVal strcmpname As String, ByRef strDomainuser As String, ByRef strUsageType As String) As Boolean
        ' 101 bytes exceeds SecurityIdentifier.MaxBinaryLength, which is 68, so any SID fits.
        Dim sd(100) As Byte
        Dim bytesused As Long
        Dim retVal As Long = 0
        Dim dm As String = ""
        Dim domName As String = String.Empty
        Dim accountName As String = String.Empty
        Dim cbAccount As Integer = 0
        Dim cbDomains As Integer = 0

        Try
            strDomainuser = ""
            asid.GetBinaryForm(sd, 0)

            retVal = LookupAccountSid(strcmpname, sd, accountName, cbAccount, domName, cbDomains, bytesused)
            accountName = StrDup(cbAccount + 1, " ")
            domName = StrDup(cbDomains + 1, " ")
            retVal = LookupAccountSid(strcmpname, sd, accountName, cbAccount, domName, cbDomains, bytesused)

            ' Does translation to name from sid here
            dm = domName.Substring(0, cbDomains) + "\" + accountName.Substring(0, cbAccount)
            ' A name with no domain starts with a backslash; for example, \Everyone becomes
            ' Everyone. If the lookup fills nothing, the text is a lone backslash, which becomes
            ' empty and is reported as Unknown Account.
            If (dm.StartsWith("\") = True) Then
                dm = Trim(dm.Replace("\", ""))
            End If

            If dm = "" Then
                strDomainuser = "Unknown Account"
            Else
                strDomainuser = dm
            End If

            ' The lookup's use output is the SID_NAME_USE value, and GetSidUsage turns it into
            ' text for strUsageType.
            Call GetSidUsage(bytesused, strUsageType)
            TranslateAccountSid = True

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "TranslateAccountSid")
            dm = ""
        Finally
            accountName = Nothing
            domName = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps a SID_NAME_USE value to display text. Invalid and Unknown both give Unknown, and any
    ''' value outside the listed cases gives an empty string.
    ''' </summary>
    Public Sub GetSidUsage(ByVal iType As Long, ByRef SidType As String)
        Try
            SidType = ""

            Select Case (iType)
                Case SID_NAME_USE.SidTypeUser
                    SidType = "User"
                Case SID_NAME_USE.SidTypeGroup
                    SidType = "Group"
                Case SID_NAME_USE.SidTypeDomain
                    SidType = "Domain Sid"
                Case SID_NAME_USE.SidTypeAlias
                    SidType = "Alias"
                Case SID_NAME_USE.SidTypeWellKnownGroup
                    SidType = "Well Known Sid"
                Case SID_NAME_USE.SidTypeDeletedAccount
                    SidType = "Deleted Account"
                Case SID_NAME_USE.SidTypeInvalid
                    SidType = "Unknown"
                Case SID_NAME_USE.SidTypeUnknown
                    SidType = "Unknown"
                Case SID_NAME_USE.SidTypeComputer
                    SidType = "Computer"
                Case Else
                    SidType = ""
            End Select

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSidUsage")
        End Try
    End Sub
    ''' <summary>
    ''' Lists, in a fixed order, each right whose bits are all present in rights. Compound rights
    ''' match only when every bit is set, so FullControl brings in all the other entries too.
    ''' ExecuteKey and ReadKey share one value, so ReadKey yields EnumerateSubKeys, an empty entry,
    ''' Notify, QueryValues, ReadKey and ReadPermissions. StoreRegistryKeySecurity drops the empty
    ''' entry.
    ''' </summary>
    Public Function InterpretRegistryRights(ByVal rights As RegistryRights) As List(Of String)
        Dim SBPermissions As New System.Text.StringBuilder
        InterpretRegistryRights = New List(Of String)
        Try

            If ((rights And RegistryRights.ChangePermissions) = RegistryRights.ChangePermissions) Then
                SBPermissions.Append("ChangePermissions").Append(",")
                InterpretRegistryRights.Add("ChangePermissions")
            End If

            If ((rights And RegistryRights.CreateLink) = RegistryRights.CreateLink) Then
                SBPermissions.Append("CreateLink").Append(",")
                InterpretRegistryRights.Add("CreateLink")
            End If

            If ((rights And RegistryRights.CreateSubKey) = RegistryRights.CreateSubKey) = True Then
                SBPermissions.Append("CreateSubKey").Append(",")
                InterpretRegistryRights.Add("CreateSubKey")
            End If
            If ((rights And RegistryRights.Delete) = RegistryRights.Delete) Then
                SBPermissions.Append("Delete").Append(",")
                InterpretRegistryRights.Add("Delete")
            End If

            If ((rights And RegistryRights.EnumerateSubKeys) = RegistryRights.EnumerateSubKeys) Then
                SBPermissions.Append("EnumerateSubKeys").Append(",")
                InterpretRegistryRights.Add("EnumerateSubKeys")

            End If
            If ((rights And RegistryRights.ExecuteKey) = RegistryRights.ExecuteKey) Then

                SBPermissions.Append("ExecuteKey").Append(",")
                InterpretRegistryRights.Add("")

            End If
            If ((rights And RegistryRights.FullControl) = RegistryRights.FullControl) Then
                SBPermissions.Append("FullControl").Append(",")
                InterpretRegistryRights.Add("FullControl")
            End If
            If ((rights And RegistryRights.Notify) = RegistryRights.Notify) Then

                SBPermissions.Append("Notify").Append(",")
                InterpretRegistryRights.Add("Notify")
            End If
            If ((rights And RegistryRights.QueryValues) = RegistryRights.QueryValues) Then
                SBPermissions.Append("QueryValues").Append(",")
                InterpretRegistryRights.Add("QueryValues")
            End If
            If ((rights And RegistryRights.ExecuteKey) = RegistryRights.ExecuteKey) Then

                SBPermissions.Append("ReadKey").Append(",")
                InterpretRegistryRights.Add("ReadKey")
            End If

            If ((rights And RegistryRights.ReadPermissions) = RegistryRights.ReadPermissions) Then

                SBPermissions.Append("ReadPermissions").Append(",")
                InterpretRegistryRights.Add("ReadPermissions")
            End If

            If ((rights And RegistryRights.SetValue) = RegistryRights.SetValue) Then
                SBPermissions.Append("SetValue").Append(",")
                InterpretRegistryRights.Add("SetValue")
            End If
            If ((rights And RegistryRights.TakeOwnership) = RegistryRights.TakeOwnership) Then
                SBPermissions.Append("TakeOwnership").Append(",")
                InterpretRegistryRights.Add("TakeOwnership")
            End If

            If ((rights And RegistryRights.WriteKey) = RegistryRights.WriteKey) Then
                SBPermissions.Append("WriteKey").Append(",")
                InterpretRegistryRights.Add("WriteKey")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InterpretRegistryRights")
        End Try
    End Function
    ''' <summary>
    ''' Same first-segment split as GetRegistryRootKey, used by Reghivepath. An empty path is logged
    ''' and returns an empty string.
    ''' </summary>
    Public Function GetRegistryKey(ByVal registrypath As String) As String
        Dim regroot() As String = Nothing
        GetRegistryKey = String.Empty
        Try
            regroot = registrypath.Split("\", 2, StringSplitOptions.RemoveEmptyEntries)
            GetRegistryKey = regroot(0)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetRegistryKey")
        End Try
        Return GetRegistryKey
    End Function
    ''' <summary>
    ''' This is the Unicode variant, so names keep every character. The ByVal String buffers are
    ''' filled in place, and use receives the SID_NAME_USE value.
    ''' </summary>
    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" _
      Alias "LookupAccountSidW" _
      (ByVal systemName As String, ByVal psid() As Byte, _
      ByVal accountName As String, ByRef cbAccount As Integer, _
      ByVal DomainName As String, ByRef cbDomainName As Integer, _
      ByRef use As Integer) _
    As Boolean

    ''' <summary>
    ''' Only the dialog's cancel event sets this flag. The key loops test it before each key, and
    ''' PrepareReport reads it for the status.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mbolCancelEventFired = True
    End Sub
End Class
