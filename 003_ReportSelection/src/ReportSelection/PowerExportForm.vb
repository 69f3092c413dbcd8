' Declares the data for a Windows Forms wizard that exports reports. It holds the control fields
' for the wizard's pages, the fixed captions and instruction text for each step, numeric step
' indices, per-instance counters and the values used for a validation e-mail. No procedures are
' declared here, so every member is state or constant text without behavior of its own. Option
' Strict Off permits late binding and implicit narrowing conversions anywhere in this class.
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
    ''' Each control is declared WithEvents, so handlers bound to it through Handles clauses follow
    ''' the field: assigning a different control detaches the handlers from the old instance and
    ''' attaches them to the new one, and setting the field to Nothing leaves no handler attached.
    ''' </summary>
    Friend WithEvents cmdSpecifyAccountName As System.Windows.Forms.Button
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblExcelVersion As System.Windows.Forms.Label
    Friend WithEvents lblEvalInfo As System.Windows.Forms.Label
    Friend WithEvents cmbExcelVersion As System.Windows.Forms.ComboBox
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txttoaddress As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdAdditionalSettings As System.Windows.Forms.Button
    Friend WithEvents cmdcheckname As System.Windows.Forms.Button
    Friend WithEvents chkcompress As System.Windows.Forms.CheckBox
    Friend WithEvents cbofileformat As System.Windows.Forms.ComboBox
    Friend WithEvents lblexportformat As System.Windows.Forms.Label
    ''' <summary>
    ''' ToolTip2 and info are separate ToolTip components, so each keeps its own per-control text
    ''' and delay settings independently of the other.
    ''' </summary>
    Friend WithEvents ToolTip2 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdNewAccountProf As System.Windows.Forms.Button
    Friend WithEvents cmdEditAccountProf As System.Windows.Forms.Button
    Friend WithEvents cmdEditProfile As System.Windows.Forms.Button
    Friend WithEvents cmdNewProfile As System.Windows.Forms.Button
    Friend WithEvents chkemail As System.Windows.Forms.CheckBox
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lbltoaddress As System.Windows.Forms.Label
    Friend WithEvents cmdInfotip As System.Windows.Forms.Button
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents lblSpecifyAccountName As System.Windows.Forms.Label
    Friend WithEvents cmdReset As System.Windows.Forms.Button
    Friend WithEvents cboSavedUserProfiiles As System.Windows.Forms.ComboBox
    Friend WithEvents cmdBrowseAccounts As System.Windows.Forms.Button
    Friend WithEvents cmdInfoHelp As System.Windows.Forms.Button
    Friend WithEvents txtSpecifyAccountName As System.Windows.Forms.TextBox
    Friend WithEvents cmdAddDomain As System.Windows.Forms.Button
    Friend WithEvents tvwUserListServers As System.Windows.Forms.TreeView
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents optProfUserGroup As System.Windows.Forms.RadioButton
    Friend WithEvents cboSavedAccProfile As System.Windows.Forms.ComboBox
    Friend WithEvents lblProfileName As System.Windows.Forms.Label
    Friend WithEvents cboSavedProfiles As System.Windows.Forms.ComboBox
    Friend WithEvents optSelectScanProfile As System.Windows.Forms.RadioButton
    Friend WithEvents optSelectServer As System.Windows.Forms.RadioButton
    Friend WithEvents ValidationEmailDetails As System.Windows.Forms.Button
    Friend WithEvents optSkipDataCollection As System.Windows.Forms.RadioButton
    Friend WithEvents optCollectData As System.Windows.Forms.RadioButton
    Friend WithEvents cmdShareProfileInfo As System.Windows.Forms.Button
    Friend WithEvents cboSavedShareProfiles As System.Windows.Forms.ComboBox
    Friend WithEvents cmdRemove As System.Windows.Forms.Button
    Friend WithEvents chkUsethisEnum As System.Windows.Forms.CheckBox
    Friend WithEvents info As System.Windows.Forms.ToolTip

    ''' <summary>
    ''' Const declarations in a class without an access modifier are Private, so this tag and the
    ''' other constants here are visible only inside PowerExportForm.
    ''' </summary>
    Private Const _formTag As String = "ARKWE-Main-frmPowerExport"

    Private Const _domainsCaption As String = "Domains"
    Private Const _serversReportsCaption As String = "Servers Reports"

    ''' <summary>
    ''' Every title suffix begins with a colon and a space so it reads correctly when appended after
    ''' a base title, e.g. "Export" &amp; _summaryTitleSuffix gives "Export: Summary".
    ''' </summary>
    Private Const _serverSelectionTitleSuffix As String = ": Server Selection"
    Private Const _criteriaTitleSuffix As String = ": Report Criteria (Optional)"
    Private Const _deliveryTitleSuffix As String = ": Delivery Options"
    Private Const _scheduleTitleSuffix As String = ": Schedule Settings"
    Private Const _summaryTitleSuffix As String = ": Summary"
    Private Const _userGroupTitleSuffix As String = ": User/Group Selection"
    Private Const _sharedFolderTitleSuffix As String = ": Shared Folder Selection"

    Private Const _reportCategoryNote As String = "Note: The reports have been categorized based on the steps that the wizard follows for certain reports. Reports for which the steps are similar have been grouped together."
    Private Const _reportSelectionInstruction As String = "Select the desired report(s) using the checkboxes given below."
    Private Const _reportProceedInstruction As String = "Select the desired report to proceed."
    Private Const _criteriaInstruction As String = "You may specify a criteria for each of the following reports to filter data. Click Next to keep the current criteria as described under Criteria Description or click Edit Criteria to modify it."
    ''' <summary>
    ''' The text starts with a space, and each doubled quote inside the literal yields one quote
    ''' character, so the displayed format reads "yyyy-mm-dd hh.mm.ss" in quotes.
    ''' </summary>
    Private Const _deliveryInstruction As String = " Select the report delivery options. You can Export and E-mail the reports using the options below. In case of export option, for each task, a sub-folder with the task name will be created under the specified export path. All selected reports will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" under the task name folder."
    Private Const _scheduleInstruction As String = "Enter a unique task name and specify its schedule settings. "
    Private Const _serverViewInstruction As String = "Select a server to view available users and groups. Click Select Server."
    Private Const _accountSelectionInstruction As String = "Select the list of users and groups for which you would like to generate the permissions report. To view only a desired set of accounts, select the account type using the checkboxes given below and then click Refresh Accounts."

    Private Const _sqlEmailWarning As String = "E-mail not support for SQL export"

    ''' <summary>
    ''' Dim at class level declares a Private field; a String field starts as Nothing, not an empty
    ''' string, until something assigns it.
    ''' </summary>
    Dim _previousStepName As String

    ''' <summary>
    ''' The step indices are independent constants whose values overlap: domain, delivery and
    ''' schedule are all 6, server and criteria are both 7, and summary is 4. A step therefore
    ''' cannot be identified by index value alone, and changing one constant leaves the others
    ''' untouched.
    ''' </summary>
    Private Const _domainStepIndex As Short = 6
    Private Const _serverStepIndex As Short = 7

    Private Const _criteriaStepIndex As Short = 7

    Private Const _deliveryStepIndex As Short = 6

    Private Const _scheduleStepIndex As Short = 6
    Private Const _summaryStepIndex As Short = 4

    ''' <summary>
    ''' Short fields start at 0 for each new form instance and hold at most 32767; under Option
    ''' Strict Off, assigning a larger Integer compiles but raises an OverflowException at run time.
    ''' </summary>
    Private _selectedFolderCount As Short
    Private _selectedAccountCount As Short

    Private _reportCategoryIndex As Short
    Private _reportCountLimit As Short
    Private _criteriaCount As Short

    ''' <summary>
    ''' With no modifier this constant is Private, like the other Const members, and its text is
    ''' fixed at compile time.
    ''' </summary>
    Const _permissionsReportsCategory As String = "Permissions Reports"

    ''' <summary>
    ''' These five strings start as Nothing on each form instance, so any code that reads them
    ''' before they are assigned receives Nothing rather than text.
    ''' </summary>
    Dim _ValidationMailSubject As String
    Dim _ValidationFromAddress As String
    Dim _ValidationToAddress As String
    Dim _ValidationMailBody As String
    Dim _ValidationMailServer As String

End Class
End Namespace
