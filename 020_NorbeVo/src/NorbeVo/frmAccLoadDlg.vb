' Dialog that lets the user pick server or computer nodes from a tree of scan profiles and
' domains. On load it fills the tree and enables OK according to whether a node is already
' checked. OK closes the dialog with an OK result only while a node is checked. The public
' properties hold values that the caller sets and reads around showing the dialog.
Option Explicit On 

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Imports Pelvera.Windows.TreeView.Win
Imports Pelvera.Windows.Application.UI

Imports ARKWECommon.ARKWECommon
Imports ARKWECommon.mGlob
Imports ARKWECommon.WMI
Imports System.DirectoryServices
Imports ARKWECommon.ADConnectionManager

Namespace NorbeVo
Partial Public Class frmAccLoadDlg
    'Constants
    Public Const MODULE_NAME As String = "frmAccLoadDlg"
    Public Const ENUMERATION As String = "Enumeration.ark"

    ''' <summary>
    ''' Holds the value behind SelectedOption. It starts empty, so a caller that never sets the
    ''' property reads an empty string.
    ''' </summary>
    Dim mstrSelecteddOption As String = String.Empty

    Private blnIsdoubleclicked As Boolean
    Private intselectedTag As Short

    'added for user list
    Public Const SERVER_PROFILE As String = "Load Accounts from Server"
    Public Const SCAN_PROFILE_SERVERS As String = "Load Accounts from a Scan Profile (Computers)"
    Public Const SCAN_PROFILE_USERS As String = "Load Accounts from a Scan Profile (Users/Groups)"

    Public Const SHARE_TAG As String = "#SHARE#"
    Public Const USER_TAG As String = "#USER_NAME#"
    Public Const DC_KEY As String = "DC"
    Public Const WK_KEY As String = "WKC"
    Public Const DC_TEXT As String = "Domain Controllers"
    Public Const WK_TEXT As String = "Servers/Workstations"
    Public Const SCANPROFILE_ROOT As String = "SCANROOT"
    Public Const SCANPROFILE_USER_ROOT As String = "SCANUSERROOT"
    Public Const ROOT_SCAN As String = "rootscan"
    Public Const EMPTY_PROFILE As String = "<No Profile found.>"
    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(True)
    Dim blnisSearchCanceled As Boolean = False
    Private _ServerName As String = String.Empty
    ''' <summary>
    ''' This starts as a fresh node rather than Nothing, so ReferenceTreeNode returns a node until a
    ''' caller assigns something else.
    ''' </summary>
    Private _ReferenceTreeNode As New TreeNode
    Private _ISScanProfile As Boolean = False
    

#Region "Properties"

    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property

    Public Property ReferenceTreeNode() As TreeNode
        Get
            Return _ReferenceTreeNode
        End Get
        Set(ByVal value As TreeNode)
            _ReferenceTreeNode = value
        End Set
    End Property

    Public Property ISScanProfile() As Boolean
        Get
            Return _ISScanProfile
        End Get
        Set(ByVal value As Boolean)
            _ISScanProfile = value
        End Set
    End Property

    Public Property SelectedOption() As String
        Get
            Return mstrSelecteddOption
        End Get

        Set(ByVal Value As String)
            mstrSelecteddOption = Value
        End Set
    End Property
#End Region


    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        ' The dialog closes only when a node is checked. Otherwise it stays open and shows a
        ' message, so callers can rely on an OK result meaning a selection exists.
        If IsAnyServerNodeChecked() Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MessageBox.Show("Select at least one user/group account.", _
                                             "Admin Report Kit for Windows Enterprise", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub frmScanDlg_Cancel(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Cancel sets the result before closing, so the caller's ShowDialog returns Cancel and it
        ' can ignore the tree's state.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub frmScanDlg_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load
        Try
            ' The add tool button is shown only in online enumeration mode and hidden in every
            ' other mode.
            If EnumerationMode = ConnectionMode.OnlineMode Then
                tsAdd.Visible = True
            Else
                tsAdd.Visible = False
            End If
            ' The tree is cleared first, so it holds only the nodes added by the two fill calls
            ' that follow.
            tvwUserListServers.Nodes.Clear()
            FillTreeWithScanProfileComputersWithDomains(tvwUserListServers, False, False, "computers", True, True)
            ' The domain fill runs after the scan-profile fill, adding domains to the same tree.
            FillTreeWithDomainsEXWithSeperator(tvwUserListServers, False, False, "computers", False)
            ' The fills expand the Scan Profiles root in code, and no expander click follows it, so
            ' the user's first click still toggles.
            cu = False
            ' OK starts disabled unless the fills left a node checked. The OK click handler checks
            ' this again before closing.
            cmdOK.Enabled = IsAnyServerNodeChecked()
        Catch ex As Exception
            ' A failure in any step is written to the log and not rethrown, so the dialog still
            ' opens, possibly with a partly filled tree and OK left in its designer state.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmAccLoadDlg_Load")
        End Try
    End Sub

   
    Dim gblnDomContClicked As Boolean
    ''' <summary>
    ''' Set to False by the collapse handler below.
    ''' </summary>
    Dim IsExpand As Boolean

    Private Sub tvwUserListServers_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwUserListServers.AfterCollapse
        ' A collapse sets the clicked flag and clears the expanded flag.
        gblnDomContClicked = True
        IsExpand = False
    End Sub

   
End Class

End Namespace
