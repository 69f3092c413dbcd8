Option Strict Off
Option Explicit On

#If DOTNET2005 = 0 Then
Imports VsOvl.Common
#End If

Imports Pelvera.Windows.Application.UI
Imports vtm = Pelvera.Windows.Management
Imports cnst = Pelvera.Common.DomainScanner.Constants

Imports System.IO
Imports ARKWE.change
Imports System.Data.SqlClient
Imports VFC = Pelvera.Common.FolderControls
Imports Pelvera.Common.DomainScanner

Imports Pelvera.Windows.Management
Imports Pelvera.Common.DomainScanner.UserListMgr
Imports VTCF = Pelvera.Common.FolderControls


Namespace ReportSelection
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class PowerExportForm
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A System.ComponentModel.Container disposes every component added to it when the container
    ''' itself is disposed.
    ''' </summary>
    Private _componentContainer As System.ComponentModel.IContainer
    ''' <summary>
    ''' Friend makes these controls reachable from any code in the assembly. Because they are
    ''' WithEvents, putting a different control object in one of these fields rebinds its Handles
    ''' handlers to that object.
    ''' </summary>
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdSpecifyAccountName As System.Windows.Forms.Button
    ''' <summary>
    ''' The chkday boxes are numbered 0 to 6, seven in all, and they are declared out of order.
    ''' Identify each box by its suffix, not by its position in this list.
    ''' </summary>
    Friend WithEvents chkday4 As System.Windows.Forms.CheckBox
    Friend WithEvents chkday5 As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents fraReports As System.Windows.Forms.Panel
    Friend WithEvents tvwReports As System.Windows.Forms.TreeView
    Friend WithEvents cboReportCategory As System.Windows.Forms.ComboBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents chkday6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkday0 As System.Windows.Forms.CheckBox
    Friend WithEvents OptDay As System.Windows.Forms.RadioButton
    Friend WithEvents OptThe As System.Windows.Forms.RadioButton
    Friend WithEvents WeekOrdinalCombo As System.Windows.Forms.ComboBox
    Friend WithEvents cboday As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents WeekIntervalUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkday1 As System.Windows.Forms.CheckBox
    Friend WithEvents grdDomains As System.Windows.Forms.DataGridView
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chkday2 As System.Windows.Forms.CheckBox
    Friend WithEvents tvwDomainReports As System.Windows.Forms.TreeView
    Friend WithEvents chkday3 As System.Windows.Forms.CheckBox
    Friend WithEvents fraDomainReport As System.Windows.Forms.Panel
    Friend WithEvents cmdDomainList0 As System.Windows.Forms.Button
    Friend WithEvents fraReportType As System.Windows.Forms.Panel
    Friend WithEvents optReportType1 As System.Windows.Forms.RadioButton
    Friend WithEvents optReportType0 As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdMonths As System.Windows.Forms.Button
    Friend WithEvents optGenReport0 As System.Windows.Forms.RadioButton
    Friend WithEvents dtpStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents Frame10 As System.Windows.Forms.GroupBox
    Friend WithEvents UDMonthDay As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmdAdvanced As System.Windows.Forms.Button
    Friend WithEvents TxtTaskName As System.Windows.Forms.TextBox
    Friend WithEvents lblDays As System.Windows.Forms.Label
    Friend WithEvents cmdSetpassword As System.Windows.Forms.Button
    Friend WithEvents txtRunas As System.Windows.Forms.TextBox
    Friend WithEvents optGenReport1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents cboScheduleTask As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents UDMin As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblExcelVersion As System.Windows.Forms.Label
    Friend WithEvents lblEvalInfo As System.Windows.Forms.Label
    Friend WithEvents cmbExcelVersion As System.Windows.Forms.ComboBox
    Friend WithEvents grdSummary As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txttoaddress As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdAdditionalSettings As System.Windows.Forms.Button
    Friend WithEvents cmdcheckname As System.Windows.Forms.Button
    Friend WithEvents chkcompress As System.Windows.Forms.CheckBox
    Friend WithEvents cbofileformat As System.Windows.Forms.ComboBox
    Friend WithEvents lblexportformat As System.Windows.Forms.Label
    ''' <summary>
    ''' This form declares three ToolTip components: ToolTip1, ToolTip2 and info. A tip set on a
    ''' control through one of them does not appear through the others.
    ''' </summary>
    Friend WithEvents ToolTip2 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdNewAccountProf As System.Windows.Forms.Button
    Friend WithEvents cmdEditAccountProf As System.Windows.Forms.Button
    Friend WithEvents cmdEditProfile As System.Windows.Forms.Button
    Friend WithEvents cmdNewProfile As System.Windows.Forms.Button
    Friend WithEvents lblSelected As System.Windows.Forms.Label
    Friend WithEvents txtSchedule As System.Windows.Forms.TextBox
    Friend WithEvents fraSummary As System.Windows.Forms.Panel
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents lblReportType As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lblTaskName As System.Windows.Forms.Label
    Friend WithEvents lblRunAs As System.Windows.Forms.Label
    Friend WithEvents chkemail As System.Windows.Forms.CheckBox
    Friend WithEvents cmdDomainList1 As System.Windows.Forms.Button
    Friend WithEvents fraCriteria As System.Windows.Forms.Panel
    Friend WithEvents txtCriteriaDesc As System.Windows.Forms.TextBox
    Friend WithEvents cmdCriteriaSettings As System.Windows.Forms.Button
    Friend WithEvents tvwCriteriaSettings As System.Windows.Forms.TreeView
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tvwServerReports As System.Windows.Forms.TreeView
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents fraServerReport As System.Windows.Forms.Panel
    Friend WithEvents grdServers As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lbltoaddress As System.Windows.Forms.Label
    Friend WithEvents ChkPrint As System.Windows.Forms.CheckBox
    Friend WithEvents ChkExport As System.Windows.Forms.CheckBox
    Friend WithEvents cboPrinters As System.Windows.Forms.ComboBox
    Friend WithEvents txtExportPath As System.Windows.Forms.TextBox
    Friend WithEvents CmdBrowse As System.Windows.Forms.Button
    Friend WithEvents lblPrinter As System.Windows.Forms.Label
    Friend WithEvents fraExportSettings As System.Windows.Forms.Panel
    Friend WithEvents lblExportPath As System.Windows.Forms.Label
    Friend WithEvents lblEvery As System.Windows.Forms.Label
    Friend WithEvents fraUserListSelection As System.Windows.Forms.Panel
    Friend WithEvents cmdInfotip As System.Windows.Forms.Button
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents lblSpecifyAccountName As System.Windows.Forms.Label
    Friend WithEvents cmdReset As System.Windows.Forms.Button
    Friend WithEvents cboSavedUserProfiiles As System.Windows.Forms.ComboBox
    Friend WithEvents cmdBrowseAccounts As System.Windows.Forms.Button
    Friend WithEvents cmdInfoHelp As System.Windows.Forms.Button
    Friend WithEvents txtSpecifyAccountName As System.Windows.Forms.TextBox
    Friend WithEvents cmdAddAccntToList As System.Windows.Forms.Button
    Friend WithEvents cmdRemoveAccntFromList As System.Windows.Forms.Button
    Friend WithEvents txtPermissionsReportTitle1 As System.Windows.Forms.TextBox
    Friend WithEvents lvwSelectedAccounts As System.Windows.Forms.ListView
    Friend WithEvents lvwAccountsList As System.Windows.Forms.ListView
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents UDDay As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmdAddDomain As System.Windows.Forms.Button
    Friend WithEvents tvwUserListServers As System.Windows.Forms.TreeView
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents optProfUserGroup As System.Windows.Forms.RadioButton
    Friend WithEvents cboSavedAccProfile As System.Windows.Forms.ComboBox
    Friend WithEvents Picture1 As System.Windows.Forms.PictureBox
    Friend WithEvents ImgListTvw As System.Windows.Forms.ImageList
    Friend WithEvents fraServerSelForUserList As System.Windows.Forms.Panel
    Friend WithEvents lblProfileName As System.Windows.Forms.Label
    Friend WithEvents cboSavedProfiles As System.Windows.Forms.ComboBox
    Friend WithEvents optSelectScanProfile As System.Windows.Forms.RadioButton
    Friend WithEvents optSelectServer As System.Windows.Forms.RadioButton
    Friend WithEvents txtPermissionsReportTitle0 As System.Windows.Forms.TextBox
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblAction As System.Windows.Forms.Label
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents cboReports As System.Windows.Forms.ComboBox
    Friend WithEvents Frame3 As System.Windows.Forms.GroupBox
    Friend WithEvents FraBottomsep As System.Windows.Forms.GroupBox
    Friend WithEvents fraBanner As System.Windows.Forms.Panel
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents chkIncludeErrorDetails As System.Windows.Forms.CheckBox
    Friend WithEvents ValidationEmailDetails As System.Windows.Forms.Button
    Friend WithEvents optSkipDataCollection As System.Windows.Forms.RadioButton
    Friend WithEvents optCollectData As System.Windows.Forms.RadioButton
    Friend WithEvents chkValidateError As System.Windows.Forms.CheckBox
    Friend WithEvents cmdShareProfileInfo As System.Windows.Forms.Button
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents cboSavedShareProfiles As System.Windows.Forms.ComboBox
    Friend WithEvents cmdRemove As System.Windows.Forms.Button
    Friend WithEvents chkIncludeMembership As System.Windows.Forms.CheckBox
    Friend WithEvents DtpOnce As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblScheduledTask As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents FrmScheduleInfo3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkIncludeSid As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' The FrmScheduleInfo group boxes are numbered 0 to 4 and are also declared out of numeric
    ''' order.
    ''' </summary>
    Friend WithEvents FrmScheduleInfo0 As System.Windows.Forms.GroupBox
    Friend WithEvents FrmScheduleInfo1 As System.Windows.Forms.GroupBox
    Friend WithEvents FrmScheduleInfo4 As System.Windows.Forms.GroupBox
    Friend WithEvents FrmScheduleInfo2 As System.Windows.Forms.GroupBox
    Friend WithEvents fraScheduleSettings As System.Windows.Forms.Panel
    Friend WithEvents cmdImportFolderUNCPathFromFile As System.Windows.Forms.Button
    Friend WithEvents fraServerSelForShareList As System.Windows.Forms.Panel
    Friend WithEvents chkHideIdenticalPermissions As System.Windows.Forms.CheckBox
    Friend WithEvents chkSelectAllFolders As System.Windows.Forms.CheckBox
    Friend WithEvents txtPermissionsReportTitle2 As System.Windows.Forms.TextBox
    Friend WithEvents cmdAddFolder As System.Windows.Forms.Button
    Friend WithEvents txtFolderPath As System.Windows.Forms.TextBox
    Friend WithEvents cmdEditFolderSettings As System.Windows.Forms.Button
    Friend WithEvents cmdDomainList3 As System.Windows.Forms.Button
    Friend WithEvents lvwFolders As System.Windows.Forms.ListView
    Friend WithEvents lblHideIdenticalPerm As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Frame12 As System.Windows.Forms.GroupBox
    Friend WithEvents chkGlobalGroup As System.Windows.Forms.CheckBox
    Friend WithEvents chkLocalGroup As System.Windows.Forms.CheckBox
    Friend WithEvents chkUser As System.Windows.Forms.CheckBox
    Friend WithEvents cmdShowAccounts As System.Windows.Forms.Button
    Friend WithEvents chkUsethisEnum As System.Windows.Forms.CheckBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents info As System.Windows.Forms.ToolTip

    Private Const _formTag As String = "ARKWE-Main-frmPowerExport"


    Private Const _domainsCaption As String = "Domains"
    Private Const _serversReportsCaption As String = "Servers Reports"

    Private Const ReportTypeHint As String = "Select the type of report you want to schedule."
    ''' <summary>
    ''' Each title suffix starts with ": " so that it reads after a leading name. For example,
    ''' _permissionsReportsCategory &amp; _summaryTitleSuffix gives "Permissions Reports: Summary".
    ''' </summary>
    Private Const ReportSelectionSuffix As String = ": Report Selection"
    Private Const DomainSelectionSuffix As String = ": Domain Selection"
    Private Const _serverSelectionTitleSuffix As String = ": Server Selection"
    Private Const _criteriaTitleSuffix As String = ": Report Criteria (Optional)"
    Private Const _deliveryTitleSuffix As String = ": Delivery Options"
    Private Const _scheduleTitleSuffix As String = ": Schedule Settings"
    Private Const _summaryTitleSuffix As String = ": Summary"
    Private Const _userGroupTitleSuffix As String = ": User/Group Selection"
    Private Const _sharedFolderTitleSuffix As String = ": Shared Folder Selection"


    Private Const SelectCategoryText As String = "Select report category"
    Private Const _reportCategoryNote As String = "Note: The reports have been categorized based on the steps that the wizard follows for certain reports. Reports for which the steps are similar have been grouped together."
    Private Const _reportSelectionInstruction As String = "Select the desired report(s) using the checkboxes given below."
    Private Const _reportProceedInstruction As String = "Select the desired report to proceed."
    Private Const DomainInstructionText As String = "For each of the following reports, select the list of domains for which you would like to generate the report. Double-click on a report or click Add Domains. The report for each of the selected domains will be exported as a separate file."
    Private Const ServerInstructionText As String = "For each of the following reports, select the list of servers for which you would like to generate the report. Double-click on a report or click Add Servers. The report for each of the selected servers will be exported as a separate file."
    Private Const _criteriaInstruction As String = "You may specify a criteria for each of the following reports to filter data. Click Next to keep the current criteria as described under Criteria Description or click Edit Criteria to modify it."
    ''' <summary>
    ''' Each pair of doubled quotes inside a Visual Basic string gives one quote character, so users
    ''' see the folder format as "yyyy-mm-dd hh.mm.ss" in quotes. Unlike the other instructions,
    ''' this text starts with a space.
    ''' </summary>
    Private Const _deliveryInstruction As String = " Select the report delivery options. You can Export and E-mail the reports using the options below. In case of export option, for each task, a sub-folder with the task name will be created under the specified export path. All selected reports will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" under the task name folder."
    Private Const _scheduleInstruction As String = "Enter a unique task name and specify its schedule settings. "
    Private Const FinishHint As String = "Click Finish to save the task details."
    Private Const ServerSelectionHint As String = "Select a server or a Scan Profile (Computers) or a Scan Profile (Users/Groups) to retrieve available users and groups from."
    Private Const _serverViewInstruction As String = "Select a server to view available users and groups. Click Select Server."
    Private Const _accountSelectionInstruction As String = "Select the list of users and groups for which you would like to generate the permissions report. To view only a desired set of accounts, select the account type using the checkboxes given below and then click Refresh Accounts."
    Private Const SharePathHint As String = "Enter the full path of a Share or Shared Folder. Click Add From to load the list of shares, Import to import a list of UNC folder paths from a text file. Select a folder in the list below and Click Edit Folder Options to modify the default properties for scanning each folder."

    ''' <summary>
    ''' vbCrLf splits the warning into two lines, and the second line tells the user to click Next.
    ''' </summary>
    Private Const PermissionsEditWarning As String = "You cannot change the scheduled report for 'Permissions Reports' category during edit operation." & vbCrLf & "Click Next to proceed."

    Private Const SingleReportWarning As String = "Only one report can be selected in this category."
    Private Const MultiSelectHint As String = "More than one report may be selected in this category."
    Private Const _sqlEmailWarning As String = "E-mail not support for SQL export"

    ''' <summary>
    ''' This field is Public, unlike the rest of the working state, so code outside the form can
    ''' read it and replace it directly.
    ''' </summary>
    Public gTaskSettings As ExportTaskSettings

    Dim _scheduleSettings As CredentialInfo

    ''' <summary>
    ''' A class-level Dim is Private. Boolean fields start as False and String fields start as
    ''' Nothing until they are set.
    ''' </summary>
    Dim _isInitializing As Boolean
    Dim RequiresDeliveryValidation As Boolean

    Dim _currentTaskName As String
    Dim _previousStepName As String

    ''' <summary>
    ''' Step numbers here are not unique. Domain, delivery and schedule all use 6, and server and
    ''' criteria both use 7. Comparing the current step with one of these constants alone cannot
    ''' tell those steps apart.
    ''' </summary>
    Private Const _domainStepIndex As Short = 6
    Private Const _serverStepIndex As Short = 7


    Private Const _criteriaStepIndex As Short = 7

    Private Const _deliveryStepIndex As Short = 6

    Private Const _scheduleStepIndex As Short = 6
    ''' <summary>
    ''' The summary step uses 4, a lower number than the steps that come before it in this list.
    ''' </summary>
    Private Const _summaryStepIndex As Short = 4

    Private Const FullScanLabel As String = "[Full Scan]"
    Private Const RestrictedScanLabel As String = "[Restricted Scan]"

    ''' <summary>
    ''' A Microsoft.VisualBasic.Collection is indexed from 1, not 0, and its string keys ignore
    ''' case. Adding a key that is already present raises an error. Items come back as Object, and
    ''' Option Strict Off lets them convert without a cast.
    ''' </summary>
    Dim _reportCache As Microsoft.VisualBasic.Collection

    Dim _reportSettings As ReportExportSettings
    Dim _exportOptions As ReportExportSettings

    Private _customDataIndex As Short
    Private _domainsChanged As Boolean
    ''' <summary>
    ''' _isEditing and _isEditMode are separate flags. Setting one leaves the other unchanged.
    ''' </summary>
    Private _isEditing As Boolean

    ''' <summary>
    ''' Short holds -32,768 to 32,767, so step numbers and the counts below must stay within that
    ''' range. With integer overflow checks on, going past 32,767 raises an OverflowException rather
    ''' than wrapping.
    ''' </summary>
    Private _totalSteps As Short
    Private _currentStep As Short
    Private _selectedFolderCount As Short
    Private _selectedAccountCount As Short

    Private _reportCategoryIndex As Short
    Private _reportCountLimit As Short
    Private _criteriaCount As Short
    Private _checkedReportCount As Short

    Private IsDeliveryOnly As Boolean
    Private _emailEnabled As Boolean
    Private IsDomainMode As Boolean
    Private IsServerMode As Boolean
    Private _isInitialLoad As Boolean
    Private _foldersLoaded As Boolean
    Private _isValidated As Boolean
    Private _isDomainReport As Boolean
    Private _isSummaryShown As Boolean

    Const _permissionsReportsCategory As String = "Permissions Reports"

    Private AccountSelectionRequired As Boolean
    Private _foldersMode As Boolean

    Private RequiresAccounts As Boolean

    ''' <summary>
    ''' The same rules as _reportCache apply here: indexes start at 1, string keys ignore case, and
    ''' a duplicate key raises an error.
    ''' </summary>
    Dim _collectedFolders As Microsoft.VisualBasic.Collection
    Dim RequiresSharedFolders As Boolean

    Private _folderHierarchyLoaded As Boolean
    Private _isInitialized As Boolean
    Private _isEditMode As Boolean

    Dim _additionalMailSettings As ARKWE.frmAdditionalMailSettings
    Dim _backupSettings As ARKWE.frmAdditionalMailSettings

    Private _accountsLoaded As Boolean

    Private _reportNameMap As System.Collections.Generic.Dictionary(Of String, String)
    Private _serverNameMap As System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Reading a code through the indexer when it was never added throws KeyNotFoundException.
    ''' </summary>
    Private _statusByCode As System.Collections.Generic.Dictionary(Of Integer, String)

    ''' <summary>
    ''' Handlers bound with Handles follow whatever object is assigned to a WithEvents field.
    ''' Assigning Nothing detaches them, and assigning a new instance moves them to that instance.
    ''' </summary>
    Friend WithEvents objStatusUpdater As ProcessStatusUpdater

    Private _attemptCount As Integer
    Private _hasCustomSettings As Boolean

    ''' <summary>
    ''' The validation mail fields all start as Nothing, and each is assigned independently of the
    ''' others.
    ''' </summary>
    Dim _ValidationMailSubject As String
    Dim _ValidationFromAddress As String
    Dim _ValidationToAddress As String
    Dim _ValidationMailBody As String
    Dim _ValidationMailServer As String

    Dim _reportObjectType As AppConstants.PermissionObjectType
    Dim _importFilePath As String

    ''' <summary>
    ''' The same WithEvents rule applies here: the Handles handlers move with each new assignment
    ''' and detach on Nothing.
    ''' </summary>
    Friend WithEvents mobjProcessingDialog As ProgressDialogController

    Dim _finishPending As Boolean
    Dim _isClosing As Boolean

    Dim _lastErrorMessage As String

End Class
End Namespace
