' Holds the shared constants and enumerations the program's modules read: OS version and caption
' texts, registry paths, WMI query flags, error codes, database file and store names, and
' ADO-style cursor and lock values. The only external call is the user32 GetInputState
' declaration. The only mutable state is gstrAppPath, which must be assigned before other code
' reads it. Several enums give many names to the same few values, so code using different
' spellings still compares equal.
Imports IxtaVik
    Module mDeclarations
        Public Const OS_VERSION_WINDOWS_NT As String = "4.0"
        Public Const OS_VERSION_WINDOWS_2000 As String = "5.0"
        Public Const OS_VERSION_WINDOWS_XP As String = "5.1"
        Public Const OS_VERSION_WINDOWS_SERVER_2003 As String = "5.2"
        Public Const OS_VERSION_WINDOWS_VISTA As String = "6.0"
        Public Const DONT_EXPIRE_PASSWORD As Short = 16
        Public Const PASSWORD_EXPIRED As Short = 23
        ''' <summary>
        ''' Same value as the predefined HKEY_LOCAL_MACHINE root handle; GetDisplayNameofLocaleID
        ''' passes the literal &amp;H80000002 rather than this name.
        ''' </summary>
        Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
        Public Const REGISTRY_KEY_UPDATES As String = "SOFTWARE\Microsoft\Updates"
        ''' <summary>
        ''' GetDisplayNameofLocaleID hands this key, with a locale ID as the entry name, to
        ''' GetRegistryValueName to obtain a display name.
        ''' </summary>
        Public Const REGISTRY_KEY_LOCALE_ID_INFO As String = "SOFTWARE\Classes\MIME\Database\Rfc1766"
        Public Const REGISTRY_KEY_WINDOWS_2000 As String = "Windows 2000"
        Public Const REGISTRY_KEY_WINDOWS_XP As String = "Windows XP"
        Public Const REGISTRY_KEY_WINDOWS_2003 As String = "Windows Server 2003"
        ''' <summary>
        ''' Caption texts are stored in lowercase, so a case-sensitive comparison matches only a
        ''' caption that has been lowercased first.
        ''' </summary>
        Public Const OS_CAPTION_WINDOWS_2000 As String = "windows 2000"
        Public Const OS_CAPTION_WINDOWS_XP As String = "windows xp"
        Public Const OS_CAPTION_WINDOWS_2003 As String = "windows(r) server 2003"
        Public Const DEFAULT_REGISTRY_PATH As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        Public Const POWER_SEARCH As String = "Power search"
        Public Const POWER_SEARCH_DB As String = "PowerSearch.dat"
        ''' <summary>
        ''' Standard WMI flag values; the ExecQuery call in GetIPAddressOfComputer passes none of
        ''' them and so runs with default flags.
        ''' </summary>
        Public Const wbemFlagForwardOnly As Short = 32
        Public Const wbemFlagBidirectional As Short = 0
        Public Const wbemFlagReturnImmediately As Short = 16
        Public Const wbemFlagReturnWhenComplete As Short = 0
        Public Const wbemQueryFlagPrototype As Short = 2
        Public Const wbemFlagUseAmendedQualifiers As Integer = 131072
        Public Const ERROR_ACCESS_DENIED As Integer = 5
        Public Const ERROR_ACCESS_IS_DENIED As Integer = -2147217405
        Public Const ERROR_CANCELLED As Short = 1223
        Public Const ERROR_INVALID_NAMESPACE As Integer = -2147217394
        Public Const ERROR_CLASS_NOT_REGISTERED As Integer = -2147221164
        Public Const DESC_ERROR_CANCELLED As String = "The operation was canceled by the user."
        Public Const DB_REPORT_STATUS_COLLECTED As String = "D"
        Public Const DB_REPORT_STATUS_CANCELLED As String = "C"
        ''' <summary>
        ''' Numbers follow Win32_LogicalDisk DriveType (3 local, 4 network) and Windows logon types
        ''' (2 interactive, 10 remote interactive), so they must stay as they are to match what WMI
        ''' reports.
        ''' </summary>
        Public Const DISK_TYPE_LOCAL_DISK As Short = 3
        Public Const LOGON_TYPE_INTERACTIVE As Short = 2
        Public Const LOGON_TYPE_REMOTE_INTERACTIVE As Short = 10
        Public Const DISK_TYPE_NETWORK_DRIVE As Short = 4
        Public Const DB_NAME_ENUMERATION_DATABASE As String = "ARKMain.lst"
        Public Const DB_NAME_SETTINGS_DATABASE As String = "ARKInfo.src"
        Public Const DB_NAME_BUILTIN_REPORTS As String = "ARKBR.ark"
        ''' <summary>
        ''' Has no initializer, so it is Nothing until startup code assigns the application path.
        ''' </summary>
        Public gstrAppPath As String
        Public Const VersionNumber As String = "9.0"
        Public Const ARKWE As String = "ARKWE"
        Public Const MAIN_DB As String = "MainDB"
        Public Const INFO_DB As String = "Info"
        Public Const DOM_DB As String = "StandardDom"
        Public Const RES_DB As String = "Resource"
        Public Const BR_DB As String = "BR"
        ''' <summary>
        ''' Same text as INFO_DB, so both names refer to the same store.
        ''' </summary>
        Public Const TEMPSCH_DB As String = "Info"
        Public Const ENUMERATOR_DB As String = "Enumeration"
        Public Const EVAL_DB As String = "Eval"
        Public Const POWER_DB As String = "PowerSearch"
        ''' <summary>
        ''' ADO execute option stating that the command returns no rows, which spares building a
        ''' recordset.
        ''' </summary>
        Public Const adExecuteNoRecords As Short = 128
        Public Const REPORT_FIELD_LEN As Short = 90

        ''' <summary>
        ''' Returns nonzero when mouse or keyboard messages are waiting in the calling thread's
        ''' queue, letting long loops check for user input cheaply.
        ''' </summary>
        Public Declare Function GetInputState Lib "user32" () As Integer

        Public Enum ScanOption
            SCAN_OPTION_ALL = 0
            SCAN_OPTION_SELECTED = 1
            SCAN_OPTION_FROM_SCAN_PROFILE = 2
        End Enum

        ''' <summary>
        ''' Values here and in CursorTypeEnum and CursorLocationEnum match ADO's own numbering, so
        ''' they can be passed straight to ADO recordset and connection properties.
        ''' </summary>
        Public Enum LockTypeEnum
            adLockReadOnly = 1
            adLockPessimistic = 2
            adLockOptimistic = 3
            adLockBatchOptimistic = 4
        End Enum

        ''' <summary>
        ''' Unknown is -1, so a zero-initialised field reads as NotConnected, not Unknown.
        ''' </summary>
        Public Enum ConMGRConnectionStatus
            ConMGRConnectionStatusUnknown = -1
            ConMGRConnectionStatusNotConnected = 0
            ConMGRConnectionStatusConnected = 1
            ConMGRConnectionStatusCancelled = 2
        End Enum

        Public Enum CursorTypeEnum
            adOpenForwardOnly = 0
            adOpenKeyset = 1
            adOpenDynamic = 2
            adOpenStatic = 3
        End Enum

        Public Enum ConMGRProperty
            ConMGRPropertyDomainName = 0
            ConMGRPropertyHostName = 1
            ConMGRPropertyUserName = 2
            ConMGRPropertyPassword = 3
            ConMGRPropertyLoginCanceled = 4
            ConMgrPropertyConnectionID = 5
            ConMGRPropertyConnectionStatus = 6
            ConMgrPropertyLastConnectionError = 7
            ConMgrPropertyLastConnectionErrorDesc = 8
        End Enum

        Public Enum SQLAuthenticationMode
            WindowsAuthentication = 0
            SQLAuthentication = 1
        End Enum

        Public Enum CursorLocationEnum
            adUseNone = 1
            adUseServer = 2
            adUseClient = 3
        End Enum

        ''' <summary>
        ''' Because many names share 0 and 1, Enum.ToString or GetName on a value may return any of
        ''' its aliases; compare by value, never by name. mFunctions tests
        ''' ADConnectionManager.BackEndDatabase against the literals 0 and 1.
        ''' </summary>
        Public Enum BackEndDatabaseType
            MDB = 0
            SQL = 1
            ' The same two values under the names the collectors use.
            Access = 0
            MSAccess = 0
            AccessDB = 0
            DBAccess = 0
            OLEDB = 0
            Database = 0
            DataTable = 0
            ConnDatabaseAccess = 0
            TSQL = 0
            APACHE_CASSANDRA = 0
            SQLServer = 1
            SQL_SERVER = 1
            SQLServerDatabase = 1
        End Enum
    End Module
