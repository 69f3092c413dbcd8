' Declares the designer-generated half of a partial Windows Forms wizard class. It holds the child
' controls and components the form designer creates, a Dispose override that releases the
' designer's component container, and private fields for wizard state such as step numbers, busy,
' loading and cancel flags, selection indexes, and string lookup maps. Every control and the two
' status-reporting objects are declared WithEvents, so their events can be bound with Handles
' clauses in the class's other partial files. Nothing in this file assigns the state fields, so
' they start at their defaults: zero, False or Nothing.
Namespace ReportSelection
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class PermissionWizardForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base class Dispose run even if disposing the component container
        ' throws, so the form's window handle and child controls are still released.
        Try
            ' disposing is False when the call comes from the finalizer, and other managed objects
            ' must not be touched then. The Nothing check avoids a NullReferenceException when no
            ' container was ever created.
            If disposing AndAlso Components IsNot Nothing Then
                ' Disposing the container also disposes every component added to it, such as
                ' tooltips and image lists.
                Components.Dispose()
            End If
        Finally
            ' The base call must run last. It tears down the form itself, and the controls are
            ' disposed as part of that.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private Components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Friend WithEvents lets Handles clauses attach handlers to these fields. If one of these
    ''' fields is reassigned, its handlers move from the old control to the new one.
    ''' </summary>
    Friend WithEvents FirstButton As System.Windows.Forms.Button
    Friend WithEvents NinthLabel As System.Windows.Forms.Label
    Friend WithEvents ResetButton2 As System.Windows.Forms.Button
    Friend WithEvents FoldersPanel As System.Windows.Forms.Panel
    Friend WithEvents ShareProfileInfoButton As System.Windows.Forms.Button
    Friend WithEvents TenthLabel As System.Windows.Forms.Label
    Friend WithEvents SavedShareProfilesCombo As System.Windows.Forms.ComboBox
    Friend WithEvents RemoveButton As System.Windows.Forms.Button
    Friend WithEvents IncludeSidCheck As System.Windows.Forms.CheckBox
    Friend WithEvents IncludeMembershipCheck As System.Windows.Forms.CheckBox
    Friend WithEvents AddServerButton As System.Windows.Forms.Button
    Friend WithEvents ImportFolderPathsButton As System.Windows.Forms.Button
    Friend WithEvents HideIdenticalPermissionsCheck As System.Windows.Forms.CheckBox
    Friend WithEvents SelectAllFoldersCheck As System.Windows.Forms.CheckBox
    Friend WithEvents EditFolderSettingsButton As System.Windows.Forms.Button
    Friend WithEvents FolderPathTextBox As System.Windows.Forms.TextBox
    Friend WithEvents AddFolderButton As System.Windows.Forms.Button
    Friend WithEvents FoldersListView As System.Windows.Forms.ListView
    Friend WithEvents FirstLabel As System.Windows.Forms.Label
    Friend WithEvents EighthLabel As System.Windows.Forms.Label
    Friend WithEvents FirstSeparatorPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SeventhLabel As System.Windows.Forms.Label
    Friend WithEvents ThirdLabel As System.Windows.Forms.Label
    Friend WithEvents ShowAccountsButton As System.Windows.Forms.Button
    Friend WithEvents UserCheck As System.Windows.Forms.CheckBox
    Friend WithEvents GlobalGroupCheck As System.Windows.Forms.CheckBox
    Friend WithEvents LocalGroupCheck As System.Windows.Forms.CheckBox
    Friend WithEvents SavedUserProfilesCombo As System.Windows.Forms.ComboBox
    Friend WithEvents BrowseButton2 As System.Windows.Forms.Button
    Friend WithEvents InfoHelpButton As System.Windows.Forms.Button
    Friend WithEvents SpecifyAccountNameButton As System.Windows.Forms.Button
    Friend WithEvents SpecifyAccountNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SpecifyAccountNameLabel As System.Windows.Forms.Label
    Friend WithEvents BuiltinReportTree As System.Windows.Forms.TreeView
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionTextBox As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Three separate ToolTip components are declared, so each can show different text with its own
    ''' delays for the controls it is attached to.
    ''' </summary>
    Friend WithEvents FirstToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents DescriptionGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SecondToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents EditAccountProfileButton As System.Windows.Forms.Button
    Friend WithEvents NewAccountProfileButton As System.Windows.Forms.Button
    Friend WithEvents EditProfileButton As System.Windows.Forms.Button
    Friend WithEvents NewProfileButton As System.Windows.Forms.Button
    Friend WithEvents InfoToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ReportSelectionPanel As System.Windows.Forms.Panel
    Friend WithEvents TwelfthFrame As System.Windows.Forms.GroupBox
    Friend WithEvents SecondPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents FirstPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents AddAccountToListButton As System.Windows.Forms.Button
    Friend WithEvents FifthLabel As System.Windows.Forms.Label
    Friend WithEvents AddDomainToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents FirstComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents AddToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents AddDomainButton As System.Windows.Forms.Button
    Friend WithEvents FourthLabel As System.Windows.Forms.Label
    Friend WithEvents UserGroupProfileRadio As System.Windows.Forms.RadioButton
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents UserListServerPanel As System.Windows.Forms.Panel
    Friend WithEvents ComputerProfileRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SelectServerRadio As System.Windows.Forms.RadioButton
    Friend WithEvents UserListServersTree As System.Windows.Forms.TreeView
    ''' <summary>
    ''' The ImageList can be shared by the tree views and list views through their image-index
    ''' properties.
    ''' </summary>
    Friend WithEvents ImageList16 As System.Windows.Forms.ImageList
    Friend WithEvents SelectedTree As System.Windows.Forms.TreeView
    Friend WithEvents UserSelectionLabel As System.Windows.Forms.Label
    Friend WithEvents BannerLabel As System.Windows.Forms.Label
    Friend WithEvents SecondSeparatorPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents SecondLabel As System.Windows.Forms.Label
    Friend WithEvents SavedAccountProfileCombo As System.Windows.Forms.ComboBox
    Friend WithEvents SelectAccountsPanel As System.Windows.Forms.Panel
    Friend WithEvents RemoveAccountFromListButton As System.Windows.Forms.Button
    Friend WithEvents SelectedAccountsListView As System.Windows.Forms.ListView
    Friend WithEvents SixthLabel As System.Windows.Forms.Label
    Friend WithEvents ShareSelectionLabel As System.Windows.Forms.Label
    Friend WithEvents SharedFolderServersTree As System.Windows.Forms.TreeView
    Friend WithEvents ShareServerPanel As System.Windows.Forms.Panel
    Friend WithEvents UseEnumCheck As System.Windows.Forms.CheckBox
    Friend WithEvents SavedProfilesCombo As System.Windows.Forms.ComboBox

#Region " Private Variables "

    Private Const FormKey As String = "ARKWE-Main-frmBRWizardForPermission"

    ''' <summary>
    ''' The hint text names an "All Domains" choice as the alternative to choosing one domain, so it
    ''' must stay in line with the options the form offers.
    ''' </summary>
    Private Const ReportScopeHint As String = "You can either generate the report across domains by selecting All Domains or for a specific domain"

    ''' <summary>
    ''' Step and index fields are Short rather than Integer. Comparing them with Integer values
    ''' widens them, and assigning an Integer value outside about ±32,767 to them raises an
    ''' OverflowException.
    ''' </summary>
    Private InitialStep As Short
    Private CurrentStep As Short
    Private IsBusy As Boolean
    Private IsInitialized As Boolean
    Private ProfileIndex As Short
    Private AccountIndex As Short
    Private SelectedTabIndex As Short
    Private ReportTypeIndex As Short
    Private ScanModeIndex As Short
    Private DomainIndex As Short
    Private ColumnIndex As Short

    ''' <summary>
    ''' These Boolean flags all start as False until the form's code sets them.
    ''' </summary>
    Private IsLoaded As Boolean
    Private IsSharesMode As Boolean
    Private AllowEdits As Boolean
    Private IsLoading As Boolean

    Private Const SharesKey As String = "shares"
    Private Const DomainControllerKey As String = "dc"
    ''' <summary>
    ''' Declared as Short so it can be assigned to the Short index fields without a conversion.
    ''' </summary>
    Private Const DefaultSelectionIndex As Short = 1

    ''' <summary>
    ''' User-facing guidance text for the server selection step, kept as a constant so it is defined
    ''' in one place.
    ''' </summary>
    Private Const ServerSelectionHint As String = "Select one or more server(s) to enumerate the shared folders and a server to view all the user/group accounts available."

    ''' <summary>
    ''' This is a Visual Basic Collection, which is indexed from 1 and accepts optional string keys.
    ''' Adding a key that is already present throws an ArgumentException.
    ''' </summary>
    Private FolderSelections As Collection
    Private LastReportKey As String
    Private CurrentSelection As AppConstants.PermissionObjectType
    Private IsProcessing As Boolean
    Private ImportFilePath As String
    ''' <summary>
    ''' WithEvents lets handlers react to the progress dialog controller's events. The field is
    ''' Friend, so other types in the assembly can reach it.
    ''' </summary>
    Friend WithEvents ProcessingDialogField As ProgressDialogController

    Private AccountName As String
    Private DescriptionText As String
    Private ShareName As String
    Private IsRunning As Boolean
    Private IsCancelled As Boolean

    ''' <summary>
    ''' Holds one report selection object; it stays Nothing until it is assigned.
    ''' </summary>
    Private SelectedReport As ARKWE.BuiltinReportSelectionInfo

    Private SearchCriteria As ARKWECommon.SearchInfo

    Private IsValid As Boolean

    ''' <summary>
    ''' Long guidance text for the folder step. It refers to the Add From, Import and Edit Folder
    ''' Options actions, so it must change along with the captions of those buttons.
    ''' </summary>
    Private Const FolderPathHint As String = "Enter the full path of a Share or Shared Folder. Click Add From to load the list of shares, Import to import a list of UNC folder paths from a text file. Select a folder in the list below and Click Edit Folder Options to modify the default properties for scanning each folder."

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, while assigning through the indexer replaces the
    ''' value. String keys are compared case-sensitively unless a comparer is passed to the
    ''' constructor.
    ''' </summary>
    Private ProfileMap As Dictionary(Of String, String)
    Private AccountMap As Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by Integer, so lookups need the same numeric key. Reading a key that is absent through
    ''' the indexer throws KeyNotFoundException.
    ''' </summary>
    Private ServerNameMap As Dictionary(Of Integer, String)

#End Region

    ''' <summary>
    ''' WithEvents lets the form handle status events raised by this updater.
    ''' </summary>
    Friend WithEvents StatusUpdater As Pelvera.Windows.Application.UI.ProcessStatusUpdater
    ''' <summary>
    ''' An Integer counter, so it can count higher than the Short step and index fields.
    ''' </summary>
    Private PendingLoadCount As Integer
    ''' <summary>
    ''' Kept separate from IsCancelled; the two flags have no link between them in this file.
    ''' </summary>
    Private _cancelRequested As Boolean

End Class
End Namespace
