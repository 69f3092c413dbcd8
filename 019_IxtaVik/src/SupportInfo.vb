' Collects the network shares of one computer or of a domain's computers, with each share's
' permissions, and writes them as rows through report recordsets. GetResourcesDetails and
' CollectSharesinDomain store the job in fields and show a modal ProcessingDialog. PrepareReport
' then runs the collection on a BackgroundWorker, or on the calling thread in schedule mode, and
' records a final status. Domain hosts come from NetServerEnum, Active Directory or a host table;
' each host's shares come from NetShareEnum, and the mask and flag converters turn their DACL
' entries into text. Cancellation travels through mblnCollectionCanceled and the dialog's own
' flag.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Windows.Forms
Imports ARKWECommon

Public Class SupportInfo

    'error logging info
    Private Const csModuleName = "DataCom-SupportInfo"

    'share types
    Private Const STYPE_DISKTREE As Integer = 0
    ''' <summary>
    ''' Share type codes compared with shi502_type. Both enumeration methods skip the security rows
    ''' for print-queue and IPC shares. The domain path compares STYPE_SPECIAL with the 502 type to
    ''' label a share that has no descriptor as an admin share.
    ''' </summary>
    Private Const STYPE_PRINTQ As Integer = 1
    Private Const STYPE_DEVICE As Integer = 2
    Private Const STYPE_IPC As Integer = 3
    Private Const STYPE_SPECIAL As Long = &H80000000

    ''' <summary>
    ''' Mirrors the four-byte header at the start of every ACE: type, flags and total size. VB
    ''' structures are laid out sequentially by default, so Marshal.PtrToStructure reads AceType
    ''' from byte 0 and AceFlags from byte 1.
    ''' </summary>
    Public Structure ACEHeader
        Dim AceType As Byte
        Dim AceFlags As Byte
        Dim AceSize As Short
    End Structure

    ''' <summary>
    ''' Layout of an allow or deny ACE: a 4-byte header, then the 4-byte AccessMask, so the SID
    ''' starts at byte offset 8. The SID field only captures the first four bytes of the
    ''' variable-length SID. The code here builds a pointer at ACE + 8 instead and passes the whole
    ''' SID to the lookup calls.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure ACCESS_ACE
        Public AceHeader As ACEHeader
        Public AccessMask As Integer
        Public SID As Integer
    End Structure

    Public Structure ACE_Entry
        Public ACE_Type As String
        Public ACE_Name As String
        Public ACE_Permission As String
        Public ACE_Inherited As Boolean
        Public ACE_Scope As String
    End Structure

    ''' <summary>
    ''' Access-mask bits for files, as matched by FileMaskToString. The composite members are ORs of
    ''' the single bits. For example, FILE_GENERIC_READ = 0x20000 or 0x1 or 0x80 or 0x8 or 0x100000
    ''' = 0x120089.
    ''' </summary>
    Enum FileAccessType As Integer

        DELETE = &H10000
        READ_CONTROL = &H20000
        WRITE_DAC = &H40000
        WRITE_OWNER = &H80000
        SYNCHRONIZE = &H100000
        STANDARD_RIGHTS_REQUIRED = &HF0000

        STANDARD_RIGHTS_READ = &H20000
        STANDARD_RIGHTS_WRITE = &H20000
        STANDARD_RIGHTS_EXECUTE = &H20000
        STANDARD_RIGHTS_ALL = &H1F0000
        SPECIFIC_RIGHTS_ALL = &HFFFF
        ACCESS_SYSTEM_SECURITY = &H1000000
        MAXIMUM_ALLOWED = &H2000000

        ''' <summary>
        ''' &amp;H80000000 does not fit a positive Integer, so this member is negative as an
        ''' Integer; the converters compare masks by exact equality, where the sign makes no
        ''' difference.
        ''' </summary>
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000

        'files
        FILE_READ_DATA = &H1
        FILE_WRITE_DATA = &H2
        FILE_APPEND_DATA = &H4
        FILE_READ_EA = &H8
        FILE_WRITE_EA = &H10
        FILE_EXECUTE = &H20
        FILE_READ_ATTRIBUTES = &H80
        FILE_WRITE_ATTRIBUTES = &H100

        ''' <summary>
        ''' FILE_ALL_ACCESS works out to 0xF0000 or 0x100000 or 0x1FF = 0x1F01FF, FILE_GENERIC_WRITE
        ''' to 0x120116 and FILE_GENERIC_EXECUTE to 0x1200A0; these exact values are what
        ''' FileMaskToString matches.
        ''' </summary>
        FILE_ALL_ACCESS = (STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or &H1FF)
        FILE_GENERIC_READ = (STANDARD_RIGHTS_READ Or FILE_READ_DATA Or FILE_READ_ATTRIBUTES Or FILE_READ_EA Or SYNCHRONIZE)
        FILE_GENERIC_WRITE = (STANDARD_RIGHTS_WRITE Or FILE_WRITE_DATA Or FILE_WRITE_ATTRIBUTES Or FILE_WRITE_EA Or FILE_APPEND_DATA Or SYNCHRONIZE)
        FILE_GENERIC_EXECUTE = (STANDARD_RIGHTS_EXECUTE Or FILE_READ_ATTRIBUTES Or FILE_EXECUTE Or SYNCHRONIZE)
    End Enum

    ''' <summary>
    ''' Same standard and generic bits as FileAccessType, but the low bits carry directory meanings
    ''' (list, add file, add subdirectory, traverse, delete child). That is why
    ''' DirectoryMaskToString uses its own enum and its own labels.
    ''' </summary>
    Enum DirectoryAccessType As Integer

        DELETE = &H10000
        READ_CONTROL = &H20000
        WRITE_DAC = &H40000
        WRITE_OWNER = &H80000
        SYNCHRONIZE = &H100000
        STANDARD_RIGHTS_REQUIRED = &HF0000

        STANDARD_RIGHTS_READ = &H20000
        STANDARD_RIGHTS_WRITE = &H20000
        STANDARD_RIGHTS_EXECUTE = &H20000
        STANDARD_RIGHTS_ALL = &H1F0000
        SPECIFIC_RIGHTS_ALL = &HFFFF
        ACCESS_SYSTEM_SECURITY = &H1000000
        MAXIMUM_ALLOWED = &H2000000

        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000

        'directories
        FILE_LIST_DIRECTORY = &H1
        FILE_ADD_FILE = &H2
        FILE_ADD_SUBDIRECTORY = &H4
        FILE_READ_EA = &H8
        FILE_WRITE_EA = &H10
        FILE_TRAVERSE = &H20
        FILE_DELETE_CHILD = &H40
        FILE_READ_ATTRIBUTES = &H80
        FILE_WRITE_ATTRIBUTES = &H100

        ''' <summary>
        ''' The directory composites give the same numbers as the file enum because the low bits
        ''' share positions: FILE_GENERIC_READ = 0x120089, FILE_GENERIC_WRITE = 0x120116,
        ''' FILE_GENERIC_EXECUTE = 0x1200A0.
        ''' </summary>
        FILE_ALL_ACCESS = (STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or &H1FF)
        FILE_GENERIC_READ = (STANDARD_RIGHTS_READ Or FILE_LIST_DIRECTORY Or FILE_READ_ATTRIBUTES Or FILE_READ_EA Or SYNCHRONIZE)
        FILE_GENERIC_WRITE = (STANDARD_RIGHTS_WRITE Or FILE_ADD_FILE Or FILE_WRITE_ATTRIBUTES Or FILE_WRITE_EA Or FILE_ADD_SUBDIRECTORY Or SYNCHRONIZE)
        FILE_GENERIC_EXECUTE = (STANDARD_RIGHTS_EXECUTE Or FILE_READ_ATTRIBUTES Or FILE_TRAVERSE Or SYNCHRONIZE)
    End Enum

    ''' <summary>
    ''' Values of the ACE header flags byte. INHERITED_ACE marks an entry inherited from a parent
    ''' and sets ACE_Inherited in GetFileACL. The other inheritance bits decide the scope label in
    ''' ACEFlagToString, and VALID_INHERIT_FLAGS (0x1F) is the OR of the five inheritance bits.
    ''' </summary>
    Enum AceFlags As Byte
        OBJECT_INHERIT_ACE = &H1
        CONTAINER_INHERIT_ACE = &H2
        NO_PROPAGATE_INHERIT_ACE = &H4
        INHERIT_ONLY_ACE = &H8
        INHERITED_ACE = &H10
        VALID_INHERIT_FLAGS = &H1F

        SUCCESSFUL_ACCESS_ACE_FLAG = &H40
        FAILED_ACCESS_ACE_FLAG = &H80
    End Enum

    ''' <summary>
    ''' Selects which parts of a security descriptor GetFileSecurity returns; GetFileACL asks only
    ''' for DACL_SECURITY_INFORMATION (4).
    ''' </summary>
    Public Enum SECURITY_INFORMATION As Integer
        OWNER_SECURITY_INFORMATION = 1
        GROUP_SECURITY_INFORMATION = 2
        DACL_SECURITY_INFORMATION = 4
        SACL_SECURITY_INFORMATION = 8
    End Enum
    ''' <summary>
    ''' Host-class filters for domain scans. DC, Servers and Computers decide which NetServerEnum
    ''' entries are enumerated, and they are also passed to the Active Directory enumeration.
    ''' </summary>
    Private _DC As Boolean
    Private _Servers As Boolean
    Private _Computers As Boolean
    ''' <summary>
    ''' Consulted only in schedule mode: 0 selects NetServerEnum, and 1 selects Active Directory
    ''' enumeration after the saved connection settings are loaded. Any other value enumerates
    ''' nothing for a full-domain scan.
    ''' </summary>
    Private _EnumMode As Integer

    ''' <summary>
    ''' Declare statements in VB marshal with SetLastError, so Marshal.GetLastWin32Error called
    ''' right after these functions returns their failure code. GetFileACL and GetSecurity_test rely
    ''' on that.
    ''' </summary>
    Public Declare Unicode Function GetFileSecurity Lib "AdvAPI32.DLL" Alias "GetFileSecurityW" (ByVal lpFileName As String, ByVal RequestedInformation As SECURITY_INFORMATION, ByVal pSecurityDescriptor As IntPtr, ByVal nLength As Integer, ByRef lpnLengthNeeded As Integer) As Boolean

    ''' <summary>
    ''' DaclPresent receives whether the descriptor has a DACL, and Dacl receives a pointer into the
    ''' descriptor itself. The DACL is therefore usable only while the descriptor's memory is still
    ''' allocated.
    ''' </summary>
    Public Declare Unicode Function GetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal SecurityDescriptor As IntPtr, ByRef DaclPresent As Boolean, ByRef Dacl As IntPtr, ByRef DaclDefaulted As Boolean) As Boolean

    ''' <summary>
    ''' Returns False once AceIndex runs past the last ACE, which is what ends every ACE loop in
    ''' this class; the returned Ace pointer points into the ACL and is never freed separately.
    ''' </summary>
    Public Declare Unicode Function GetAce Lib "advapi32.dll" (ByVal Dacl As IntPtr, ByVal AceIndex As Integer, ByRef Ace As IntPtr) As Boolean

    ''' <summary>
    ''' cbAccount and cbDomainName are character counts. When a buffer is too small the call fails
    ''' and writes back the sizes it needs, which GetSecurity_test uses to size its buffers before
    ''' retrying.
    ''' </summary>
    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" (ByVal systemName As String, ByVal psid As IntPtr, ByVal accountName As String, ByRef cbAccount As Integer, ByVal domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean

    ''' <summary>
    ''' The string comes back in memory allocated by the system; the callers here release it with
    ''' Marshal.FreeHGlobal right after copying it into a managed string.
    ''' </summary>
    Public Declare Unicode Function ConvertSidToStringSid Lib "advapi32.dll" Alias "ConvertSidToStringSidW" (ByVal psid As IntPtr, ByRef ssp As IntPtr) As Boolean

    ''' <summary>
    ''' When True, hosts whose NetServerEnum type has a primary or backup domain-controller bit are
    ''' enumerated; the value is also handed to the Active Directory enumeration.
    ''' </summary>
    Public Property DC As Boolean
        Get
            Return Me._DC
        End Get
        Set(ByVal value As Boolean)
            Me._DC = value
        End Set
    End Property

    ''' <summary>
    ''' When True, hosts that match the second, server-type test in GetComputerinDomainForEntireScan
    ''' are enumerated.
    ''' </summary>
    Public Property Servers As Boolean
        Get
            Return Me._Servers
        End Get
        Set(ByVal value As Boolean)
            Me._Servers = value
        End Set
    End Property

    ''' <summary>
    ''' When True, hosts that are neither domain controllers nor matched by the server-type test are
    ''' enumerated.
    ''' </summary>
    Public Property Computers As Boolean
        Get
            Return Me._Computers
        End Get
        Set(ByVal value As Boolean)
            Me._Computers = value
        End Set
    End Property

    ''' <summary>
    ''' Read by GetShareDetails only when the dialog runs in schedule mode; interactive runs follow
    ''' ADConnectionManager.EnumerationMode instead.
    ''' </summary>
    Public Property EnumMode As Integer
        Get
            Return Me._EnumMode
        End Get
        Set(ByVal value As Integer)
            Me._EnumMode = value
        End Set
    End Property

    ''' <summary>
    ''' Assigned only by GetResourcesDetails and CollectSharesinDomain. PrepareReport and every
    ''' collection method call it directly, so they must run after one of those entry points. Its
    ''' onReportCollectionCanceled event raises the local cancel flag.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog

    Private gstrServer As String
    Private gstrUser As String
    Private gstrPassword As String
    Private gstrDomainName As String
    Private StrStatus As String
    Private gstrDataBaseName As String
    ''' <summary>
    ''' Host source chosen by the caller of CollectSharesinDomain: 0 scans the whole domain, 1 uses
    ''' the domain summary host table, and 2 uses the hosts of the selected scan profile; see
    ''' GetShareDetails.
    ''' </summary>
    Private gintScanOption As Short
    Private sScheduleId As Integer
    ''' <summary>
    ''' Raised by the dialog's cancel event, or copied from objProcessingDlg.mblnCollectionCanceled
    ''' inside the loops. Once True, the share and ACE loops stop and the status written at the end
    ''' becomes "C".
    ''' </summary>
    Private mblnCollectionCanceled As Boolean
    ''' <summary>
    ''' Set to True at the end of a run only when no cancel was seen; it decides between status "D"
    ''' and "C".
    ''' </summary>
    Private mblnCollectionComplete As Boolean

    ''' <summary>
    ''' The single target computer of a resource job. It is the host enumerated by
    ''' EnumerateshareinComputerForResourcesReport and, prefixed with \\, the host key in status and
    ''' share rows.
    ''' </summary>
    Private Comp_Name As String = String.Empty
    ''' <summary>
    ''' Must be "Shares" or "Resources" for PrepareReport or the worker to collect anything. It also
    ''' appears in the progress text and is stored in error rows.
    ''' </summary>
    Private gstrCollectionKey As String = String.Empty
    Private sUserName As String = String.Empty
    Private sUserPswd As String = String.Empty
    ''' <summary>
    ''' Filters tblProfileComputerList by [Profile Name] when the scan option is 2.
    ''' </summary>
    Private gSelectedScanProfilename As String = String.Empty
    ''' <summary>
    ''' Replaced inside BackgroundWorker1_DoWork by the worker that is actually running. The
    ''' progress and cancellation switches set later in GetShareDetails and in the resources method
    ''' therefore land on that worker.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New BackgroundWorker

    Private _IsDomainReport As Boolean = False
    ''' <summary>
    ''' Passed to GetSQLTablesPrefixName and SetReportCollectionStatus to select the SQL table
    ''' prefix for this report.
    ''' </summary>
    Private _SQLResName As String = String.Empty

    ''' <summary>
    ''' Chooses the single-computer resource path over the domain path in CollectSharesInComputers,
    ''' and "Resources" over "Domains" in the status call. Only GetResourcesDetails sets it, and
    ''' nothing in this class sets it back to False.
    ''' </summary>
    Private _IsResourceJob As Boolean = False

    Private _ReportGeneratedDate As String = String.Empty

    Public Property ReportGeneratedDate() As String
        Get
            Return _ReportGeneratedDate
        End Get
        Set(ByVal value As String)
            _ReportGeneratedDate = value
        End Set
    End Property
    Public Property IsDomainReport() As Boolean
        Get
            Return _IsDomainReport
        End Get
        Set(ByVal value As Boolean)
            _IsDomainReport = value
        End Set
    End Property
    Public Property SQLResName() As String
        Get
            Return _SQLResName
        End Get
        Set(ByVal itme As String)
            _SQLResName = itme
        End Set
    End Property

#Region "Property"

    Private _strScanProfileQuery As String = String.Empty
    Private _strShareDiskQuery As String = String.Empty
    Private _strShareSecurityQuery As String = String.Empty
    Private _strShareStatusQuery As String = String.Empty
    Private _strShareErrorInfoQuery As String = String.Empty
    Private _strShareOtherInfoQuery As String = String.Empty

    Public Property ScanProfileQuery() As String
        Get
            Return _strScanProfileQuery
        End Get
        Set(ByVal value As String)
            _strScanProfileQuery = value
        End Set
    End Property

    ''' <summary>
    ''' Query used to open the insert recordset for the per-share rows in both enumeration methods.
    ''' It must expose every column they assign: Host Name, Path, Share Name, Comment, Current Uses
    ''' and Maximum Uses, plus DomainName and IP Address in the domain path.
    ''' </summary>
    Public Property ShareDiskquery() As String
        Get
            Return _strShareDiskQuery
        End Get
        Set(ByVal value As String)
            _strShareDiskQuery = value
        End Set
    End Property

    ''' <summary>
    ''' Query for the insert recordset that receives either one synthetic row per share or one row
    ''' per ACE. The domain path writes DomainName, Server Name, SecShareName, User Name and
    ''' Security; the resource path writes Host Name in place of the first two.
    ''' </summary>
    Public Property ShareSecurityQuery() As String
        Get
            Return _strShareSecurityQuery
        End Get
        Set(ByVal value As String)
            _strShareSecurityQuery = value
        End Set
    End Property

    Public Property ShareStatusQuery() As String
        Get
            Return _strShareStatusQuery
        End Get
        Set(ByVal value As String)
            _strShareStatusQuery = value
        End Set
    End Property

    Public Property ShareErrorInfoQuery() As String
        Get
            Return _strShareErrorInfoQuery
        End Get
        Set(ByVal value As String)
            _strShareErrorInfoQuery = value
        End Set
    End Property

    Public Property ShareOtherInfoQuery() As String
        Get
            Return _strShareOtherInfoQuery
        End Get
        Set(ByVal value As String)
            _strShareOtherInfoQuery = value
        End Set
    End Property

    Private mstrAppPath As String
    ''' <summary>
    ''' The setter also writes mDataComGlob.gstrAppPath, so setting this property changes the path
    ''' seen by every other user of that shared module.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal value As String)
            mstrAppPath = value
            mDataComGlob.gstrAppPath = value
        End Set
    End Property

    Private mlngMainWindowHandle As Long

    Public Property MainWindowHandle() As Integer
        Get
            MainWindowHandle = mlngMainWindowHandle
        End Get
        Set(ByVal value As Integer)
            mlngMainWindowHandle = value
        End Set
    End Property

    Private m_IsInteractive As String = String.Empty
    ''' <summary>
    ''' Only the exact value "N" turns on schedule mode in the processing dialog; any other value
    ''' runs interactively.
    ''' </summary>
    Public Property IsInteractive() As String
        Get
            IsInteractive = m_IsInteractive

        End Get
        Set(ByVal value As String)
            m_IsInteractive = value
        End Set
    End Property

    Private strErrorLogFileName As String
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            strErrorLogFileName = value
        End Set
    End Property

#End Region

#Region "GetResourcesDetails"
    ''' <summary>
    ''' Entry point for a single-computer resource report. It stores the target and credentials,
    ''' marks the job as a resource job, and shows a modal ProcessingDialog wired to this object as
    ''' its DataCollectorObject. The call returns only after the dialog closes, and then disposes
    ''' the progress form. Errors are logged under the name "CollectObjects".
    ''' </summary>
    Public Sub GetResourcesDetails(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strCollectionKey As String, ByVal strDataBaseName As String)

        On Error GoTo ErrorHandler

        Comp_Name = strServerName
        gstrDataBaseName = strDataBaseName
        gstrUser = strUserName
        gstrPassword = strPassword
        gstrCollectionKey = strCollectionKey

        _IsResourceJob = True
        objProcessingDlg = New ProcessingDialog()

        Dim objProgress As New mprogressbar()
        objProgress.Text = "Working"

        objProcessingDlg.ProgressDialog = objProgress

        ' IsScheduleMode later decides whether PrepareReport collects on the calling thread or on
        ' a BackgroundWorker.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowProgressBar(True)

        objProcessingDlg.DataCollectorObject = Me

        objProcessingDlg.ShowCancelButton(False)
        ' ShowDialog blocks until CloseDialog is called, which PrepareReport does in schedule mode
        ' and mBackGroundWorker_RunWorkerCompleted does for interactive runs.
        objProcessingDlg.ShowDialog()
        objProgress.Dispose()
        Exit Sub

ErrorHandler:
        WriteToLog(Err.Number, Err.Description, csModuleName, "CollectObjects")
    End Sub

    ''' <summary>
    ''' Entry point for a domain report. It records the domain, credentials, scan option and profile
    ''' name, then runs the same modal dialog sequence as GetResourcesDetails. It does not touch
    ''' _IsResourceJob, so the domain path is taken only on an instance that has not run a resource
    ''' job.
    ''' </summary>
    Public Sub CollectSharesinDomain(ByVal strServerName As String, ByVal strDomainName As String, _
                                     ByVal strUserName As String, ByVal strPassword As String, _
                                     ByVal strCollectionKey As String, ByVal strDataBaseName As String, _
                                     ByVal iScanOption As Integer, ByVal SelectedScanProfilename As String)
        On Error GoTo ErrorHandler

        gstrDomainName = strDomainName
        Comp_Name = strServerName
        gstrDataBaseName = strDataBaseName
        gstrUser = strUserName
        gstrPassword = strPassword
        gstrCollectionKey = strCollectionKey
        gintScanOption = iScanOption
        gSelectedScanProfilename = SelectedScanProfilename

        objProcessingDlg = New ProcessingDialog()

        Dim objProgress As New mprogressbar()
        objProgress.Text = "Working"
        objProcessingDlg.ProgressDialog = objProgress
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowProgressBar(True)
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.ShowCancelButton(False)
        objProcessingDlg.ShowDialog()
        objProgress.Dispose()

        Exit Sub
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, csModuleName, "CollectSharesinDomain")

    End Sub
#End Region

#Region "PrepareReport"

    ''' <summary>
    ''' Runs one collection and, in schedule mode, records its final status. Interactive runs start
    ''' a fresh BackgroundWorker, kept in ProcessingDialog.mBackGroundWorker with DoWork and
    ''' RunWorkerCompleted attached, and leave the Try at once; mBackGroundWorker_RunWorkerCompleted
    ''' then writes the status. Schedule runs collect on the calling thread and close the dialog
    ''' before the status is written.
    ''' </summary>
    Public Sub PrepareReport()

        Try
            Dim strReportGeneratedDate As String = String.Empty
            Dim StrResjobstatus As String
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.ShowProgressBar(True)
            objProcessingDlg.SetReportDescription("Preparing to collect data...")
            objProcessingDlg.SetTitle("Collecting data...")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow

            If objProcessingDlg.IsScheduleMode = False Then
                Dim dlgProgress As mprogressbar

                ' A new worker is created for each run, so only the two handlers attached here are
                ' connected to it.
                ProcessingDialog.mBackGroundWorker = New BackgroundWorker()
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf BackgroundWorker1_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted

                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()

                dlgProgress = New mprogressbar()
                If dlgProgress.InvokeRequired Then
                    dlgProgress.Invoke(New MethodInvoker(Sub()
                                                             dlgProgress = New mprogressbar()
                                                         End Sub))
                Else
                    dlgProgress = New mprogressbar()
                End If

                ' Exit Try skips the status code below; the cursor line after End Try still runs.
                Exit Try
            Else
                ' Only the "Shares" and "Resources" keys start a collection. With any other key
                ' the dialog is still closed and a status is still recorded.
                Select Case gstrCollectionKey
                    Case "Shares", "Resources"
                        CollectSharesInComputers(Comp_Name, gstrUser, gstrPassword)
                End Select

                objProcessingDlg.CloseDialog()

            End If

            ' A run counts as complete unless a cancel was seen, which gives status "D"; a
            ' canceled run is stored as "C".
            If (mblnCollectionCanceled = False) Then
                mblnCollectionComplete = True
            End If
            StrResjobstatus = "D"
            If (Not mblnCollectionComplete) Then
                StrResjobstatus = "C"
            End If
            ' Day, abbreviated month and year, then the 12-hour time with its AM/PM designator,
            ' formatted with the current culture.
            strReportGeneratedDate = Format(Now, "dd MMM, yyyy, hh:mm:ss tt")

            ' Resource jobs are recorded against "\\" & Comp_Name under "Resources"; domain jobs
            ' are recorded against gstrDomainName under "Domains".
            If _IsResourceJob = True Then

                mDataComUtil.SetReportCollectionStatus("", "\\" & Comp_Name, StrStatus, gstrCollectionKey, _
                gstrDataBaseName, StrResjobstatus, "Resources", SQLResName, strReportGeneratedDate)

            Else

                mDataComUtil.SetReportCollectionStatus(gstrDomainName, "", StrStatus, gstrCollectionKey, _
                 gstrDataBaseName, StrResjobstatus, "Domains", SQLResName, strReportGeneratedDate)

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, csModuleName, "PrepareReport")
        End Try

        ' Runs on every path, including the Exit Try taken in interactive mode.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
    End Sub


#End Region

#Region "CollectObjects"

    ''' <summary>
    ''' Dispatches to the domain path or the single-computer path. Both branches take their inputs
    ''' from the fields set by the entry points rather than from these parameters.
    ''' </summary>
    Public Sub CollectSharesInComputers(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String)

        Dim bStatus As Boolean = False
        Dim sharefileobj As New SELLETOCommon.Utilities.ShareCollection()

        Try
            objProcessingDlg.SetReportDescription("Collecting Shares for " & strServerName)
            ' The cancel button stays disabled here; the enumeration loops enable it once they
            ' begin processing.
            objProcessingDlg.EnableCancelButton(False)

            If Not _IsResourceJob Then
                ' It calls the GetShareDetails method and processes all the Computers
                GetShareDetails(gintScanOption, gstrDataBaseName)
            Else
                'It processes the single computer for the resources report
                EnumerateshareinComputerForResourcesReport(Comp_Name, gstrUser, gstrPassword)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "EnumerateSharesInComputers")
        End Try
    End Sub

#End Region

#Region "Share"

    ''' <summary>
    ''' Chooses the host source by scan option. Option 0 hands the whole domain to NetServerEnum or
    ''' Active Directory and returns. Options 1 and 2 read host names from a table filtered by
    ''' domain, and by profile for option 2, then enumerate each host's shares. The table name gets
    ''' a SQL prefix when BackEndDatabase is not 0.
    ''' </summary>
    Public Sub GetShareDetails(ByVal iScanoption As Long, ByVal strDatabaseName As String)
        Dim DBConnection As Object = Nothing
        Dim DBReportRecordSet As Object = Nothing
        Dim bReturn As Boolean = False
        Dim bDBReturn As Boolean = False
        Dim bWriteFile As Boolean = False
        Dim strFieldName As String = String.Empty
        Dim strSQLQuery As String
        Dim iCount As Integer
        Dim objMember As Object = Nothing
        Try

            ' Base filter shared by the table options; option 2 appends the profile condition to
            ' it.
            strSQLQuery = "DomainName = " & mDataComUtil.Quotes(gstrDomainName)

            If objProcessingDlg.IsScheduleMode = False Then
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            If iScanoption = 0 Then
                ' In schedule mode the stored EnumMode decides; interactive runs follow
                ' ADConnectionManager.EnumerationMode, where any nonzero value means Active
                ' Directory.
                If objProcessingDlg.IsScheduleMode Then

                    If EnumMode = 0 Then

                        GetComputerinDomainForEntireScan()

                    ElseIf EnumMode = 1 Then

                        ' In schedule mode the saved connection details
                        ' (Settings\ConnectionDetails.xml under the configured data folder) are
                        ' read before the AD enumeration; the interactive branch does not read
                        ' them here.
                        mGlob.ReadExistingConnection(System.IO.Path.Combine(mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                        GetComputersInDomainForEntireScanUsingADEnumeration()

                    End If

                Else

                    If ADConnectionManager.EnumerationMode = 0 Then

                        GetComputerinDomainForEntireScan()

                    Else

                        GetComputersInDomainForEntireScanUsingADEnumeration()

                    End If

                End If

                ' Exit Sub still runs Finally, where the recordset and connection are Nothing, so
                ' nothing is closed.
                Exit Sub

            ElseIf iScanoption = 1 Then

                If ADConnectionManager.BackEndDatabase = 0 Then

                    strFieldName = "tblDomainSummaryHostsList"

                Else

                    strFieldName = mGlob.GetSQLTablesPrefixName("Domains", SQLResName) & "tblDomainSummaryHostsList"

                End If


            ElseIf iScanoption = 2 Then

                'By Profile
                If ADConnectionManager.BackEndDatabase = 0 Then

                    strFieldName = "tblProfileComputerList"

                Else

                    strFieldName = mGlob.GetSQLTablesPrefixName("Domains", SQLResName) & "tblProfileComputerList"

                End If

                strSQLQuery = strSQLQuery & " AND [Profile Name] = " & mDataComUtil.Quotes(gSelectedScanProfilename)

            End If


            ' For option 2 on the Access backend this becomes SELECT * from tblProfileComputerList
            ' WHERE DomainName = <quoted domain> AND [Profile Name] = <quoted profile>.
            Dim strQuery As String = "SELECT * from " & strFieldName & " WHERE " & strSQLQuery
            bReturn = True

            ' The progress maximum counts the rows that match the domain filter alone.
            iCount = mDataComUtil.GetRecordCount(strFieldName, strDatabaseName, StrStatus, "DomainName = " & mDataComUtil.Quotes(gstrDomainName))

            Dim lngValue As Integer = 0

            objProcessingDlg.SetMaxProgressBarValue(iCount)
            objProcessingDlg.SetReportDescription("Collecting " & gstrCollectionKey & " Information for " & mDataComUtil.Quotes(gstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngValue, iCount)

            ' BackEndDatabase 0 uses the OpenConnection/OpenRecordSet helpers; any other value
            ' uses the Ex helpers of the SQL backend.
            If ADConnectionManager.BackEndDatabase = 0 Then

                bDBReturn = mGlob.OpenConnection(DBConnection, strDatabaseName)

                If bDBReturn Then

                    bWriteFile = mGlob.OpenRecordSet(DBReportRecordSet, strQuery, DBConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)

                End If

            Else

                bDBReturn = mGlob.OpenDBConnectionEx(DBConnection, strDatabaseName)
                bWriteFile = mGlob.OpenRecordsetEx(DBConnection, DBReportRecordSet, strQuery)

            End If

            If bDBReturn Then

                If bWriteFile Then

                    ' Copied once before the loop. Inside the loop the flag changes through the
                    ' cancel event and through EnumerateShareinComputers, which reads the dialog's
                    ' flag before each share.
                    mblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                    While Not mblnCollectionCanceled And Not DBReportRecordSet.EOF
                        objProcessingDlg.EnableCancelButton(True)
                        ' Pumping messages only when GetInputState reports pending input keeps the
                        ' dialog responsive on this thread without calling DoEvents for every
                        ' host.
                        If (mDataComGlob.GetInputState <> 0) Then
                            Application.DoEvents()
                        End If
                        Dim strhostname As String = DBReportRecordSet("Host Name").value
                        Dim strDomainName As String = DBReportRecordSet("DomainName").value

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", gstrCollectionKey, mDataComUtil.Quotes(gstrDomainName), vbNewLine, strhostname))
                        ' Rows written for this host carry the DomainName from its table row. The
                        ' field keeps that value after the loop, so the final status row uses the
                        ' last host's domain.
                        gstrDomainName = strDomainName

                        EnumerateShareinComputers(strhostname, gstrUser, gstrPassword)
                        lngValue = lngValue + 1
                        objProcessingDlg.SetProgress(lngValue, iCount)
                        DBReportRecordSet.MoveNext()

                    End While

                    ' clean up the report recordset and database connection
                    '-------------------------------------------------------
                    mGlob.CloseRecordset(DBReportRecordSet, True)

                End If

                mGlob.CloseConnection(DBConnection)

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "GetShareDetails")
        Finally
            ' Finally closes whatever is still set, which covers exceptions thrown between opening
            ' and the normal close above.
            If DBReportRecordSet IsNot Nothing Then
                mGlob.CloseRecordset(DBReportRecordSet, True)
            End If
            If DBConnection IsNot Nothing Then
                mGlob.CloseConnection(DBConnection)
            End If
            If Not IsNothing(objMember) Then
                objMember = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lists the domain's hosts with NetServerEnum at level 101 in a single buffer (preferred
    ''' length -1). It then enumerates shares on the hosts allowed by the DC, Servers and Computers
    ''' filters. It returns 1 when no error was recorded and 0 otherwise; the note on result
    ''' describes the API code, not this return value.
    ''' </summary>
    Public Function GetComputerinDomainForEntireScan() As Integer

        Dim result As Integer '0 = success, 87 = ERROR_INVALID_PARAMETER
        Dim csMAX_PREFERRED_LENGTH As Integer = -1
        Dim csLevel As Integer = 101
        Dim csCount As Integer = 0
        Dim resumeHandle As Integer = 0
        Dim i As Integer, j As Integer
        Dim qty As Int64
        Dim bWriteFile As Boolean
        Dim pBuf As IntPtr

        Dim csLastError As Integer = 0
        Dim eRS As Integer = 0

        Dim objprgvalue As Long

        Dim intOSType As Integer

        j = 0
        eRS = 0
        bWriteFile = False
        qty = 0
        objprgvalue = 0
        Try

            pBuf = IntPtr.Zero
            ' The domain name is passed as an unmanaged string and freed right after the call,
            ' before the result is inspected.
            Dim ptrDomain As IntPtr = Marshal.StringToHGlobalAuto(gstrDomainName)
            result = SELLETOCommon.Utilities.NetServerEnum(Nothing, csLevel, pBuf, csMAX_PREFERRED_LENGTH, csCount, resumeHandle, _
                                                            2, _
                                                            ptrDomain, IntPtr.Zero)
            Marshal.FreeHGlobal(ptrDomain)

            ' Both 0 and 234 are treated as usable results, and csCount entries are read from the
            ' buffer in either case.
            If result = 0 OrElse result = 234 Then
                Try
                    'zero pointers is needed so that intPtr DOESN'T think that it has allocated memory
                    Dim pInfo As IntPtr = New IntPtr()
                    Dim ServerInfo As mDataComUtil.SERVER_INFO_101

                    ' pInfo walks the returned array: entry i sits at pBuf + i *
                    ' SizeOf(SERVER_INFO_101), so with s bytes per entry the third one starts at
                    ' pBuf + 2s.
                    pInfo = pBuf
                    qty = csCount
                    objProcessingDlg.SetMaxProgressBarValue(qty)
                    objProcessingDlg.EnableCancelButton(True)
                    For i = 0 To csCount - 1

                        ' Checked before every host, so a cancel takes effect between hosts.
                        mblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                        If (mblnCollectionCanceled = True) Then
                            Exit For
                        End If
                        objProcessingDlg.SetReportDescription("Collecting " & gstrCollectionKey & " Information for " & mDataComUtil.Quotes(gstrDomainName) & "...")
                        ServerInfo = DirectCast(Marshal.PtrToStructure(pInfo, GetType(mDataComUtil.SERVER_INFO_101)), mDataComUtil.SERVER_INFO_101)

                        ' Entries with bit &H800 set in sv101_type are skipped entirely, with no
                        ' enumeration and no progress step, though the pointer below still
                        ' advances past them.
                        If (ServerInfo.sv101_type And &H800) = 0 Then
                            intOSType = mDataComUtil.GetOSType(ServerInfo.sv101_version_major, ServerInfo.sv101_version_minor, ServerInfo.sv101_type)

                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", gstrCollectionKey, mDataComUtil.Quotes(gstrDomainName), vbNewLine, ServerInfo.sv101_name))

                            ' The domain-controller bits are tested first, so a controller is
                            ' enumerated only when DC is True, whatever Servers says.
                            If (ServerInfo.sv101_type And mDataComUtil.ServerTypes.SV_TYPE_DOMAIN_CTRL) OrElse (ServerInfo.sv101_type And mDataComUtil.ServerTypes.SV_TYPE_DOMAIN_BAKCTRL) Then
                                If (DC) Then
                                    EnumerateShareinComputers(ServerInfo.sv101_name, gstrUser, gstrPassword)
                                End If
                            ElseIf (ServerInfo.sv101_type And (mDataComUtil.ServerTypes.SV_TYPE_SERVER_UNIX = intOSType)) _
                                    OrElse (ServerInfo.sv101_type And (mDataComUtil.ServerTypes.SV_TYPE_WORKSTATION = intOSType)) _
                                    OrElse (ServerInfo.sv101_type And (mDataComUtil.ServerTypes.SV_TYPE_SQLSERVER = intOSType)) _
                                    OrElse (ServerInfo.sv101_type And (mDataComUtil.ServerTypes.SV_TYPE_TIME_SOURCE = intOSType)) _
                                    OrElse (ServerInfo.sv101_type And (mDataComUtil.ServerTypes.SV_TYPE_NOVELL = intOSType)) _
                                    OrElse (ServerInfo.sv101_type And (mDataComUtil.ServerTypes.SV_TYPE_PRINTQ_SERVER = intOSType)) Then
                                If (Servers) Then
                                    EnumerateShareinComputers(ServerInfo.sv101_name, gstrUser, gstrPassword)
                                End If

                            Else
                                ' Every entry that is neither a controller nor matched by the
                                ' server test lands here and is gated by Computers.
                                If (Computers) Then
                                    EnumerateShareinComputers(ServerInfo.sv101_name, gstrUser, gstrPassword)
                                End If
                            End If

                            objprgvalue = objprgvalue + 1
                            objProcessingDlg.SetProgress(objprgvalue, qty)
                        End If

                        'increment the server info pointer
                        pInfo = New IntPtr(pInfo.ToInt64() + Marshal.SizeOf(GetType(mDataComUtil.SERVER_INFO_101)))
                    Next
                Catch ex As Exception
                    csLastError = Err.Number
                End Try
            Else
                ' A result other than 0 or 234 is kept as the error, and control jumps to
                ' ErrorHandler, passing through Finally, so the function returns 0.
                csLastError = result
                WriteToLog(Err.Number, Err.Description, csModuleName, "GetComputerinDomainForEntireScan")
                GoTo ErrorHandler
            End If
        Catch ex As Exception

            csLastError = Err.Number
            GoTo ErrorHandler

        Finally

            If IntPtr.Zero <> pBuf Then
                SELLETOCommon.Utilities.NetApiBufferFree(pBuf)
            End If
        End Try


' Every path ends here: a run with csLastError still 0 returns 1, and an API failure or a caught
' exception returns 0.
ErrorHandler:
        If csLastError = 0 Then
            eRS = 1
        Else
            eRS = 0
        End If

        Return eRS

    End Function


    ''' <summary>
    ''' Gets the host names from ADConnectionManager.EnumerateADSelectedComputersForDomain, which
    ''' receives the DC, Servers and Computers filters, so no further filtering happens here. It
    ''' then enumerates the shares of each key in turn. Exceptions are caught locally and not
    ''' rethrown.
    ''' </summary>
    Public Sub GetComputersInDomainForEntireScanUsingADEnumeration()
        Dim csLastError As Integer = 0
        Dim csvReports As Boolean
        Dim ADListofComputers As New Dictionary(Of String, String)
        Dim strServerName As String
        Dim j As Integer
        Dim qty As Int64
        Dim bWriteFile As Boolean
        Dim csLastError1 As Integer = 0
        Dim eRS As Integer = 0

        Dim objprgvalue As Long

        j = 0
        eRS = 0
        bWriteFile = False
        qty = 0
        objprgvalue = 0

        Try

            ADConnectionManager.EnumerateADSelectedComputersForDomain(gstrDomainName, ADListofComputers, DC, Servers, Computers)

            qty = ADListofComputers.Count

            Try

                If ADListofComputers.Count > 0 Then

                    objProcessingDlg.SetMaxProgressBarValue(qty)
                    objProcessingDlg.EnableCancelButton(True)
                    ' This loop has no cancel check between hosts; EnumerateShareinComputers still
                    ' reads the dialog's flag before each share.
                    For Each strServerName In ADListofComputers.Keys

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", gstrCollectionKey, mDataComUtil.Quotes(gstrDomainName), vbNewLine, strServerName))

                        EnumerateShareinComputers(strServerName, gstrUser, gstrPassword)
                        objprgvalue = objprgvalue + 1
                        objProcessingDlg.SetProgress(objprgvalue, qty)
                    Next
                Else

                    ' An empty host list is only logged; no error row is written.
                    WriteToLog(Err.Number, Err.Description, csModuleName, "GetComputerinDomainForEntireScan")

                End If
            Catch ex As Exception
                csLastError = Err.Number
            End Try
        Catch ex As Exception
            csLastError = Err.Number
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes one disk row per share of a domain host, plus security rows for each disk share. The
    ''' host must answer a ping first. A session is opened only when both user name and password are
    ''' given, shares are listed with NetShareEnum at level 502 in one buffer, and failures become
    ''' error rows through SetErrorInfo. Finally releases the buffer, the session and both
    ''' recordsets.
    ''' </summary>
    Private Sub EnumerateShareinComputers(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String)

        Dim csLevel As Integer = 502
        Dim csBufPtr As IntPtr = IntPtr.Zero

        Dim DBDiskConnection As Object = Nothing
        Dim DBSecurityConnection As Object = Nothing
        Dim DBReportRecordDiskSet As Object = Nothing
        Dim DBReportRecordSecSet As Object = Nothing

        Dim myShareInfo As SELLETOCommon.Utilities.SHARE_INFO_502

        Dim eNRS As Integer

        Dim csCount As Integer
        Dim csTotalCount As Integer

        Dim i As Integer

        Dim connError As Integer
        Dim lngPingError As Long

        Dim strIPArray As List(Of String) = New List(Of String)

        Dim strIPAddressList As String = String.Empty

        Try

            lngPingError = 0
            ' An unreachable host is recorded with the ping error code and the text "Unable to
            ' Bind to computer", and no share call is made for it.
            If mDataComUtil.IsHostPinging(strServerName, lngPingError) Then

                If Not String.IsNullOrEmpty(strUserName) AndAlso Not String.IsNullOrEmpty(strPassword) Then
                    SELLETOCommon.Utilities.EstablishSession(strServerName, strUserName, strPassword, connError, 0)
                End If

                Dim resumeHandle As Integer = 0
                ' &HFFFFFFFF is -1 as an Integer and asks for all shares in one buffer, so
                ' resumeHandle is never looped on.
                eNRS = SELLETOCommon.Utilities.NetShareEnum(strServerName, csLevel, _
                                                              csBufPtr, &HFFFFFFFF, _
                                                              csCount, _
                                                              csTotalCount, resumeHandle)

                ' Only a successful call with at least one share is processed. A successful call
                ' that returns zero shares goes to the error branch below with code 0.
                If eNRS = 0 AndAlso csCount > 0 Then
                    Dim DestBufType As Type
                    Dim structSize As Integer
                    Dim lngBufferAddress As Long

                    ' csLevel is fixed at 502, so this always picks SHARE_INFO_502, and structSize
                    ' matches the structures read in the loop.
                    DestBufType = IIf(2 = csLevel, GetType(SELLETOCommon.Utilities.SHARE_INFO_2), GetType(SELLETOCommon.Utilities.SHARE_INFO_502))
                    structSize = Marshal.SizeOf(DestBufType)

                    i = 0

                    lngBufferAddress = csBufPtr.ToInt64

                    ' Both insert recordsets must open; if either fails, this host's shares are
                    ' skipped without an error row. The non-short-circuit And attempts the second
                    ' open even when the first fails.
                    If (mGlob.OpenDatabaseConnectionForInsert(gstrDataBaseName, ShareDiskquery, DBReportRecordDiskSet, DBDiskConnection) = True And mGlob.OpenDatabaseConnectionForInsert(gstrDataBaseName, ShareSecurityQuery, DBReportRecordSecSet, DBSecurityConnection) = True) Then
                        objProcessingDlg.EnableCancelButton(True)

                        ' Resolved once per host. All addresses are joined with commas, so two
                        ' addresses give "first,second", and the result is stored in every disk
                        ' row of this host.
                        strIPArray = GetIPAddress(strServerName)

                        If (strIPArray IsNot Nothing And strIPArray.Count > 0) Then

                            For Each strIP As String In strIPArray

                                strIPAddressList = strIPAddressList + strIP + ","

                            Next

                            strIPAddressList = strIPAddressList.TrimEnd(","c)
                        End If
                        ' The loop ends after csCount shares, or as soon as the dialog reports a
                        ' cancel.
                        While (i < csCount And mblnCollectionCanceled = False)

                            mblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                            If (mblnCollectionCanceled = True) Then
                                Exit While
                            End If
                            Dim pShare As IntPtr
                            pShare = New IntPtr(lngBufferAddress)
                            ' lngBufferAddress holds the buffer address and steps by structSize, so share i
                            ' is read at csBufPtr + i * structSize.
                            myShareInfo = CType(Marshal.PtrToStructure(pShare, GetType(SELLETOCommon.Utilities.SHARE_INFO_502)), SELLETOCommon.Utilities.SHARE_INFO_502)


                            objProcessingDlg.SetReportItemDescription("Processing item: " & "\\" & strServerName & "\" & myShareInfo.shi502_netname)

                            DBReportRecordDiskSet.AddNew()
                            DBReportRecordDiskSet("DomainName") = gstrDomainName
                            DBReportRecordDiskSet("Host Name") = strServerName
                            DBReportRecordDiskSet("Path") = myShareInfo.shi502_path
                            DBReportRecordDiskSet("Share Name") = myShareInfo.shi502_netname

                            If (Not myShareInfo.shi502_remark Is Nothing) Then
                                DBReportRecordDiskSet("Comment") = myShareInfo.shi502_remark
                            End If
                            DBReportRecordDiskSet("Current Uses") = myShareInfo.shi502_current_uses

                            ' A value of -1 in shi502_max_uses is stored as the text "Unlimited",
                            ' so this column holds either a number or that text.
                            If (myShareInfo.shi502_max_uses <> -1) Then
                                DBReportRecordDiskSet("Maximum Uses") = myShareInfo.shi502_max_uses
                            Else
                                DBReportRecordDiskSet("Maximum Uses") = "Unlimited"
                            End If
                            DBReportRecordDiskSet("IP Address") = strIPAddressList


                            DBReportRecordDiskSet.UpDate()

                            'Saving the details for Security Tab Report
                            If (Not myShareInfo.shi502_type = STYPE_IPC And Not myShareInfo.shi502_type = STYPE_PRINTQ) AndAlso myShareInfo.shi502_path <> String.Empty Then

                                ' Security rows are made only for shares that are neither IPC nor
                                ' print queues and have a path. A share without a descriptor gets
                                ' one synthetic row: "Admin Share" when its type equals
                                ' STYPE_SPECIAL, otherwise Everyone with "Allow - Full Control". A
                                ' share with a descriptor gets one row per ACE from GetSecurity,
                                ' which reads from the enumeration buffer before Finally frees it.
                                If (myShareInfo.shi502_security_descriptor = Nothing) Then
                                    DBReportRecordSecSet.AddNew()
                                    DBReportRecordSecSet("DomainName") = gstrDomainName
                                    DBReportRecordSecSet("Server Name") = strServerName
                                    DBReportRecordSecSet("SecShareName") = myShareInfo.shi502_netname

                                    If (STYPE_SPECIAL = myShareInfo.shi502_type) Then
                                        DBReportRecordSecSet("Security") = "Admin Share"
                                    Else
                                        DBReportRecordSecSet("User Name") = "Everyone"
                                        DBReportRecordSecSet("Security") = "Allow - Full Control"
                                    End If

                                    DBReportRecordSecSet.UpDate()
                                Else
                                    GetSecurity(strServerName, myShareInfo, DBReportRecordSecSet)
                                End If
                            End If

                            i = i + 1
                            lngBufferAddress = lngBufferAddress + structSize
                        End While
                        mGlob.CloseDatabaseConnectionForInsert(DBReportRecordSecSet, DBSecurityConnection)

                        mGlob.CloseDatabaseConnectionForInsert(DBReportRecordDiskSet, DBDiskConnection)
                    End If
                Else

                    ' Access denied gets a fixed message; any other code uses the system text from
                    ' Win32Exception.
                    If eNRS = errcode.ERROR_ACCESS_DENIED Then
                        mDataComUtil.SetErrorInfo(gstrDataBaseName, strServerName, gstrCollectionKey, gstrCollectionKey, eNRS, "Access Denied", csModuleName, "EnumerateSharesInComputer", "Domains", "")
                    Else
                        Dim objErr As New System.ComponentModel.Win32Exception(eNRS)
                        mDataComUtil.SetErrorInfo(gstrDataBaseName, strServerName, gstrCollectionKey, gstrCollectionKey, eNRS, objErr.Message, csModuleName, "EnumerateSharesInComputer", "Domains", "")
                        objErr = Nothing
                    End If
                End If
            Else
                mDataComUtil.SetErrorInfo(gstrDataBaseName, strServerName, gstrCollectionKey, gstrCollectionKey, lngPingError, "Unable to Bind to computer", csModuleName, "EnumerateSharesInComputer", "Domains", "")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "EnumerateSharesInCompuer")
        Finally
            If IntPtr.Zero <> csBufPtr Then
                SELLETOCommon.Utilities.NetApiBufferFree(csBufPtr)
            End If
            ' RemoveSession runs even when no session was established, with connError as
            ' EstablishSession left it, or 0.
            SELLETOCommon.Utilities.RemoveSession(strServerName, connError)

            If Not DBReportRecordSecSet Is Nothing AndAlso Not DBSecurityConnection Is Nothing Then
                mGlob.CloseDatabaseConnectionForInsert(DBReportRecordSecSet, DBSecurityConnection)
            End If
            If Not DBReportRecordDiskSet Is Nothing AndAlso Not DBDiskConnection Is Nothing Then
                mGlob.CloseDatabaseConnectionForInsert(DBReportRecordDiskSet, DBDiskConnection)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Single-computer version used for resource reports. Unlike the domain path it does no ping,
    ''' and its rows name the host as "\\" &amp; server and carry no DomainName or IP Address. The
    ''' progress bar tracks shares instead of hosts. A share without a descriptor is labelled "Admin
    ''' Share" when IsSpecialShare says so, and errors are filed under "Resources".
    ''' </summary>
    Private Sub EnumerateshareinComputerForResourcesReport(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String)

        Dim csLevel As Integer = 502
        Dim csBufPtr As IntPtr = IntPtr.Zero
        Dim qty As Int64

        Dim DBDiskConnection As Object = Nothing
        Dim DBSecurityConnection As Object = Nothing
        Dim DBReportRecordDiskSet As Object = Nothing
        Dim DBReportRecordSecSet As Object = Nothing

        Dim myShareInfo As SELLETOCommon.Utilities.SHARE_INFO_502

        Dim eNRS As Integer

        Dim csCount As Integer
        Dim csTotalCount As Integer

        Dim i As Integer

        Dim connError As Integer

        Dim objprgvalue As Long

        qty = 0
        objprgvalue = 0

        Try

            If Not String.IsNullOrEmpty(strUserName) AndAlso Not String.IsNullOrEmpty(strPassword) Then
                SELLETOCommon.Utilities.EstablishSession(strServerName, strUserName, strPassword, connError, 0)
            End If

            Dim resumeHandle As Integer = 0
            eNRS = SELLETOCommon.Utilities.NetShareEnum(strServerName, csLevel, _
                                                          csBufPtr, &HFFFFFFFF, _
                                                          csCount, _
                                                          csTotalCount, resumeHandle)

            ' These switches go to whichever worker mBackGroundWorker holds; in interactive runs
            ' BackgroundWorker1_DoWork has set it to the running one.
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
            If eNRS = 0 AndAlso csCount > 0 Then
                Dim DestBufType As Type
                Dim structSize As Integer
                Dim lngBufferAddress As Long

                qty = csCount

                objProcessingDlg.SetMaxProgressBarValue(qty)

                DestBufType = IIf(2 = csLevel, GetType(SELLETOCommon.Utilities.SHARE_INFO_2), GetType(SELLETOCommon.Utilities.SHARE_INFO_502))
                structSize = Marshal.SizeOf(DestBufType)

                i = 0

                lngBufferAddress = csBufPtr.ToInt64

                objProcessingDlg.SetReportDescription("Collecting " & gstrCollectionKey & " Information for " & mDataComUtil.Quotes(Comp_Name) & "...")
                objProcessingDlg.SetProgress(objprgvalue, qty)

                If (mGlob.OpenDatabaseConnectionForInsert(gstrDataBaseName, ShareDiskquery, DBReportRecordDiskSet, DBDiskConnection) = True And mGlob.OpenDatabaseConnectionForInsert(gstrDataBaseName, ShareSecurityQuery, DBReportRecordSecSet, DBSecurityConnection) = True) Then
                    objProcessingDlg.EnableCancelButton(True)

                    While (i < csCount)
                        mblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                        If (mblnCollectionCanceled = True) Then
                            Exit While
                        End If
                        Dim pShare As IntPtr
                        pShare = New IntPtr(lngBufferAddress)
                        myShareInfo = CType(Marshal.PtrToStructure(pShare, GetType(SELLETOCommon.Utilities.SHARE_INFO_502)), SELLETOCommon.Utilities.SHARE_INFO_502)
                        objProcessingDlg.SetReportItemDescription("Processing item: " & "\\" & strServerName & "\" & myShareInfo.shi502_netname)

                        DBReportRecordDiskSet.AddNew()
                        ' The host key includes the \\ prefix here, matching the host value used
                        ' in the status row of resource jobs.
                        DBReportRecordDiskSet("Host Name") = "\\" + strServerName
                        DBReportRecordDiskSet("Path") = myShareInfo.shi502_path
                        DBReportRecordDiskSet("Share Name") = myShareInfo.shi502_netname

                        If (Not myShareInfo.shi502_remark Is Nothing) Then
                            DBReportRecordDiskSet("Comment") = myShareInfo.shi502_remark
                        End If
                        DBReportRecordDiskSet("Current Uses") = myShareInfo.shi502_current_uses

                        If (myShareInfo.shi502_max_uses <> -1) Then
                            DBReportRecordDiskSet("Maximum Uses") = myShareInfo.shi502_max_uses
                        Else
                            DBReportRecordDiskSet("Maximum Uses") = "Unlimited"
                        End If
                        DBReportRecordDiskSet.UpDate()

                        'Saving the details for Security Tab Report
                        If (Not myShareInfo.shi502_type = STYPE_IPC And Not myShareInfo.shi502_type = STYPE_PRINTQ) AndAlso myShareInfo.shi502_path <> String.Empty Then
                            If (myShareInfo.shi502_security_descriptor = Nothing) Then
                                DBReportRecordSecSet.AddNew()
                                DBReportRecordSecSet("Host Name") = "\\" & strServerName
                                DBReportRecordSecSet("SecShareName") = myShareInfo.shi502_netname

                                ' The share type is fetched again with NetShareGetInfo at level 2
                                ' rather than taken from the 502 entry; any failure there counts
                                ' as not special.
                                If (IsSpecialShare(strServerName, myShareInfo.shi502_netname)) Then
                                    DBReportRecordSecSet("Security") = "Admin Share"
                                Else
                                    DBReportRecordSecSet("User Name") = "Everyone"
                                    DBReportRecordSecSet("Security") = "Allow - Full Control"
                                End If

                                DBReportRecordSecSet.UpDate()
                            Else
                                GetSecurityForResourcesReport(strServerName, myShareInfo, DBReportRecordSecSet)
                            End If
                        End If

                        ' Progress is reported before the counter moves, so the bar shows the
                        ' number of shares finished before this one; the first share shows 0.
                        objProcessingDlg.SetProgress(objprgvalue, qty)

                        objprgvalue = objprgvalue + 1
                        i = i + 1
                        lngBufferAddress = lngBufferAddress + structSize
                    End While

                    mGlob.CloseDatabaseConnectionForInsert(DBReportRecordSecSet, DBSecurityConnection)

                    mGlob.CloseDatabaseConnectionForInsert(DBReportRecordDiskSet, DBDiskConnection)
                End If
            Else
                If eNRS = errcode.ERROR_ACCESS_DENIED Then
                    mDataComUtil.SetErrorInfo(gstrDataBaseName, strServerName, gstrCollectionKey, gstrCollectionKey, eNRS, "Access Denied", csModuleName, "EnumerateSharesInCompuerForResourceReport", "Resources", "")
                Else
                    Dim objErr As New System.ComponentModel.Win32Exception(eNRS)
                    mDataComUtil.SetErrorInfo(gstrDataBaseName, strServerName, gstrCollectionKey, gstrCollectionKey, eNRS, objErr.Message, csModuleName, "EnumerateSharesInCompuerForResourceReport", "Resources", "")
                    objErr = Nothing
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "EnumerateSharesInCompuerForResourceReport")
        Finally
            If IntPtr.Zero <> csBufPtr Then
                SELLETOCommon.Utilities.NetApiBufferFree(csBufPtr)
            End If
            SELLETOCommon.Utilities.RemoveSession(strServerName, connError)
            If (DBReportRecordSecSet IsNot Nothing And DBSecurityConnection IsNot Nothing) Then
                mGlob.CloseDatabaseConnectionForInsert(DBReportRecordSecSet, DBSecurityConnection)
            End If
            If (DBReportRecordDiskSet IsNot Nothing AndAlso DBDiskConnection IsNot Nothing) Then
                mGlob.CloseDatabaseConnectionForInsert(DBReportRecordDiskSet, DBDiskConnection)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Asks NetShareGetInfo for level 2 information on one share and reports whether its type
    ''' equals STYPE_SPECIAL. It returns False when the call fails or throws, and frees the API
    ''' buffer in every case. No return type is declared, so callers receive the Boolean as Object.
    ''' </summary>
    Private Function IsSpecialShare(ByVal strServerName As String, ByVal strShareName As String)
        Dim bIsSpecial As Boolean = False

        Dim csBufPtr As IntPtr = IntPtr.Zero
        Dim eNRS As Integer = 0
        Dim csShareInfo As New SELLETOCommon.Utilities.SHARE_INFO_2

        Try
            eNRS = SELLETOCommon.Utilities.NetShareGetInfo(strServerName, strShareName, 2, csBufPtr)
            If eNRS = 0 Then
                csShareInfo = DirectCast(Marshal.PtrToStructure(csBufPtr, GetType(SELLETOCommon.Utilities.SHARE_INFO_2)), SELLETOCommon.Utilities.SHARE_INFO_2)
                If (csShareInfo.shi2_type = STYPE_SPECIAL) Then
                    bIsSpecial = True
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "IsSpecialShare")
        Finally
            If IntPtr.Zero <> csBufPtr Then
                SELLETOCommon.Utilities.NetApiBufferFree(csBufPtr)
            End If
        End Try

        Return bIsSpecial
    End Function

#Region "SaveShareFolderForDomainsToDB"

    'function to save the share details for the Domain_Resource report  in the database
    Public Sub SaveShareFolderForDomainsToDB(ByVal CollectedShares As SELLETOCommon.Utilities.ShareCollection)

        ' Inserts one row per share in CollectedShares, with "\\" & Comp_Name as the server, into
        ' tblShares on the Access backend. On the SQL backend the rows go to EnumerationtblShares
        ' in the database named by GetSQLTablesName.
        Dim DBConnection As Object = Nothing
        Dim rsRecordSet As Object = Nothing
        Dim bDBReturn As Boolean = False
        Dim bFileReturn As Boolean = False

        Try

            If ADConnectionManager.BackEndDatabase = 0 Then

                bDBReturn = mGlob.OpenConnection(DBConnection, gstrDataBaseName)

                If bDBReturn Then
                    ' The WHERE 1=2 filter returns no rows and gives an empty updatable recordset
                    ' used only for AddNew.
                    bFileReturn = mGlob.OpenRecordSet(rsRecordSet, "Select * from tblShares where 1=2", DBConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                End If

            Else

                bDBReturn = mGlob.OpenDBConnectionEx(DBConnection, ADConnectionManager.GetSQLTablesName())

                If bDBReturn Then
                    bFileReturn = mGlob.OpenRecordsetEx(DBConnection, rsRecordSet, "Select * from [" + "EnumerationtblShares" + "] where 1=2")
                End If

            End If

            If bDBReturn Then

                If bFileReturn Then

                    For Each ShareName As SELLETOCommon.Utilities.ShareType In CollectedShares.Shares

                        rsRecordSet.AddNew()
                        rsRecordSet("Server Name") = "\\" & Comp_Name
                        rsRecordSet("Share Name") = ShareName.Name
                        rsRecordSet("Share Path") = ShareName.Path
                        rsRecordSet.Update()

                    Next

                End If


            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "SaveShareFolderDetailsToDB")
        Finally

            ' Cleanup follows the backend that was opened, so BackEndDatabase must not change
            ' between opening and this point.
            If ADConnectionManager.BackEndDatabase = 0 Then

                mGlob.CloseRecordset(rsRecordSet, True)

            Else

                mGlob.CloseRecordsetEx(rsRecordSet)

            End If

            If ADConnectionManager.BackEndDatabase = 0 Then

                mGlob.CloseConnection(DBConnection)

            Else

                mGlob.CloseDBConnectionEx(DBConnection)

            End If

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Writes the DACL of one share as rows in the domain security recordset. A failed DACL read
    ''' gives one "Not Available" row, and a null DACL gives one Everyone/Full Control row.
    ''' Otherwise, when a DACL is present, each ACE gives a row with the account name and "Allow -
    ''' ..." or "Deny - ..." from DirectoryMaskToString. The descriptor pointer comes from the
    ''' NetShareEnum buffer, so this must run before the caller frees it.
    ''' </summary>
    Public Sub GetSecurity(ByVal ServerName As String, ByRef ShareInfo As SELLETOCommon.Utilities.SHARE_INFO_502, ByRef objRecdSet As Object)

        Dim pPackage As IntPtr = Nothing
        Dim fFileHasFullControl As Boolean
        Dim bDaclDefaulted As Boolean
        Dim bResult As Boolean
        Dim strShareAclType As String
        Dim strUserName As String
        Dim aclsize As UInteger
        Dim iCount As Integer
        Dim AceResult As IntPtr
        Dim acls As New SELLETOCommon.Utilities.ACL_SIZE_INFORMATION
        Try

            If ShareInfo.shi502_security_descriptor <> 0 Then
                ' fFileHasFullControl receives the DaclPresent flag; the ACE rows below are
                ' written only when it is True.
                bResult = GetSecurityDescriptorDacl(ShareInfo.shi502_security_descriptor, fFileHasFullControl, pPackage, bDaclDefaulted)
                If bResult = False Then
                    objRecdSet.AddNew()
                    objRecdSet("DomainName") = gstrDomainName
                    objRecdSet("Server Name") = ServerName
                    objRecdSet("SecShareName") = ShareInfo.shi502_netname
                    objRecdSet("Security") = "Not Available"
                    objRecdSet.UpDate()
                    Exit Sub
                End If

                ' A DACL that is present but null is recorded as Everyone with full control.
                If (pPackage = IntPtr.Zero) Then
                    objRecdSet.AddNew()
                    objRecdSet("DomainName") = gstrDomainName
                    objRecdSet("Server Name") = ServerName
                    objRecdSet("SecShareName") = ShareInfo.shi502_netname
                    objRecdSet("User Name") = "Everyone"
                    objRecdSet("Security") = "Allow - Full Control"
                    objRecdSet.UpDate()
                    Exit Sub
                End If

                If fFileHasFullControl Then

                    aclsize = Marshal.SizeOf(GetType(SELLETOCommon.Utilities.ACL_SIZE_INFORMATION))
                    iCount = 0
                    strShareAclType = String.Empty
                    Dim acheader As SELLETOCommon.Utilities.ACE_HEADER
                    Dim Permission As Int32
                    Dim access_ace As ACCESS_ACE
                    Dim pSid As New IntPtr
                    ' GetAce returns False past the last ACE, which ends the loop; iCount indexes
                    ' ACEs, one row each.
                    While GetAce(pPackage, iCount, AceResult)
                        acheader = DirectCast(Marshal.PtrToStructure(AceResult, GetType(SELLETOCommon.Utilities.ACE_HEADER)), SELLETOCommon.Utilities.ACE_HEADER)
                        objRecdSet.AddNew()
                        objRecdSet("DomainName") = gstrDomainName
                        objRecdSet("Server Name") = ServerName
                        objRecdSet("SecShareName") = ShareInfo.shi502_netname

                        Dim dwSize As Int32
                        Dim dwBytesData As Int32


                        strUserName = String.Empty
                        dwSize = 0
                        dwBytesData = 0
                        Permission = 0
                        ' Only AceType 0 and 1 are decoded into access_ace and resolved to an
                        ' account; other types still produce a row, with an empty user name.
                        If (acheader.AceType = 0 Or acheader.AceType = 1) Then


                            access_ace = DirectCast(Marshal.PtrToStructure(AceResult, GetType(ACCESS_ACE)), ACCESS_ACE)
                            ' The SID begins right after the 4-byte header and the 4-byte mask,
                            ' hence AceResult + 8.
                            pSid = New IntPtr(AceResult.ToInt64 + 8)
                            Dim strDomName As String = String.Empty
                            mDataComUtil.TranslateAccountSid(New SecurityIdentifier(pSid), ServerName, strUserName, String.Empty)

                        End If

                        strShareAclType = DirectoryMaskToString(access_ace.AccessMask)

                        Dim strAllowOrDeny As String = String.Empty
                        ' AceType 0 is an allow entry, and any other type is written as "Deny".
                        ' For example, type 0 with mask 0x1F01FF gives "Allow - Full Control", and
                        ' type 1 with 0x1200A9 gives "Deny - Read".
                        If (access_ace.AceHeader.AceType = 0) Then
                            strAllowOrDeny = "Allow"
                        Else
                            strAllowOrDeny = "Deny"
                        End If

                        objRecdSet("User Name") = strUserName
                        objRecdSet("Security") = strAllowOrDeny + " - " + strShareAclType

                        objRecdSet.UpDate()
                        iCount = iCount + 1
                    End While

                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "GetSecurity")
        End Try

    End Sub

    ''' <summary>
    ''' Same decoding as GetSecurity, but rows carry "\\" &amp; server in Host Name instead of
    ''' DomainName and Server Name, and the ACE loop also stops once mblnCollectionCanceled is True.
    ''' </summary>
    Public Sub GetSecurityForResourcesReport(ByVal ServerName As String, ByRef ShareInfo As SELLETOCommon.Utilities.SHARE_INFO_502, ByRef objRecdSet As Object)

        Dim pPackage As IntPtr = Nothing
        Dim fFileHasFullControl As Boolean
        Dim bDaclDefaulted As Boolean
        Dim bResult As Boolean
        Dim strShareAclType As String
        Dim strUserName As String
        Dim aclsize As UInteger
        Dim iCount As Integer
        Dim AceResult As IntPtr
        Dim acls As New SELLETOCommon.Utilities.ACL_SIZE_INFORMATION
        Try

            If ShareInfo.shi502_security_descriptor <> 0 Then
                bResult = GetSecurityDescriptorDacl(ShareInfo.shi502_security_descriptor, fFileHasFullControl, pPackage, bDaclDefaulted)
                If bResult = False Then

                    objRecdSet.AddNew()
                    objRecdSet("Host Name") = "\\" & ServerName
                    objRecdSet("SecShareName") = ShareInfo.shi502_netname
                    objRecdSet("Security") = "Not Available"
                    objRecdSet.UpDate()
                    Exit Sub
                End If

                If (pPackage = IntPtr.Zero) Then

                    objRecdSet.AddNew()
                    objRecdSet("Host Name") = "\\" & ServerName
                    objRecdSet("SecShareName") = ShareInfo.shi502_netname
                    objRecdSet("User Name") = "Everyone"
                    objRecdSet("Security") = "Allow - Full Control"
                    objRecdSet.UpDate()
                    Exit Sub
                End If

                If fFileHasFullControl Then

                    aclsize = Marshal.SizeOf(GetType(SELLETOCommon.Utilities.ACL_SIZE_INFORMATION))
                    iCount = 0
                    strShareAclType = String.Empty
                    Dim acheader As SELLETOCommon.Utilities.ACE_HEADER
                    Dim Permission As Int32
                    Dim access_ace As ACCESS_ACE
                    Dim pSid As New IntPtr
                    ' A cancel stops the listing of further ACEs of this share; rows already
                    ' written stay in the recordset.
                    While GetAce(pPackage, iCount, AceResult) And Not mblnCollectionCanceled = True
                        acheader = DirectCast(Marshal.PtrToStructure(AceResult, GetType(SELLETOCommon.Utilities.ACE_HEADER)), SELLETOCommon.Utilities.ACE_HEADER)
                        objRecdSet.AddNew()
                        objRecdSet("Host Name") = "\\" & ServerName
                        objRecdSet("SecShareName") = ShareInfo.shi502_netname

                        Dim dwSize As Int32
                        Dim dwBytesData As Int32


                        strUserName = String.Empty
                        dwSize = 0
                        dwBytesData = 0
                        Permission = 0
                        If (acheader.AceType = 0 Or acheader.AceType = 1) Then

                            access_ace = DirectCast(Marshal.PtrToStructure(AceResult, GetType(ACCESS_ACE)), ACCESS_ACE)
                            pSid = New IntPtr(AceResult.ToInt64 + 8)
                            Dim strDomName As String = String.Empty
                            mDataComUtil.TranslateAccountSid(New SecurityIdentifier(pSid), ServerName, strUserName, String.Empty)

                        End If

                        strShareAclType = DirectoryMaskToString(access_ace.AccessMask)

                        Dim strAllowOrDeny As String = String.Empty
                        If (access_ace.AceHeader.AceType = 0) Then
                            strAllowOrDeny = "Allow"
                        Else
                            strAllowOrDeny = "Deny"
                        End If

                        objRecdSet("User Name") = strUserName
                        objRecdSet("Security") = strAllowOrDeny + " - " + strShareAclType

                        objRecdSet.UpDate()
                        iCount = iCount + 1
                    End While

                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "GetSecurityForResourceReport")
        End Try

    End Sub
    ''' <summary>
    ''' Reads a share's DACL like GetSecurity but shows results in message boxes instead of writing
    ''' rows. A null DACL shows a fixed message, and each ACE shows its DirectoryMaskToString text.
    ''' Account names go through the two-call LookupAccountSid pattern and fall back to the string
    ''' form of the SID when the lookup reports 1332.
    ''' </summary>
    Public Sub GetSecurity_test(ByVal ServerName As String, ByRef ShareInfo As SELLETOCommon.Utilities.SHARE_INFO_502, ByRef DbConnection As SELLETOCommon.DatabaseInfo)
        Dim pPackage As IntPtr = Nothing
        Dim fFileHasFullControl As Boolean
        Dim bDaclDefaulted As Boolean
        Dim bResult As Boolean
        Dim strShareAclType As String
        Dim strUserName As String
        Dim aclsize As UInteger
        Dim iCount As Integer
        Dim AceResult As IntPtr
        Dim StrSID As IntPtr
        Dim ace As ACCESS_ACE

        Dim out As String
        Try

            If ShareInfo.shi502_security_descriptor <> 0 Then

                bResult = GetSecurityDescriptorDacl(ShareInfo.shi502_security_descriptor, fFileHasFullControl, pPackage, bDaclDefaulted)

                If fFileHasFullControl Then

                    If (pPackage = IntPtr.Zero) Then

                        MessageBox.Show("EveryOne=Deny-Full Control")

                    Else

                        Dim acls As New SELLETOCommon.Utilities.ACL_SIZE_INFORMATION
                        aclsize = Marshal.SizeOf(GetType(SELLETOCommon.Utilities.ACL_SIZE_INFORMATION))

                        iCount = 0

                        strShareAclType = String.Empty
                        While (GetAce(pPackage, iCount, AceResult))
                            Dim acHeader As SELLETOCommon.Utilities.ACE_HEADER
                            acHeader = DirectCast(Marshal.PtrToStructure(AceResult, GetType(SELLETOCommon.Utilities.ACE_HEADER)), SELLETOCommon.Utilities.ACE_HEADER)

                            strUserName = String.Empty

                            Dim dwSize As Integer = 0
                            Dim dwBytesData As Integer
                            Dim Permission As Integer
                            If (acHeader.AceType = 0 Or acHeader.AceType = 1) Then

                                ace = DirectCast(Marshal.PtrToStructure(AceResult, GetType(ACCESS_ACE)), ACCESS_ACE)

                                Dim pSid As New IntPtr(AceResult.ToInt64 + 8)

                                Dim strDomName As String = String.Empty
                                ' The first call, with both sizes 0, fails and writes the needed
                                ' lengths into dwSize and dwBytesData; the buffers are then padded
                                ' to those lengths plus one and the call is repeated.
                                If Not LookupAccountSid(ServerName, pSid, strUserName, dwSize, strDomName, dwBytesData, Permission) Then
                                    strUserName = StrDup(dwSize + 1, " ")
                                    strDomName = StrDup(dwBytesData + 1, " ")
                                    LookupAccountSid(ServerName, pSid, strUserName, dwSize, strDomName, dwBytesData, Permission)
                                    Dim err As Integer = Marshal.GetLastWin32Error()
                                    If (err <> 1332) Then ' ERROR_NONE_MAPPED
                                        dwBytesData = 0
                                        strUserName = "Error: LookupAccountSid: " + err.ToString()
                                        dwSize = Len(strUserName)
                                    Else
                                        ' ConvertSidToStringSid gives the S-1-... text, which is
                                        ' used as the name when no account maps to the SID.
                                        If Not ConvertSidToStringSid(pSid, StrSID) Then
                                            err = Marshal.GetLastWin32Error()
                                            dwBytesData = 0
                                            strUserName = "Error: ConvertSidToStringSid: " + err.ToString()
                                            dwSize = Len(strUserName)
                                        Else
                                            out = Marshal.PtrToStringAuto(StrSID)
                                            Marshal.FreeHGlobal(StrSID)
                                            dwBytesData = 0
                                            strUserName = out
                                            dwSize = Len(strUserName)
                                        End If
                                    End If
                                End If
                            End If

                            strShareAclType = DirectoryMaskToString(ace.AccessMask)

                            MessageBox.Show(strShareAclType)

                            iCount = iCount + 1
                        End While

                    End If

                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, csModuleName, "GetSecurity")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the DACL of a local or UNC file or folder as ACE_Entry rows. Errors come back as a
    ''' one-element array whose ACE_Name holds an "Error: ..." text cut to 255 characters. The
    ''' descriptor is read with two GetFileSecurity calls. Each allow or deny ACE becomes an entry
    ''' with account name, permission text, inherited flag and, for folders, scope. The descriptor
    ''' memory is freed before returning.
    ''' </summary>
    Public Function GetFileACL(ByVal file As String) As ACE_Entry()
        Dim ret(0) As ACE_Entry
        Dim aceold As New ACCESS_ACE
        Dim pSid As IntPtr
        Dim pAce As New ACEHeader
        Dim fFileHasFullControl As Boolean
        Dim pPackage As IntPtr
        Dim bDaclDefaulted As Boolean
        Dim sUser As String
        Dim dwSize As Integer
        Dim iPermission As Integer
        Dim bIsFile As Boolean = True
        Dim dwBytesData As Integer
        Dim sDomain As String
        Dim iRertunredError As Integer

        ' A path that is neither an existing file nor an existing directory returns at once; an
        ' existing directory switches the permission text to the directory labels.
        If Not System.IO.File.Exists(file) Then
            If Not System.IO.Directory.Exists(file) Then
                ret(0).ACE_Name = Left("Error: " & file & " doesn't exist!", 255)
                Return ret
            Else
                'Folder
                bIsFile = False
            End If
        End If
        Dim lpDevMode As IntPtr = New IntPtr(0)
        ' First call to GetFileSecurity with length 0 just to determine the length to allocate
        Dim nDevModeLength As Integer = 0

        GetFileSecurity(file, SECURITY_INFORMATION.DACL_SECURITY_INFORMATION, lpDevMode, 0, nDevModeLength)
        ' The DACL pointer obtained below points into this block, so the block is freed only after
        ' the ACE loop, or on an early error return.
        lpDevMode = Marshal.AllocHGlobal(nDevModeLength)

        ' The second call to GetFileSecurity will successfully get the information
        Dim nBytes As Integer = nDevModeLength
        ' Comparing the Boolean result with 0 is True when the call fails.
        If (GetFileSecurity(file, SECURITY_INFORMATION.DACL_SECURITY_INFORMATION, lpDevMode, nBytes, nDevModeLength) = 0) Then
            iRertunredError = Marshal.GetLastWin32Error()

            ret(0).ACE_Name = Left("Error: GetFileSecurity: " & iRertunredError.ToString, 255)
            Marshal.FreeHGlobal(lpDevMode)
            Return ret
        End If

        If Not GetSecurityDescriptorDacl(lpDevMode, fFileHasFullControl, pPackage, bDaclDefaulted) Then

            iRertunredError = Marshal.GetLastWin32Error()

            ret(0).ACE_Name = Left("Error: GetSecurityDescriptorDacl: " & iRertunredError.ToString, 255)

            Marshal.FreeHGlobal(lpDevMode)
            Return ret
        End If

        Dim iCount As Integer = 0
        ' pSid here receives each ACE pointer; the SID itself is read from pSid + 8 further down.
        While GetAce(pPackage, iCount, pSid)
            pAce = DirectCast(Marshal.PtrToStructure(pSid, GetType(ACEHeader)), ACEHeader)

            If (pAce.AceType = 0 Or pAce.AceType = 1) Then
                aceold = DirectCast(Marshal.PtrToStructure(pSid, GetType(ACCESS_ACE)), ACCESS_ACE)

                dwSize = 64 'should be enough to hold (256+1)*2 because of Unicode

                dwBytesData = 64
                sUser = Space(dwSize)
                sDomain = Space(dwBytesData)

                Dim sServerName As String
                If file.StartsWith("\\") Then
                    ' For \\srv\share\dir, splitting on \ gives "", "", "srv", "share", "dir", so
                    ' element 2 is the server name passed to LookupAccountSid; other paths pass an
                    ' empty name.
                    sServerName = file.Split("\"c)(2)
                Else
                    sServerName = ""
                End If

                Dim pSidData As New IntPtr(pSid.ToInt64 + 8)


                ' dwSize and dwBytesData start at 64 characters; on success they receive the
                ' actual name and domain lengths, which are used below to cut the padded buffers.
                If Not LookupAccountSid(sServerName, pSidData, sUser, dwSize, sDomain, dwBytesData, iPermission) Then
                    iRertunredError = Marshal.GetLastWin32Error()
                    ' 1332, as the note below says, means no account maps to the SID, so the SID
                    ' string is used instead; any other failure stores the error text.
                    If (iRertunredError <> 1332) Then
                        'if (eresult != ERROR_NONE_MAPPED)        // No mapping for this SID
                        dwBytesData = 0
                        sUser = "Error: LookupAccountSid: " + iRertunredError.ToString()
                        dwSize = Len(sUser)
                    Else
                        Dim StrSID As IntPtr
                        If Not ConvertSidToStringSid(pSidData, StrSID) Then
                            iRertunredError = Marshal.GetLastWin32Error()
                            dwBytesData = 0
                            sUser = "Error: ConvertSidToStringSid: " + iRertunredError.ToString()
                            dwSize = Len(sUser)
                        Else
                            Dim out As String = Marshal.PtrToStringAuto(StrSID)
                            Marshal.FreeHGlobal(StrSID)
                            dwBytesData = 0
                            sUser = out
                            dwSize = Len(sUser)
                        End If
                    End If
                End If


                Dim strUser As String
                ' A domain D and user U give "D\U". Error texts and SID strings set dwBytesData to
                ' 0, so they appear on their own.
                If dwBytesData > 0 Then
                    strUser = Left(sDomain, dwBytesData) & "\" & Left(sUser, dwSize)
                Else
                    strUser = Left(sUser, dwSize)
                End If

                ' The array is sized by ACE index, so an ACE of another type lying between two
                ' allow or deny ACEs leaves its slot as an empty entry.
                ReDim Preserve ret(iCount)

                If pAce.AceType = 0 Then
                    ret(iCount).ACE_Type = "Allow"
                Else
                    ret(iCount).ACE_Type = "Deny"
                End If

                ret(iCount).ACE_Name = strUser

                If bIsFile Then
                    ret(iCount).ACE_Permission = FileMaskToString(aceold.AccessMask)
                Else
                    ret(iCount).ACE_Permission = DirectoryMaskToString(aceold.AccessMask)
                End If

                ' Bit 0x10 in the flags byte marks the entry as inherited. For example, flags 0x13
                ' give ACE_Inherited True and, for a folder, the scope "This folder, subfolders
                ' and files".
                If (aceold.AceHeader.AceFlags And AceFlags.INHERITED_ACE) Then
                    ret(iCount).ACE_Inherited = True
                Else
                    ret(iCount).ACE_Inherited = False
                End If

                If Not bIsFile Then ret(iCount).ACE_Scope = ACEFlagToString(aceold.AceHeader.AceFlags)
            End If

            iCount += 1

        End While

        Marshal.FreeHGlobal(lpDevMode)
        Return ret
    End Function

    ''' <summary>
    ''' Maps a file access mask to a label by exact match, so a mask with any extra bit falls to the
    ''' Special branch. Examples: 0x1F01FF gives "Full Control", 0x1301BF (the read, write and
    ''' execute composites plus DELETE) gives "Modify", 0x1200A9 gives "Read &amp; Execute" and
    ''' 0x120089 gives "Read".
    ''' </summary>
    Public Function FileMaskToString(ByVal mask As Integer) As String
        Select Case mask
            Case FileAccessType.FILE_ALL_ACCESS
                FileMaskToString = "Full Control"
            Case FileAccessType.FILE_GENERIC_READ Or FileAccessType.FILE_GENERIC_WRITE Or FileAccessType.FILE_GENERIC_EXECUTE Or FileAccessType.DELETE
                FileMaskToString = "Modify"
            Case FileAccessType.FILE_GENERIC_READ Or FileAccessType.FILE_EXECUTE
                FileMaskToString = "Read & Execute"
            Case FileAccessType.FILE_GENERIC_READ
                FileMaskToString = "Read"
            Case FileAccessType.FILE_GENERIC_WRITE
                FileMaskToString = "Write"
            Case FileAccessType.FILE_GENERIC_EXECUTE
                FileMaskToString = "Execute"
            Case Else
                ' The Special text lists each recognised bit and then trims the trailing comma;
                ' for example, 0x30000 gives "Special (0x30000): Delete,Read Permissions".
                FileMaskToString = "Special (0x" & Hex(mask) & "): "
                If mask And FileAccessType.FILE_EXECUTE Then FileMaskToString &= "Execute File,"
                If mask And FileAccessType.FILE_READ_DATA Then FileMaskToString &= "Read Data,"
                If mask And FileAccessType.FILE_READ_ATTRIBUTES Then FileMaskToString &= "Read Attributes,"
                If mask And FileAccessType.FILE_READ_EA Then FileMaskToString &= "Read Extended Attributes,"
                If mask And FileAccessType.FILE_WRITE_DATA Then FileMaskToString &= "Write Data,"
                If mask And FileAccessType.FILE_APPEND_DATA Then FileMaskToString &= "Append Data,"
                If mask And FileAccessType.FILE_WRITE_ATTRIBUTES Then FileMaskToString &= "Write Attributes,"
                If mask And FileAccessType.FILE_WRITE_EA Then FileMaskToString &= "Write Extended Attributes,"
                If mask And FileAccessType.DELETE Then FileMaskToString &= "Delete,"
                If mask And FileAccessType.READ_CONTROL Then FileMaskToString &= "Read Permissions,"
                If mask And FileAccessType.WRITE_DAC Then FileMaskToString &= "Change Permissions,"
                If mask And FileAccessType.WRITE_OWNER Then FileMaskToString &= "Take Ownership,"

                If FileMaskToString.EndsWith(",") Then FileMaskToString = FileMaskToString.TrimEnd(","c)
        End Select
    End Function

    ''' <summary>
    ''' Directory version of the mask labels; it is Shared, so it works without an instance. Only
    ''' exact matches are labelled: 0x1F01FF gives "Full Control", 0x1301BF "Change", 0x1200A9 or
    ''' 0x120089 "Read", 0x1200A0 "List Folder Contents", 0x120116 "Write" and 0x10000000 "Generic
    ''' Full Control". Masks built only from generic bits get the other "Generic ..." labels.
    ''' </summary>
    Public Shared Function DirectoryMaskToString(ByVal mask As Integer) As String
        Select Case mask
            Case DirectoryAccessType.FILE_ALL_ACCESS
                DirectoryMaskToString = "Full Control"
            Case DirectoryAccessType.FILE_GENERIC_READ Or DirectoryAccessType.FILE_GENERIC_WRITE Or DirectoryAccessType.FILE_GENERIC_EXECUTE Or DirectoryAccessType.DELETE
                DirectoryMaskToString = "Change"
            Case DirectoryAccessType.FILE_GENERIC_READ Or DirectoryAccessType.FILE_TRAVERSE
                DirectoryMaskToString = "Read"
            Case DirectoryAccessType.FILE_GENERIC_EXECUTE
                DirectoryMaskToString = "List Folder Contents"
            Case DirectoryAccessType.FILE_GENERIC_READ
                DirectoryMaskToString = "Read"
            Case DirectoryAccessType.FILE_GENERIC_WRITE
                DirectoryMaskToString = "Write"
            Case DirectoryAccessType.GENERIC_ALL
                DirectoryMaskToString = "Generic Full Control"
            Case DirectoryAccessType.GENERIC_WRITE Or DirectoryAccessType.GENERIC_READ Or DirectoryAccessType.GENERIC_EXECUTE Or DirectoryAccessType.DELETE
                DirectoryMaskToString = "Generic Modify"
            Case DirectoryAccessType.GENERIC_READ Or DirectoryAccessType.GENERIC_EXECUTE
                DirectoryMaskToString = "Generic Read & Execute"
            Case DirectoryAccessType.GENERIC_EXECUTE
                DirectoryMaskToString = "Generic List Folder Contents"
            Case DirectoryAccessType.GENERIC_READ
                DirectoryMaskToString = "Generic Read"
            Case DirectoryAccessType.GENERIC_WRITE
                DirectoryMaskToString = "Generic Write"
            Case Else
                ' Bits without a label, such as SYNCHRONIZE, add no text; for example, 0x100020
                ' gives "Special (0x100020): Traverse Folder" after the trailing comma is trimmed.
                DirectoryMaskToString = "Special (0x" & Hex(mask) & "): "
                If mask And DirectoryAccessType.FILE_TRAVERSE Then DirectoryMaskToString &= "Traverse Folder,"
                If mask And DirectoryAccessType.FILE_LIST_DIRECTORY Then DirectoryMaskToString &= "List Folder,"
                If mask And DirectoryAccessType.FILE_READ_ATTRIBUTES Then DirectoryMaskToString &= "Read Attributes,"
                If mask And DirectoryAccessType.FILE_READ_EA Then DirectoryMaskToString &= "Read Extended Attributes,"
                If mask And DirectoryAccessType.FILE_ADD_FILE Then DirectoryMaskToString &= "Create Files,"
                If mask And DirectoryAccessType.FILE_ADD_SUBDIRECTORY Then DirectoryMaskToString &= "Create Folders,"
                If mask And DirectoryAccessType.FILE_WRITE_ATTRIBUTES Then DirectoryMaskToString &= "Write Attributes,"
                If mask And DirectoryAccessType.FILE_WRITE_EA Then DirectoryMaskToString &= "Write Extended Attributes,"
                If mask And DirectoryAccessType.DELETE Then DirectoryMaskToString &= "Delete,"
                If mask And DirectoryAccessType.FILE_DELETE_CHILD Then DirectoryMaskToString &= "Delete Subfolders & Files,"
                If mask And DirectoryAccessType.READ_CONTROL Then DirectoryMaskToString &= "Read Permissions,"
                If mask And DirectoryAccessType.WRITE_DAC Then DirectoryMaskToString &= "Change Permissions,"
                If mask And DirectoryAccessType.WRITE_OWNER Then DirectoryMaskToString &= "Take Ownership,"

                If DirectoryMaskToString.EndsWith(",") Then DirectoryMaskToString = DirectoryMaskToString.TrimEnd(","c)
        End Select
    End Function

    ''' <summary>
    ''' Turns an ACE flags byte into the scope text shown for folder entries. Every named case
    ''' accepts the value with and without INHERITED_ACE, so inheritance does not change the scope.
    ''' For example, 0x0B (object, container and inherit-only) gives "Subfolders and files only".
    ''' </summary>
    Public Function ACEFlagToString(ByVal flag As Byte) As String
        Select Case flag
            Case 0, AceFlags.INHERITED_ACE
                ACEFlagToString = "This folder only"
            Case AceFlags.OBJECT_INHERIT_ACE Or AceFlags.CONTAINER_INHERIT_ACE, AceFlags.OBJECT_INHERIT_ACE Or AceFlags.CONTAINER_INHERIT_ACE Or AceFlags.INHERITED_ACE
                ACEFlagToString = "This folder, subfolders and files"
            Case AceFlags.CONTAINER_INHERIT_ACE, AceFlags.CONTAINER_INHERIT_ACE Or AceFlags.INHERITED_ACE
                ACEFlagToString = "This folder and subfolders"
            Case AceFlags.OBJECT_INHERIT_ACE, AceFlags.OBJECT_INHERIT_ACE Or AceFlags.INHERITED_ACE
                ACEFlagToString = "This folder and files"
            Case AceFlags.CONTAINER_INHERIT_ACE Or AceFlags.OBJECT_INHERIT_ACE Or AceFlags.INHERIT_ONLY_ACE, AceFlags.CONTAINER_INHERIT_ACE Or AceFlags.OBJECT_INHERIT_ACE Or AceFlags.INHERIT_ONLY_ACE Or AceFlags.INHERITED_ACE
                ACEFlagToString = "Subfolders and files only"
            Case AceFlags.CONTAINER_INHERIT_ACE Or AceFlags.INHERIT_ONLY_ACE, AceFlags.CONTAINER_INHERIT_ACE Or AceFlags.INHERIT_ONLY_ACE Or AceFlags.INHERITED_ACE
                ACEFlagToString = "Subfolders only"
            Case AceFlags.OBJECT_INHERIT_ACE Or AceFlags.INHERIT_ONLY_ACE, AceFlags.OBJECT_INHERIT_ACE Or AceFlags.INHERIT_ONLY_ACE Or AceFlags.INHERITED_ACE
                ACEFlagToString = "Files only"
            Case Else
                ' Unmatched flags list their bits and keep the final comma; for example, 0x7 gives
                ' "Special (0x7): Object,Container,No Propagate,".
                ACEFlagToString = "Special (0x" & Hex(flag) & "): "
                If flag And AceFlags.OBJECT_INHERIT_ACE Then ACEFlagToString &= "Object,"
                If flag And AceFlags.CONTAINER_INHERIT_ACE Then ACEFlagToString &= "Container,"
                If flag And AceFlags.NO_PROPAGATE_INHERIT_ACE Then ACEFlagToString &= "No Propagate,"
                If flag And AceFlags.INHERIT_ONLY_ACE Then ACEFlagToString &= "Inherit Only,"
                If flag And AceFlags.INHERITED_ACE Then ACEFlagToString &= "Inherited,"
                If flag And AceFlags.SUCCESSFUL_ACCESS_ACE_FLAG Then ACEFlagToString &= "Successful,"
                If flag And AceFlags.FAILED_ACCESS_ACE_FLAG Then ACEFlagToString &= "Failed,"

        End Select
    End Function

    ''' <summary>
    ''' Raised by the dialog when the user cancels. The loops also poll the dialog's own
    ''' mblnCollectionCanceled field, so either route stops them.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnCollectionCanceled = True
    End Sub


#End Region

#Region "GetIPAddress"
    ''' <summary>
    ''' Resolves a host name through DNS and returns each address as text. A failed lookup is logged
    ''' and yields an empty list, never Nothing, so callers can test Count directly.
    ''' </summary>
    Public Function GetIPAddress(ByVal hostName As String) As List(Of String)

        Dim arrAdress As System.Net.IPAddress
        Dim hostEntry As System.Net.IPHostEntry
        Dim iPAddressList As List(Of String) = New List(Of String)()

        Try
            hostEntry = System.Net.Dns.GetHostEntry(hostName)

            For Each arrAdress In hostEntry.AddressList
                iPAddressList.Add(arrAdress.ToString())
            Next
        Catch ex As Exception

            WriteToLog(Err.Number, Err.Description, csModuleName, "GetIPAddress")

        End Try

        Return iPAddressList

    End Function

#End Region
    ''' <summary>
    ''' Finishes an interactive run. It closes the dialog in every case and, unless the worker
    ''' reports cancellation, writes the same "D" or "C" status as the schedule path of
    ''' PrepareReport. The cancel button is disabled last.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted


        Dim objReportsUI As Object = Nothing
        Dim objApp As Object = Nothing
        Dim strReportGeneratedDate As String = String.Empty

        'If error occurs close the progress bar
        If e.Cancelled Then
            objProcessingDlg.CloseDialog()
        Else
            'Otherwise
            objProcessingDlg.CloseDialog()
            If (mblnCollectionCanceled = False) Then
                mblnCollectionComplete = True
            End If

            Dim StrResjobstatus As String
            StrResjobstatus = "D"
            If Not mblnCollectionComplete Then
                StrResjobstatus = "C"
            End If

            strReportGeneratedDate = Format(Now, "dd MMM, yyyy, hh:mm:ss tt")

            If _IsResourceJob = True Then
                mDataComUtil.SetReportCollectionStatus("", "\\" & Comp_Name, StrStatus, gstrCollectionKey, gstrDataBaseName, StrResjobstatus, "Resources", SQLResName, strReportGeneratedDate)
            Else

                mDataComUtil.SetReportCollectionStatus(gstrDomainName, "", StrStatus, gstrCollectionKey, gstrDataBaseName, StrResjobstatus, "Domains", SQLResName, strReportGeneratedDate)

            End If

        End If
        objProcessingDlg.EnableCancelButton(False)
    End Sub

    ''' <summary>
    ''' Runs the collection on the worker thread. The running worker is stored first so that later
    ''' switches reach it, cancellation is checked once before starting, and only the "Shares" and
    ''' "Resources" keys collect anything.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mBackGroundWorker.DoWork

        Dim InstanceCaller As BackgroundWorker = DirectCast(sender, BackgroundWorker)
        ' Assigning a WithEvents field also moves this class's Handles subscriptions onto the
        ' assigned worker.
        mBackGroundWorker = InstanceCaller
        mBackGroundWorker.WorkerReportsProgress = True
        mBackGroundWorker.WorkerSupportsCancellation = True
        ' Checked only here, before any work starts; later cancels reach the collection through
        ' the dialog's flag and mblnCollectionCanceled.
        If mBackGroundWorker.CancellationPending = True Then
            mblnCollectionCanceled = True
        Else
            Select Case gstrCollectionKey
                Case "Shares", "Resources"
                    CollectSharesInComputers(Comp_Name, gstrUser, gstrPassword)
            End Select
        End If
    End Sub

End Class
