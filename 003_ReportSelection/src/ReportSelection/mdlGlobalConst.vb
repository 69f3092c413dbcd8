' Holds the application-wide state and fixed values that report selection code reads: the domain
' and computer evaluation lists with their counts and caps, a late-bound connection manager,
' database file names, table and field names, report identifiers, user messages, and the enums for
' profiles, scans, connections and dialogs. Every member is Public in a module, so any code in the
' namespace reads and writes the same single copy without qualification. A second, generated
' module lazily creates one ResourceManager for the resources file and lets callers override the
' culture used for lookups.
Namespace ReportSelection
Module AppConstants

  ''' <summary>
  ''' It is declared As Object and so is used late bound, and it starts as Nothing until code
  ''' assigns it.
  ''' </summary>
  Public gvarAppEvaluationDomainList As Object 'Dictionary Of domains selected for evaluation
  Public giAppEvaluationDomainCount As Short
  ''' <summary>
  ''' The cap allows a single domain and is typed Short to match the Short counter above.
  ''' </summary>
  Public Const MAX_EVALUATION_DOMAINS As Short = 1

  ' Number of computers that can be evaluated
  Public Const MAX_EVALUATION_COMPUTERS As Short = 3

  ''' <summary>
  ''' This Short counter pairs with MAX_EVALUATION_COMPUTERS, which is 3.
  ''' </summary>
  Public giAppEvaluationComputerCount As Short
  ''' <summary>
  ''' The dictionary is created when the module initializes, so it is never Nothing, and because
  ''' Dictionary.Add throws on an existing key, a key must be checked before it is added again.
  ''' </summary>
  Public EvalComputers As New Dictionary(Of String, String)

  ' CONNECTION MANAGER ID USED THROUGHOUT THE APPLICATION
  Public gobjConnectionMGR As Object

  ' RESOURCE NAMES
  Public Const RESOURCE_NAME_ENVIRONMENT_INFO As String = "EnvironmentInfos" ' Resource File
  ''' <summary>
  ''' These names are keys into the resources file.
  ''' </summary>
  Public Const RESOURCE_NAME_EVALUATION_SETTINGS As String = "EvalSettings" ' Resource File

  ' ALL AVAILABLE DB NAMES & CONSTANTS
  Public Const DB_NAME_ENUMERATION_DATABASE As String = "ARKMain.lst"
  ''' <summary>
  ''' These are bare file names with no folder part.
  ''' </summary>
  Public Const DB_NAME_SETTINGS_DATABASE As String = "ARKInfo.src"
  Public Const DB_NAME_TEMP_SCHEDULE_DATABASE As String = "tmpSchduleInfo.ark"
  Public Const DB_NAME_EVAL_SETTINGS_DATABASE As String = "ARKevn.dat"
  Public Const DB_NAME_BUILTIN_REPORTS As String = "ARKBR.ark"

  ''' <summary>
  ''' Two vbCrLf in a row put a blank line before the closing question.
  ''' </summary>
  Public Const PERM_REPORT_WARNING_MSG As String = "You have chosen to include files that have the same permissions as that of the parent folder for viewing. This may consume significantly high memory resources depending on the number of files processed." + vbCrLf + vbCrLf + "Do you wish to proceed?"


#Region "AllReportsDBconstants"
  ''' <summary>
  ''' Declared without As, these constants take the String type of their initializers.
  ''' </summary>
  Public Const TAB_NAME_GROUP_MEMBERS = "Group-Members"

  Public Const TAB_NAME_FOLDERS = "Folders"
  Public Const TAB_NAME_FILES = "Files"

  ''' <summary>
  ''' The square brackets let these names go straight into query text, and the file path field needs
  ''' them because its name contains spaces.
  ''' </summary>
  Public Const DB_DESCRIPTION_FIELD = "[Description]"
  Public Const DB_FILE_PATH_FIELD = "[Folder or File Path]"

  Public Const OPTION_FILES As String = "&Do not display files that have the same permissions as the parent folder"
  Public Const OPTION_FOLDERS As String = "&Do not display folders that have the same permissions as the parent folder"
#End Region
  ''' <summary>
  ''' Each constant names one permissions report variant by its ReportNNN identifier.
  ''' </summary>
  Public Const PERMS_FILE_FOR_SPECIFIC_ACCOUNT As String = "Report223"
  Public Const PERMS_FILE_FOR_FILES As String = "Report212"
  Public Const PERMS_FOLDER_FOR_FOLDERS_ALLUSERS As String = "Report213"
  Public Const PERMS_FOLDER_FOR_SPECIFIC_ACCOUNT As String = "Report222"
  Public Const PERMS_FOLDER_FOR_FOLDERS As String = "Report211"
  Public Const PERMS_FOLDER_FOR_EFFECTIVE As String = "Report214"
  Public Const PERMS_FILE_FOR_EFFECTIVE As String = "Report215"
  Public Const PERMS_FOLDER_FOR_EFFECTIVE_SPECIFIC_ACCOUNT As String = "Report224"
  Public Const PERMS_FILE_FOR_EFFECTIVE_SPECIFIC_ACCOUNT As String = "Report225"


  ' OTHER MISCELLANEOUS CONSTANTS
  Public Const REPORT_FIELD_LEN As Short = 90

  ''' <summary>
  ''' ObjectTypeUnknown is 0, the value an unassigned variable of this enum holds.
  ''' </summary>
  Public Enum PermissionObjectType
    ObjectTypeUnknown = 0
    ObjectTypeFolders = 1
    ObjectTypeFiles = 2
  End Enum

  ' This string is used for all system info reports.
  Public Const SYSTEM_INFO_REPORTS_NOTE As String = "Note: All System Info reports require WMI to be installed and enabled. Click here for more information..."

  Public Enum ReportHostType
    ReportHostTypeDomain = 0
    ReportHostTypeComputer = 1
  End Enum

  ''' <summary>
  ''' This is the caption for the case where no profile is applied, and the -1 below lies outside
  ''' any zero-based list index.
  ''' </summary>
  Public Const NO_SCAN_PROFILE_APPLIED As String = "--Select a Profile--"
  Public Const INVALID_SCAN_PROFILE_IETM As Short = -1

  Public Enum DispositionMode
    spDispositionCreateNew = 1
    spDispositionEditExisting = 2
  End Enum

  Public Enum ScanOption
    SCAN_OPTION_ALL = 0
    SCAN_OPTION_SELECTED = 1
    SCAN_OPTION_FROM_SCAN_PROFILE = 2
  End Enum

  Public Enum SourceControl2
    SourceControlNothing = 0
    SourceControlTreeView = 1
    SourceControlGrid = 2
  End Enum

  Public Enum HostInputOption2
    HostInputOptionFromNetwork = 0
    HostInputOptionFromScanProfile = 1
  End Enum

  ''' <summary>
  ''' Unknown is -1, so that 0 and 1 read as not connected and connected.
  ''' </summary>
  Public Enum ConnectionStatus
      ConMGRConnectionStatusUnknown = -1
      ConMGRConnectionStatusNotConnected = 0
      ConMGRConnectionStatusConnected = 1
  End Enum

  ''' <summary>
  ''' The indexes 0 to 6 each name one connection manager property.
  ''' </summary>
  Public Enum ConnectionProperty
      ConMGRPropertyDomainName = 0
      ConMGRPropertyHostName = 1
      ConMGRPropertyUserName = 2
      ConMGRPropertyPassword = 3
      ConMGRPropertyLoginCanceled = 4
      ConMGRPropertyConnectionID = 5
      ConMGRPropertyConnectionStatus = 6
  End Enum

  Public Enum ComputerExistenceCheck
    SP_FLAG_DONT_CHECK_COMPUTER_EXISTENCE = 0
    SP_FLAG_TEST_COMPUTER_EXISTENCE = 1
  End Enum

  ''' <summary>
  ''' spTypeUnknown is 0, so a profile type variable that was never set reads as unknown.
  ''' </summary>
  Public Enum ScanProfileType2
    spTypeUnknown = 0
    spTypeImportedComputerList = 1
    spTypeSelectedComputerList = 2
    spTypeGenericOSFilterWithDomains = 3
    spTypeGenericOSFilterWithoutDomains = 4
  End Enum

  Public Enum ReportAction
    ShowExportDialog = 0
    ShowReportViewWindow = 1
  End Enum

  Public Enum CaseConversion
    ToUnicode = 0
    FromUniCode = 1
    TOLowerCase = 2
    ToUpperCase = 3
  End Enum

#Region "enum"
#Region "Source - frmStartApplication.frm"

  Public Enum DialogButton
    DialogButtonClose = 0
    DialogButtonStart = 1
  End Enum
  Public Enum ProfileDialogResult
    spDialogResultCancel = 0
    spDialogResultApply = 1
  End Enum

  Public Enum DialogStyle
    spDialogStyleApplyCancel = 0
    spDialogStyleOKCancel = 1
    spDialogStyleClose = 2
  End Enum
#End Region

#End Region

End Module
End Namespace

Namespace My.Resources

  ''' <summary>
  ''' This is a generated, strongly typed resource module, and HideModuleName lets callers reach its
  ''' members through My.Resources without naming Resources.
  ''' </summary>
  <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
   Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
   Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
  Friend Module Resources

    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
      Get
        ' The manager is created on first access and reused after that.
        If Object.ReferenceEquals(resourceMan, Nothing) Then
          ' The base name ARKWE.Resources is looked up in the assembly that contains this module.
          Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ARKWE.Resources", GetType(Resources).Assembly)
          resourceMan = temp
        End If
        Return resourceMan
      End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Property Culture() As Global.System.Globalization.CultureInfo
      Get
        ' The culture is Nothing by default, and ResourceManager lookups given a Nothing culture
        ' use the current thread's UI culture.
        Return resourceCulture
      End Get
      Set(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
      End Set
    End Property
  End Module
End Namespace
