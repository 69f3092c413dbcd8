Namespace ReportSelection
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Friend Class ReportWizardForm
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		Try 
			If disposing Then
				If Not _components Is Nothing Then
					_components.Dispose()
				End If
			End If
		Finally
            MyBase.Dispose(disposing)
		End Try
	End Sub
	
	'Required by the Windows Form Designer
	Private _components As System.ComponentModel.IContainer
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents newprofile As System.Windows.Forms.Button
    Friend WithEvents cmdInfo As System.Windows.Forms.Button
    Friend WithEvents tsAdDomain As System.Windows.Forms.Button
    Friend WithEvents cboProfilelist As System.Windows.Forms.ComboBox
    Friend WithEvents Sep2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Sep1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents lblBanner As System.Windows.Forms.Label
    Friend WithEvents optAllGrp As System.Windows.Forms.RadioButton
    Friend WithEvents optAdminGrp As System.Windows.Forms.RadioButton
    Friend WithEvents info As System.Windows.Forms.ToolTip
#End Region

    Private Const _formKey As String = "ARKWE-Main-frmBRWizard"
    Private Const _sharesReportKey As String = "shares"
    Private Const _domainControllerKey As String = "dc"
    Private Const _defaultMode As Short = 1
    Private Const _serverSelectionHint As String = "Select one or more server(s) to enumerate the shared folders and a server to view all the user/group accounts available."
    Private _domainSuffix As String
    Private _selectedDomain As String
    Private _selectedProfile As String
    Private Const _reportScopeHint As String = "You can either generate the report across domains by selecting All Domains or for a specific domain"
    Private _totalSteps As Short
    Private _currentStep As Short
    Private _isLoaded As Boolean
    Private _isDirty As Boolean
    Private _domainIndex As Short
    Private _criteria1CheckedCount As Short
    Private _selectedAccountCount As Short
    Private _domainCheckedCount As Short
    Private _domainCountSnapshot As Short
    Private _childCheckedCount As Short
    Private _childCountSnapshot As Short
    Private _isOnlyDomainReport As Boolean
    Private _isValid As Boolean
    Private _isCancelled2 As Boolean
    Private _selectedHosts As Collection
    Private _currentDomain As String
    Private _selectionState As AppConstants.PermissionObjectType
    Private _isDomainMode As Boolean
    Private _currentServer As String
    Private _reportName As String
    Private _accountName As String
    Private _profileName As String
    Private _isEditing As Boolean
    Private _selectionInfo As ARKWE.BuiltinReportSelectionInfo
    Public blnAllDomains As Boolean
End Class
End Namespace
