' Shared helpers and process-wide state for the application: constants, cached data-folder paths,
' late-bound ADO access to either a Jet file or SQL Server, tree and list filling for domains and
' computers, evaluation-domain bookkeeping, text-file logging and small XML settings stores.
' ADConnectionManager.BackEndDatabase picks the branch in many data helpers: 0 uses
' OpenConnection, OpenRecordSet, CloseRecordset and CloseConnection, while 1 uses the ...Ex
' versions, and an open is paired with its matching close helper. Paths resolve in a chain:
' CommonAppDataPath comes from the installer state file, the configuration file lives there, and
' CurrentPath, and so both logs, resolve against the folder that configuration names.
Imports System.Text
Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports System.Security.Permissions
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.ComponentModel
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Data.Odbc
Imports ProductConfiguration
Imports Pelvera.Windows.Management
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Members of a Public Module are shared and callable without qualification, so every field below
''' is one process-wide value: a write from one form is seen by every other caller, and no locking
''' guards any of them.
''' </summary>
Public Module mGlob
    Private Const MODULE_NAME As String = "ARKWE-Common-mGlob"

    ''' <summary>
    ''' Passed as the Options argument of Connection.Execute in Zap and ZapSQLTable so ADO runs the
    ''' DELETE without building a result recordset.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = 128
    Public Const ABM_GETTASKBARPOS As Short = &H5
    Public Const MAX_PATH As Short = 260
    Public Const EVAL_RECORD_COUNT As Long = 10
    Public Const TV_FIRST As Short = 4352
    ''' <summary>
    ''' Message number derived from the tree-view base: 4352 + 25 = 4377.
    ''' </summary>
    Public Const TVM_GETTOOLTIPS As Integer = (TV_FIRST + 25)
    ''' <summary>
    ''' Negative index that GetWindowLong reads as the window-style slot; testing the returned value
    ''' with And WS_DISABLED tells whether a window is disabled.
    ''' </summary>
    Public Const GWL_STYLE As Short = (-16)
    Public Const WS_DISABLED As Integer = &H8000000
    Public Const SHARES_ENUMERATION_TABNAME As String = "Reports-Enumeration-Shares"
    Public Const USERGROUP_ENUMERATION_TABNAME As String = "Reports-Enumeration-UserGroups"
    Public Const ALL_SUBFOLDERS As String = "All"
    Public Const NOT_APPLICABLE As String = "Not Applicable"
    ''' <summary>
    ''' Put in BrowseInfo.ulFlags by ActivateDlg so the folder dialog returns only file-system
    ''' folders.
    ''' </summary>
    Public Const BIF_RETURNONLYFSDIRS As Short = &H1
    Public Const VersionNumber As String = "9.0"
    Public Const DefaultCaption As String = "Admin Report Kit for Windows Enterprise v9.0"
    Public Const CopyRight As String = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
    '-------------------------------START - Custom Constants --------------------------------------
    Public Const SEPERATOR As String = "*$^&@"
    Public Const PROFILE_SETTINGS As String = "ProfileDetails.xml"
    Public Const SQL_SERVER_SETTINGS As String = "SQLServerDetails.xml"
    Public Const EMAIL_SETTINGS As String = "EmailSettings.xml"
    Public Const CONFIG_FILE As String = "ARKWEConfiguration.xml"
    Public Const SCHEDULER_NAME As String = "ARKWESchedule.exe"
    Public Const ARKWE As String = "ARKWE"
    Public Const MAIN_DB As String = "MainDB"
    Public Const INFO_DB As String = "Info"
    Public Const DOM_DB As String = "StandardDom"
    Public Const RES_DB As String = "Resource"
    Public Const EVENTS_DB As String = "Events"
    Public Const Users_DB As String = "Users"
    Public Const BR_DB As String = "BR"
    Public Const IS_DB As String = "Inventory Summary"
    ''' <summary>
    ''' Has the same value as INFO_DB, so code comparing or building names from either gets
    ''' identical strings.
    ''' </summary>
    Public Const TEMPSCH_DB As String = "Info"
    Public Const ENUMERATOR_DB As String = "Enumeration"
    Public Const EVAL_DB As String = "Eval"
    Public Const POWER_DB As String = "PowerSearch"
    Public Const SELECT_SERVER As String = "--SELECT A WORKSTATION--"
    Public Const SELECT_DC As String = "--SELECT A DC--"
    Public Const COMMA As String = ","
    Public Const DATABASE_PROFILE As String = "DATABASEPROFILE"
    Public Const DATABASE_PROFILE_FILE As String = "DATABASEPROFILE.XML"
    Public Const DATABASE_DETAILS As String = "Database Details"
    Public Const SQL_DATABASE As String = "SQL"
    Public Const MDB_DATABASE As String = "MDB"
    Public Const SCHEDULE_DETAILS As String = "Schedules.XML"
    Public Const SCHEDULE_PROFILE As String = "Schedules"
    ''' <summary>
    ''' Same value as DATABASE_DETAILS; CreateTaskXMLFile also names its schedule table with
    ''' DATABASE_DETAILS, so the database profile file and the schedule file both use the table name
    ''' "Database Details".
    ''' </summary>
    Public Const SCHEDULES As String = "Database Details"
    Public Const REPORT_ID As String = "Report255"
    Public Const ENTERPRISE_PROFILE_DB_NAME As String = "SavedProfiles.dat"
    Public Const ENTERPRISE_PROFILE_HOSTS_DB_NAME As String = "Hosts.lst"
    Public Const ENTERPRISE_USER_PROFILE_DATABASE As String = "SavedUserProfile.dat"
    Public Const ENTERPRISE_USER_PROFILE_HOSTS_DB_NAME As String = "UserprofileHost.lst"
    Public Const POWER_SEARCH As String = "Power Search"
    Public Const POWER_SEARCH_DB As String = "PowerSearch.dat"
    Public Const APPDATA_FOLDER As String = "ARKWE 9.x"
    Public Const ARKWE_APP_PATH As String = "ARKWE\9x"
    ''' <summary>
    ''' Jet-side queries used by GetDomainList and GetComputersInDomainOnlyDC; the SQL back end
    ''' builds equivalent bracketed names from the table prefix plus MAIN_DB instead.
    ''' </summary>
    Public Const ARKWE_MDB_DOMAIN_QUERY As String = "Select * from [tblDomains]"
    Public Const ARKWE_MDB_COMPUTER_QUERY As String = "Select * from [tblServers]"
    Public Const UNSAVED_SEARCH As String = "<New search(unsaved)>"
    Public Const SCANPROF_COMPUTER As String = "SCPRCOMP"
    Public Const SCANPROF_USER As String = "SCPRUSER"
    '-------------------------------END - Custom Constants --------------------------------------

    'Global caption text.
    Public Const GStr_MsgCap As String = "ARKWE"
    Public Const ProductMsgboxCaption As String = "ARKWE"
    Public Const gstrMsgCap As String = "ARKWE"
    ''' <summary>
    ''' Unlike its neighbours this is a writable field, not a constant, so other code can change the
    ''' product name at runtime.
    ''' </summary>
    Public PRODUCT_NAME As String = "ARKWE"
    Public Const gstrProductLongName As String = "Admin Report Kit for Windows Enterprise"
    Public Const gstrProductShortName As String = "ARKWE"
    'Contact
    Public Const CONTACT As String = "Email: support@reportkit.example   Web: www.reportkit.example"

    ''' <summary>
    ''' Keys of the two grouping nodes AddNodes creates under a domain node; DC_KEY is also compared
    ''' with the "Server Type" column to choose the group, and any other value lands under WK_KEY.
    ''' </summary>
    Public Const DC_KEY As String = "DC"
    Public Const WK_KEY As String = "WKC"
    Public Const DC_TEXT As String = "Domain Controllers"
    Public Const WK_TEXT As String = "Servers/Workstations"
    '-------------------------------START - Custom Constants --------------------------------------
    Public Const SHARE_TAG As String = "#SHARE#"
    Public Const USER_TAG As String = "#USER_NAME#"
    Public Const SCANPROFILE_ROOT As String = "SCANROOT"
    Public Const SCANPROFILE_USER_ROOT As String = "SCANUSERROOT"
    Public Const ROOT_SCAN As String = "rootscan"
    Public Const EMPTY_PROFILE As String = "<No Profile found.>"
    'Event logs
    Public Const DACL As String = "DACL"
    Public Const SACL As String = "SACL"
    Public Const SUCCESS As String = "Success"
    Public Const FAILURE As String = "Failure"
    Public Const BOTH As String = "Both Success and Failure"
    Public Const PROCESS_FILE As String = "Validation Info.txt"
    Public Const TASK_INFO As String = "TaskInfo.txt"
    Public Const TASK_STATUS As String = "TaskStatus.txt"
    Public Const PRE_EXCEL_2007 As String = "Pre-Excel 2007"
    Public Const POST_EXCEL_2007 As String = "Excel 2007 and above"
    Public Const PRE_EXCEL As String = "PRE"
    Public Const POS_EXCEL As String = "POS"
    Public Const HTML_EXPORT As String = "HTML"
    Public Const CSV_EXPORT As String = "CSV"
    Public Const XLS_EXPORT As String = "XLS"
    Public Const SQL_EXPORT As String = "SQL"
    ''' <summary>
    ''' A preferred length of -1 asks the network enumeration APIs to allocate as much buffer as the
    ''' data needs.
    ''' </summary>
    Public Const MAX_PREFERRED_LENGTH As Integer = -1
    'Network API error codes
    Public Const ERROR_SUCCESS As Long = 0
    Public Const NERR_Success As Long = 0
    Public Const ERROR_ACCESS_DENIED_New As Long = 5
    Public Const ERROR_NOT_ENOUGH_MEMORY As Long = 8
    Public Const ERROR_NETWORK_ACCESS_DENIED As Long = 65
    Public Const ERROR_INVALID_PARAMETER As Long = 87
    Public Const ERROR_BAD_NETPATH As Long = 53
    Public Const ERROR_INVALID_NAME As Long = 123
    Public Const ERROR_INVALID_LEVEL As Long = 124
    Public Const ERROR_MORE_DATA As Long = 234
    Public Const ERROR_SERVER_UNAVAIL As Long = 1722
    Public Const NERR_BASE As Long = 2100
    Public Const NERR_NetNotStarted As Long = 2102
    Public Const NERR_RemoteOnly As Long = 2106
    Public Const NERR_ServerNotStarted As Long = 2114
    Public Const NERR_BufTooSmall As Long = 2123
    Public Const NERR_RemoteErr As Long = 2127
    Public Const NERR_WkstaNotStarted As Long = 2138
    Public Const NERR_BadTransactConfig As Long = 2141
    Public Const NERR_NetNameNotFound As Long = 2310
    Public Const NERR_InvalidComputer As Long = 2351
    Public Const NO_ERROR As Integer = 0
    'Report names
    Public Const DOMAIN_SHARES As String = "Domains - Shares"
    Public Const DOMAIN_SERVER_SHARES As String = "Shares and Resources-Shares"
    ''' <summary>
    ''' Differs from DOMAIN_SERVER_SHARES only by the spaces around the hyphen, so both spellings of
    ''' the report name can be matched.
    ''' </summary>
    Public Const DOMAIN_SERVER_SHARES_DUPLICATE As String = "Shares and Resources - Shares"
    Public Const DOMAIN_SERVER_FOLDERS As String = "Shares and Resources - Folders"
    Public Const DOMAIN_SERVER_FILES As String = "Shares and Resources - Files"
    Public Const BUILTIN_SHARES As String = "List of Shares"
    Public Const BUILTIN_SHARES_PERMISSION As String = "List of Shares with permissions"
    Public Const DOMAIN_SUMMARY As String = "Domains-Summary"
    Public Const DOMAIN_APPS As String = "Domains-Applications"
    Public Const DOMAIN_TRUST As String = "Domains-Trust"
    Public Const USERS_GENERAL As String = "Users and Groups-General"
    Public Const USERS_LOGON As String = "Users and Groups-Logon"
    Public Const USERS_STATUS As String = "Users and Groups-Status"
    Public Const USERS_GROUPS As String = "Users and Groups-User-Groups"
    Public Const GROUP_MEMBERS As String = "Users and Groups-Group-Members"
    Public Const USERS_PRIVILEGES As String = "Users and Groups-Privileges"
    Public Const CURRENT_STATUS As String = "Current Status-Summary"
    Public Const ENVIRON_INFO As String = "Environment Info-Summary"
    Public Const IE_CONFIG As String = "Internet Explorer Configuration-Summary"
    Public Const DISPLAY_MONITOR As String = "Display Configuration-Monitor Info"
    Public Const DISPLAY_ADAPTER As String = "Display Configuration-Video Adapter Info"
    Public Const HARDWARE_SUMMARY As String = "Hardware Info-Summary"
    Public Const HARDWARE_BIOS As String = "Hardware Info-BIOS Info"
    Public Const HARDWARE_PROCESSORS As String = "Hardware Info-Processors"
    Public Const HARDWARE_PHY_MEMORY As String = "Hardware Info-Physical Memory"
    Public Const HARDWARE_DRIVES As String = "Hardware Info-Disk Drives"
    Public Const PRINTER_INFO As String = "Printer Info-Printers"
    Public Const NET_IPCONFIG As String = "Network Configuration-IP Configuration"
    Public Const NET_LOGIN_PROFILES As String = "Network Configuration-Login Profiles"
    Public Const NET_ADAPTERS As String = "Network Configuration-Network Adapters"
    Public Const NET_PROTOCOLS As String = "Network Configuration-Network Protocols"
    Public Const OSINFO_CONFIG As String = "OSInfo-Operating System Configuration"
    Public Const OSINFO_HOT_FIXES As String = "OSInfo-Hot Fixes"
    Public Const EVENTS_APPLICATION As String = "Events-Application"
    Public Const EVENTS_SECURITY As String = "Events-Security"
    Public Const EVENTS_SYSTEM As String = "Events-System"
    Public Const RESOURCE_INVENTORYSUMMARY_SYSSOFTWAREINFO As String = "Inventorysummary-System software info"
    Public Const RESOURCE_INVENTORYSUMMARY_SYSHARDWAREINFO As String = "Inventorysummary-System hardware info"
    '-------------------------------END - Custom Constants --------------------------------------

    Public gSource As String

    Public ReportName As String

    Public TreeLastRefreshed As Date

    Public GI_ActiveWindows As Short 'Number of forms opened

    Public Processing As Boolean
    Public glNumLicenses As Integer
    Public isReportCancelled As Boolean
    Public IsFirstTimeLoad As Boolean = False

    Private _organizationLicense As String = String.Empty ' Stores Organization name and license

    Public Const BYDATE As String = "By Date"
    Public Const ByREPORT As String = "By reports"

    Public Delegate Sub testEventHandler()
    Public Event test As testEventHandler
    Public strmailsubject As String = String.Empty
    Public strfromaddress As String = String.Empty
    Public strmailbody As String = String.Empty
    Public strmailserver As String = String.Empty
    ''' <summary>
    ''' Backing fields for the StopMerge and IsInputAlreadyGiven properties; both start as False.
    ''' </summary>
    Private _isInputAlreadyGiven As Boolean
    Private _stopMerge As Boolean
    Public objSQLExportInfo As SQLExportInfo

    'Evaluation and license details
    Public gVssEvalType As VSSEvalType
    Public GB_FullVersion As Boolean
    Public gStr_EvalMesg As String
    Public gstrCustomerName As String
    Public gstrLicenseDescription As String
    Public gstrLicenseDisplayName As String
    Public gstrLicenseType As String
    Public Const gStr_EvalRequest As String = " Please purchase the product to activate all features. Thank you for evaluating ARKWE."
    Public GStr_EvalExpMesg As String
    Public giMaxEvalDays As Short
    Public giNthEvalDay As Short
    Public gblnEvalExpired As Boolean
    ''' <summary>
    ''' Set True by OnAppDatafolderChange as soon as the copy or move dialog is shown, whatever the
    ''' user picks; nothing in this module resets it.
    ''' </summary>
    Public blnIsPathChanged As Boolean = False
    Public GB_IsCorporate As Boolean
    Public iEnumerationMode As Integer = 0

    ''' <summary>
    ''' Plain wrapper over _stopMerge with no validation or change notification; every caller reads
    ''' and writes the same process-wide flag.
    ''' </summary>
    Public Property StopMerge() As Boolean
        Get
            Return _stopMerge
        End Get
        Set(ByVal value As Boolean)
            _stopMerge = value
        End Set
    End Property

    Public Property IsInputAlreadyGiven() As Boolean
        Get
            Return _isInputAlreadyGiven
        End Get
        Set(ByVal value As Boolean)
            _isInputAlreadyGiven = value
        End Set
    End Property


#Region " Windows API Calls "
    ''' <summary>
    ''' ANSI entry point, so the String arguments are marshalled as ANSI text; the shell API reports
    ''' success with a value greater than 32.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    ''' <summary>
    ''' The API reads cbSize from pData before filling it, so the APPBARDATA passed in must hold its
    ''' own size in bytes.
    ''' </summary>
    Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Integer, ByRef pData As APPBARDATA) As Integer
    ''' <summary>
    ''' Returns a pointer to an item ID list, or 0 when the user cancels; the caller owns the list
    ''' and frees it with CoTaskMemFree, as ActivateDlg does.
    ''' </summary>
    Public Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer
    Public Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal hMem As Integer)
    ''' <summary>
    ''' Writes the path into the string passed in, which must already be long enough; ActivateDlg
    ''' fills it with 260 null characters first for that reason.
    ''' </summary>
    Public Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, ByVal lpBuffer As String) As Integer
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer
    Public Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer
    ''' <summary>
    ''' The two overloads differ only in how lParam is marshalled, a string or a 64-bit Long by
    ''' reference; the compiler picks one from the argument type.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Long) As Integer
    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    Public Declare Function EnableWindow Lib "user32" (ByVal hwnd As Integer, ByVal fEnable As Integer) As Integer
    Public Declare Function ReleaseCapture Lib "user32" () As Integer
    Public Declare Function HideCaret Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function ShowCaret Lib "user32" (ByVal hwnd As Integer) As Integer
    ''' <summary>
    ''' Fills the StringBuilder with a special-folder path for a CSIDL value; the builder needs room
    ''' for at least MAX_PATH characters, hence the capacity of 300 in
    ''' RetrieveDataFromConfiguration.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shell32.dll", EntryPoint:="SHGetFolderPath")> _
    Private Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As Integer, ByVal lpszPath As System.Text.StringBuilder) As Integer
    End Function
    ''' <summary>
    ''' On success the native side allocates the DOMAIN_CONTROLLER_INFO block behind the returned
    ''' pointer; it is read with Marshal.PtrToStructure and then released with NetApiBufferFree.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("Netapi32.dll", EntryPoint:="DsGetDcName", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
    Private Function DsGetDcName(ByVal ComputerName As String, ByVal domainname As String, ByVal DomainGUID As Integer, ByVal siteName As String, ByVal flags As DsGetDcNameFlags, ByRef pDOMAIN_CONTROLLER_INFO As IntPtr) As Integer
    End Function
    Declare Unicode Function NetApiBufferFree Lib "netapi32.dll" (ByVal buffer As IntPtr) As Integer

    ''' <summary>
    ''' Relative identifiers of the well-known domain groups named by each member; appending one to
    ''' a domain SID gives that group's SID.
    ''' </summary>
    Enum RID As Integer
        DOMAIN_USERS = 513
        DOMAIN_CONTROLLERS = 516
        DOMAIN_COMPUTERS = 515
        DOMAIN_GUESTS = 514
        DOMAIN_CERT_ADMINS = 517
        DOMAIN_SCHEMA_ADMINS = 518
    End Enum
#End Region
#Region " Credentials Clean Up "

    ''' <summary>
    ''' Bit flags combined with Or for DsGetDcName. DS_RETURN_FLAT_NAME is written as
    ''' &amp;H80000000, which as an Integer literal is -2147483648, the sign bit; it still combines
    ''' correctly with Or.
    ''' </summary>
    Private Enum DsGetDcNameFlags As Integer
        DS_FLAGS_NONE = 0
        DS_FORCE_REDISCOVERY = 1
        DS_DIRECTORY_SERVICE_REQUIRED = 16
        DS_DIRECTORY_SERVICE_PREFERRED = 32
        DS_GC_SERVER_REQUIRED = 64
        DS_PDC_REQUIRED = 128
        DS_BACKGROUND_ONLY = 256
        DS_IP_REQUIRED = 512
        DS_KDC_REQUIRED = 1024
        DS_TIMESERV_REQUIRED = 2048
        DS_WRITABLE_REQUIRED = 4096
        DS_GOOD_TIMESERV_PREFERRED = 8192
        DS_AVOID_SELF = 16384
        DS_ONLY_LDAP_NEEDED = 32768
        DS_IS_FLAT_NAME = 65536
        DS_IS_DNS_NAME = 131072
        DS_RETURN_DNS_NAME = 1073741824
        DS_RETURN_FLAT_NAME = &H80000000
    End Enum

    ''' <summary>
    ''' Tells whether DomainControllerAddress holds an IP address (1) or a NetBIOS name (2).
    ''' </summary>
    Private Enum DsAddressType As UInteger
        DS_INET_ADDRESS = 1
        DS_NETBIOS_ADDRESS = 2
    End Enum

    ''' <summary>
    ''' Field order and marshalling mirror the native structure exactly; reordering or retyping a
    ''' field would misalign every field after it when PtrToStructure copies the block. The string
    ''' fields point to wide strings inside the native buffer.
    ''' </summary>
    Private Structure DOMAIN_CONTROLLER_INFO
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public DomainControllerName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public DomainControllerAddress As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public DomainControllerAddressType As DsAddressType
        Public DomainGuid As Guid
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public DomainName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public DnsForestName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public Flags As DsGetDcNameFlags
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public DcSiteName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public ClientSiteName As String
    End Structure

#End Region
    ''' <summary>
    ''' Looks for characters rejected in account names: / " [ ] : | &lt; &gt; + = ; , ? * @.
    ''' Backslash is not in the set, so "CORP\jdoe" returns False while "CORP\a@b" returns True. A
    ''' Nothing argument throws inside the Try, is logged, and yields False.
    ''' </summary>
    Public Function HasInvalidAccountNameChars(ByVal strAccountName As String) As Boolean
        Dim BFlag As Boolean
        Try
            BFlag = False
            If strAccountName.IndexOfAny("/" + ControlChars.Quote + "[]:|<>+=;,?*@".ToCharArray()) = -1 Then
                BFlag = False
            Else
                BFlag = True
            End If
        Catch objException As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "HasInvalidAccountNameChars")
        End Try
        Return BFlag
    End Function
    Public Function IsValidAccountName(ByVal strAccountName As String) As Boolean
        Dim BFlag As Boolean
        Try
            BFlag = False
            Dim sDomain As String
            Dim sUser As String
            Dim strTempAccountname As String
            Dim strAccName As String
            strTempAccountname = Trim(strAccountName)
            ' IndexOf runs before the empty check; on an empty string it returns -1, which the
            ' iIndex > 0 test rejects anyway. A backslash beyond position 32767 would overflow
            ' Int16, throw, and end as False.
            Dim iIndex As Int16 = strTempAccountname.IndexOf("\")
            If Not String.IsNullOrEmpty(strTempAccountname) Then
                If iIndex > 0 AndAlso iIndex <> strTempAccountname.Length - 1 Then
                    sDomain = strTempAccountname.Substring(0, iIndex)
                    sUser = strTempAccountname.Substring(iIndex + 1)
                    ' A space inside the string next to the backslash is rejected here rather than
                    ' trimmed, so "CORP \alice" fails even though the outer Trim already removed
                    ' leading and trailing spaces.
                    If Not sDomain.EndsWith(Space(1)) AndAlso Not sUser.StartsWith(Space(1)) Then
                        strAccName = Trim(sDomain) & "\" & Trim(sUser)
                        ' Equal first and last positions mean there is exactly one backslash.
                        If strAccName.IndexOf("\") = strAccName.LastIndexOf("\") AndAlso strAccName.Substring(strAccName.IndexOf("\") + 1) <> "." AndAlso Not HasInvalidAccountNameChars(strAccName) Then
                            ' Mid and InStr are 1-based: for "CORP\alice" InStr gives 5, the left
                            ' part is characters 1 to 4, "CORP", and the right part starts at 6;
                            ' the account is refused when both parts match.
                            If Not Mid$(strAccName, 1, InStr(1, strAccName, "\") - 1) = Mid$(strAccName, InStrRev(strAccName, "\") + 1) Then
                                BFlag = True
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "IsValidAccountNamer")
            BFlag = False
        Finally
            ' Assigning the result in Finally makes both the normal path and the Catch path return
            ' BFlag.
            IsValidAccountName = BFlag
        End Try

    End Function
    ''' <summary>
    ''' Sets the appearance properties again before every Show, so one ToolTip instance reused for
    ''' different messages picks up the current title and icon; the balloon is anchored to wnd.
    ''' </summary>
    Public Sub ShowTip(ByVal infotip As ToolTip, ByVal msg As String, ByVal wnd As System.Windows.Forms.IWin32Window, ByVal title As String, ByVal icon As ToolTipIcon)
        Try
            With infotip
                .OwnerDraw = False
                .ToolTipIcon = icon
                .ToolTipTitle = title
                .ShowAlways = False
                .IsBalloon = True
                .BackColor = Color.AliceBlue
                .Show(msg, wnd)
            End With
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "ShowTip")
        End Try
    End Sub

    ''' <summary>
    ''' Lazily filled caches behind the path properties below; an empty or Nothing value means the
    ''' path has not been resolved yet.
    ''' </summary>
    Private _strConfigurationFilePath As String
    Private _strCommonAppData As String
    Private _strCommonUserDataPath As String
    Private _strCommonApplicationPath As String
    ''' <summary>
    ''' Set by OnAppDatafolderChange to the full path that settings were copied or moved from.
    ''' </summary>
    Private strAppDataOld As String = String.Empty

    ''' <summary>
    ''' The getter rebuilds the path from CommonAppDataPath on every read, so a value stored through
    ''' the setter is replaced by the next read; the file sits in the folder named by the installer
    ''' state, not in the user data folder.
    ''' </summary>
    Public Property ConfigurationFilePath() As String
        Get
            _strConfigurationFilePath = Path.Combine(CommonAppDataPath, CONFIG_FILE)
            Return _strConfigurationFilePath
        End Get
        Set(ByVal value As String)
            _strConfigurationFilePath = value
        End Set
    End Property
    ''' <summary>
    ''' Resolved once from the installer state's "ProgramData" entry, or its built-in fallback, and
    ''' then cached; assigning an empty string makes the next read look it up again.
    ''' </summary>
    Public Property CommonAppDataPath() As String
        Get
            If String.IsNullOrEmpty(_strCommonAppData) Then
                _strCommonAppData = RetrieveDataFromInstallState("ProgramData")
            End If
            Return _strCommonAppData
        End Get
        Set(ByVal value As String)
            _strCommonAppData = value
        End Set
    End Property

    ''' <summary>
    ''' The first read calls RetrieveDataFromConfiguration, which itself reads ConfigurationFilePath
    ''' and so CommonAppDataPath; RefreshConfigurationData replaces the cached value after the data
    ''' folder changes.
    ''' </summary>
    Public Property CommonUserDataPath() As String
        Get
            If String.IsNullOrEmpty(_strCommonUserDataPath) Then
                _strCommonUserDataPath = RetrieveDataFromConfiguration()
            End If
            Return _strCommonUserDataPath
        End Get
        Set(ByVal value As String)
            _strCommonUserDataPath = value

        End Set
    End Property

    ''' <summary>
    ''' Filled from the same source as CommonUserDataPath but cached separately, so
    ''' RefreshConfigurationData does not update it; ShowAboutDialog passes it to the license form.
    ''' </summary>
    Public Property CommonApplicationPath() As String
        Get
            If String.IsNullOrEmpty(_strCommonApplicationPath) Then
                _strCommonApplicationPath = RetrieveDataFromConfiguration()
            End If
            Return _strCommonApplicationPath
        End Get
        Set(ByVal value As String)
            _strCommonApplicationPath = value
        End Set
    End Property


    'Description : Function to get the application path.
    Public Function CurrentPath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String
        ' Joins the configured user data folder and a file name, adding a backslash only when the
        ' folder lacks one: "D:\Data" plus "ARKMain.lst" gives "D:\Data\ARKMain.lst", and with
        ' IncludeBackSlash False it gives "D:\DataARKMain.lst". Each call re-reads the
        ' configuration up to twice, and the log helpers call it on every write.
        If IncludeBackSlash Then
            CurrentPath = RetrieveDataFromConfiguration() & IIf(Right$(RetrieveDataFromConfiguration(), 1) <> "\", "\", "") & AStr_FileName
        Else
            CurrentPath = RetrieveDataFromConfiguration() & AStr_FileName
        End If
    End Function

    ''' <summary>
    ''' Same joining rule as CurrentPath but rooted at the folder of the running executable;
    ''' ProgramFilePath("") returns that folder with a trailing backslash, which is how
    ''' ShowAboutDialog uses it.
    ''' </summary>
    Public Function ProgramFilePath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String
        'To retrieve Installation path

        If IncludeBackSlash Then
            ProgramFilePath = Application.StartupPath & IIf(Right$(Application.StartupPath, 1) <> "\", "\", "") & AStr_FileName
        Else
            ProgramFilePath = Application.StartupPath & AStr_FileName
        End If

    End Function


    'Function:Replace NULL with Default Values.
    Public Function Nvl(ByVal AData As Object, ByRef AStr_Default As String) As Object
        ' Only DBNull is replaced; Nothing and empty strings pass through unchanged. The result is
        ' Object, so callers convert it themselves.
        If IsDBNull(AData) Then
            Nvl = AStr_Default
        Else
            Nvl = AData
        End If
    End Function


    'Function:Set the Quotes for the string.
    Public Function Quotes(ByVal Data As Object) As String
        ' Doubles embedded apostrophes and wraps the value in apostrophes to form a SQL string
        ' literal: O'Brien becomes 'O''Brien'. Used wherever WHERE clauses are concatenated, as in
        ' GetComputersInDomainOnlyDC and AddNodes.
        Quotes = "'" & Replace(Data, "'", "''") & "'"
    End Function

    ' Converts given string to specified encoding.
    Public Function ToAscii(ByRef strIn As String) As String
        ' Thin wrappers over ConvertEncoding; the ByRef argument is not modified.
        ToAscii = ConvertEncoding(strIn, ConversionEnum.FromUniCode)
    End Function

    Public Function ToUnicode(ByRef strIn As String) As String
        ToUnicode = ConvertEncoding(strIn, ConversionEnum.ToUnicode)
    End Function

    'Description : Shows the folder browse dialog and returns the selected path.
    Public Function ActivateDlg(ByRef hWindow As Integer)

        ' With no As clause the function returns Object. If a folder is chosen its path is copied
        ' into a 260-character buffer of nulls, the ID list is freed, and the buffer is cut at the
        ' first null; Cancel leaves the result as an empty string.
        Dim path As String = ""

        ' Fields not set here stay zero, so the dialog has no root restriction, title or callback.
        Dim bi As BrowseInfo
        bi.hWndOwner = hWindow
        bi.ulFlags = BIF_RETURNONLYFSDIRS
        Dim lpIDList As Integer
        Dim iNullIndex As Short
        lpIDList = SHBrowseForFolder(bi)

        ' A nonzero pointer converts to True; 0 means the dialog was cancelled.
        If lpIDList Then
            path = New String(CType(vbNullChar, Char), 260)
            SHGetPathFromIDList(lpIDList, path)
            ' The ID list is freed right after its path is read and must not be used after this
            ' line.
            CoTaskMemFree(lpIDList)
            ' InStr is 1-based, so a null at position 8 keeps the first 7 characters.
            iNullIndex = InStr(path, vbNullChar)
            If iNullIndex Then
                path = Microsoft.VisualBasic.Left(path, iNullIndex - 1)
            End If
            ActivateDlg = path
            Exit Function
        End If
        ActivateDlg = path
    End Function

    'Description : Return True/False on existence of records in DB.
    Public Function HasData(ByRef AStr_Query As String, _
                            ByRef AStr_DbFullName As String) As Boolean
        ' Last Modified On :26/11/2010
        Dim lobjdbConnection As Object = Nothing
        Dim lobjdbRecordset As Object = Nothing

        ' Returns True when the query yields at least one row. Back end 0 opens the Jet file named
        ' by AStr_DbFullName with a forward-only, read-only cursor; any other value treats
        ' AStr_DbFullName as a SQL database name and uses the Ex helpers. If opening fails the
        ' result stays False, so "no data" and "could not read" look the same to callers such as
        ' GetDomainList, which then repopulates.
        If ADConnectionManager.BackEndDatabase = 0 Then
            lobjdbConnection = CreateObject("ADODB.Connection")
            lobjdbRecordset = CreateObject("ADODB.Recordset")
            If OpenConnection(lobjdbConnection, AStr_DbFullName) Then
                If OpenRecordSet(lobjdbRecordset, AStr_Query, lobjdbConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly) Then
                    HasData = Not lobjdbRecordset.EOF
                    CloseRecordset(lobjdbRecordset)
                End If
                CloseConnection(lobjdbConnection)
            End If

        Else
            If OpenDBConnectionEx(lobjdbConnection, AStr_DbFullName) Then
                If OpenRecordsetEx(lobjdbConnection, lobjdbRecordset, AStr_Query) Then
                    HasData = Not lobjdbRecordset.EOF
                    CloseRecordsetEx(lobjdbRecordset)
                End If
                CloseDBConnectionEx(lobjdbConnection)
            End If
        End If
L0:
        ' Second close pass: the close helpers set the ByRef variable to Nothing, so objects
        ' already closed above are skipped here.
        If Not lobjdbRecordset Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(lobjdbRecordset)
            Else
                CloseRecordsetEx(lobjdbRecordset)
            End If
        End If
        If Not lobjdbConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(lobjdbConnection)
            Else
                CloseDBConnectionEx(lobjdbConnection)
            End If
        End If
        Exit Function
        WriteToLog(Err.Number, Err.Description, "mGlob", "HasData")
        Resume L0
    End Function

    'Description :Function to delete records in database.
    Public Function Zap(ByVal Astr_TableName As String, _
                        ByVal Astr_DbName As String, _
        Optional ByVal astrCondition As String = "") As Boolean

        ' Zap builds "Delete from <table> Where <condition>" by plain concatenation, so the table
        ' name and condition must arrive in valid SQL form, with string values quoted through
        ' Quotes. An empty condition empties the whole table, as GetDomainList relies on when
        ' refreshing. Any error returns False after closing the connection.
        On Error GoTo L0
        Dim OObjCon As Object
        OObjCon = CreateObject("ADODB.Connection")
        OpenConnection(OObjCon, Astr_DbName)
        ' IIf evaluates both branches, which is harmless here because both are plain strings.
        ' Condition "DomainName='X'" gives "Delete from tblServers Where DomainName='X'".
        OObjCon.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)
        CloseConnection(OObjCon)
        Zap = True
        Exit Function
L0:
        Zap = False
        CloseConnection(OObjCon)
    End Function

    'Description : Padding spaces as per user choice.
    Public Function Pad(ByVal aInfo As Object, _
                        ByVal aiResultWidth As Short, _
                        Optional ByVal astrAddCharacter As String = " ") As String
        ' One fill string is appended per loop pass from the current length up to the width, then
        ' the result is cut to the width: "ab" with width 5 gains four spaces, six characters, and
        ' Left returns "ab   ". Longer input is truncated, "abcdef" with width 3 giving "abc". A
        ' multi-character fill is cut too: "ab", width 5, fill "xy" gives "abxyx".
        Dim ICounter As Short
        Dim LenInfo As Short
        Dim StrPad As String
        StrPad = CStr(aInfo)
        LenInfo = CShort(Len(StrPad))
        For ICounter = LenInfo To aiResultWidth
            StrPad = StrPad & astrAddCharacter
        Next
        Pad = Left(StrPad, aiResultWidth)
    End Function

    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  OpenConnection
    'FUNCTION INPUT :  objConnection,StrDatabaseName
    '                           objConnection - An existing ADO connection object
    '                           strDatabaseName   - The string containing the name (location) of the Database
    '                                               to be connected to.
    'FUNCTION OUTPUT:  The function returns True if the connection is successfully created. It returns False
    '                  otherwise.
    'FUNCTION DESC  : This function creates a connection to a database.
    '               : The connection parameters would include the name and path of the database.
    '-----------------------------------------------------------------------

    Public Function OpenConnection( _
    ByRef objConnection As Object, _
    ByVal strDatabaseName As String) As Boolean


        ' The Jet 4.0 OLE DB provider is hard-coded, so files such as ARKMain.lst and ARkevn.dat
        ' are opened as Jet databases whatever their extension. A Nothing connection is created
        ' here and handed back through ByRef; any failure is logged and returns False.
        On Error GoTo L1

        OpenConnection = False


        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")

        End If
        If Not (objConnection Is Nothing) Then
            With objConnection
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)
            End With
            OpenConnection = True
        End If
L0:
        Exit Function
L1:

        OpenConnection = False
        WriteToLog(Err.Number, Err.Description, "mGlob", "ARKWECommon-OpenConnection")
        Resume L0
    End Function


    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  OpenRecordset
    'FUNCTION INPUT :  objRs,strQuery, objCN, se_CursorType, se_LockType, se_CursorLocation
    '                           objRs - recordset object to be opened.
    '                           strQuery - The SQL query string for which the recordset object is to be opened.
    '                           objCN - The connection object on which the recordset is to be opened.
    '                           se_CursorType - A standard enum variable that contains the CursorType of the
    '                                           recordset
    '                           se_LockType - A standard enum variable that contains the Locktype of the
    '                                         recordset
    '                           se_CursorLocation - A standard enum variable that contains the Cursorlocation of the
    '                                               recordset

    'FUNCTION OUTPUT:  The function returns True if the recordset is successfully opened,
    '                  false otherwise..
    'FUNCTION DESC  :  This function tries to open a recordset for a given SQL query
    '               :  on a given connection object, using the cursor type, lock type
    '               :  and cursor location specified in the associated enums.
    '-----------------------------------------------------------------------

    Public Function OpenRecordSet( _
    ByRef aObjRs As Object, _
    ByVal AStr_Query As String, _
    ByVal aObjCn As Object, _
    Optional ByVal AE_CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, _
    Optional ByVal AE_LockType As LockTypeEnum = LockTypeEnum.adLockPessimistic, _
    Optional ByVal AE_CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseClient) As Boolean

        ' The result is preset True and only the error handler sets False. The defaults (dynamic,
        ' pessimistic, client-side) suit updates; read-only callers pass forward-only and
        ' read-only explicitly. A Nothing recordset is created and returned through ByRef.
        On Error GoTo L0

        OpenRecordSet = True
        If aObjRs Is Nothing Then
            aObjRs = CreateObject("ADODB.Recordset")

        End If


        If Not (aObjRs Is Nothing) Then
            With aObjRs
                .LockType = AE_LockType
                .CursorType = AE_CursorType
                .CursorLocation = AE_CursorLocation
                ' Cursor and lock settings are set before Open because ADO reads them when the
                ' recordset opens and treats them as read-only while it is open.
                .ActiveConnection = aObjCn
                .Open(AStr_Query)
            End With
        End If
        Exit Function
L0:
        OpenRecordSet = False
        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "OpenRecordset")
    End Function

    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  CloseConnection
    'FUNCTION INPUT :  objConnection
    '                           objConnection - An existing ADO connection object

    '-----------------------------------------------------------------------

    Public Sub CloseConnection( _
    ByRef aObjCn As Object)

        'check for validity of aObjCn
        On Error GoTo L0

        ' Nothing means there is nothing to close; returning early avoids a late-bound call on
        ' Nothing.
        If aObjCn Is Nothing Then

            Exit Sub
        End If

        ' State 1 is adStateOpen; closing only an open connection avoids the error ADO raises on
        ' closing a closed one.
        If aObjCn.state = 1 Then 'adStateOpen
            aObjCn.Close()
        End If

        ' Clears the caller's variable through ByRef, which lets later cleanup code test for
        ' Nothing and skip a second close.
        aObjCn = Nothing
        'Clear referebce.
        Exit Sub
L0:
        WriteToLog(Err.Number, Err.Description, "mGlob", "CloseConnection")
        ' Resume Next continues after the failing line, so a failed Close still reaches the line
        ' that clears the reference.
        Resume Next
    End Sub


    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  close_RecordsetRecordset
    'FUNCTION INPUT :  objRs
    '                           objRs - recordset object to be opened.

    '-----------------------------------------------------------------------

    Public Sub CloseRecordset( _
    ByRef aObjRs As Object, _
    Optional ByRef abSetNothing As Boolean = True)

        ' Mirrors CloseConnection for recordsets; pass abSetNothing False to keep the caller's
        ' reference after closing.
        On Error GoTo L0

        If aObjRs Is Nothing Then

            Exit Sub
        End If

        If aObjRs.state = 1 Then 'adStateOpen
            aObjRs.Close()
            If Err.Number <> 0 Then
                aObjRs.CancelUpdate()
            End If
        End If

        If abSetNothing Then
            aObjRs = Nothing
        End If

        Exit Sub
L0:

        WriteToLog(Err.Number, Err.Description, "mGlob", "CloseRecordset")
        Resume Next
    End Sub

    ''' <summary>
    ''' Headers are compared wrapped in brackets, so callers pass the SQL-style name: "[Host Name]"
    ''' matches a header "Host Name". Returns the zero-based column index, or -1 when no header
    ''' matches.
    ''' </summary>
    Public Function IsFieldPresentInGrid(ByRef objGrid As Object, _
                       ByVal strFieldName As String) As Short
        Dim ICtr As Short
        Dim IFldPos As Short
        IFldPos = -1
        For ICtr = 0 To objGrid.ColumnCount - 1
            If "[" & objGrid.Columns(ICtr).HeaderText & "]" = strFieldName Then
                IFldPos = ICtr
                Exit For
            End If
        Next
        IsFieldPresentInGrid = IFldPos
    End Function

    'Return True/False on existence of item at list.

    '<doc>
    'RETURNS:   False - If the item value is found and the parameter varindex is not specified.
    '           True - If the item value is found at the list, In that case:
    '                       varindex will hold the Index of the item.
    '           </doc>

    'Description : To Check whether the item is present in the list.
    Public Function IsItemPresentInList(ByRef SourceControl As Object, _
                            ByVal strItem As String, _
        Optional ByRef varIndex As Object = Nothing) As Boolean
        ' Comparison is case-insensitive through UCase. The result is preset True, so both early
        ' exits report a match and only finishing the loop returns False. The index is written
        ' back only when the caller's varIndex is not Nothing beforehand, for example initialised
        ' to -1; a variable left at Nothing is treated as "index not requested".
        Dim ICount As Short
        IsItemPresentInList = True
        'Loop thru all items to search for strItem
        For ICount = 0 To CType(SourceControl.Items.Count - 1, Short)
            If UCase(SourceControl.Items(ICount).ToString()) = UCase(strItem) Then
                If IsNothing(varIndex) Then
                    Exit Function
                End If
                varIndex = ICount
                Exit Function
            End If
        Next ICount
        IsItemPresentInList = False
    End Function


    'Description : Check if resource is Domain.
    Public Function IsDomainResourceName(ByVal strResourceName As String) As Boolean
        ' True for the three literal names below; blank input skips both assignments and the
        ' function returns its default, False.
        If Not ISEmpty(Trim(strResourceName)) Then
            If strResourceName = "Domains" Or strResourceName = "Registrys" Or strResourceName = "EnvironmentInfos" Then
                IsDomainResourceName = True
            Else
                IsDomainResourceName = False
            End If
        End If
    End Function

    'Description : To get the domain name when he computer is passed.
    Public Function GetComputerDomainName( _
        ByVal strComputerName As String, _
        ByVal strUserName As String, _
        ByVal strPassword As String, _
    ByVal blnShowConnectAsDlg As Boolean, _
    ByVal lngHandletoWindow As Integer, _
    ByRef strNetbiosDomainName As String, _
    ByRef strNetbiosComputerName As String, _
    ByRef varErrorInfo As Object) As Boolean

        ' The lookup is delegated to a late-bound COM helper, given the error-log path and the
        ' window handle for any credential prompt. On success both NetBIOS names come back through
        ' ByRef. On failure varErrorInfo becomes a two-element array of code and description: code
        ' -1 gets a fixed text, an empty description a generic one, and creation or call errors
        ' fill the same shape from Err.
        On Error GoTo L1

        Dim objARKInfo As Object
        Dim lngError As Integer
        Dim strErrDesc As String = ""

        objARKInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
        objARKInfo.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log")
        objARKInfo.WindowHWND = lngHandletoWindow
        ' The helper receives the computer-name output before the domain-name output, the opposite
        ' of this function's parameter order.
        lngError = objARKInfo.GetNETBIOSName(strComputerName, _
                                            strUserName, _
                                            strPassword, _
                                            blnShowConnectAsDlg, _
                                            strNetbiosComputerName, _
                                            strNetbiosDomainName, _
                                            strErrDesc)
        If lngError = 0 Then
            GetComputerDomainName = True
        Else
            If lngError = -1 Then
                strErrDesc = "An exception occurred."
            End If
            ReDim varErrorInfo(1)
            varErrorInfo(0) = lngError
            If ISEmpty(strErrDesc) Then
                strErrDesc = "An unknown error occurred."
            End If
            varErrorInfo(1) = strErrDesc
            GetComputerDomainName = False
            WriteToLog(lngError, strErrDesc, "ARKWE-Common-mGlob", "GetComputerDomainName")
        End If

L0:
        objARKInfo = Nothing
        Exit Function

L1:
        lngError = Err.Number
        strErrDesc = Err.Description
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngError
        varErrorInfo(1) = strErrDesc
        GetComputerDomainName = False
        WriteToLog(lngError, strErrDesc, "ARKWE-Common-mGlob", "GetComputerDomainName")

        Resume L0
    End Function

    'Check ifthe user has purchased the domains he wants to evaluate.
    Public Function LookupEvaluationDomainList( _
    ByVal strDomainName As String, _
        ByRef varEvalDomainList As Object) As Boolean

        ' Case-insensitive linear search; the loop does not stop at a match, so the result is True
        ' if any element matches. A blank name or Nothing list returns False; a non-array argument
        ' raises, is logged, and also returns False.
        On Error GoTo L1

        Dim iDomain As Short

        LookupEvaluationDomainList = False

        If Not ISEmpty(Trim(strDomainName)) Then
            If Not (IsNothing(varEvalDomainList)) Then

                For iDomain = 0 To CType(UBound(varEvalDomainList), Short)
                    If LCase(strDomainName) = LCase(varEvalDomainList(iDomain)) Then
                        LookupEvaluationDomainList = True
                    End If
                Next iDomain
            End If

        End If
L0:
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "LookupEvaluationDomainList")
        Resume L0
    End Function

    ''' <summary>
    ''' Appends a domain to the in-memory evaluation list: Nothing becomes a one-element array,
    ''' otherwise ReDim Preserve grows it by one, with no duplicate check. For {"A"} plus "B",
    ''' UBound 0 grows to 1, the list becomes {"A","B"}, and the shared count becomes 2.
    ''' </summary>
    Public Function UpdateAppEvalDomainList( _
        ByRef varAppEvaluationDomainList As Object, _
            ByVal strDomainName As String) As Boolean

        Dim iDomain As Short

        If Not ISEmpty(Trim(strDomainName)) Then

            If IsNothing(varAppEvaluationDomainList) Then
                iDomain = 0
                ReDim varAppEvaluationDomainList(iDomain)

                varAppEvaluationDomainList(iDomain) = strDomainName
            Else
                iDomain = CType(UBound(varAppEvaluationDomainList), Short)
                ReDim Preserve varAppEvaluationDomainList(iDomain + 1)

                varAppEvaluationDomainList(iDomain + 1) = strDomainName
            End If
            If Not (IsNothing(varAppEvaluationDomainList)) Then
                SetAppEvalDomainCount(CType(UBound(varAppEvaluationDomainList) + 1, Short))
            End If

        End If

    End Function

    ''' <summary>
    ''' Stores a positive count in the shared giAppEvaluationDomainCount and returns True; zero or a
    ''' negative value leaves the stored count unchanged and returns False.
    ''' </summary>
    Public Function SetAppEvalDomainCount( _
                ByVal iDomainCount As Short) As Boolean
        If iDomainCount > 0 Then
            giAppEvaluationDomainCount = iDomainCount
            SetAppEvalDomainCount = True
        Else
            SetAppEvalDomainCount = False
        End If
    End Function

    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  SaveEvaluationDomainName
    'FUNCTION INPUT :  strFlatDomainName
    '                           strFlatDomainName - The Flat name of the domain to de added to the
    '                           EvalInfo table.

    'FUNCTION OUTPUT:  Returns True if the domain name is successfuly added to the
    '                  EvalInfo table.
    'FUNCTION DESC  :  This function adds a given domain's flat name to the EvalInfo table.
    '-----------------------------------------------------------------------

    Public Function SaveEvaluationDomainName( _
    ByVal strFlatDomainName As String) As Boolean

        ' Inserts one row into tblEvalInfo of the Jet file found through CurrentPath; blank names
        ' are ignored, and the objects are closed at L0 when the back end is 0.
        On Error GoTo L1

        Dim objKeyCn As Object = Nothing
        Dim objKeyRs As Object = Nothing
        Dim bCnStatus As Boolean = False
        Dim bRsStatus As Boolean = False

        SaveEvaluationDomainName = False

        If Not ISEmpty(Trim(strFlatDomainName)) Then
            objKeyCn = CreateObject("ADODB.Connection")
            bCnStatus = OpenConnection(objKeyCn, CurrentPath("ARkevn.dat"))
            If bCnStatus Then
                objKeyRs = CreateObject("ADODB.Recordset")
                ' WHERE 1=2 returns no rows but carries the table's columns, giving an empty
                ' updatable recordset for AddNew without reading existing data; the optimistic
                ' lock allows the Update below.
                bRsStatus = OpenRecordSet(objKeyRs, "SELECT * FROM [tblEvalInfo] WHERE 1=2", objKeyCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                If bRsStatus Then
                    objKeyRs.AddNew()
                    objKeyRs("DomainName") = strFlatDomainName
                    objKeyRs.Update()
                    SaveEvaluationDomainName = True
                End If
            End If
        End If
L0:
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(objKeyRs)
        End If


        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseConnection(objKeyCn)
        End If

        Exit Function

L1:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "SaveEvaluationDomainName")
        SaveEvaluationDomainName = False
        Resume L0
    End Function

    ''' <summary>
    ''' Replaces varEvaluationDomainList with names read from tblEvalInfo. One slot is dimensioned
    ''' only when rows exist, and the bound iDomain &lt; 1 ends the loop after the first row, so the
    ''' output holds at most one name. An empty table leaves Nothing yet returns True; a Null
    ''' DomainName becomes vbNullString through Nvl.
    ''' </summary>
    Public Function GetAppEvalDomainList(ByRef varEvaluationDomainList As Object) As Boolean
        On Error GoTo L1

        Dim objKeyCn As Object = Nothing
        Dim objKeyRs As Object = Nothing
        Dim iDomain As Short
        Dim bCnStatus As Boolean = False
        Dim bRsStatus As Boolean = False

        GetAppEvalDomainList = False

        If Not (IsNothing(varEvaluationDomainList)) Then
            varEvaluationDomainList = Nothing
        End If
        objKeyCn = CreateObject("ADODB.Connection")
        bCnStatus = OpenConnection(objKeyCn, CurrentPath("ARkevn.dat"))
        If bCnStatus Then
            objKeyRs = CreateObject("ADODB.Recordset")
            objKeyRs.CursorLocation = 3   'adUseClient
            bRsStatus = OpenRecordSet(objKeyRs, "SELECT * FROM [tblEvalInfo]", objKeyCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            If bRsStatus Then
                If Not objKeyRs.EOF And Not objKeyRs.Bof Then
                    ReDim varEvaluationDomainList(0)
                End If
                iDomain = 0
                Do While Not objKeyRs.EOF And (iDomain < 1)
                    varEvaluationDomainList(iDomain) = Nvl(objKeyRs("DomainName").Value, vbNullString)
                    iDomain = iDomain + 1
                    objKeyRs.MoveNext()
                Loop
                GetAppEvalDomainList = True
            End If
        End If
L0:
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(objKeyRs)
        End If


        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseConnection(objKeyCn)
        End If

        Exit Function

L1:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "GetAppEvalDomainList")
        GetAppEvalDomainList = False
        Resume L0
    End Function

    ''' <summary>
    ''' The domain is taken from the clicked node: a "computers" node gives its own text, a
    ''' "greencomputer" node its parent's text; other image keys leave the name blank and return
    ''' False. The name is then checked against gvarAppEvaluationDomainList.
    ''' </summary>
    Public Function IsValidHostSelection(ByRef objTreeNode As TreeNode) As Boolean
        Dim strHostName As String = ""

        If Not (objTreeNode Is Nothing) Then
            If objTreeNode.ImageKey = "computers" Then
                strHostName = objTreeNode.Text
            ElseIf objTreeNode.ImageKey = "greencomputer" Then
                If Not (objTreeNode.Parent Is Nothing) Then
                    strHostName = objTreeNode.Parent.Text
                End If
            End If
        End If

        If Not (ISEmpty(strHostName)) Then
            IsValidHostSelection = LookupEvaluationDomainList(strHostName, gvarAppEvaluationDomainList)
        End If

    End Function

    ''' <summary>
    ''' Same check for a name typed or picked in a combo box; a blank name returns False.
    ''' </summary>
    Public Function IsValidComboHostSelection( _
    ByRef strDomainName As String) As Boolean
        If Not ISEmpty(strDomainName) Then
            IsValidComboHostSelection = LookupEvaluationDomainList(strDomainName, gvarAppEvaluationDomainList)
        End If

    End Function

    'Function To Retrieve All Forests Info From the Global Catalog
    'A list of forests is fetched from the execution by filling a single recordset and this recordset is used to fill the
    'the global collection.

    Public Function GetDomainList( _
        ByVal strDatabasePathName As String, _
        ByVal blnRefreshList As Boolean) As Boolean

        ' Last Modified On :06/12/2010


        On Error GoTo L1
        ' With blnRefreshList the domain and server tables of the current enumeration mode are
        ' emptied first, so the HasData check below finds nothing and repopulation follows.
        ' Population runs when the domain table is empty, and only then can the function return
        ' True; a table that already holds rows returns False. Browser-service mode lets the COM
        ' helper fill the tables; Active Directory mode hands off to
        ' ADConnectionManager.ShowStatusForDomainEnumeration.
        Dim objARKInfo As Object
        Dim strQuery As String = String.Empty
        GetDomainList = False
        Dim objSQLConn As Object = Nothing
        Dim objSQLRs As Object = Nothing

        If Not ISEmpty(strDatabasePathName) Then
            If blnRefreshList Then
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        Zap("tblDomains", strDatabasePathName, "")      'Kill all previous rows first
                        Zap("tblServers", strDatabasePathName, "")
                    Else
                        Zap("tblADDomains", strDatabasePathName, "")
                        Zap("tblADServers", strDatabasePathName, "")
                    End If
                Else
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        ' SQL tables share one database under names built from the
                        ' GetSQLTablesName prefix, then MAIN_DB, then the table: prefix "p" gives
                        ' "[pMainDBtblDomains]". The brackets are part of the name passed to
                        ' ZapSQLTable.
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblDomains]", strDatabasePathName, "")      'Kill all previous rows first
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblServers]", strDatabasePathName, "")
                    Else
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblADDomains]", strDatabasePathName, "")
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblADServers]", strDatabasePathName, "")
                    End If

                End If
            End If
            'To obtain List of Computers present
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' strQuery stays empty for a back-end value other than 0 or SQL; HasData then
                ' reports no data.
                If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                    strQuery = ARKWE_MDB_DOMAIN_QUERY
                Else
                    strQuery = "Select * from [tblADDomains]"
                End If
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                    strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblDomains]"
                Else
                    strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblADDomains]"
                End If
            End If

            ' HasData is False both when the table is empty and when the query cannot run, so
            ' either case leads to population.
            If Not (HasData(strQuery, strDatabasePathName)) Then

                objARKInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
                objARKInfo.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log")
                If ADConnectionManager.BackEndDatabase = 0 Then
                    objARKInfo.IsMDB = True
                ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    objARKInfo.IsMDB = False
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        ' WHERE 1=2 opens an empty keyset recordset carrying the table's columns;
                        ' the helper receives it through rsSQLConnct, so it stays open until the
                        ' helper call returns and is closed afterwards.
                        If Not GetSQLRecordSet(objSQLConn, objSQLRs, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblDomains] where 1=2") Then
                            Exit Function
                        End If
                        objARKInfo.rsSQLConnct = objSQLRs
                    End If
                End If

                If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                    ' In browser-service mode the helper gets strDatabasePathName for both back
                    ' ends; under SQL it also holds the recordset set above.
                    Call objARKInfo.GetDomainList(strDatabasePathName)
                Else 'Active Directory Enumeration
                    'Showing the status in the common status bar
                    ADConnectionManager.ShowStatusForDomainEnumeration()
                End If

                If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        CloseRecordsetEx(objSQLRs)
                        CloseDBConnectionEx(objSQLConn)
                    End If
                End If

                ' True here means population was attempted, not that rows now exist.
                GetDomainList = True
            End If

        End If
L0:
        objARKInfo = Nothing
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "GetDomainList")
        Resume L0

    End Function

    ''' <summary>
    ''' Expects the "\\server\..." form: InStr starts at position 3 to skip the two leading
    ''' characters and finds the next backslash. For "\\SRV01\share" it finds 8 and Mid(s, 3, 5)
    ''' gives "SRV01". With no further backslash, as in "\\SRV01", the output is left unchanged and
    ''' the result is False. The leading two characters are not checked.
    ''' </summary>
    Public Function GetComputerNameFromUncPath(ByVal strUncpath As String, _
                                        ByRef strComputerName As String) As Boolean
        Dim iSlashPos As Short
        iSlashPos = CType(InStr(3, strUncpath, "\"), Short)
        If iSlashPos > 0 Then
            strComputerName = Mid(strUncpath, 3, iSlashPos - 3)
            GetComputerNameFromUncPath = True
        End If
L0:
        Exit Function

        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "GetServerNameFromUncPath")
        GetComputerNameFromUncPath = False
        Resume L0
    End Function

    'Functions to check for empty strings and name lengths
    Public Function ISEmpty(ByVal strName As String) As Boolean
        If Trim(strName) = "" Then
            ISEmpty = True
        Else
            ISEmpty = False
        End If
    End Function

    ' Converts given string to specified encoding.
    Private Function ConvertEncoding(ByVal strIn As String, ByVal conversionType As ConversionEnum) As String
        If conversionType = ConversionEnum.TOLowerCase Then
            ConvertEncoding = strIn.ToLower
        ElseIf conversionType = ConversionEnum.ToUpperCase Then
            ConvertEncoding = strIn.ToUpper
        Else
            'Convert the local string Unicoded
            Dim bUnicode() As Byte
            'Convert the Unicode array to Ascii 
            Dim bAscii() As Byte
            If conversionType = ConversionEnum.ToUnicode Then
                bUnicode = Encoding.Unicode.GetBytes(strIn)
                bAscii = Encoding.Convert(Encoding.Default, Encoding.Unicode, bUnicode)
                ConvertEncoding = Encoding.Unicode.GetString(bAscii)
            ElseIf conversionType = ConversionEnum.FromUniCode Then
                ' Encodes a set of Unicode characters into a sequence of bytes.
                bAscii = Encoding.GetEncoding(1252).GetBytes(strIn)
                ConvertEncoding = Encoding.Unicode.GetString(bAscii)
            Else
                ConvertEncoding = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads a named value from the installer's .InstallState file next to the executable. The file
    ''' is SOAP-serialized; its top-level Hashtable holds, under "_reserved_nestedSavedStates", an
    ''' array of dictionaries, and the first dictionary containing propertyName wins. A missing
    ''' file, missing key, unreadable file or any exception leaves the fixed default folder under
    ''' CommonApplicationData, so every path through the function returns a folder.
    ''' </summary>
    Public Function RetrieveDataFromInstallState(ByVal propertyName As String) As String
        Dim strPath As String = String.Empty
        Dim strError As String
        Try
            Dim strInstallerName As String
            strError = String.Empty
            strPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKWE\9x")
            strInstallerName = IO.Path.Combine(Application.StartupPath, "ARKWE Installer.InstallState")
            If IO.File.Exists(strInstallerName) Then
                Dim soapStream As Stream = Nothing
                Dim isSuccess As Boolean = False
                Try
                    ' FileShare.None opens the file exclusively; a concurrent reader in another
                    ' process fails, and that call falls back to the default folder.
                    soapStream = New FileStream(strInstallerName, FileMode.Open, FileAccess.Read, FileShare.None)
                    Dim soapFormatter As New SoapFormatter()
                    Dim savedState As Hashtable = CType(soapFormatter.Deserialize(soapStream), Hashtable)
                    If savedState IsNot Nothing And savedState.ContainsKey("_reserved_nestedSavedStates") Then
                        Dim nestedSavedStates As IDictionary() = CType(savedState("_reserved_nestedSavedStates"), IDictionary())
                        If nestedSavedStates IsNot Nothing Then
                            For Each savedStates As IDictionary In nestedSavedStates
                                ' The value is converted with ToString, so a stored Nothing throws
                                ' and the default folder is returned instead.
                                If savedStates.Contains(propertyName) Then
                                    strPath = savedStates(propertyName).ToString
                                    isSuccess = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If Not isSuccess Then
                        strError = String.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.", strInstallerName, propertyName)
                    End If
                Catch ex As Exception
                    strError = ex.Message
                    strPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKWE\9x")
                Finally
                    If soapStream IsNot Nothing Then
                        soapStream.Flush()
                        soapStream.Close()
                        soapStream = Nothing
                    End If
                End Try
            Else
                strError = String.Format("The INSTALLSTATE file '{0}' is not found in the installation folder.", strInstallerName)
                strPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKWE\9x")
            End If
        Catch ex As Exception
            strError = ex.Message
            strPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\ARKWE\9x")
        End Try
        Return strPath
    End Function

    ''' <summary>
    ''' Tests that a SQL Server instance accepts a connection to its master catalog through
    ''' sqloledb. For SQL authentication the user ID and password go through
    ''' DbConnectionStringBuilder, which quotes values holding separators so those characters stay
    ''' part of the value. An unknown iAuthMode leaves the connection string empty, so Open fails.
    ''' Failure is logged and shown in a message box.
    ''' </summary>
    Public Function CheckSQLExistence(ByVal strServerName As String, ByVal DatabaseName As String, Optional ByVal iAuthMode As Integer = AuthenticationMode.WindowsAuthentication, Optional ByVal strUserName As String = Nothing, Optional ByVal strPassword As String = Nothing) As Boolean

        Dim strProductName As String = String.Empty
        Dim strQuery As String = String.Empty
        CheckSQLExistence = False
        Dim iErrNo As Integer
        Dim strErrDesc As String

        Dim SQL_Command As Object = Nothing
        Try
            'Establishing the connection
            SQL_Command = CreateObject("ADODB.Connection")
            If iAuthMode = AuthenticationMode.SQLAuthentication Then
                Dim objBuilder As New System.Data.Common.DbConnectionStringBuilder()
                objBuilder.ConnectionString = "Provider=sqloledb;Data Source=" & strServerName & ";Initial Catalog=Master"
                objBuilder("User ID") = strUserName
                objBuilder("Password") = strPassword
                SQL_Command.ConnectionString = objBuilder.ConnectionString
            ElseIf iAuthMode = AuthenticationMode.WindowsAuthentication Then
                SQL_Command.ConnectionString = "Provider=sqloledb;Data Source=" & strServerName & ";Initial Catalog=Master;Integrated Security=SSPI"
            End If
            SQL_Command.open()
            CheckSQLExistence = True
        Catch ex As Exception
            iErrNo = Err.Number
            strErrDesc = Err.Description
            CheckSQLExistence = False
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CheckSQLExistence")
            MessageBox.Show("Error occured while opening connection " & vbNewLine & iErrNo & vbNewLine & strErrDesc, GStr_MsgCap, _
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Function

    ''' <summary>
    ''' Opens an ADO.NET SqlClient connection only when the back end is 1; otherwise it returns
    ''' False and leaves the argument untouched. SqlConnectionStringBuilder escapes the credentials,
    ''' and If(x, "") turns a Nothing credential into an empty string. The open connection comes
    ''' back through ByRef for the caller to close, for instance with CloseSQLConnection.
    ''' </summary>
    Public Function OpenSQLConnection(ByRef objConnectionObject As SqlClient.SqlConnection, Optional ByVal strDatabaseName As String = "Master") As Boolean


        OpenSQLConnection = False
        Dim strSQLConnectionString As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = 1 Then
                'SQL Database
                If ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.Sql Then
                    Dim objBuilder As New SqlClient.SqlConnectionStringBuilder("Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDatabaseName)
                    objBuilder.UserID = If(ADConnectionManager.SQLServerUserName, "")
                    objBuilder.Password = If(ADConnectionManager.SQLServerUserPassword, "")
                    strSQLConnectionString = objBuilder.ConnectionString
                ElseIf ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.Windows Then
                    strSQLConnectionString = "Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDatabaseName & ";Integrated Security=SSPI"
                End If
                objConnectionObject = New SqlClient.SqlConnection(strSQLConnectionString)
                objConnectionObject.Open()
                OpenSQLConnection = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "OpenSQLConnection")
            OpenSQLConnection = False
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Returns True only when it actually closed an open connection; an already closed or Nothing
    ''' connection gives False. With SetNothing the caller's variable is cleared in Finally, even
    ''' after an error.
    ''' </summary>
    Public Function CloseSQLConnection(ByRef objConnectionObject As SqlClient.SqlConnection, Optional ByVal SetNothing As Boolean = False) As Boolean
        CloseSQLConnection = False
        Try
            If Not (objConnectionObject Is Nothing) Then
                If objConnectionObject.State = System.Data.ConnectionState.Open Then
                    objConnectionObject.Close()
                    CloseSQLConnection = True
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CloseSQLConnection")
            CloseSQLConnection = False
        Finally
            If SetNothing Then
                objConnectionObject = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' SQL-side counterpart of Zap: Astr_TableName must already be the full bracketed name and
    ''' Astr_DbName a SQL database name. Under back end 0 OpenDBConnectionEx returns False, so
    ''' nothing is deleted and the result is False. The connection is closed on both paths.
    ''' </summary>
    Public Function ZapSQLTable(ByVal Astr_TableName As String, _
                        ByVal Astr_DbName As String, _
        Optional ByVal astrCondition As String = "") As Boolean

        Dim objCN As Object = Nothing
        Dim strMsg As String = String.Empty
        Try
            If OpenDBConnectionEx(objCN, Astr_DbName) Then
                objCN.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)
                ZapSQLTable = True
            End If
            CloseDBConnectionEx(objCN)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "ZapSQLTable")
            CloseDBConnectionEx(objCN)
        End Try
    End Function

    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  OpenDBConnectionEx
    'FUNCTION INPUT :  objCnSrc , strDestDBId
    '                           objCnSrc - An existing ADO connection object
    '                           strDestDBId - The string containing the name of the SQL database
    '                           to be connected to.
    'FUNCTION OUTPUT:  The function returns True if the connection is successfully created. It returns False
    '                  otherwise.
    'FUNCTION DESC  : This function creates a connection to a SQL database.
    '-----------------------------------------------------------------------

    Public Function OpenDBConnectionEx(ByRef objCnSrc As Object, _
                                ByVal strDestDBId As String) As Boolean

        ' objCnSrc is set to Nothing first, so a connection the caller passed in is dropped, not
        ' reused or closed. Only back end 1 opens anything; otherwise the result is False and
        ' objCnSrc stays Nothing. An auth mode other than Sql or Windows leaves the connection
        ' string empty and Open fails.
        Dim glErrorNumber As Integer
        Dim gstrErrorDesc As String
        Dim strSQLServerStr As String = String.Empty
        Dim strSQLDatabaseStr As String = String.Empty
        Dim strSQLConnectionStr As String = String.Empty
        OpenDBConnectionEx = False
        objCnSrc = Nothing
        Try
            If ADConnectionManager.BackEndDatabase = 1 Then
                objCnSrc = CreateObject("ADODB.Connection")
                If ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.Sql Then
                    Dim objBuilder As New System.Data.Common.DbConnectionStringBuilder()
                    ' Server and database names are concatenated into the string; only the
                    ' credentials go through the builder, which quotes them when they contain
                    ' separators.
                    objBuilder.ConnectionString = "Provider=sqloledb;Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDestDBId
                    objBuilder("User ID") = ADConnectionManager.SQLServerUserName
                    objBuilder("Password") = ADConnectionManager.SQLServerUserPassword
                    objCnSrc.ConnectionString = objBuilder.ConnectionString
                ElseIf ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.Windows Then
                    'windows authentication
                    objCnSrc.ConnectionString = "Provider=sqloledb;Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDestDBId & ";Integrated Security=SSPI"
                End If
                objCnSrc.open()
                OpenDBConnectionEx = True
            End If
        Catch ex As Exception
            glErrorNumber = Err.Number
            gstrErrorDesc = Err.Description
            OpenDBConnectionEx = False
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "OpenDBConnectionEx")
        End Try
    End Function

    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  CloseDBConnectionEx
    'FUNCTION INPUT :  objCnSrc
    '                           objCnSrc - An existing ADO connection object
    'FUNCTION OUTPUT:
    'FUNCTION DESC  : This function closes an existing ADO connection.
    '-----------------------------------------------------------------------

    Public Sub CloseDBConnectionEx(ByRef objCnSrc As Object)
        ' Does nothing under back end 0, so Jet connections are closed with CloseConnection; the
        ' paired cleanup code elsewhere picks the helper by BackEndDatabase for that reason.
        ' Errors are logged and skipped with Resume Next, so the reference is still cleared.
        On Error GoTo L0
        If ADConnectionManager.BackEndDatabase = 1 Then ''SQL Backend
            Err.Clear()
            If Not (objCnSrc Is Nothing) Then
                Err.Clear()
                If objCnSrc.state = 1 Then 'adStateOpen
                    objCnSrc.Close()
                End If
                Err.Clear()
                objCnSrc = Nothing
            End If
        End If
        Exit Sub
L0:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CloseDBConnectionEx")
        Resume Next

    End Sub


    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  CloseRecordsetEx
    'FUNCTION INPUT :  objRsSrc
    '                           objRsSrc - An existing ADO recordset object
    'FUNCTION OUTPUT:
    'FUNCTION DESC  : This function closes an existing ADO recordset.
    '-----------------------------------------------------------------------

    Public Sub CloseRecordsetEx(ByRef objRsSrc As Object)
        ' Same pattern as CloseDBConnectionEx: no effect unless the back end is SQL.
        On Error GoTo L0
        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then 'SQL Backend
            Err.Clear()
            If Not (objRsSrc Is Nothing) Then
                Err.Clear()
                If objRsSrc.state = 1 Then 'adStateOpen
                    objRsSrc.Close()
                End If
                Err.Clear()
                objRsSrc = Nothing
            End If
        End If
        Exit Sub
L0:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CloseRecordsetEx")
        Resume Next
    End Sub


    '-----------------------------------------------------------------------
    'FUNCTION NAME  :  OpenRecordsetEx
    'FUNCTION INPUT :  objCnSrc, objRsSrc, strQuery
    '                           objCnSrc - An existing ADO connection object
    '                           objRsSrc - An existing ADO recordset object
    '                           strQuery - A String that contains the SQL query
    'FUNCTION OUTPUT:  The function returns True if the recordset is successfully opened,
    '                  false otherwise..
    'FUNCTION DESC  : This function opens a keyset recordset with optimistic locking
    '               : for a given SQL query on a given connection object.
    '-----------------------------------------------------------------------

    Public Function OpenRecordsetEx(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String) As Boolean

        ' Opens a keyset, optimistic recordset that allows updates and AddNew; an already open
        ' recordset object is closed and reopened on the new query. Under back end 0 nothing
        ' happens and the result is False. A newly created recordset keeps ADO's default cursor
        ' location.
        Dim glErrorNumber As Integer
        Dim gstrErrorDesc As String

        Dim ICursorType As Integer
        Dim ILocktype As Integer
        OpenRecordsetEx = False
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                If (objRsSrc Is Nothing) Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                End If
                If objRsSrc.state = 1 Then 'adStateOpen
                    objRsSrc.Close()
                End If
                Err.Clear()
                ' Arguments are positional: Source, ActiveConnection, CursorType, LockType.
                Call objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                OpenRecordsetEx = True
            End If

        Catch ex As Exception
            OpenRecordsetEx = False
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "OpenRecordsetEx")
        End Try

    End Function

    ''' <summary>
    ''' The requested cursor location is applied only when this call creates the recordset; an
    ''' existing object keeps the location it already had.
    ''' </summary>
    Public Function OpenRecordsetExWithLocation(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, ByVal Location As CursorLocationEnum) As Boolean
        Dim glErrorNumber As Integer
        Dim gstrErrorDesc As String
        Dim ICursorType As Integer
        Dim ILocktype As Integer
        OpenRecordsetExWithLocation = False
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                If (objRsSrc Is Nothing) Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                    objRsSrc.CursorLocation = Location
                End If
                If objRsSrc.state = 1 Then 'adStateOpen
                    objRsSrc.Close()
                End If
                Err.Clear()
                Call objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                OpenRecordsetExWithLocation = True
            End If

        Catch ex As Exception
            OpenRecordsetExWithLocation = False
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "OpenRecordsetExWithLocation")
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection to the named SQL database and a recordset on it. The result reflects the
    ''' connection step: OpenRecordsetEx logs its own failure but does not change this result. Both
    ''' objects come back through ByRef and are closed with CloseRecordsetEx and
    ''' CloseDBConnectionEx, as GetDomainList does.
    ''' </summary>
    Public Function GetSQLRecordSet(ByRef objCnSRC As Object, _
                                  ByRef objSQLRS As Object, _
                                  ByVal strSQLDatabaseName As String, _
                                  ByVal strQuery As String) As Boolean

        Dim IErrNo As Integer
        Dim StrError As String

        GetSQLRecordSet = False
        Try
            If OpenDBConnectionEx(objCnSRC, strSQLDatabaseName) Then
                OpenRecordsetEx(objCnSRC, objSQLRS, strQuery)
                GetSQLRecordSet = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "GetSQLRecordSet")
        End Try
    End Function
    Public Function GetComputersInDomainOnlyDC(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, _
                        ByRef ABWithSelectedPicture As Boolean, _
                        ByRef AStr_SelPict As String, _
             Optional ByRef AStr_DomainName As String = "", _
             Optional ByRef ABWithRoot As Boolean = True) As Boolean

        '-----------------------------------------------------------
        ' Last Modified On : 27-Oct-10
        '-----------------------------------------------------------
        ' This function will retrieve the computers in the selected domain(s)
        ' Considers the SQL backend and active directory enumeration

        ' 27-Oct-10 : Change done to fill only DCs
        On Error GoTo L1

        ' The domain comes from ANodeDomain's text when ABWithRoot is set and the node exists,
        ' else from AStr_DomainName. If tblServers has no rows for it, the COM helper fills them
        ' first. Then rows with [Server Type]='DC' are read and added as nodes keyed
        ' "D<domain>\<host>", e.g. "DCORP\DC1". The result is preset True, so it stays True when
        ' an error is logged.
        Dim I As Short
        Dim objARKInfo As Object
        Dim objConn As Object = Nothing
        Dim objNode As TreeNode
        Dim objRec As Object = Nothing
        Dim bRecords As Boolean
        Dim sDomainName As String
        Dim strQuery As String = String.Empty
        Dim objARKConnection As Object = Nothing
        Dim objARKRecordset As Object = Nothing
        Dim bStatus As Boolean

        bStatus = False
        bRecords = False

        If ABWithRoot And Not (ANodeDomain Is Nothing) Then
            sDomainName = ANodeDomain.Text
        Else
            sDomainName = AStr_DomainName
        End If

        GetComputersInDomainOnlyDC = True

        'Loading computers
        'Open connection

        If ADConnectionManager.BackEndDatabase = 0 Then ''MDB
            strQuery = ARKWE_MDB_COMPUTER_QUERY
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then ''SQL
            strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblServers]"
        End If
        ' Quotes escapes the domain in the WHERE clause. The database argument is the Jet file
        ' path for back end 0 and the SQL database name otherwise, matching what HasData expects.
        If Not (HasData(strQuery & " where DomainName=" & Quotes(sDomainName), _
            IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("ARKMain.lst"), ADConnectionManager.GetSQLDBName))) Then
            objARKInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
            objARKInfo.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log")
            If ADConnectionManager.BackEndDatabase = 0 Then
                objARKInfo.IsMDB = True
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                objARKInfo.IsMDB = False
                If Not GetSQLRecordSet(objARKConnection, objARKRecordset, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblServers] where 1=2") Then
                    Exit Function
                End If
                objARKInfo.rsSQLConnct = objARKRecordset
            End If
            ' The third argument 0 and the Jet path are passed for both back ends; under SQL the
            ' helper also holds the empty recordset set above.
            Call objARKInfo.GetComputersInDomain(sDomainName, CurrentPath("ARKMain.lst"), 0)
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                CloseRecordsetEx(objARKRecordset)
                CloseDBConnectionEx(objARKConnection)
            End If
            objARKInfo = Nothing
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then ''MDB
            objConn = CreateObject("ADODB.Connection")
            objRec = CreateObject("ADODB.Recordset")
            OpenConnection(objConn, CurrentPath("ARKMain.lst"))
            OpenRecordSet(objRec, "Select * from tblServers" & " where DomainName=" & Quotes(sDomainName) & " and [Server Type]='DC'", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then ''SQL
            If OpenDBConnectionEx(objConn, ADConnectionManager.GetSQLDBName) Then
                OpenRecordsetEx(objConn, objRec, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName=" & Quotes(sDomainName) & " and [Server Type]='DC'")
            End If
        End If

        I = 0
        ' In rooted mode the domain node is expected to hold one placeholder child: an empty
        ' result rewrites it as the "No Servers/Workstations found" entry with error images,
        ' otherwise it is removed before hosts are added. A domain node with no children makes
        ' FirstNode Nothing, which raises and ends at L1.
        If ABWithRoot And Not (ANodeDomain Is Nothing) Then
            If objRec.EOF Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else
                ANodeDomain.Nodes(0).Remove()
                Do While Not objRec.EOF
                    objNode = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & objRec("Host Name").value, objRec("Host Name").value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture Then
                        objNode.SelectedImageKey = "greencomputersel"
                    End If
                    objRec.MoveNext()
                Loop
            End If
        Else
            ' Without a root the whole tree is cleared and hosts become top-level nodes.
            ATree.Nodes.Clear()
            If objRec.EOF Then
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                Do While Not objRec.EOF
                    objNode = ATree.Nodes.Add("D" & sDomainName & "\" & objRec("Host Name").Value, objRec("Host Name").Value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture Then
                        objNode.SelectedImageKey = "greencomputersel"
                    End If
                    objRec.MoveNext()
                Loop
            End If
        End If
L0:
        ' Cleanup picks the close helpers by back end; the Ex helpers do nothing under back end 0.
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(objRec)
            CloseConnection(objConn)
        Else
            CloseRecordsetEx(objRec)
            CloseDBConnectionEx(objConn)
        End If

        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainOnlyDC")
        Resume L0

    End Function
    ''' <summary>
    ''' Adds an item keyed and labelled with cell 0, whose second column shows cell 1 and carries
    ''' cell 2 in its Tag. A freshly added ListViewItem has one subitem, its own text, so the Else
    ''' path inserts the new subitem at index 1. Cells 0 to 2 must hold values: ToString on a
    ''' Nothing value throws, and nothing here catches it.
    ''' </summary>
    Public Sub AddSelectedRowsToListView(ByRef objlistview As ListView, ByRef row As DataGridViewRow)
        Dim item As ListViewItem = objlistview.Items.Add(row.Cells(0).Value.ToString, row.Cells(0).Value.ToString, "")
        If item.SubItems.Count > 1 Then
            item.SubItems(0).Text = row.Cells(1).Value.ToString()
            item.SubItems(0).Tag = row.Cells(2).Value.ToString()
        Else
            Dim objNewItem As New ListViewItem.ListViewSubItem
            objNewItem.Text = row.Cells(1).Value.ToString()
            objNewItem.Tag = row.Cells(2).Value.ToString()
            item.SubItems.Insert(1, objNewItem)
        End If
    End Sub
    ''' <summary>
    ''' Appends one line per call to the error log in the configured user data folder: "MM-DD-YYYY
    ''' hh:mm:ss", three spaces, "object-function", a tab, the number, a tab and the message. A
    ''' failure such as a locked file jumps to L1 and resumes at L0, which closes the file if a
    ''' number was assigned, so a logging problem does not reach the caller. Path resolution here
    ''' does not itself log.
    ''' </summary>
    Public Sub WriteToLog(ByVal aErrorNumber As Integer, _
                        ByVal aErrorMessage As String, _
                        ByVal aObjectName As String, _
                        ByVal aFunctionName As String)

        'Open the file. Assign a number to the file. Write the details of the error with time stamp
        Dim ILogNumber As Short
        Dim IBlankSpace As Short

        'Exit the Function if any error
        On Error GoTo L1

        ' InitLog opens and closes the file on its own before this append, so a new log gets its
        ' header ahead of the first entry.
        InitLog()

        'Assigning the number to the Log file
        ILogNumber = CType(FreeFile(), Short)

        ' FreeFile returns the next unused VB file number; Append creates the file when it is
        ' missing.
        FileOpen(ILogNumber, CurrentPath("ARKWEErrorLog.Log"), OpenMode.Append)

        'Calculate the length of the blank space for formatting
        IBlankSpace = CType(90 - Len(aObjectName & "-" & aFunctionName), Short)

        ' Print writes without a line break, so the date, the time and the PrintLine text end up
        ' on one line.
        Print(ILogNumber, Strings.Format(Month(Now), "0#") & "-" & Strings.Format(Microsoft.VisualBasic.DateAndTime.Day(Now), "0#") & "-" & Strings.Format(Microsoft.VisualBasic.DateAndTime.Year(Now), "####"))
        Print(ILogNumber, " " & Strings.Format(Hour(Now), "0#") & ":" & Strings.Format(Minute(Now), "0#") & ":" & Strings.Format(Second(Now), "0#"))
        PrintLine(ILogNumber, Space(3) & aObjectName & "-" & aFunctionName & vbTab & aErrorNumber & vbTab & aErrorMessage)

L0:
        'close the file
        If ILogNumber <> 0 Then
            FileClose(ILogNumber)
        End If

        Exit Sub
L1:
        Resume L0
    End Sub
    Public Sub InitLog()

        'On error resume next is used because of Multiple user bug while initializing the error log
        On Error Resume Next
        'Open the file for write. If the file doesn't exists then new file is created. If exist it
        'opens the file. functions is used mainly to Front End components.
        Dim ILogNumber As Short
        ' BLogFileExists is True when Dir finds no file, so it actually means "the file is new";
        ' the header is written only then. Opening in Append creates the file, and On Error Resume
        ' Next lets each later step run even if one fails.
        Dim BLogFileExists As Boolean
        Dim strDate As String
        'Open the file with the name @ the application path
        ILogNumber = CType(FreeFile(), Short)

        BLogFileExists = Len(Dir(CurrentPath("ARKWEErrorLog.Log"))) = 0

        FileOpen(ILogNumber, CurrentPath("ARKWEErrorLog.Log"), OpenMode.Append)

        'If the file is new, then initialization needs to be done

        If BLogFileExists Then
            PrintLine(ILogNumber, Space(24) & DefaultCaption & Space(1))
            PrintLine(ILogNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(ILogNumber, CopyRight)
            PrintLine(ILogNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(ILogNumber, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(ILogNumber, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(ILogNumber, "-----------------------------------------------------------------------------------------------------------")
        End If
        FileClose(ILogNumber)
        Exit Sub


    End Sub

    Public Function GetRecordCount(ByVal strTableName As String, _
                                    ByVal strDatabase As String, _
                                    ByVal strCondition As String) As Integer

        On Error GoTo L1
        ' Runs "Select distinct count(*) as Field1 from <table> [Where <condition>]", which yields
        ' one row holding the count; DISTINCT does not change it. Table and condition are
        ' concatenated as given. Returns 0 when opening fails or no row comes back, and -1 after a
        ' logged error. strDatabase is a Jet file path for back end 0 and a SQL database name
        ' otherwise.
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim lRecordCount As Integer = 0

        If ADConnectionManager.BackEndDatabase = 0 Then ' MDB Database
            objCn = CreateObject("ADODB.Connection")
            objRs = CreateObject("ADODB.RecordSet")
            If OpenConnection(objCn, strDatabase) Then
                ' Execute returns a new recordset, replacing the one created above.
                objRs = objCn.Execute("Select distinct count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))
                If Not (objRs Is Nothing) Then
                    ' State is nonzero when the returned recordset is open; a closed recordset is
                    ' skipped.
                    If objRs.State Then
                        If Not objRs.EOF Then
                            lRecordCount = CType(objRs("Field1").Value, Integer)
                        End If
                        CloseRecordset(objRs)
                    End If
                End If
                CloseConnection(objCn)
            End If
        Else ' SQL Database
            If OpenDBConnectionEx(objCn, strDatabase) Then
                objRs = objCn.Execute("Select distinct count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))
                If Not (objRs Is Nothing) Then
                    If objRs.State Then
                        If Not objRs.EOF Then
                            lRecordCount = CType(objRs("Field1").Value, Integer)
                        End If
                        CloseRecordsetEx(objRs)
                    End If
                End If
                CloseDBConnectionEx(objCn)
            End If
        End If
L0:
        GetRecordCount = lRecordCount

        ' Repeated cleanup for the error path; after a normal close the helpers have already
        ' cleared objCn, so these blocks are skipped.
        If Not (objCn Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
        End If

        If Not (objCn Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objRs)
            Else
                CloseRecordsetEx(objRs)
            End If
        End If

        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "GetRecordCount")
        lRecordCount = -1
        Resume L0
    End Function

#Region " Commonly used functions "
    'This method returns the location of user application data folder location if any settings
    'Need to be saved under. Hence code needs to be triggered from current assembly location(InstallState)
    Public Function RetrieveDataFromConfiguration() As String
        ' When the configuration file exists, ConfigurationManager.Deserialize loads it and
        ' CommonAppPath is used, with APPDATA_FOLDER appended unless the path already ends with
        ' it, compared case-insensitively: "D:\Share" gains the folder name, a path already ending
        ' in it is kept. Without the file the Public Documents folder is used; an exception falls
        ' back to My Documents. Nothing is cached here; CommonUserDataPath and
        ' CommonApplicationPath cache the result.
        Dim strAppPath As String = String.Empty
        Dim strError As String = String.Empty
        Try
            'Use global method to retrieve config file path where product specific settings(CommonAppPath) and other 
            'long shared settings are being saved
            If IO.File.Exists(ConfigurationFilePath) Then
                'Load application configuration from file
                ConfigurationManager.Deserialize()
                If ConfigurationManager.ProductConfig.CommonAppPath.EndsWith(APPDATA_FOLDER, StringComparison.InvariantCultureIgnoreCase) Then
                    strAppPath = ConfigurationManager.ProductConfig.CommonAppPath
                Else
                    strAppPath = IO.Path.Combine(ConfigurationManager.ProductConfig.CommonAppPath, APPDATA_FOLDER)
                End If
            Else
                Dim sAppDataPath As New System.Text.StringBuilder(300)
                Const CSIDL_COMMON_DOCUMENTS As Integer = &H2E
                ' The 300-character capacity exceeds MAX_PATH, the most the API writes.
                SHGetFolderPath(System.IntPtr.Zero, CSIDL_COMMON_DOCUMENTS, System.IntPtr.Zero, 0, sAppDataPath)
                strAppPath = IO.Path.Combine(sAppDataPath.ToString, APPDATA_FOLDER)
            End If
        Catch ex As Exception
            strError = ex.Message
            strAppPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), APPDATA_FOLDER)

        End Try
        'Return application settings user data location
        Return strAppPath
    End Function
    ''' <summary>
    ''' Same joining rule as CurrentPath but rooted at the installer-state "ProgramData" folder, the
    ''' one holding the configuration file; RetrieveDataFromInstallState runs up to twice per call,
    ''' each time opening and deserializing the state file.
    ''' </summary>
    Public Function CurrentPathNew(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String
        If IncludeBackSlash Then
            CurrentPathNew = RetrieveDataFromInstallState("ProgramData") & IIf(Right$(RetrieveDataFromInstallState("ProgramData"), 1) <> "\", "\", "") & AStr_FileName
        Else
            CurrentPathNew = RetrieveDataFromInstallState("ProgramData") & AStr_FileName
        End If
    End Function
#End Region

#Region "On app.dataFolderChange"
    Public Sub RefreshConfigurationData()
        ' Only CommonUserDataPath is refreshed; CommonApplicationPath keeps the value it cached
        ' earlier.
        CommonUserDataPath = RetrieveDataFromConfiguration()
    End Sub
    'This is triggered when an attempt is to change the settings file location.
    Private Sub OnAppDatafolderChange(ByVal OldAppData As String, ByVal NewAppData As String)
        ' Handed to the license form as a callback. Order matters: the new base path is saved to
        ' the configuration before RefreshConfigurationData, so the refreshed CommonUserDataPath
        ' already points at the new folder with APPDATA_FOLDER appended. Copy or move is offered
        ' only when the old and new full paths differ and the old path ends in a separator plus
        ' APPDATA_FOLDER; otherwise only a log line is written. Errors go to a warning box.
        Try
            'Update Software and User details(settings) location
            ConfigurationManager.ProductConfig.CommonAppPath = NewAppData
            ConfigurationManager.Serialize()
            'Refreshing configuration data since data has changed
            RefreshConfigurationData()
            'Creating a new folder
            If Not IO.Directory.Exists(CommonUserDataPath) Then
                IO.Directory.CreateDirectory(CommonUserDataPath)
            End If
            ' Changes the process working directory, which affects every relative path opened
            ' afterwards in this process.
            Environment.CurrentDirectory = CommonUserDataPath
            Dim DirInfoNew As New IO.DirectoryInfo(CommonUserDataPath)
            Dim DirInfoOld As New IO.DirectoryInfo(OldAppData)
            Dim IsCommonUserDataPathSubFolder As Boolean = DirInfoNew.FullName.StartsWith(DirInfoOld.FullName & "\")
            'if the old directory is same as the new directory, skip
            If String.Compare(DirInfoOld.FullName, DirInfoNew.FullName, StringComparison.InvariantCultureIgnoreCase) <> 0 AndAlso OldAppData.EndsWith(IO.Path.DirectorySeparatorChar & APPDATA_FOLDER, StringComparison.InvariantCultureIgnoreCase) Then
                'Ask whether the settings are to be moved or copied.
                Dim ConfirmationDlg As New SettingsCopierConfirmationDialog()
                Dim ConfirmationDialogResult As DialogResult = DialogResult.None
                ConfirmationDialogResult = ConfirmationDlg.ShowDialog()
                blnIsPathChanged = True
                ' OK with the move choice moves the files and removes emptied source folders; OK
                ' with the other choice copies them. Cancel only creates an empty Settings
                ' subfolder in the new location.
                If ConfirmationDialogResult = Windows.Forms.DialogResult.OK Then
                    Dim MoveMySettings As Boolean = ConfirmationDlg.SettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.MoveSettings
                    strAppDataOld = DirInfoOld.FullName
                    CopyDirectoryRecursively(DirInfoOld, DirInfoNew, MoveMySettings)
                Else
                    'If user pressed Cancel in the Settings Migrator dialog, create the new directory itself by force
                    IO.Directory.CreateDirectory(CommonUserDataPath & "\Settings")
                End If
            Else
                WriteToLog(0, "Move or Copy operation not triggered", "Common", "onappdatafolderchange")
            End If
        Catch ex As Exception
            MessageBox.Show("The following error has occurred on changing Application Data Folder: " & vbNewLine & vbNewLine & ex.Message, gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

    Private Sub OnLicenseActivated(ByVal evalType As EvalTypeEnum, ByVal isEvalExpired As Boolean)
        Try
            Dim licenseEvalType As mGlob.EvalTypeEnum = CType(evalType, mGlob.EvalTypeEnum)
        Catch ex As Exception
            WriteToLog(0, ex.Message, "Common", "OnLicenseActivated")
        End Try
    End Sub

    ''' <summary>
    ''' Upgrade callback for the license form; Process.Start with a web address asks the shell to
    ''' open it in the default browser, and a failure is shown in a message box.
    ''' </summary>
    Private Sub OnProductUpgrade(ByVal showConfigSettings As Boolean)
        Try
            Process.Start("http://www.reportkit.example")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "OnProductUpgrade", MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Each file is moved or copied in its own Try, so one failure is logged and the rest continue.
    ''' CopyTo and MoveTo do not overwrite, so a file already at the destination raises and stays in
    ''' the source. Subfolders are recreated with CreateSubdirectory, which returns an existing one,
    ''' and processed recursively. When moving, the source folder is deleted only if empty, which
    ''' works bottom-up because children finish first.
    ''' </summary>
    Private Sub CopyDirectoryRecursively(ByVal dirInfoOld As DirectoryInfo, ByVal dirInfoNew As DirectoryInfo, Optional ByVal MoveDirs As Boolean = False)
        Try
            'Start copying files in the directory  
            If MoveDirs Then
                For Each aFileInfo As FileInfo In dirInfoOld.GetFiles
                    Try
                        aFileInfo.MoveTo(IO.Path.Combine(dirInfoNew.FullName, aFileInfo.Name))
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, "Common-CopyDirectoryRecursively", "MoveFiles")
                    End Try
                Next
            Else
                For Each aFileInfo As FileInfo In dirInfoOld.GetFiles
                    Try
                        aFileInfo.CopyTo(IO.Path.Combine(dirInfoNew.FullName, aFileInfo.Name))
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-CopyFiles")
                    End Try
                Next
            End If
            'Start Recursing from current folder into sub folders
            For Each aSubInfo As DirectoryInfo In dirInfoOld.GetDirectories
                Try
                    CopyDirectoryRecursively(aSubInfo, dirInfoNew.CreateSubdirectory(aSubInfo.Name), MoveDirs)
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively -Recursive")
                End Try
            Next

            If MoveDirs = True Then
                Try
                    'delete the folder if it is empty.
                    Dim directories As String() = System.IO.Directory.GetDirectories(dirInfoOld.FullName)
                    If directories.Length = 0 Then
                        Dim files As String() = System.IO.Directory.GetFiles(dirInfoOld.FullName)
                        If files.Length = 0 Then
                            dirInfoOld.Delete()
                        Else
                            WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory")
                        End If
                    Else
                        WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory-The directory still contains some sub-directories")
                    End If
                Catch ex As Exception
                    'Error occured while Deleting Empty folder.
                    WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory")
                End Try
            End If
        Catch ex As Exception
            ' Reached for errors outside the per-item Try blocks, such as listing the source
            ' folder.
            MessageBox.Show("Unable to copy existing settings to the new location due to the following error" & vbNewLine + vbNewLine + ex.Message, gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively")
        End Try
    End Sub

    ''' <summary>
    ''' Looks for processes with the literal name given; a found process or any exception during the
    ''' lookup returns True, so callers treat an unknown state as running.
    ''' </summary>
    Public Function EnsureApplicationInstanceRunning() As Boolean
        Dim result As Boolean = False
        Dim prsInstance() As Process = Nothing
        Try
            prsInstance = Process.GetProcessesByName("ARKWE")
            If prsInstance IsNot Nothing Then
                If prsInstance.Length > 0 Then
                    result = True
                    Exit Try
                End If
            End If
            prsInstance = Nothing
            prsInstance = Process.GetProcessesByName("ARKWE")
            If prsInstance IsNot Nothing Then
                If prsInstance.Length > 0 Then
                    result = True
                End If
            End If
        Catch ieEx As InvalidOperationException
            result = True
            WriteToLog(Err.Number, Err.Description, "Common", "EnsureApplicationInstanceRunning")
        Catch ex As Exception
            result = True
            WriteToLog(Err.Number, Err.Description, "Common", "EnsureApplicationInstanceRunning")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Fills the license form's product fields, loads the license, shows it with the three data
    ''' folders and the callbacks OnAppDatafolderChange, OnLicenseActivated and OnProductUpgrade,
    ''' then calls CheckEval(False). OrgName receives CommonApplicationPath. An exception shows the
    ''' same "Unable to create" message and is not logged.
    ''' </summary>
    Public Sub ShowAboutDialog(ByVal parent As Form, ByVal productLogo As Bitmap, Optional ByVal loadAtStartup As Boolean = False)
        Dim evalComponent As CustomControls.LicenseInfoForm = Nothing
        Try
            evalComponent = New CustomControls.LicenseInfoForm
            If evalComponent IsNot Nothing Then
                evalComponent.OrgName = CommonApplicationPath
                evalComponent.ProductName = gstrProductLongName
                evalComponent.ProductShortName = gstrProductShortName
                evalComponent.ProductVersion = VersionNumber
                evalComponent.CopyRight = CopyRight
                evalComponent.LoadLicense(DefaultCaption, False)
                Dim EvalType As mGlob.EvalTypeEnum = gVssEvalType
                evalComponent.ShowLicenseInfo(parent, loadAtStartup, productLogo, ProgramFilePath(""), CommonAppDataPath, CommonUserDataPath, gstrProductShortName, False, AddressOf OnAppDatafolderChange, AddressOf OnLicenseActivated, AddressOf OnProductUpgrade)
                CheckEval(False)
                evalComponent = Nothing
            Else
                MessageBox.Show("Unable to create evaluation component", gstrProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to create evaluation component", gstrProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    'Purpose : To load existing profiles into combobox.
    Public Sub LoadExistingProfiles(ByRef cboUserName As ComboBox)
        ' The current Windows identity name is added when missing and then selected, so the combo
        ' box ends with at least one entry. FindStringExact ignores case, so a saved profile
        ' differing from the logon name only in case counts as present.
        Dim lstProfiles As List(Of String)
        Dim iLogonDomainIndex As Integer
        lstProfiles = New List(Of String)
        iLogonDomainIndex = 0
        Try
            'clear the items in the listview associated with the profile.
            cboUserName.Items.Clear()
            'Get profiles available.
            lstProfiles = ProfileManagment.GetProfiles()
            'Add the list of profiles to combobox.
            cboUserName.Items.AddRange(lstProfiles.ToArray())
            'Check the profiles count.
            If cboUserName.Items.Count > 0 Then
                'Get index of logon user .
                iLogonDomainIndex = cboUserName.FindStringExact(WindowsIdentity.GetCurrent.Name)
                'If logon domain not found in profiles.
                If iLogonDomainIndex = -1 Then
                    'Add logon domain to combobox.
                    cboUserName.Items.Add(WindowsIdentity.GetCurrent.Name)
                End If
            Else
                'If there are no profiles, the logged on system name is listed.
                cboUserName.Items.Add(WindowsIdentity.GetCurrent.Name)
            End If
            'Check the profiles count.
            If cboUserName.Items.Count > 0 Then
                'Select the logged on user name in the combobox.
                Dim iLogonSystemIndex As Integer = 0
                'Get index of logon user .
                iLogonSystemIndex = cboUserName.FindStringExact(WindowsIdentity.GetCurrent.Name)
                'Set the selected index.
                cboUserName.SelectedIndex = iLogonSystemIndex
            End If
        Catch ex As Exception
            'Log error message.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "LoadExistingProfiles")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False, meaning the key should be handled, for Enter and Space; every other key code
    ''' returns True. The Short argument is compared with the Keys values by number.
    ''' </summary>
    Public Function IgnoreKeyboardInputForNodeSelection(ByRef KeyCode As Short) As Boolean
        IgnoreKeyboardInputForNodeSelection = True
        Select Case KeyCode
            Case Keys.Enter, Keys.Space
                IgnoreKeyboardInputForNodeSelection = False
        End Select
    End Function
    ''' <summary>
    ''' Counts checked direct children, not grandchildren. The loop reads FirstNode without checking
    ''' it, so the node must have at least one child; with none, objNode is Nothing and .Checked
    ''' raises.
    ''' </summary>
    Public Function GetChildSelCount(ByRef ANode As TreeNode) As Short
        GetChildSelCount = 0
        Dim objNode As TreeNode
        objNode = ANode.FirstNode
        Do
            If objNode.Checked Then GetChildSelCount = GetChildSelCount + 1
            objNode = objNode.NextNode
        Loop While Not objNode Is Nothing
    End Function
    ''' <summary>
    ''' Binds to the domain, with explicit credentials when both user name and password are
    ''' non-blank, and reads the PDC role owner. The final Return sends back strDCFullname, the
    ''' owner's Name, replacing the value assigned to GetPDCName from the directory entry's "name"
    ''' property. On failure the error is logged and the caller's strDCFullname, Nothing by default,
    ''' is returned. Domain and DomainController objects are disposed in Finally.
    ''' </summary>
    Public Function GetPDCName( _
        ByVal strDomainName As String, _
        Optional ByVal strUserName As String = Nothing, _
        Optional ByVal strPassword As String = Nothing, _
        Optional ByRef strDCFullname As String = Nothing) As String
        Dim context As DirectoryContext = Nothing
        GetPDCName = String.Empty
        Dim objDomain As Domain = Nothing
        Dim PDC As DomainController = Nothing
        objDomain = Nothing
        Try
            ' IsNullOrWhiteSpace accepts Nothing, so a missing user name or password simply
            ' selects the current security context.
            If Not String.IsNullOrWhiteSpace(strUserName) And Not String.IsNullOrWhiteSpace(strPassword) Then
                context = New DirectoryContext(DirectoryContextType.Domain, strDomainName, strUserName, strPassword)
            Else
                context = New DirectoryContext(DirectoryContextType.Domain, strDomainName)
            End If
            objDomain = Domain.GetDomain(context)
            PDC = objDomain.PdcRoleOwner
            strDCFullname = objDomain.PdcRoleOwner.Name
            GetPDCName = PDC.GetDirectoryEntry().Properties("name").Value

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ARKWE-Common-mGlob", "GetPDCName")
        Finally
            If objDomain IsNot Nothing Then
                objDomain.Dispose()
            End If
            If PDC IsNot Nothing Then
                PDC.Dispose()
            End If
        End Try
        Return strDCFullname
    End Function
#Region "Multi-Target Packaging via Configuration"

    ''' <summary>
    ''' Fills a tree for one domain from tblADServers, the Active Directory enumeration table. Rows
    ''' go under a "Domain Controllers" group (DC_KEY) when [Server Type] is "DC" and under
    ''' "Servers/Workstations" (WK_KEY) otherwise; group nodes are created on first use, and a host
    ''' key "D&lt;domain&gt;\&lt;host&gt;" already present is skipped, so repeated rows add one
    ''' node. Without a domain node, hosts go to the tree's top level ungrouped.
    ''' </summary>
    Public Sub AddNodes(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, _
                        ByRef ABWithSelectedPicture As Boolean, _
                        ByRef AStr_SelPict As String, _
             Optional ByRef AStr_DomainName As String = "", _
             Optional ByRef ABWithRoot As Boolean = True)

        Dim objRDOData As New Object
        Dim objConnection As Object = Nothing
        Dim objNode As TreeNode
        Dim objRecdSet As Object = Nothing
        Dim bConnectionStatus As Boolean
        Dim bRecordSetStatus As Boolean
        Dim strDomainName As String = String.Empty

        bConnectionStatus = False
        bRecordSetStatus = False

        'Function is used to Fill the TreeView with the servers of a domain
        Try
            ' The domain name comes from the node's text when ABWithRoot is set and a node is
            ' given, else from AStr_DomainName.
            If ABWithRoot And Not (ANodeDomain Is Nothing) Then
                strDomainName = ANodeDomain.Text
            Else
                strDomainName = AStr_DomainName
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then ''MDB
                objConnection = CreateObject("ADODB.Connection")
                objRecdSet = CreateObject("ADODB.Recordset")
                bConnectionStatus = OpenConnection(objConnection, CurrentPath("ARKMain.lst"))
            Else
                bConnectionStatus = OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName)
            End If
            If bConnectionStatus Then
                'Loading servers
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Quotes escapes the domain for the WHERE clause; "distinct *" drops rows
                    ' repeated in every column.
                    bRecordSetStatus = OpenRecordSet(objRecdSet, "Select distinct * from tblADServers where DomainName=" & Quotes(strDomainName), objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    bRecordSetStatus = (OpenRecordsetEx(objConnection, objRecdSet, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & MAIN_DB & "tblADServers] where DomainName=" & Quotes(strDomainName)))
                End If
                If bRecordSetStatus Then
                    Dim I As Short = 0
                    ' Rooted mode expects one placeholder child on the domain node, rewritten as
                    ' the "not found" entry or removed before hosts are added, as in
                    ' GetComputersInDomainOnlyDC.
                    If ABWithRoot And Not (ANodeDomain Is Nothing) Then
                        If objRecdSet.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ANodeDomain.Nodes(0).Remove()
                            Do While Not objRecdSet.EOF
                                Dim strComputerType As String
                                strComputerType = objRecdSet("Server Type").value.ToString()
                                If strComputerType = DC_KEY Then
                                    If ANodeDomain IsNot Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            objNode = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            objNode.Tag = DC_KEY
                                        End If
                                        ' Nodes(DC_KEY) looks the group up by key; it exists
                                        ' because it was created just above when missing.
                                        If (Not ANodeDomain Is Nothing) And (Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRecdSet("Host Name").Value)) Then
                                            objNode = ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRecdSet("Host Name").Value, objRecdSet("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                            objNode.Tag = "server"
                                            If ABWithSelectedPicture Then
                                                objNode.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        objNode = ATree.Nodes.Add("D" & strDomainName & "\" & objRecdSet("Host Name").Value, objRecdSet("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                        objNode.Tag = "server"
                                    End If
                                Else
                                    If ANodeDomain IsNot Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            objNode = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            objNode.Tag = WK_KEY
                                        End If
                                        If (Not ANodeDomain Is Nothing) Then
                                            If Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRecdSet("Host Name").Value) Then
                                                objNode = ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRecdSet("Host Name").Value, objRecdSet("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                                objNode.Tag = "server"
                                                If ABWithSelectedPicture Then
                                                    objNode.SelectedImageKey = "greencomputersel"
                                                End If
                                            End If
                                        End If
                                    Else
                                        objNode = ATree.Nodes.Add("D" & strDomainName & "\" & objRecdSet("Host Name").Value, objRecdSet("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                        objNode.Tag = "server"
                                    End If
                                End If
                                objRecdSet.MoveNext()
                            Loop
                        End If
                    Else
                        ' Non-rooted mode clears the tree first; a domain node may still be passed
                        ' with ABWithRoot False, and then the grouping nodes go under that node
                        ' rather than into the cleared tree.
                        ATree.Nodes.Clear()
                        If objRecdSet.EOF Then
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else
                            Do While Not objRecdSet.EOF
                                Dim strComputerType As String
                                strComputerType = objRecdSet("Server Type").value.ToString()
                                If strComputerType = DC_KEY Then
                                    If ANodeDomain IsNot Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            objNode = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            objNode.Tag = DC_KEY
                                        End If
                                        If (Not ANodeDomain Is Nothing) Then
                                            If Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRecdSet("Host Name").Value) Then
                                                objNode = ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRecdSet("Host Name").Value, objRecdSet("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                                objNode.Tag = "server"
                                                If ABWithSelectedPicture Then
                                                    objNode.SelectedImageKey = "greencomputersel"
                                                End If
                                            End If
                                        End If
                                    Else
                                        objNode = ATree.Nodes.Add("D" & strDomainName & "\" & objRecdSet("Host Name").Value, objRecdSet("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                        objNode.Tag = "server"
                                    End If
                                Else
                                    If ANodeDomain IsNot Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            objNode = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            objNode.Tag = WK_KEY
                                        End If
                                        If (Not ANodeDomain Is Nothing) Then
                                            If Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRecdSet("Host Name").Value) Then
                                                objNode = ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRecdSet("Host Name").Value, objRecdSet("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                                objNode.Tag = "server"
                                                If ABWithSelectedPicture Then
                                                    objNode.SelectedImageKey = "greencomputersel"
                                                End If
                                            End If
                                        End If
                                    Else
                                        objNode = ATree.Nodes.Add("D" & strDomainName & "\" & objRecdSet("Host Name").value, objRecdSet("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        objNode.Tag = "server"
                                    End If
                                End If
                                objRecdSet.MoveNext()
                            Loop
                        End If
                    End If

                End If

                ' Close helpers follow the back end; the Ex versions do nothing under back end 0.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(objRecdSet)
                Else
                    CloseRecordsetEx(objRecdSet)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
            Exit Sub
        Catch ex As Exception
            If Not (objConnection Is Nothing) Then ''SQL Backend
                objConnection = Nothing
            End If
            If Not (objRecdSet Is Nothing) Then
                objRecdSet = Nothing
            End If
        Finally
        End Try
    End Sub


    'Writes the header of the task log.
    Public Sub InitTaskLog(ByVal InputPath As String, ByRef InputWriter As StreamWriter)
        'Write the log header.
        InputWriter.WriteLine(Space(24) & DefaultCaption + Space(1))
        ' InitTaskLog writes the same header block as InitLog to a writer the caller owns; it
        ' neither flushes nor closes it.
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
        InputWriter.WriteLine(CopyRight)
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
        InputWriter.WriteLine("Current Server   : " & Environ("COMPUTERNAME"))
        InputWriter.WriteLine("Operating System : " + My.Computer.Info.OSFullName)
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
    End Sub

    ''' <summary>
    ''' Writing an empty DataSet when the file is missing produces just a root element named after
    ''' DATABASE_PROFILE, so ReadXml in CreateDatabaseXMLFile finds no tables and builds the table
    ''' from scratch. DatabaseOption moves to third place in that call.
    ''' </summary>
    Public Sub CheckandCreateDatabaseSettings(ByVal SettingsFileName As String, ByVal Database As String, Optional ByVal IsWindows As Boolean = False, Optional ByVal SQLServerName As String = "", Optional ByVal SQLServerUserName As String = "", Optional ByVal EnumSettings As Integer = ServerEnumeration.BrowserService, Optional ByVal DatabaseOption As Boolean = True)
        Dim dssettings As New DataSet(DATABASE_PROFILE)
        Try
            If Not (File.Exists(SettingsFileName)) Then
                dssettings.WriteXml(SettingsFileName)
            End If
            Call CreateDatabaseXMLFile(SettingsFileName, Database, DatabaseOption, IsWindows, SQLServerName, SQLServerUserName, EnumSettings)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CheckandCreateDatabaseSettings")
        Finally
            dssettings = Nothing
        End Try
    End Sub

    'Create the XML file for the Database settings.
    Public Sub CreateDatabaseXMLFile(ByVal FilePath As String, ByVal Database As String, ByVal DatabaseOption As Boolean, Optional ByVal IsWindows As Boolean = False, Optional ByVal SQLServerName As String = Nothing, Optional ByVal SQLServerUserName As String = Nothing, Optional ByVal EnumSettings As Integer = Nothing)
        ' Keeps exactly one row in the file. A file with no tables gets a new "Database Details"
        ' table with six columns; an existing table is emptied and, if written with five columns,
        ' gains IsSingleDatabaseSupported. Values are placed by ordinal, so existing columns must
        ' be in this order. Columns are untyped, so booleans are stored as "True" or "False" and
        ' the mode as its number; the EnumSettings default Nothing stores 0.
        Dim dsWriter As New DataSet(DATABASE_PROFILE) ''Create a New dataset with name Named as "Database Profiles"
        Dim dtProfile As DataTable
        Dim dRows As DataRow
        Try
            dsWriter.ReadXml(FilePath)
            If dsWriter.Tables.Count <= 0 Then
                'Create datatable with default values and write to the XML file.
                dtProfile = New DataTable(DATABASE_DETAILS)
                dtProfile.Columns.Add("DATABASE")
                dtProfile.Columns.Add("Iswindows")
                dtProfile.Columns.Add("SQLServerName")
                dtProfile.Columns.Add("SQLServerUserName")
                dtProfile.Columns.Add("EnumMode")
                dtProfile.Columns.Add("IsSingleDatabaseSupported")
                dRows = dtProfile.NewRow()
                dRows(0) = Database
                dRows(1) = IsWindows
                dRows(2) = SQLServerName
                dRows(3) = SQLServerUserName
                dRows(4) = EnumSettings
                dRows(5) = DatabaseOption
                dtProfile.Rows.Add(dRows)
                dRows = Nothing
                If Not dsWriter.Tables.Contains(dtProfile.TableName) Then
                    dsWriter.Tables.Add(dtProfile)
                End If
                dtProfile = Nothing
            Else
                dsWriter.Tables(0).Rows.Clear()
                'Modifying the Table11 with new Columns. 
                If dsWriter.Tables(0).Columns.Count <= 5 AndAlso Not dsWriter.Tables(0).Columns.Contains("IsSingleDatabaseSupported") Then
                    dsWriter.Tables(0).Columns.Add("IsSingleDatabaseSupported")
                End If
                dRows = dsWriter.Tables(0).NewRow()
                dRows(0) = Database
                dRows(1) = IsWindows
                dRows(2) = SQLServerName
                dRows(3) = SQLServerUserName
                dRows(4) = EnumSettings
                dRows(5) = DatabaseOption
                dsWriter.Tables(0).Rows.Add(dRows)
                dRows = Nothing
            End If
            ' AcceptChanges marks the rows unchanged; WriteXml then rewrites the whole file with
            ' the current rows and no schema.
            dsWriter.AcceptChanges()
            dsWriter.WriteXml(FilePath)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CreateDatabaseXMLFile")
        Finally
            dsWriter = Nothing
        End Try
    End Sub

    'Creates log file for task configuration.
    Public Sub WriteToTaskConfigLog(ByVal aErrorNumber As Integer, _
                        ByVal aErrorMessage As String, _
                        ByVal aObjectName As String, _
                        ByVal aFunctionName As String)

        'Open the file. Assign a number to the file. Write the details of the error with time stamp
        Dim ILogNumber As Short
        ' WriteToTaskConfigLog is WriteToLog aimed at the task-configuration log file, with the
        ' same line format and the same handling of failures.
        Dim IBlankSpace As Short

        'Exit the Function if any error
        On Error GoTo L1

        InitTaskConfigLog()

        'Assigning the number to the Log file
        ILogNumber = CType(FreeFile(), Short)

        FileOpen(ILogNumber, CurrentPath("NTFSSATaskConfigLog.Log"), OpenMode.Append)

        'Calculate the length of the blank space for formatting
        IBlankSpace = CType(90 - Len(aObjectName & "-" & aFunctionName), Short)

        Print(ILogNumber, Strings.Format(Month(Now), "0#") & "-" & Strings.Format(Microsoft.VisualBasic.DateAndTime.Day(Now), "0#") & "-" & Strings.Format(Microsoft.VisualBasic.DateAndTime.Year(Now), "####"))
        Print(ILogNumber, " " & Strings.Format(Hour(Now), "0#") & ":" & Strings.Format(Minute(Now), "0#") & ":" & Strings.Format(Second(Now), "0#"))
        PrintLine(ILogNumber, Space(3) & aObjectName & "-" & aFunctionName & vbTab & aErrorNumber & vbTab & aErrorMessage)

L0:
        'close the file
        If ILogNumber <> 0 Then
            FileClose(ILogNumber)
        End If

        Exit Sub
L1:
        Resume L0
    End Sub

    'Initilizes log file for task configuration
    Public Sub InitTaskConfigLog()

        'On error resume next is used because of Multiple user bug while initializing the error log
        On Error Resume Next
        'Open the file for write. If the file doesn't exists then new file is created. If exist it
        'opens the file. functions is used mainly to Front End components.
        Dim ILogNumber As Short
        ' InitTaskConfigLog is InitLog for the task-configuration log: the header is written only
        ' when Dir finds no existing file.
        Dim BLogFileExists As Boolean
        Dim strDate As String
        'Open the file with the name @ the application path
        ILogNumber = CType(FreeFile(), Short)

        BLogFileExists = Len(Dir(CurrentPath("NTFSSATaskConfigLog.Log"))) = 0

        FileOpen(ILogNumber, CurrentPath("NTFSSATaskConfigLog.Log"), OpenMode.Append)

        'If the file is new, then initialization needs to be done

        If BLogFileExists Then
            PrintLine(ILogNumber, Space(24) & DefaultCaption & Space(1))
            PrintLine(ILogNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(ILogNumber, CopyRight)
            PrintLine(ILogNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(ILogNumber, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(ILogNumber, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(ILogNumber, "-----------------------------------------------------------------------------------------------------------")
        End If
        FileClose(ILogNumber)
        Exit Sub


    End Sub

    'Check and create the XML file for task enumeration
    Public Sub CheckandCreateTaskSettings(ByVal SettingsFileName As String, ByVal TaskName As String, ByVal BackEnd As String, _
                                          ByVal IsSingleDB As Boolean, ByVal EnumMode As Integer)
        ' Same pattern as CheckandCreateDatabaseSettings: an empty DataSet named after
        ' SCHEDULE_PROFILE is written when the file is missing, then CreateTaskXMLFile adds or
        ' updates the task's row.
        Dim dssettings As New DataSet(SCHEDULE_PROFILE)
        Try
            If Not (File.Exists(SettingsFileName)) Then
                dssettings.WriteXml(SettingsFileName)
            End If
            CreateTaskXMLFile(SettingsFileName, TaskName, BackEnd, IsSingleDB, EnumMode)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CheckandCreateTaskSettings")
        Finally
            dssettings = Nothing
        End Try
    End Sub

    'Create the XML file for Task.
    Public Sub CreateTaskXMLFile(ByVal FilePath As String, ByVal TaskName As String, ByVal BackEnd As String, ByVal IsSingleDb As Boolean, ByVal EnumMode As Integer)
        ' Keeps one row per task, keyed by TaskName: an existing row is updated in place,
        ' otherwise a row is added. A new file gets a "Database Details" table with TaskName as
        ' primary key; older files gain IsSingleDatabaseSupported and EnumMode columns. Values go
        ' by ordinal 0 to 3, so the column order must be TaskName, BackEnd,
        ' IsSingleDatabaseSupported, EnumMode. Duplicate or missing TaskName values make the key
        ' assignment throw; that is logged and the file left unchanged.
        Dim dsWriter As New DataSet(SCHEDULE_PROFILE) ''Create a New dataset with name Named as "Schedules"
        Dim dtProfile As DataTable
        Dim dRows As DataRow
        Try
            dsWriter.ReadXml(FilePath)
            If dsWriter.Tables.Count <= 0 Then
                'Create datatable with default values and write to the XML file.
                dtProfile = New DataTable(DATABASE_DETAILS)
                dtProfile.Columns.Add("TaskName")
                dtProfile.Columns.Add("BackEnd")
                dtProfile.Columns.Add("IsSingleDatabaseSupported")
                dtProfile.Columns.Add("EnumMode")
                dtProfile.PrimaryKey = New DataColumn() {dtProfile.Columns("TaskName")}
                dRows = dtProfile.NewRow()
                dRows(0) = TaskName
                dRows(1) = BackEnd
                dRows(2) = IsSingleDb
                dRows(3) = EnumMode
                dtProfile.Rows.Add(dRows)
                dRows = Nothing
                If Not dsWriter.Tables.Contains(dtProfile.TableName) Then
                    dsWriter.Tables.Add(dtProfile)
                End If
                dtProfile = Nothing
            Else
                dsWriter.Tables(0).PrimaryKey = New DataColumn() {dsWriter.Tables(0).Columns("TaskName")}
                ' Find uses the key set on the line above and returns Nothing when the task is
                ' absent; columns added after the lookup are still visible on the found row.
                dRows = dsWriter.Tables(0).Rows.Find(TaskName)
                'Modifying the Table11 with new Columns. 
                If dsWriter.Tables(0).Columns.Count <= 2 Then
                    dsWriter.Tables(0).Columns.Add("IsSingleDatabaseSupported")
                End If
                If Not dsWriter.Tables(0).Columns.Contains("EnumMode") Then
                    dsWriter.Tables(0).Columns.Add("EnumMode")
                End If
                If Not dRows Is Nothing Then
                    dRows(0) = TaskName
                    dRows(1) = BackEnd
                    dRows(2) = IsSingleDb
                    dRows(3) = EnumMode
                Else
                    dRows = dsWriter.Tables(0).NewRow()
                    dRows(0) = TaskName
                    dRows(1) = BackEnd
                    dRows(2) = IsSingleDb
                    dRows(3) = EnumMode
                    dsWriter.Tables(0).Rows.Add(dRows)
                End If
                dRows = Nothing
            End If
            dsWriter.AcceptChanges()
            dsWriter.WriteXml(FilePath)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CreateTaskXMLFile")
        Finally
            dsWriter = Nothing
        End Try
    End Sub

    'Removes the Task details from the xml profile
    Public Sub RemoveFromTaskXML(ByVal FilePath As String, ByVal TaskName As String)
        ' Deletes the row whose TaskName matches and rewrites the file. An absent task gives Find
        ' Nothing and IndexOf -1, so nothing is removed but the file is still rewritten. A file
        ' with no tables makes Tables(0) throw; that is logged and the file left as it was.
        Dim dsWriter As New DataSet(SCHEDULE_PROFILE) ''Create a New dataset with name Named as "Schedules"
        Dim IIndex As Integer
        Try
            dsWriter.ReadXml(FilePath)
            If dsWriter.Tables.Count >= 0 Then
                dsWriter.Tables(0).PrimaryKey = New DataColumn() {dsWriter.Tables(0).Columns("TaskName")}
                IIndex = 0
                IIndex = dsWriter.Tables(0).Rows.IndexOf(dsWriter.Tables(0).Rows.Find(TaskName))
                If IIndex > -1 Then
                    dsWriter.Tables(0).Rows().RemoveAt(IIndex)
                End If
                dsWriter.Tables(0).AcceptChanges()
                dsWriter.WriteXml(FilePath)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "RemoveFromTaskXML")
        End Try
    End Sub

    'Description: The function is used to get SQLDBTablesPrefixName.
    Public Function GetSQLTablesPrefixName(ByVal ReportName As String, ByVal TimeStamp As String)
        ' With no As clause this returns Object holding a string. Under back end 1 it joins the
        ' GetSQLTablesName prefix, the caller's TimeStamp and a per-report fragment: "OSInfos"
        ' with timestamp "T1" and prefix "p" gives "pT1SysOSInfo". An unrecognised report name
        ' adds no fragment. Under back end 0 the result is an empty string.
        Dim strTabName As String = String.Empty
        Dim strSQLTabName As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = 1 Then
                Select Case ReportName
                    Case "NetworkConfigurations"
                        strSQLTabName = "SysNetConfig"
                    Case "OSInfos"
                        strSQLTabName = "SysOSInfo"
                    Case "PrinterInfos"
                        strSQLTabName = "SysPrinterInfo"
                    Case "HardwareInfos"
                        strSQLTabName = "SysHardwareInfo"
                    Case "IEConfigurations"
                        strSQLTabName = "SysIEConfig"
                    Case "DisplayConfigurations"
                        strSQLTabName = "SysDisplayConfig"
                    Case "ComputerStatusInfos"
                        strSQLTabName = "SysComputerStatusInfo"
                    Case "EnvironmentInfos"
                        strSQLTabName = "SystemEnvironInfo"
                    Case "Domains"
                        strSQLTabName = DOM_DB
                    Case "Services"
                        strSQLTabName = "Services"
                    ' Both "Users" and "Users and Groups" map to the same fragment.
                    Case Users_DB, "Users and Groups"
                        strSQLTabName = Users_DB
                    Case "Resources"
                        strSQLTabName = RES_DB
                    Case "Policies"
                        strSQLTabName = "Policy"
                    Case "Enumerator"
                        strSQLTabName = ENUMERATOR_DB
                    Case EVENTS_DB
                        strSQLTabName = EVENTS_DB
                    Case IS_DB
                        strSQLTabName = "Inventorysummary"
                    Case Else
                        strSQLTabName = ""
                End Select
                ' The IIf repeats the outer back-end test, so inside this block it takes the
                ' fragment.
                strTabName = ADConnectionManager.GetSQLTablesName() & TimeStamp & IIf(ADConnectionManager.BackEndDatabase = 1, strSQLTabName, "")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "GetReportsSQLTablesPrefixName")
        End Try
        Return strTabName
    End Function
    ''' <summary>
    ''' Maps the eight system-information report names to their fragment alone, with no prefix or
    ''' timestamp; any other name, or back end 0, gives an empty string. Returns Object like
    ''' GetSQLTablesPrefixName.
    ''' </summary>
    Public Function GetSQLWMIResourceName(ByVal ReportName As String)
        Dim strTabName As String = String.Empty
        Dim strSQLTabName As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = 1 Then
                Select Case ReportName
                    Case "NetworkConfigurations"
                        strSQLTabName = "SysNetConfig"
                    Case "OSInfos"
                        strSQLTabName = "SysOSInfo"
                    Case "PrinterInfos"
                        strSQLTabName = "SysPrinterInfo"
                    Case "HardwareInfos"
                        strSQLTabName = "SysHardwareInfo"
                    Case "IEConfigurations"
                        strSQLTabName = "SysIEConfig"
                    Case "DisplayConfigurations"
                        strSQLTabName = "SysDisplayConfig"
                    Case "ComputerStatusInfos"
                        strSQLTabName = "SysComputerStatusInfo"
                    Case "EnvironmentInfos"
                        strSQLTabName = "SystemEnvironInfo"
                    Case Else
                        strSQLTabName = ""
                End Select
                strTabName = IIf(ADConnectionManager.BackEndDatabase = 1, strSQLTabName, "")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "GetReportsSQLTablesPrefixName")
        End Try
        Return strTabName
    End Function
    ''' <summary>
    ''' Only when GetBindingOptions accepts the domain are the ByRef UserName and PassWord filled by
    ''' GetBindingCredentials and the shared IsLocalBinding flag updated; otherwise both outputs
    ''' keep the caller's values. Errors are logged, not raised.
    ''' </summary>
    Public Sub GetCredentialsForWMIBinding(ByVal DomainName As String, ByRef UserName As String, ByRef PassWord As String)
        Try
            Dim strCurrentDomain As String = DomainName
            Dim LocalBinding As Boolean = False
            If (ADConnectionManager.GetBindingOptions(strCurrentDomain, LocalBinding, Nothing)) Then
                Dim IsLocalBinding As Boolean = Nothing
                ADConnectionManager.GetBindingCredentials(DomainName, UserName, PassWord, IsLocalBinding)
                ADConnectionManager.IsLocalBinding = IsLocalBinding
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "GetCredentialsForWMIBinding")
        End Try
    End Sub
    ''' <summary>
    ''' Opens a connection and an updatable recordset for inserts. Back end 0 treats DataBaseName as
    ''' a Jet file path and uses a dynamic, pessimistic, client-side recordset; the SQL back end
    ''' ignores DataBaseName, connects to GetSQLDBName and uses a keyset, optimistic recordset. Both
    ''' objects return through ByRef and are released with CloseDatabaseConnectionForInsert.
    ''' </summary>
    Public Function OpenDatabaseConnectionForInsert(ByVal DataBaseName As String, ByVal Query As String, ByRef objRecdSet As Object, ByRef ObjConnection As Object) As Boolean
        OpenDatabaseConnectionForInsert = False
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then

                If Not OpenConnection(ObjConnection, DataBaseName) Then
                    Exit Function
                End If
                If OpenRecordSet(objRecdSet, Query, ObjConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic) Then
                    OpenDatabaseConnectionForInsert = True
                End If

            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                If OpenDBConnectionEx(ObjConnection, ADConnectionManager.GetSQLDBName) Then
                    If OpenRecordsetEx(ObjConnection, objRecdSet, Query) Then
                        OpenDatabaseConnectionForInsert = True
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "OpenDatabaseConnectionForInsert")
        Finally
        End Try
    End Function
    ''' <summary>
    ''' The parameters are ByVal, so the objects are closed but the caller's variables still refer
    ''' to them afterwards; callers that later test for Nothing must clear their own variables.
    ''' </summary>
    Public Sub CloseDatabaseConnectionForInsert(ByVal objRecdSet As Object, ByVal ObjConnection As Object)
        Try
            If Not objRecdSet Is Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(objRecdSet)
                Else
                    CloseRecordsetEx(objRecdSet)
                End If
            End If
            If Not ObjConnection Is Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ObjConnection)
                Else
                    CloseDBConnectionEx(ObjConnection)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Common-mGlob", "CloseDatabaseConnectionForInsert")
        End Try
    End Sub
#End Region

#Region "Application Settings"
    'Description : To retrieve previous connection detils from XML file.
    Public Sub ReadExistingConnection(ByVal strFilePath As String)
        ' Loads saved connection profiles into ADConnectionManager.ConnectionTable from the
        ' "Profile Details" table, keyed by "Domain Name" when that column exists. A missing file
        ' or a file with no tables leaves ConnectionTable as it was. A profile keeps its saved
        ' Connection Status only when both "Is LogonContext" and "Is Credential Saved" are true;
        ' otherwise it becomes "Not Connected". A missing table, missing column or Null flag
        ' raises and is logged.
        Dim dsReader As New DataSet("CONNECTIONPROFILE")
        Dim drRows() As DataRow
        Try
            If Not (File.Exists(strFilePath)) Then
                Exit Sub
            End If
            dsReader.ReadXml(strFilePath)
            If dsReader.Tables.Count <= 0 Then
                'No previous data exists
                Exit Sub
            End If
            Dim objRow As DataRow
            Dim bWindowsAuth As Boolean
            Dim bLoadToList As Boolean
            If dsReader.Tables.Count > 0 Then
                'Initialize Connection Table
                ADConnectionManager.ConnectionTable = dsReader.Tables("Profile Details")
                If ADConnectionManager.ConnectionTable.Columns.Contains("Domain Name") Then
                    ADConnectionManager.ConnectionTable.PrimaryKey = New DataColumn() {ADConnectionManager.ConnectionTable.Columns("Domain Name")}
                End If
                'Modify Connection Status
                For Each objRow In ADConnectionManager.ConnectionTable.Rows
                    bLoadToList = CBool(objRow("Is LogonContext"))
                    bWindowsAuth = CBool(objRow("Is Credential Saved"))
                    If Not bLoadToList Or Not bWindowsAuth Then
                        objRow("Connection Status") = "Not Connected"
                    End If
                Next
            End If

            If ADConnectionManager.ConnectionTable.Rows.Count <= 0 Then Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main", "LoadExistingConnection")
        Finally
            drRows = Nothing
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Layout matches the native APPBARDATA used by SHAppBarMessage, six fields in this order with
    ''' rc as a RECT; the API expects cbSize to hold the structure's size in bytes.
    ''' </summary>
    Public Structure APPBARDATA
        Public cbSize As Integer
        Public hwnd As Integer
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As RECT
        Public lParam As Integer
    End Structure

    ''' <summary>
    ''' Read by CheckSQLExistence: 0 builds an integrated-security connection string and 1 a user
    ''' name and password string.
    ''' </summary>
    Public Enum AuthenticationMode As Integer
        WindowsAuthentication = 0
        SQLAuthentication = 1
    End Enum

    ''' <summary>
    ''' Integer fields hold native handles and pointers; ActivateDlg sets hWndOwner and ulFlags and
    ''' leaves the rest zero.
    ''' </summary>
    Public Structure BrowseInfo
        Public hWndOwner As Integer
        Public pIDLRoot As Integer
        Public pszDisplayName As Integer
        Public lpszTitle As Integer
        Public ulFlags As Integer
        Public lpfnCallback As Integer
        Public lParam As Integer
        Public iImage As Integer
    End Structure

    ''' <summary>
    ''' Values equal ADO's own numeric constants, so they can be assigned directly to the late-bound
    ''' recordset's properties; the same holds for the cursor-type and lock-type enums below.
    ''' </summary>
    Public Enum CursorLocationEnum As Integer
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum As Integer
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    ''' <summary>
    ''' Matches the numbers tested against ADConnectionManager.BackEndDatabase: 0 selects the Jet
    ''' file helpers, 1 the SQL Server helpers.
    ''' </summary>
    Public Enum DatabaseOption As Integer
        MDB = 0
        SQL = 1
    End Enum

    ''' <summary>
    ''' Uses the same numbers 0 to 5 as VSSEvalType; ShowAboutDialog converts one to the other by
    ''' value, so the two must stay aligned.
    ''' </summary>
    Public Enum EvalTypeEnum As Integer
        Expired = 0
        Eval = 1
        Full = 2
        NFR = 3
        Corporate = 4
        Consulting = 5
    End Enum

    Public Enum LockTypeEnum As Integer
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum ObjectType As Integer
        User = 1
        Group = 2
        WellKnownSid = 3
    End Enum

    ''' <summary>
    ''' Field order matches the native RECT (left, top, right, bottom), so it lays out correctly
    ''' inside APPBARDATA.
    ''' </summary>
    Public Structure RECT
        Public LeftEdge As Integer
        Public Top As Integer
        Public RightEdge As Integer
        Public Bottom As Integer
    End Structure

    Public Enum SQLDatabaseCreation As Integer
        SingleDB = 0
        MultipleDB = 1
    End Enum

    ''' <summary>
    ''' BrowserService is 0, the default of an uninitialised Integer and the default EnumSettings of
    ''' CheckandCreateDatabaseSettings; GetDomainList chooses its tables by this mode.
    ''' </summary>
    Public Enum ServerEnumeration As Integer
        ActiveDirectory = 1
        BrowserService = 0
    End Enum

    Public Enum TaskTypeEnum As Integer
        TaskTypeUnknown = -1
        TaskTypeStandard = 0
        TaskTypeBuiltin = 1
    End Enum

    ''' <summary>
    ''' Bit values of an Active Directory account-control flag set; test one with And. For a value
    ''' of 514, which is 512 + 2, 514 And ADS_UF_ACCOUNTDISABLE gives 2, nonzero, so the account is
    ''' a normal account that is disabled.
    ''' </summary>
    Public Enum UserFlagEnum As Integer
        ADS_UF_SCRIPT = 1
        ADS_UF_ACCOUNTDISABLE = 2
        ADS_UF_HOMEDIR_REQUIRED = 8
        ADS_UF_LOCKOUT = 16
        ADS_UF_PASSWD_NOTREQD = 32
        ADS_UF_PASSWD_CANT_CHANGE = 64
        ADS_UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = 128
        ADS_UF_TEMP_DUPLICATE_ACCOUNT = 256
        ADS_UF_NORMAL_ACCOUNT = 512
        ADS_UF_INTERDOMAIN_TRUST_ACCOUNT = 2048
        ADS_UF_WORKSTATION_TRUST_ACCOUNT = 4096
        ADS_UF_SERVER_TRUST_ACCOUNT = 8192
        ADS_UF_DONT_EXPIRE_PASSWD = 65536
        ADS_UF_MNS_LOGON_ACCOUNT = 131072
        ADS_UF_SMARTCARD_REQUIRED = 262144
        ADS_UF_TRUSTED_FOR_DELEGATION = 524288
        ADS_UF_NOT_DELEGATED = 1048576
        ADS_UF_USE_DES_KEY_ONLY = 2097152
        ADS_UF_DONT_REQUIRE_PREAUTH = 4194304
        ADS_UF_PASSWORD_EXPIRED = 8388608
        ADS_UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = 16777216
        ADS_UF_PARTIAL_SECRETS_ACCOUNT = 67108864
    End Enum

    Public Enum VSSEvalType As Integer
        VSSEvalTypeExpired = 0
        VssEvalTypeEval = 1
        VssEvalTypeFull = 2
        VssEvalTypeFullFeature = 3
        VssEvalTypeCorporate = 4
        VssEvalTypeConsulting = 5
    End Enum

End Module
