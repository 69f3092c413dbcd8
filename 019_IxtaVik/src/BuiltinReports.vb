' Holds the settings for a built-in permission report and walks share folders and files to collect
' their permissions. A caller sets the properties (tables, ACE types, permission lists, flags,
' text boxes), then either calls CollectPermissions, which hands this object to a modal
' ProcessingDialog, or calls GetShareFolderPermissions / GetShareFilePermissions directly with
' parallel per-share arrays. Those loops reset the cached server, domain controller and connect-as
' credentials whenever the UNC path names a new server, then start a depth-first directory walk.
' Each walk step reports progress through ShowStatus and passes each folder or file to a
' permission collector chosen by the search and audit flags. Cancellation is shared state: any
' non-blank text in the cancel text box sets g_blnCancel, and every later step checks that flag.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ARKWECommon

Partial Public Class BuiltinReports
    ''' <summary>
    ''' Every WriteToLog call in this file passes this value as the module label, together with the
    ''' method name.
    ''' </summary>
    Private Const ModuleName As String = "Built-in Reports"
    Private Const CancelMessage As String = "Option not selected"
    Private m_strAppPath As String
    Private m_strConnectAsUserName As String
    Private m_strConnectAsPassword As String
    Private m_strDomainName As String
    Private g_strSessionCode As String 'Variable to store the custom session name which is used as a time stamp
    Private g_strErrorFileName As String 'File name into which errors are logged
    Private g_strTimeStamp As String
    Private g_strFunctionName As String 'Variable to store function name
    Private g_intFailedToMap As Short 'Variables to save error 
    Private allServerCount As Integer 'For number of servers to me processed
    ''' <summary>
    ''' The traversal methods only ever set this to True, either on a cancel request or from the
    ''' cancel text box. Once it is set, remaining folders and files are skipped and the share loop
    ''' in GetShareFolderPermissions stops.
    ''' </summary>
    Private g_blnCancel As Boolean
    Private g_blnIsScheduleMode As Boolean
    ''' <summary>
    ''' A new dialog is created on each CollectPermissions call and replaces the previous one.
    ''' WithEvents lets this class handle the dialog's events.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    Friend WithEvents mBackGroundWorker As New BackgroundWorker()
    Private g_strServerName As String
    Private g_strDomainName As String
    Private g_ConnectionManager As ConnectionManager
    Private g_varMainWindowHandle As Object 'Variable to store the reference to the main window
    Private g_strMainTable As String
    Private g_strFolderSecurityTable As String
    Private g_rtbFolderTextbox As New RichTextBox()
    Private g_rtbFolderProcessingTextbox As New RichTextBox()
    Private g_txtFolderPowerExport As New TextBox()
    Private g_txtFolderProcessingPowerExport As New TextBox()
    ''' <summary>
    ''' Used as a cancel signal. The traversal methods treat any non-blank text in it as a request
    ''' to stop. PermissionReportCancel can swap in the caller's own box so that a form can signal
    ''' cancellation.
    ''' </summary>
    Private g_txtCancel As New TextBox()
    ''' <summary>
    ''' These public fields back AssignedServerName, AssignedDomainName and
    ''' AssignedDomainController. The share loops clear all three whenever the next UNC path names a
    ''' different server.
    ''' </summary>
    Public _ServerName As String = String.Empty
    Public _Userdomainname As String = String.Empty
    Public _DomainController As String = String.Empty
    ''' <summary>
    ''' The dollar-prefixed values and the plain ones (Allow, Success, All and so on) are separate
    ''' constants. A string compared against one form will not match the other.
    ''' </summary>
    Public Const ALLOW As String = ("$Allow")
    Public Const DENY As String = ("$Deny")
    Public Const SUCCESS As String = ("$Success")
    Public Const ALL As String = ("$ALL")
    Public Const ALL_ONLY As String = ("All")
    Public Const FAILURE As String = ("$Failure")
    Public Const SUCCESS_ONLY As String = ("Success")
    Public Const FAILURE_ONLY As String = ("Failure")
    Public Const NOTINHERITED As String = ("NI")
    Public Const INHERITED As String = ("I")
    Public Const SEPERATOR As String = ("*$^&@")
    Public Const SAME_AS_PARENT As String = ("Same as parent")
    Public Const YES As String = ("Yes")
    Public Const NO As String = ("No")
    Public Const SPECIAL As String = ("Special")
    Public Const PERM_SEPERATOR As String = "#"
    Public Const UNKNOWN_ACCOUNT As String = ("Unknown Account")
    Public Const TYPE_FOLDER As String = "Folder"
    Public Const TYPE_FILE As String = "File"
    'Limited view modes
    Public Const READ_AND_WRITE As String = "Read and Write"
    Public Const READ As String = "Read"
    Public Const WRITE As String = "Write"
    Public Const ALLOW_ONLY As String = ("Allow")
    Public Const DENY_ONLY As String = ("Deny")
    Private g_svrConnectAs As Boolean = False
    ''' <summary>
    ''' This holds a string, not a Boolean. CollectPermissions treats exactly "N" as schedule mode,
    ''' and any other value, including empty, as interactive.
    ''' </summary>
    Private g_blnIsInteractive As String = String.Empty
    Private err_count As Long = 0
    Private g_strReportId As String = String.Empty
    ''' <summary>
    ''' These three arrays are indexed together: for share i they hold its path, whether to
    ''' enumerate subfolders, and its subfolder level. CollectPermissions stores them together with
    ''' the domain list.
    ''' </summary>
    Private g_varShareFoldersList As Object()
    Private g_varEnumShareFoldersLevel As Object()
    Private g_varSubFolderLevelList As Object()
    Private g_blnHideIdenticalPermissions As Boolean
    Private g_blnIncludeSubFolders As Boolean = False
    Private g_dicSharesPower As New Dictionary(Of String, List(Of String))
    Private g_varDomainList As Object()
    Private g_strReportStatus As String = Nothing
    Private g_colAceList As New List(Of String)
    Private g_basePermissions As New List(Of String)
    Private g_advPermissions As New List(Of String)
    Private g_commonPermissions As New List(Of String)
    Private strReportName As String = String.Empty 'Variable to store the report name
    Private g_blnIsSearchReport As Boolean = False 'Variable to store the search flag
    Private g_blnExactPermissions As Boolean = False   ' Variable to store whether exact permission or derived permissions  are required
    Private strTimeStamp As String = String.Empty 'Variable to store the timestamp
    Private g_intInheritanceMode As Integer = 0
    Private g_blnIncludeSID As Boolean
    Private g_blnIsBasic As Boolean
    Private g_blnIncludeMembership As Boolean
    Private m__AuditReportInfoSelection As AuditInfoSelection
    Private g_boolNoError As Boolean = False
    Private g_strLevelStatus As String = String.Empty
    Private g_strLevelMessage As String = String.Empty
    Private g_lngTotalSubLevels As Long
    Private g_varLocalAdmins As Object()
    Private g_varLocalDrives As Object()
    Private g_varServerTypes As Object()
    Private g_varDeptFilesColl As Object()
    Private g_varDeptFoldersColl As Object()
    Private g_varDeptListColl As Object()
    Private g_blnReportCriticalError As Boolean = False
    Private g_strSqlQuery As String = String.Empty
    Public mstrTabName As String
    Private _ShareFolderPath As String = String.Empty
    Private g_blnIsUniqueFolders As Boolean = False
    Private g_strOwner As String = String.Empty
    Private g_blnIsPackaging As Boolean = False
    Public Property ValidatorInfo As ValidatorStreamInfo
    Public Property IsAuditReport As Boolean
    Public Property EnumerateSubFolder As Boolean
    Public Property HideIdenticalPermissions As Boolean
    Public Property IsResourceReport As Boolean
    Public Property ShareDiskquery As String
    Public Property ShareSecurityQuery As String
    Public Property SQLResName As String  ' SQL Resource name for the respective SQL instance
    Public Property IncludeErrorDetails As Boolean ' Include error details page to the selected object report
    Private Const MAX_PREFERRED_LENGTH As Long = 1
    Public Property DatabaseName As String

#Region "Win32 API"
    ''' <summary>
    ''' Unicode entry point, so names keep every character. The caller must pre-size accountName and domainName and pass those sizes
    ''' in cbAccount and cbDomainName. If a buffer is too small the call returns False and writes
    ''' the required sizes back.
    ''' </summary>
    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" (ByVal systemName As String, ByVal psid As Byte(), ByVal accountName As String, ByRef cbAccount As Integer, ByVal domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean

    ''' <summary>
    ''' Auto resolves to the Unicode or ANSI entry point by platform. The caller supplies a Sid
    ''' buffer and its size in cbSid. When the buffer or the domain name is too small, the call
    ''' returns False and writes back the sizes it needs.
    ''' </summary>
    Private Declare Auto Function LookupAccountName Lib "advapi32.dll" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal Sid As IntPtr, _
    ByRef cbSid As Integer, ByVal ReferencedDomainName As String, ByRef cchReferencedDomainName As Integer, _
     ByRef peUse As Integer) As Boolean

    ''' <summary>
    ''' On success ptrSid points to a string the system allocated. That buffer is released with
    ''' LocalFree, not NetApiBufferFree. SetLastError lets Marshal.GetLastWin32Error report the
    ''' reason for a failure.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="ConvertSidToStringSid", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function ConvertSidToStringSid(pSID As IntPtr, _
     ByRef ptrSid As IntPtr) As Boolean
    End Function

    'nested
    <DllImport("Netapi32.dll", EntryPoint:="NetGroupGetUsers", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function NetGroupGetUsers(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszServerName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pszGroupName As String, _
       ByVal dwLevel As Integer, ByRef pbuf As IntPtr, ByVal dwPrefMaxLen As Integer, _
       ByRef dwEntriesRead As Integer, ByRef dwTotalEntries As Integer, _
                   ByVal ResumeHandle As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The return value is a Win32 status code, with zero meaning success. Result receives a
    ''' system-allocated block describing the domain controller, which must be released with
    ''' NetApiBufferFree.
    ''' </summary>
    Private Declare Auto Function DsGetDcName Lib "Netapi32.dll" ( _
   ByVal ComputerName As String, _
   ByVal DomainName As String, _
   ByVal Reserved1 As Integer, _
   ByVal SiteName As String, _
   ByVal Flag As DsGetDcNameFlags, _
   ByRef Result As IntPtr) As Integer

    'User local groups
    Private Declare Auto Function NetUserGetLocalGroups Lib "Netapi32.dll" ( _
    ByVal servername As String, ByVal username As String, ByVal level As Integer, ByVal flags As Integer, _
   ByRef bufptr As IntPtr, ByVal prefmaxlen As Integer, ByRef entriesread As Integer, _
   ByRef totalentries As Integer) As Integer

#End Region
#Region "Import Functions"
    ''' <summary>
    ''' Frees the buffers returned through the IntPtr out-parameters of NetGroupGetUsers,
    ''' DsGetDcName and NetUserGetLocalGroups. Each such buffer must be passed here exactly once
    ''' after its data has been read.
    ''' </summary>
    Public Declare Unicode Function NetApiBufferFree Lib "netapi32.dll" (ByVal BufPtr As IntPtr) As Integer
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property AuditReportInfoSelection() As AuditInfoSelection
        Get
            Return m__AuditReportInfoSelection
        End Get
        Set(ByVal Value As AuditInfoSelection)
            m__AuditReportInfoSelection = Value
        End Set
    End Property

    ''For SID option
    Public Property IsBasic As Boolean
        Get
            Return g_blnIsBasic
        End Get
        Set(value As Boolean)
            g_blnIsBasic = value
        End Set
    End Property

    Public Property IncludeSID As Boolean
        Get
            Return g_blnIncludeSID
        End Get
        Set(ByVal Value As Boolean)
            g_blnIncludeSID = Value
        End Set
    End Property

    Public Property IncludeMembership As Boolean
        Get
            Return g_blnIncludeMembership
        End Get
        Set(ByVal Value As Boolean)
            g_blnIncludeMembership = Value
        End Set
    End Property

    ' For Inheritance mode
    Public Property InheritanceMode As Integer
        Get
            Return g_intInheritanceMode
        End Get
        Set(ByVal Value As Integer)
            g_intInheritanceMode = Value
        End Set
    End Property

    Public Property ShareFolderPath As String
        Get
            Return _ShareFolderPath
        End Get
        Set(ByVal Value As String)
            _ShareFolderPath = Value
        End Set
    End Property

    Public Property TimeStampName As String
        Get
            Return strTimeStamp
        End Get
        Set(ByVal Value As String)
            strTimeStamp = Value
        End Set
    End Property

    Public Property ExactPermissions As Boolean
        Get
            Return g_blnExactPermissions
        End Get
        Set(ByVal Value As Boolean)
            g_blnExactPermissions = Value
        End Set
    End Property

    Public Property IsSearchReport As Boolean
        Get
            Return g_blnIsSearchReport
        End Get
        Set(ByVal Value As Boolean)
            g_blnIsSearchReport = Value
        End Set
    End Property

    Public Property ReportName As String
        Get
            Return strReportName
        End Get
        Set(ByVal Value As String)
            strReportName = Value
        End Set
    End Property

    Public Property SelectedAceTypes As List(Of String)
        Get
            Return g_colAceList
        End Get
        Set(ByVal Value As List(Of String))
            g_colAceList = Value
        End Set
    End Property

    'Basic Permissions
    Public Property BasicPermissions As List(Of String)
        Get
            Return g_basePermissions
        End Get
        Set(ByVal value As List(Of String))
            g_basePermissions = value
        End Set
    End Property

    'Common Permissions
    Public Property CommonPermissions As List(Of String)
        Get
            Return g_commonPermissions
        End Get
        Set(ByVal value As List(Of String))
            g_commonPermissions = value
        End Set
    End Property

    'Advanced Permissions
    Public Property AdvancedPermissions As List(Of String)
        Get
            Return g_advPermissions
        End Get
        Set(ByVal value As List(Of String))
            g_advPermissions = value
        End Set
    End Property

    Public Property AssignedServerName As String
        Get
            Return _ServerName
        End Get
        Set(ByVal Value As String)
            _ServerName = Value
        End Set
    End Property

    Public Property AssignedDomainName As String
        Get
            Return _Userdomainname
        End Get
        Set(ByVal Value As String)
            _Userdomainname = Value
        End Set
    End Property

    Public Property AssignedDomainController As String
        Get
            Return _DomainController
        End Get
        Set(ByVal Value As String)
            _DomainController = Value
        End Set
    End Property

    Private Property SelectedDomainName As String
        Get
            Return g_strDomainName
        End Get
        Set(ByVal Value As String)
            g_strDomainName = Value
        End Set
    End Property

    Public Property MainTable As String
        Get
            Return g_strMainTable
        End Get
        Set(ByVal Value As String)
            g_strMainTable = Value
        End Set
    End Property

    Public Property FolderSecurityTable As String
        Get
            Return g_strFolderSecurityTable
        End Get
        Set(ByVal Value As String)
            g_strFolderSecurityTable = Value
        End Set
    End Property

    ''' <summary>
    ''' A value that is not a ConnectionManager makes CType throw InvalidCastException. Nothing is
    ''' accepted and leaves the manager unset.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject As Object
        Set(ByVal Value As Object)
            g_ConnectionManager = CType(Value, ConnectionManager)
        End Set
    End Property

    Public Property AppPath As String
        Get
            Return m_strAppPath
        End Get
        Set(ByVal Value As String)
            ' The path is also copied to GlobalVariables.gstrAppPath, so other code that reads
            ' that global sees the same folder as CurrentPath.
            m_strAppPath = Value
            GlobalVariables.gstrAppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' The handle is stored as Object and converted with CInt on read. If it was never set,
    ''' CInt(Nothing) returns 0.
    ''' </summary>
    Public Property MainWindowHandle As Integer
        Get
            Return CInt(g_varMainWindowHandle)
        End Get
        Set(ByVal Value As Integer)
            g_varMainWindowHandle = Value
        End Set
    End Property

    Public Property IsInteractive As String
        Get
            Return g_blnIsInteractive
        End Get
        Set(ByVal Value As String)
            g_blnIsInteractive = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName As String
        Set(ByVal Value As String)
            g_strErrorFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' These text-box properties let the caller replace the default controls created with the
    ''' fields. The replacement is then the one this class reads or writes during a run.
    ''' </summary>
    Public Property PermissionReportFolderTexboxORG As RichTextBox
        Get
            Return g_rtbFolderTextbox
        End Get
        Set(ByVal Value As RichTextBox)
            g_rtbFolderTextbox = Value
        End Set
    End Property

    Public Property PermissionReportFolderTexboxORG_PowerExport As TextBox
        Get
            Return g_txtFolderPowerExport
        End Get
        Set(ByVal Value As TextBox)
            g_txtFolderPowerExport = Value
        End Set
    End Property

    Public Property PermissionReportCancel As TextBox
        Get
            Return g_txtCancel
        End Get
        Set(ByVal Value As TextBox)
            g_txtCancel = Value
        End Set
    End Property

    Public Property PermissionReportFolderProcessingTexboxORG As RichTextBox
        Get
            Return g_rtbFolderProcessingTextbox
        End Get
        Set(ByVal Value As RichTextBox)
            g_rtbFolderProcessingTextbox = Value
        End Set
    End Property

    Public Property PermissionReportFolderProcessingTexboxORG_PowerExport As TextBox
        Get
            Return g_txtFolderProcessingPowerExport
        End Get
        Set(ByVal Value As TextBox)
            g_txtFolderProcessingPowerExport = Value
        End Set
    End Property

    Public WriteOnly Property DomainName As String
        Set(ByVal Value As String)
            m_strDomainName = Value
        End Set
    End Property

    Public Property ConnectAsUserName As String
        Get
            Return m_strConnectAsUserName
        End Get
        Set(ByVal Value As String)
            m_strConnectAsUserName = Value
        End Set
    End Property

    Public Property ConnectAsPassword As String
        Get
            Return m_strConnectAsPassword
        End Get
        Set(ByVal Value As String)
            m_strConnectAsPassword = Value
        End Set
    End Property

    Public Property ReportStatus As String
        Get
            Return g_strReportStatus
        End Get
        Set(ByVal Value As String)
            g_strReportStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Joins the app path and the file name, adding a backslash only when the path lacks one. For
    ''' example, "C:\App" with "r.log" gives "C:\App\r.log", and "C:\App\" gives the same. An empty
    ''' app path gives "\r.log". strFileName is read only, even though it is passed ByRef.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = m_strAppPath & IIf(Right(m_strAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    Public Property ReportId As String
        Get
            Return g_strReportId
        End Get
        Set(ByVal Value As String)
            g_strReportId = Value
        End Set
    End Property

    ''' <summary>
    ''' Saves the share lists, table names and hide flag into fields, then runs a modal
    ''' ProcessingDialog that is given this object as its DataCollectorObject. The progress bar and
    ''' Cancel button are hidden, so no cancel comes from this dialog's button.
    ''' </summary>
    Public Sub CollectPermissions(ByVal varShareFoldersList As Object(), ByVal varEnumShareFolderslevel As Object(), ByVal varSubFolderlevelList As Object(), ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varDomainList As Object())
        On Error GoTo ErrorHandler
        g_varShareFoldersList = varShareFoldersList
        g_varEnumShareFoldersLevel = varEnumShareFolderslevel
        g_varSubFolderLevelList = varSubFolderlevelList
        g_varDomainList = varDomainList
        g_strMainTable = strTableName1
        g_strFolderSecurityTable = strTableName2
        g_blnHideIdenticalPermissions = blnHideIdenticalPermissons
        objProcessingDlg = New ProcessingDialog()
        Dim frmProgress As New frmProgressDialog()
        frmProgress.Text = "Working"
        objProcessingDlg.ProgressDialog = frmProgress
        objProcessingDlg.ShowProgressBar(False)
        objProcessingDlg.DataCollectorObject = Me
        ' IsInteractive = "N" turns on schedule mode in the dialog. Every other value leaves it
        ' off.
        objProcessingDlg.IsScheduleMode = CBool(IIf(IsInteractive = "N", True, False))
        objProcessingDlg.ShowCancelButton(False)
        objProcessingDlg.CancelButtonEnabled = False
        ' ShowDialog blocks until the dialog closes. Only then is the progress form disposed, so
        ' it stays alive for the whole run.
        objProcessingDlg.ShowDialog()
        frmProgress.Dispose()
        Exit Sub
' An exception before or during ShowDialog is logged under this method name. The progress form is
' then not disposed here.
ErrorHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, ModuleName, "CollectPermissions")
    End Sub

    ''' <summary>
    ''' Processes each share path in order: it takes the server from the UNC path, resets cached
    ''' connection state when the server changes, reloads the selected accounts, and collects that
    ''' share's folder permissions. The four arrays must be parallel, because index i is read from
    ''' each one.
    ''' </summary>
    Public Sub GetShareFolderPermissions(ByVal varShareFoldersList As Object(), ByVal varEnumShareFolderslevel As Object(), ByVal varSubFolderlevelList As Object(), ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList As Object())
        Dim strServerName As String = String.Empty
        Dim intIndex As Integer
        Try
            ' The arrow cursor is set so the wait cursor is not shown while the shares are walked.
            Cursor.Current = Cursors.Arrow
            g_strMainTable = strTableName1
            g_strFolderSecurityTable = strTableName2
            DatabaseName = "ARKBR.ark"
            ' Indexes 0 through GetUpperBound(0) - 1 are visited. For example, arrays with upper
            ' bound 3 give items 0, 1 and 2.
            For intIndex = 0 To varShareFoldersList.GetUpperBound(0) - 1
                ' g_blnCancel may already have been set by a cancel seen during an earlier share's
                ' walk. In that case the remaining shares are not started.
                If g_blnCancel Then
                    Exit For
                End If
                strServerName = GetServerNameFromUNCPath(CStr(varShareFoldersList(intIndex)))
                ' String.Compare is case-sensitive here, so "SRV1" and "srv1" count as different
                ' servers and trigger a reset. The connect-as user name and password are cleared
                ' along with the cached server, domain and domain controller.
                If String.Compare(strServerName, AssignedServerName) <> 0 Then
                    AssignedDomainController = String.Empty
                    AssignedServerName = String.Empty
                    AssignedDomainName = String.Empty
                    m_strConnectAsUserName = String.Empty
                    m_strConnectAsPassword = String.Empty
                End If
                ' The account selection is rebuilt for every share, not once per run.
                mSearchAccounts = GetSelectedAccounts()
                ' The per-share enumerate flag and level are converted with CBool and CLng. A
                ' value that cannot convert throws, which ends the whole loop in the Catch below.
                FindSubFolderPermissionsForAudit(strServerName, CStr(varShareFoldersList(intIndex)), CBool(varEnumShareFolderslevel(intIndex)), CLng(varSubFolderlevelList(intIndex)), blnHideIdenticalPermissons, CStr(varShareDomainList(intIndex)))
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, ModuleName, "GetShareFoldersPermissions")
        End Try
    End Sub

    ''' <summary>
    ''' The file counterpart of GetShareFolderPermissions, with the same parallel arrays, index
    ''' range and per-server reset. It calls FindSubFilePermissionsForAudit and does not check
    ''' g_blnCancel between shares.
    ''' </summary>
    Public Sub GetShareFilePermissions(ByVal varShareFoldersList As Object(), ByVal varEnumShareFolderslevel As Object(), ByVal varSubFolderlevelList As Object(), ByVal strTableName1 As String, ByVal strTableName2 As String, ByVal blnHideIdenticalPermissons As Boolean, ByVal varShareDomainList As Object())
        Dim strServerName As String = String.Empty
        Dim intIndex As Integer
        Try
            g_strMainTable = strTableName1
            g_strFolderSecurityTable = strTableName2
            DatabaseName = "ARKBR.ark"
            For intIndex = 0 To varShareFoldersList.GetUpperBound(0) - 1
                strServerName = GetServerNameFromUNCPath(CStr(varShareFoldersList(intIndex)))
                If String.Compare(strServerName, AssignedServerName) <> 0 Then
                    AssignedDomainController = String.Empty
                    AssignedServerName = String.Empty
                    AssignedDomainName = String.Empty
                    m_strConnectAsUserName = String.Empty
                    m_strConnectAsPassword = String.Empty
                End If
                mSearchAccounts = GetSelectedAccounts()
                FindSubFilePermissionsForAudit(strServerName, CStr(varShareFoldersList(intIndex)), CBool(varEnumShareFolderslevel(intIndex)), CLng(varSubFolderlevelList(intIndex)), blnHideIdenticalPermissons, CStr(varShareDomainList(intIndex)))
            Next
        Catch ex As Exception
            ' Any exception ends the loop, so shares after the failing one are not processed. The
            ' failure is logged under this method name.
            mGlob.WriteToLog(Err.Number, Err.Description, ModuleName, "GetShareFilePermissions")
        End Try
    End Sub

    ''' <summary>
    ''' Appends only the immediate subdirectories of strFolderPath to lstFolders, without recursing.
    ''' If the listing throws, the error is logged and lstFolders is left as it was.
    ''' </summary>
    Private Sub CollectLevelFolderPath(ByVal strFolderPath As String, ByRef lstFolders As List(Of String))
        Dim strDirectory As String
        Try
            For Each strDirectory In Directory.GetDirectories(strFolderPath)
                lstFolders.Add(strDirectory)
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, ModuleName, "CollectLevelFolderPath")
        End Try
    End Sub

    ''' <summary>
    ''' Walks the subdirectories of targetDirectory depth-first; targetDirectory itself is not
    ''' processed. Each subfolder goes to the effective-permission collector, or to the share-level
    ''' search when IsSearchReport is set. When blnEnumSubFolder is True, the walk descends into
    ''' each subfolder right after it is processed.
    ''' </summary>
    Public Sub ProcessDirectory(ByVal blnEnumSubFolder As Boolean, ByVal targetDirectory As String, ByVal StrServerName As String, ByVal lbhidesamperm As Boolean)
        ' With Resume Next, a failing statement does not stop the walk. The error is read and
        ' cleared at the end of each iteration.
        On Error Resume Next
        Dim subdirectory As String
        ' The listing happens before the cancel check. If it fails, the array stays Nothing and
        ' the guard below skips this folder.
        Dim subdirectoryEntries As String() = Directory.GetDirectories(targetDirectory)
        If g_txtCancel IsNot Nothing Then
            ' Setting g_blnCancel here also stops the caller's loop, because each recursion level
            ' checks that shared flag before the next folder.
            If Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                g_blnCancel = True
                Exit Sub
            End If
        End If
        If subdirectoryEntries IsNot Nothing Then
            For Each subdirectory In subdirectoryEntries
                If Not String.IsNullOrEmpty(subdirectory) Then
                    If Not g_blnCancel Then
                        ' Progress shows the selected domain and only the leaf folder name, not
                        ' the full path.
                        ShowStatus(g_strDomainName, Path.GetFileName(subdirectory), String.Empty, False)
                        If Not IsSearchReport Then
                            GetFolderObjectEffectivePermission(StrServerName, subdirectory, lbhidesamperm)
                        Else
                            ProcessShareLevelPermissions(StrServerName, subdirectory, lbhidesamperm)
                        End If
                        If blnEnumSubFolder Then
                            ProcessDirectory(blnEnumSubFolder, subdirectory, StrServerName, lbhidesamperm)
                        End If
                    Else
                        Exit For
                    End If
                End If
                ' Clearing Err after each entry means a later entry's error is logged separately.
                ' Without it, the same error would be logged again on every iteration.
                If Err.Number <> 0 Then
                    mGlob.WriteToLog(Err.Number, Err.Description, ModuleName, "ProcessDirectory")
                    Err.Clear()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The same depth-first walk as ProcessDirectory, with the same cancel and error handling.
    ''' Every subfolder goes to GetAccesscontrol, however IsSearchReport is set.
    ''' </summary>
    Public Sub ProcessDirectoryForAudit(ByVal blnEnumSubFolder As Boolean, ByVal targetDirectory As String, ByVal StrServerName As String, ByVal lbhidesamperm As Boolean)
        On Error Resume Next
        Dim subdirectory As String
        Dim subdirectoryEntries As String() = Directory.GetDirectories(targetDirectory)
        If g_txtCancel IsNot Nothing Then
            If Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                g_blnCancel = True
                Exit Sub
            End If
        End If
        If subdirectoryEntries IsNot Nothing Then
            For Each subdirectory In subdirectoryEntries
                If Not String.IsNullOrEmpty(subdirectory) Then
                    If Not g_blnCancel Then
                        ShowStatus(g_strDomainName, Path.GetFileName(subdirectory), String.Empty, False)
                        GetAccesscontrol(StrServerName, subdirectory, lbhidesamperm)
                        If blnEnumSubFolder Then
                            ProcessDirectoryForAudit(blnEnumSubFolder, subdirectory, StrServerName, lbhidesamperm)
                        End If
                    Else
                        Exit For
                    End If
                End If
                If Err.Number <> 0 Then
                    mGlob.WriteToLog(Err.Number, Err.Description, ModuleName, "ProcessDirectoryForAudit")
                    Err.Clear()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Processes the files directly in targetDirectory first, then each subdirectory. Each
    ''' subdirectory is passed to the same file collector as the files. With blnEnumSubFolders set,
    ''' it recurses to full depth. Otherwise it also processes the files directly inside each
    ''' subdirectory, so the walk goes exactly one level down.
    ''' </summary>
    Public Sub ProcessDirectoryWithFile(ByVal targetDirectory As String, ByVal StrServerName As String, ByVal lbhidesamperm As Boolean, ByVal blnEnumSubFolders As Boolean)
        On Error Resume Next
        If Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
            g_blnCancel = True
            Exit Sub
        End If
        ' A failed file listing leaves fileEntries Nothing. The method then moves straight on to
        ' the subdirectories.
        Dim fileEntries As String() = Directory.GetFiles(targetDirectory)
        Dim fileName, subdirectory As String
        Dim subdirectoryEntries, subFileEntries As String()
        Dim subFileName As String
        If fileEntries IsNot Nothing Then
            For Each fileName In fileEntries
                ' A cancel seen here sets the flag but does not leave the loop. The remaining
                ' files are skipped one by one by the g_blnCancel check.
                If Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                    g_blnCancel = True
                End If
                If Not String.IsNullOrEmpty(fileName) Then
                    If Not g_blnCancel Then
                        ShowStatus(g_strDomainName, Path.GetFileName(fileName), "", False)
                        If Not IsSearchReport Then
                            GetFileObjectEffectivePermission(StrServerName, fileName, lbhidesamperm)
                        Else
                            SearchSubFilePermissions(StrServerName, fileName, lbhidesamperm)
                        End If
                    End If
                End If
            Next
        End If
        ' Subdirectories are listed only after every file in targetDirectory has been handled.
        subdirectoryEntries = Directory.GetDirectories(targetDirectory)
        If subdirectoryEntries IsNot Nothing Then
            For Each subdirectory In subdirectoryEntries
                If g_txtCancel IsNot Nothing Then
                    If g_txtCancel.Text <> "" Then
                        g_blnCancel = True
                    End If
                End If
                If subdirectory <> "" Then
                    If Not g_blnCancel Then
                        ShowStatus(g_strDomainName, Path.GetFileName(subdirectory), "", False)
                        If Not IsSearchReport Then
                            ' The subdirectory path itself goes to the file collector or to
                            ' SearchSubFilePermissions, so folders also appear alongside files.
                            GetFileObjectEffectivePermission(StrServerName, subdirectory, lbhidesamperm)
                        Else
                            SearchSubFilePermissions(StrServerName, subdirectory, lbhidesamperm)
                        End If
                        If blnEnumSubFolders Then
                            ProcessDirectoryWithFile(subdirectory, StrServerName, lbhidesamperm, blnEnumSubFolders)
                        Else
                            ' In one-level mode a cancel returns from the whole method at once,
                            ' skipping the remaining subdirectories of this target.
                            If Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                                g_blnCancel = True
                                Exit Sub
                            End If
                            subFileEntries = Nothing
                            ' subFileEntries is reset to Nothing first so that, under Resume Next,
                            ' a failed listing cannot reuse the previous subdirectory's files.
                            subFileEntries = Directory.GetFiles(subdirectory)
                            If subFileEntries IsNot Nothing Then
                                For Each subFileName In subFileEntries
                                    If Not String.IsNullOrEmpty(g_txtCancel.Text.Trim()) Then
                                        g_blnCancel = True
                                    End If
                                    If Not String.IsNullOrEmpty(subFileName) Then
                                        If Not g_blnCancel Then
                                            ShowStatus(g_strDomainName, Path.GetFileName(subFileName), "", False)
                                            If Not IsSearchReport Then
                                                GetFileObjectEffectivePermission(StrServerName, subFileName, lbhidesamperm)
                                            Else
                                                SearchSubFilePermissions(StrServerName, subFileName, lbhidesamperm)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub
End Class
