' Holds application-wide shared state for the suite. This includes constants for file names,
' database keys, UI labels and export format codes, writable globals for per-module licensing and
' evaluation status, and Win32 declarations for shell, window and account APIs. Because it is a
' Module, every field and property here is shared by all callers in the process, so a value
' written by one form is what every other form reads. The data-folder properties resolve lazily on
' first read and cache the result. ConfigurationFilePath builds on CommonAppDataPath, so the
' install-state lookup runs the first time either is read. IsValidAccountName delegates its
' character check to HasInvalidAccountNameChars, and both, like ShowTip, log any exception through
' WriteToLog with MODULE_NAME instead of rethrowing.
#Region "Imports"

Imports System
Imports System.DirectoryServices
Imports System.Configuration
Imports System.Xml
Imports System.Xml.XPath
Imports System.Security
Imports System.Text
Imports System.Threading
Imports VDF = Pelvera.Windows.Application.PelveraMsgBox
Imports VIH = Pelvera.Windows.Management
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections.Generic
Imports System.Management
Imports System.Drawing
Imports System.Windows.Forms

#End Region

Partial Public Module mGlob


#Region "stuff for phase II"
    ''' <summary>
    ''' ADO execute option telling a command that it returns no rows, so no recordset is built for
    ''' it.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = &H80
    ''' <summary>
    ''' Shell app-bar message that asks SHAppBarMessage, declared below, to fill an APPBARDATA with
    ''' the taskbar's bounding rectangle.
    ''' </summary>
    Public Const ABM_GETTASKBARPOS As Short = &H5
    ''' <summary>
    ''' Windows path-length limit in characters, the buffer size the shell path functions declared
    ''' below expect.
    ''' </summary>
    Public Const MAX_PATH As Short = 260
    ''' <summary>
    ''' Declared as Long, so comparing it with Integer record counts widens the Integer rather than
    ''' narrowing this value.
    ''' </summary>
    Public Const EVAL_RECORD_COUNT As Long = 10
    Public Const TV_FIRST            As Short = &H1100

    ''' <summary>
    ''' No type is given, so the type is inferred from the expression: &amp;H1100 (4352) plus 25
    ''' gives 4377 (&amp;H1119), the tree-view message that returns the control's tooltip window
    ''' handle.
    ''' </summary>
    Public Const TVM_GETTOOLTIPS = (TV_FIRST + 25)

    ' constants for SetLong
    Public Const GWL_STYLE As Short = (-16)
    ''' <summary>
    ''' Style bit found in the value GetWindowLong returns for GWL_STYLE; a window with this bit set
    ''' ignores mouse and keyboard input.
    ''' </summary>
    Public Const WS_DISABLED = &H8000000
    Public Const SHARES_ENUMERATION_TABNAME As String = "Reports-Enumeration-Shares"
    Public Const USERGROUP_ENUMERATION_TABNAME As String = "Reports-Enumeration-UserGroups"
    Public Const ALL_SUBFOLDERS As String = "All"
    Public Const NOT_APPLICABLE As String = "Not Applicable"
    ' constants for BrowseForFolder
    Public Const BIF_RETURNONLYFSDIRS As Short = &H1
    
#End Region

#Region "Current Assembly Version"
    ''' <summary>
    ''' Passed as the source name to every WriteToLog call in this module, so logged errors can be
    ''' traced back here.
    ''' </summary>
    Const MODULE_NAME As String = "ARKWEHyper-V-Common-mGlob"
    ''' <summary>
    ''' Contains the VersionNumber of the product
    ''' </summary>
    ''' <remarks></remarks>
    Public Const VersionNumber As String = "2.0"
#End Region

#Region "version information Constants"
    Public Const DefaultCaption As String = "Admin Report Kit for Windows Enterprise v9.0"
    Public Const MsgboxCaption As String = "ARKWE"
#End Region

#Region "Product Specific Modules Info"
    'module name constants
    Public Const REPORT_MODULE As String = "VM Reports"
    Public Const ANALYZER_MODULE As String = "VM Performance Analyzer"
    Public Const MONITOR_MODULE As String = "VM Performance Monitor"

    ' module version constants
    Public Const REPORT_MODULE_VERSION As String = "1.1.0"
    Public Const ANALYZER_MODULE_VERSION As String = "1.0.0"
    Public Const MONITOR_MODULE_VERSION As String = "1.0.0"
#End Region

#Region "Copyright Info"
    Public Const CopyRight As String = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
#End Region

    ''' <summary>
    ''' Being five characters long, it only acts as a single separator when split with a string
    ''' overload; a Char-array split would break on each symbol separately.
    ''' </summary>
    Public Const SEPERATOR As String = "*$^&@"
    Public Const PROFILE_SETTINGS As String = "ProfileDetails.xml"
    Public Const SQL_SERVER_SETTINGS As String = "SQLServerDetails.xml"
    Public Const EMAIL_SETTINGS As String = "EmailSettings.xml"
    Public Const CONFIG_FILE As String = "ARKWEConfiguration.xml"

    ' scheduler
    Public Const SCHEDULER_NAME As String = "HyperVManagementSuiteSchedule.exe"

    Public Const HYPERV_SUITE As String = "ARKWEHyperV"

    ' database configuration
    Public VIRTUALIZATIONSQLDBNAME As String


    Public Const MAIN_DB As String = "MainDB"
    Public Const INFO_DB As String = "Info"
    Public Const DOM_DB As String = "StandardDom"
    Public Const RES_DB As String = "Resource"
    Public Const BR_DB As String = "BR"
    ''' <summary>
    ''' Same value as INFO_DB, so lookups through either constant resolve to the same database key.
    ''' </summary>
    Public Const TEMPSCH_DB As String = "Info"
    Public Const ENUMERATOR_DB As String = "Enumeration"
    Public Const EVAL_DB As String = "Eval"
    Public Const SELECT_SERVER As String = "--SELECT A WORKSTATION--"
    ''Represents a Domain Controller in the drop down list control in the UI
    Public Const SELECT_DC As String = "--SELECT A DC--"
    Public Const COMMA As String = ","

    ' profile name
    Public Const DATABASE_PROFILE As String = "DATABASEPROFILE"
    Public Const DATABASE_PROFILE_FILE As String = "DATABASEPROFILE.XML"
    Public Const DATABASE_DETAILS As String = "Database Details"
    Public Const SQL_DATABASE As String = "SQL"
    Public Const MDB_DATABASE As String = "MDB"

    ' for scheduling
    Public Const SCHEDULE_DETAILS As String = "Schedules.XML"
    Public Const SCHEDULE_PROFILE As String = "Schedules"
    ''' <summary>
    ''' Same text as DATABASE_DETAILS, so the two constants cannot be told apart at run time.
    ''' </summary>
    Public Const SCHEDULES As String = "Database Details"
    Public Const REPORT_ID As String = "Report255"

    ' Enterprise version profile 
    Public Const ENTERPRISE_PROFILE_DB_NAME As String = "SavedProfiles.dat"
    Public Const ENTERPRISE_PROFILE_HOSTS_DB_NAME As String = "Hosts.lst"

    ' Enterprise version User profile 
    Public Const ENTERPRISE_USER_PROFILE_DATABASE As String = "SavedUserProfile.dat"
    Public Const ENTERPRISE_USER_PROFILE_HOSTS_DB_NAME As String = "UserprofileHost.lst"

    Public Const APPDATA_FOLDER As String = "Hyper-V"
    Public Const ARKWE_APP_PATH As String = "ARKWE\9x"
    Public Const UNSAVED_SEARCH As String = "<New search(unsaved)>"

    Public Const SCANPROF_SHARE As String = "SCPRSHARE"
    Public Const SCANPROF_COMPUTER As String = "SCPRCOMP"
    Public Const SCANPROF_USER As String = "SCPRUSER"
    Public Const BYDATE As String = "By Date"
    Public Const ByREPORT As String = "By reports"

    Public Const gstrProductLongName As String = "Pelvera HyperV Management Suite"
    Public Const gstrProductShortName As String = "ARKWEHyper-V"
    ''' <summary>
    ''' Unlike the constants around it, this is a writable field with a trailing space; it starts
    ''' equal to gstrProductLongName plus that space and can be changed at run time.
    ''' </summary>
    Public PRODUCT_NAME As String = "Pelvera HyperV Management Suite "
    'Source property of error object
    Public gSource As String
    'Name of the report
    Public ReportName As String
    Public TreeLastRefreshed As DateTime
    Public GI_ActiveWindows As Short
    Public Processing As Boolean
    Public glNumLicenses As Integer
    Public isReportCancelled As Boolean
    ''' <summary>
    ''' Starts False; nothing in this module sets it.
    ''' </summary>
    Public IsFirstTimeLoad As Boolean = False
    Private mCachedValue As String = String.Empty
    Public Const CONTACT As String = "Email: support@vendor.example   Web: www.vendor.example"
    Public Const DC_KEY As String = "DC"
    Public Const WK_KEY As String = "WKC"
    Public Const DC_TEXT As String = "Domain Controllers"
    Public Const WK_TEXT As String = "Servers/Workstations"
    Public Const VM_TEXT As String = "VM"
    Public Const HOST_TEXT As String = "HOST"
    Public Const SCANPROFILE_ROOT As String = "SCANROOT"
    Public Const SCANPROFILE_USER_ROOT As String = "SCANUSERROOT"
    Public Const ROOT_SCAN As String = "rootscan"
    Public Const EMPTY_PROFILE As String = "<No Profile found.>"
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
    Public Const XLS_EXPORTX As String = "XLSX"
    Public Const XLS_EXPORT As String = "XLS"
    ''' <summary>
    ''' Same string as SQL_DATABASE, so an export-format test and a database-type test against "SQL"
    ''' match the same value.
    ''' </summary>
    Public Const SQL_EXPORT As String = "SQL"
    Public Const ScanComputerProfile As String = "SavedProfiles"
    ''' <summary>
    ''' Same file name as ENTERPRISE_PROFILE_DB_NAME, so both constants point at the same
    ''' saved-profile file.
    ''' </summary>
    Public Const ScanComputerProfile_DB As String = "SavedProfiles.dat"

    ' Monitor Constants
    Public Const MONITOR_SCHEDULE_DETAILS As String = "MonitorSchedules.XML"
    Public Const MONITOR_INFO_DB As String = "MonitorInfo"
    Public Const DOMAIN_SHARES As String = "Domains - Shares"
    Public Const DOMAIN_SERVER_SHARES As String = "Shares and Resources-Shares"
    ''' <summary>
    ''' Differs from DOMAIN_SERVER_SHARES only by the spaces around the hyphen; an exact string
    ''' comparison treats the two as different names.
    ''' </summary>
    Public Const DOMAIN_SERVER_SHARES_DUPLICATE As String = "Shares and Resources - Shares"
    Public Const DOMAIN_SERVER_FOLDERS As String = "Shares and Resources - Folders"
    Public Const DOMAIN_SERVER_FILES As String = "Shares and Resources - Files"
    Public Const BUILTIN_SHARES As String = "List of Shares"
    Public Const BUILTIN_SHARES_PERMISSION As String = "List of Shares with permissions"

    ' mail settings
    Public strmailsubject As String = String.Empty
    Public strfromaddress As String = String.Empty
    Public strmailbody As String = String.Empty
    Public strmailserver As String = String.Empty

    ''' <summary>
    ''' Nothing until some caller assigns it, so readers have to check for Nothing before using its
    ''' members.
    ''' </summary>
    Public objSQLExportInfo As SQLExportInfo
    Public Const UNKNOWN_ACCOUNT As String = "Unknown Account"
    ''' <summary>
    ''' Selects every column and row of the domain table; the square brackets quote the table name
    ''' for the database parser.
    ''' </summary>
    Public Const NTFS_MDB_DOMAIN_QUERY As String = "Select * from [tblDomains]"
    Public Const NTFS_MDB_COMPUTER_QUERY As String = "Select * from [tblServers]"
    Public gstrModuleName As String
    Public gstrModuleversion As String
    Public Const gStr_EvalRequest As String = " Please purchase the product to activate all features. Thank you for evaluating ARKWEHyper-V."
    Public GStr_EvalExpMesg As String
    Public giMaxEvalDays As Short
    Public giNthEvalDay As Short
    Public gblnEvalExpired As Boolean

    ''' <summary>
    ''' Module-level event; its signature comes from the testEventHandler delegate.
    ''' </summary>
    Public Event test As testEventHandler
    ''' <summary>
    ''' Returns True when the name contains any refused character and False otherwise. The result is
    ''' set to False first, so an exception (for example a Nothing argument failing in IndexOfAny)
    ''' is logged and the function still yields False.
    ''' </summary>
    Public Function HasInvalidAccountNameChars(ByVal strAccountName As String) As Boolean
        Try
            HasInvalidAccountNameChars = False


            Dim chars() As Char = {Chr(47), Chr(34), Chr(91), Chr(93), Chr(58), Chr(124), Chr(60), Chr(62), Chr(43), Chr(61), Chr(59), Chr(44), Chr(63), Chr(42), Chr(64)}  ' / " [ ] : | < > + = ; , ? * @

            ' IndexOfAny gives -1 when none of the characters occur. For example, "CORP\jdoe"
            ' gives -1 and so False, while "CORP\j@doe" finds the @ at index 6 and gives True.
            If (strAccountName.IndexOfAny(chars) = -1) Then
                HasInvalidAccountNameChars = False
            Else
                HasInvalidAccountNameChars = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "HasInvalidAccountNameChars")
        End Try
    End Function
    Public Function IsValidAccountName(ByVal strAccountName As String) As Boolean
        Dim iSlashLoc As Short
        Dim strDomainName As String
        Dim strUserName As String

        Try

            IsValidAccountName = False

            ' Outer spaces are dropped first, so " CORP\jdoe " is checked as "CORP\jdoe".
            Dim strAccount As String = Trim(strAccountName)
            ' Position of the first backslash, or -1 when there is none. Because iSlashLoc is a
            ' Short, an index beyond its range makes this assignment throw, and the Catch turns
            ' that into False.
            iSlashLoc = strAccount.IndexOf("\")
            If Not String.IsNullOrEmpty(strAccount) Then
                ' Rejects a missing backslash (-1), a leading one (0) and a trailing one, so both
                ' parts are non-empty. For example, "CORP\" has iSlashLoc 4, which equals Length -
                ' 1, so it fails.
                If iSlashLoc > 0 AndAlso iSlashLoc <> strAccount.Length - 1 Then
                    strDomainName = strAccount.Substring(0, iSlashLoc)
                    strUserName = strAccount.Substring(iSlashLoc + 1)

                    ' Spaces next to the backslash are refused, so "CORP \jdoe" and "CORP\ jdoe"
                    ' are False even though the outer Trim leaves those spaces in place.
                    If Not strDomainName.EndsWith(Space(1)) AndAlso Not strUserName.StartsWith(Space(1)) Then
                        ' Rebuilds the name from its two parts. The outer Trim already removed
                        ' outer spaces and the check above refused inner ones, so this yields the
                        ' same text as strAccount.
                        strUserName = Trim(strDomainName) & "\" & Trim(strUserName)
                        ' Four conditions must all hold: exactly one backslash in the whole name,
                        ' a user part other than ".", none of the characters refused by
                        ' HasInvalidAccountNameChars, and a domain part that differs from the user
                        ' part.
                        If strUserName.IndexOf("\") = strUserName.LastIndexOf("\") AndAlso
                         strUserName.Substring(strUserName.IndexOf("\") + 1) <> "." AndAlso
                        Not HasInvalidAccountNameChars(strUserName) AndAlso
                         Mid(strUserName, 1, InStr(1, strUserName, "\") - 1) <> Mid(strUserName, InStrRev(strUserName, "\") + 1) Then
                            IsValidAccountName = True
                        End If

                    End If
                End If
            End If

        Catch oExcep As Exception
            ' Logs the failure and returns False, so callers see any exception as an invalid name.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidAccountNamer")
            IsValidAccountName = False
        End Try

    End Function

    ''' <summary>
    ''' Applies a fixed look (a rectangular, system-drawn tip with an AliceBlue background and the
    ''' given icon and title), then shows msg beside wnd. The settings change the passed ToolTip
    ''' object itself, so they persist for its later uses.
    ''' </summary>
    Public Sub ShowTip(ByVal infotip As ToolTip, ByVal msg As String, ByVal wnd As System.Windows.Forms.IWin32Window, ByVal title As String, ByVal icon As ToolTipIcon)
        Try
            With infotip
                .OwnerDraw = False
                .ToolTipIcon = icon
                .ToolTipTitle = title
                ' With ShowAlways False the tip only appears while the owning form is active.
                .ShowAlways = False
                .IsBalloon = False
                .BackColor = Color.AliceBlue
                .Show(msg, wnd)
            End With

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowTip")
        End Try
    End Sub

    Private _EvalRestrictioncount As Integer
    ''' <summary>
    ''' Plain wrapper over _EvalRestrictioncount, which starts at 0 until set.
    ''' </summary>
    Public Property EvalRestrictioncount() As Integer
        Get
            Return _EvalRestrictioncount
        End Get
        Set(ByVal value As Integer)
            _EvalRestrictioncount = value
        End Set
    End Property
    Private mConfigurationFilePath As String
    Public Property ConfigurationFilePath() As String

        Get

            ' Recomputed on every read, so a value assigned through the setter is replaced by the
            ' next read. For example, with CommonAppDataPath "C:\Data" this returns "C:\Data"
            ' joined to CONFIG_FILE.
            mConfigurationFilePath = Path.Combine(mGlob.CommonAppDataPath, mGlob.CONFIG_FILE)
            Return mConfigurationFilePath
        End Get

        Set(ByVal value As String)
            mConfigurationFilePath = value
        End Set

    End Property
    Private mCommonAppDataPath As String
    Property CommonAppDataPath() As String

        Get
            ' Fetched once and cached. An empty or Nothing result is not cached, so the lookup
            ' repeats on the next read. A non-empty value assigned through the setter is kept and
            ' skips the lookup.
            If String.IsNullOrEmpty(mCommonAppDataPath) Then
                mCommonAppDataPath = mGlob.RetrieveDataFromInstallState("ProgramData")
            End If

            Return mCommonAppDataPath
        End Get

        Set(ByVal value As String)
            mCommonAppDataPath = value
        End Set

    End Property

    Private mCommonUserDataPath As String
    Property CommonUserDataPath() As String

        Get
            ' Lazily filled from RetrieveDataFromConfiguration called with no argument, the same
            ' call CommonApplicationPath uses, so both hold the same value unless one is set
            ' directly.
            If String.IsNullOrEmpty(mCommonUserDataPath) Then
                mCommonUserDataPath = mGlob.RetrieveDataFromConfiguration()
            End If

            Return mCommonUserDataPath
        End Get

        Set(ByVal value As String)
            mCommonUserDataPath = value
        End Set

    End Property

    Private mCommonApplicationPath As String
    Property CommonApplicationPath() As String

        Get
            If String.IsNullOrEmpty(mCommonApplicationPath) Then
                ' Same lazy rule as CommonUserDataPath: an empty result is fetched again on the
                ' next read.
                mCommonApplicationPath = mGlob.RetrieveDataFromConfiguration()
            End If

            Return mCommonApplicationPath
        End Get

        Set(ByVal value As String)
            mCommonApplicationPath = value
        End Set

    End Property

#Region "Report Product Editing Guid Is Stored In mGlob"

    Public blnIsPathChanged As Boolean = False
    Public GB_IsCorporate As Boolean
    Public iEnumerationMode As Integer = 0

#End Region

#Region " ReporterKit Eval Scenario "

    ''Representes the Evalautionlevel for Report Module
    Public Property gVssReportsEvalType As VSSEvalType

    ''Represents the Licensemode for Report Module(Full or Unlicense)
    Public Property GB_ReportsFullVersion As Boolean

    ''Represents the Download URL for Report Modules
    Public Property gstr_ReportsEvalMesg As String


    ''Stores the Company Name for Report Modules
    Public Property gstrReportsCustomerName As String


    ''Represents the License Description for Report Module
    Public Property gstrReportsLicenseDescription As String

    ''Represents the LicenseDisplayname for Report Modules
    Public Property gstrReportsLicenseDisplayName As String


    ''Represents the LicenseType for Report Module
    Public Property gstrReportsLicenseType As String


    ''' <summary>
    ''' Expiry message text for the report module; like the other string fields here, it is Nothing
    ''' until assigned.
    ''' </summary>
    Public GstrReports_EvalExpMesg As String
    Public giMaxReportsEvalDays As Short ' MaxEval days given by the customer
    Public giNthReportsEvalDay As Short ' Number of days programs executed
    Public gblnReportsEvalExpired As Boolean
    Public blnIsReportsPathChanged As Boolean = False
    ''' <summary>
    ''' Held as a String rather than a number, so callers have to convert it before doing
    ''' arithmetic.
    ''' </summary>
    Public strTotalUnits As String
    Public GB_IsReportsCorporate As Boolean

    ''' <summary>
    ''' Backing field for gstrReportsRecordLimit, a Long that starts at 0.
    ''' </summary>
    Private _gstrReportsRecordLimit As Long

    ''Represents the Recordlimit for Report Modules
    Public Property gstrReportsRecordLimit() As Long
        Get
            Return _gstrReportsRecordLimit
        End Get
        Set(ByVal value As Long)
            _gstrReportsRecordLimit = value
        End Set
    End Property


#Region "Access and Enterprise Host counts"

    ''' <summary>
    ''' Backing field for gstrReportHostLimit, an Integer that starts at 0.
    ''' </summary>
    Private _gstrReportHostLimit As Integer

    ''Represents the Hostlimit for Report Module
    Public Property gstrReportHostLimit() As Integer
        Get
            Return _gstrReportHostLimit
        End Get
        Set(ByVal value As Integer)
            _gstrReportHostLimit = value
        End Set
    End Property

#End Region

#End Region

#Region " ReporterKit for Monitor Eval Scenario "

    ''Representes the Evalautionlevel for Monitor Module
    Public Property gVssAnalyzerEvalType As VSSEvalType

    ''Represents the Licensemode for Monitor Module(Full or Unlicense)

    Public Property GB_AnalyzerFullVersion As Boolean

    ''Represents the Download URL for Monitor Modules
    Public Property gstr_AnalyzerEvalMesg As String

    ''Stores the Company Name for Monitor Modules
    Public Property gstrAnalyzerCustomerName As String

    ''Represents the License Description for Monitor Module
    Public Property gstrAnalyzerLicenseDescription As String

    ''Represents the LicenseDisplayname for Monitor Modules
    Public Property gstrAnalyzerLicenseDisplayName As String

    ''Represents the LicenseType for Monitor Module
    Public Property gstrAnalyzerLicenseType As String


    ''' <summary>
    ''' Counterpart of GstrReports_EvalExpMesg. Each module keeps its own set of evaluation fields,
    ''' so setting one module's fields leaves the others unchanged.
    ''' </summary>
    Public GstrAnalyzer_EvalExpMesg As String

    Public giMaxAnalyzerEvalDays As Short ' MaxEval days given by the customer
    Public giNthAnalyzerEvalDay As Short ' Number of days programs executed
    Public gblnAnalyzerEvalExpired As Boolean
    Public blnIsAnalyzerPathChanged As Boolean = False
    Public GB_IsAnalyzerCorporate As Boolean

    ''' <summary>
    ''' Backing field for gstrAnalyzerRecordLimit, a Long that starts at 0.
    ''' </summary>
    Private _gstrAnalyzerRecordLimit As Long

    ''Represents the Recordlimit for Monitor Modules
    Public Property gstrAnalyzerRecordLimit() As Long
        Get
            Return _gstrAnalyzerRecordLimit
        End Get
        Set(ByVal value As Long)
            _gstrAnalyzerRecordLimit = value
        End Set
    End Property


#Region "Access and Enterprise Host counts"

    ''' <summary>
    ''' Backing field for gstrAnalyzerHostLimit, an Integer that starts at 0.
    ''' </summary>
    Private _gstrAnalyzerHostLimit As Integer

    ''Represents the Hostlimit for Monitor Module
    Public Property gstrAnalyzerHostLimit() As Integer
        Get
            Return _gstrAnalyzerHostLimit
        End Get
        Set(ByVal value As Integer)
            _gstrAnalyzerHostLimit = value
        End Set
    End Property

#End Region

#End Region

#Region " Vmcompliance Eval Scenario "

    ''Representes the Evalautionlevel for Vmcompliance Module
    Public Property gVssMonitorEvalType As VSSEvalType

    ''Represents the Licensemode for Vmcompliance Module(Full or Unlicense)
    Public Property GB_MonitorFullVersion As Boolean

    ''Represents the Download URL for Vmcompliance Modules
    Public Property gstr_MonitorEvalMesg As String

    ''Stores the Company Name for Vmcompliance Modules
    Public Property gstrMonitorCustomerName As String

    ''Represents the License Description for Vmcompliance Module
    Public Property gstrMonitorLicenseDescription As String

    ''Represents the LicenseDisplayname for Vmcompliance Modules
    Public Property gstrMonitorLicenseDisplayName As String

    ''Represents the LicenseType for Vmcompliance Module
    Public Property gstrMonitorLicenseType As String


    ''' <summary>
    ''' Expiry message for the module whose fields carry the Monitor prefix; Nothing until assigned.
    ''' </summary>
    Public GstrMonitor_EvalExpMesg As String

    Public giMaxMonitorEvalDays As Short ' MaxEval days given by the customer
    Public giNthMonitorEvalDay As Short ' Number of days programs executed
    Public gblnMonitorEvalExpired As Boolean
    Public blnIsMonitorPathChanged As Boolean = False
    Public GB_IsMonitorCorporate As Boolean


#Region "Access and Enterprise Host counts"

    ''' <summary>
    ''' Backing field for gstrMonitorHostLimit, an Integer that starts at 0.
    ''' </summary>
    Private _gstrMonitorHostLimit As Integer

    ''Represents the Hostlimit for Vmcompliance Module
    Public Property gstrMonitorHostLimit() As Integer
        Get
            Return _gstrMonitorHostLimit
        End Get
        Set(ByVal value As Integer)
            _gstrMonitorHostLimit = value
        End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' ANSI entry point of ShellExecute. A return value above 32 means success; 32 or less is an
    ''' error code.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String _
                                  , ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' Works with ABM_GETTASKBARPOS. The APPBARDATA's size member has to be set before the call.
    ''' </summary>
    Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal msg As Integer, ByRef bd As APPBARDATA) As Integer
    '==[Functions]=======================================================

    Public Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer

    ''' <summary>
    ''' Frees the item ID list returned by SHBrowseForFolder once SHGetPathFromIDList has read it;
    ''' freeing it earlier would leave the path call reading released memory.
    ''' </summary>
    Public Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal hMem As Integer)

    ''' <summary>
    ''' Writes the file-system path for the ID list into lpBuffer, which must already hold at least
    ''' MAX_PATH characters. It returns 0 when the item has no file-system path.
    ''' </summary>
    Public Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, ByVal lpBuffer As String) As Integer

    ''' <summary>
    ''' Passing 0 unlocks drawing; only one window can be locked at a time.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer

    Public Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

    ''' <summary>
    ''' Two overloads share the ANSI entry point and differ only in the lParam type, so the type of
    ''' variable passed as lParam selects the overload.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer

    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Long) As Integer

    ''' <summary>
    ''' With GWL_STYLE (-16) it returns the window's style bits, which can then be tested against
    ''' WS_DISABLED.
    ''' </summary>
    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' Any nonzero fEnable enables the window; 0 disables it and sets WS_DISABLED in its style.
    ''' </summary>
    Public Declare Function EnableWindow Lib "user32" (ByVal hwnd As Integer, ByVal fEnable As Integer) As Integer

    'Icon 
    Public Declare Function ReleaseCapture Lib "user32" () As Integer

    ''' <summary>
    ''' Hiding is cumulative: each HideCaret needs a matching ShowCaret before the caret becomes
    ''' visible again.
    ''' </summary>
    Public Declare Function HideCaret Lib "user32" (ByVal hwnd As Integer) As Integer

    Public Declare Function ShowCaret Lib "user32" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' pszPath must be a StringBuilder with a capacity of at least MAX_PATH; a return value of 0
    ''' means success.
    ''' </summary>
    <DllImport("shell32.dll")> _
    Private Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As Integer, ByVal pszPath As System.Text.StringBuilder) As Integer
    End Function

    'try find a domain controller for the given domain 
    'returns 0 on success
    <DllImport("Netapi32.dll", CharSet:=CharSet.Unicode)> _
    Private Function DsGetDcName(ByVal ComputerName As String, ByVal DomainName As String, ByVal DomainGuid As Int32, ByVal SiteName As String, ByVal Flags As DsGetDcNameFlags, ByRef DomainControllerInfo As IntPtr) As Int32
    End Function

    'Release resources
    <DllImport("Netapi32.dll")> _
    Private Function NetApiBufferFree(ByVal Buffer As IntPtr) As Int32
    End Function

    'DN : LookupAccountSid()
    'gets the account name and the 
    'domain name for the given SID information saved in the byte array psid
    Public Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" (ByVal systemName As String, ByVal psid() As Byte, ByVal accountName As String, ByRef cbAccount As Integer, ByVal domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean

    'DN : LookupAccountName()
    'gets the account sid (Byval Sid As IntPtr) and the 
    'domain name for the given account name
    Public Declare Auto Function LookupAccountName Lib "advapi32.dll" ( _
       ByVal lpSystemName As String, _
       ByVal lpAccountName As String, _
       ByVal Sid As IntPtr, _
       ByRef cbSid As Integer, _
       ByVal lpReferenceDomainName As String, _
       ByRef cchReferencedDomainName As Integer, _
       ByRef peUse As Integer _
     ) As Boolean

    'DN : ConvertSidToStringSid
    'gets the string sid (ptrSid) for the given sid (pSID)
    Public Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" (ByVal pSID As IntPtr, ByRef ptrSid As IntPtr) As Boolean

#Region " Retrieve version No and LicenseType From Common Files"
    ''' <summary>
    ''' Public auto-property that IsSchedule below reads and writes, so both names always give the
    ''' same value.
    ''' </summary>
    Public Property _IsSchedule As Boolean
    Public Property IsSchedule() As Boolean
        Get
            Return _IsSchedule
        End Get
        Set(ByVal value As Boolean)
            _IsSchedule = value
        End Set
    End Property
    ''Added for Db Info Window
    Public Property StopMerge As Boolean
    Public Property IsInputAlreadyGiven As Boolean
#End Region

#Region "Product Names"
    ''' <summary>
    ''' Declared with Dim at module level, so it is private to this module.
    ''' </summary>
    Dim strProductVersionName As String = "ARKWE 9.x"
    Private mCachedText As String = String.Empty
    
#End Region

End Module
