' Fills a Windows Forms or WPF tree view with domains and with the computers under a chosen
' domain, and holds constants, Win32 declarations and module-wide state shared across the program.
' Each fill routine branches on ADConnectionManager.EnumerationMode: mode 0 calls the local
' GetDomains or GetComputersInDomain helpers, and mode 1 goes through ADConnectionManager's
' binding and status-enumeration calls. In mode 1, GetBindingOptions decides the path. Either
' credentials are fetched and enumeration runs, or the domain's cached rows in tblADServers are
' deleted before nodes are added. While a fill runs, Processing is True and the wait cursor is
' shown; afterwards the flag is cleared and window redraw is unlocked.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports System.Windows.Controls

Namespace ReportSelection
    Partial Module DomainTreeBuilder


#Region "COMMON DECLARATIONS"

        Private Const ArkweMainGlobKey As String = "ARKWE-Main-mGlob"

        Public Const adExecuteNoRecords As Short = 128

        Public Const ABM_GETTASKBARPOS As Short = 5
        Public Const MAX_PATH As Short = 260

        Public Const EVAL_RECORD_COUNT As Long = 10

        Public Const TV_FIRST As Short = &H1100S
        Public Const TVM_GETTOOLTIPS As Integer = TV_FIRST + 25
        Public Const GWL_STYLE As Short = (-16)
        Public Const WS_DISABLED As Integer = &H8000000

        Public Const SHARES_ENUMERATION_TABNAME As String = "Reports-Enumeration-Shares"
        Public Const USERGROUP_ENUMERATION_TABNAME As String = "Reports-Enumeration-UserGroups"

        Public Const ALL_SUBFOLDERS As String = "All"
        Public Const NOT_APPLICABLE As String = "Not Applicable"

        Public Const BIF_RETURNONLYFSDIRS As Short = 1

        Public Const SEPERATOR As String = "*$^&@"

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
        ''' Holds the same text as DATABASE_DETAILS, so code comparing against either constant
        ''' matches the same value.
        ''' </summary>
        Public Const SCHEDULES As String = "Database Details"
        Public Const ENTERPRISE_PROFILE_DB_NAME As String = "SavedProfiles.dat"
        Public Const ENTERPRISE_PROFILE_HOSTS_DB_NAME As String = "Hosts.lst"

        Public Const ENTERPRISE_USER_PROFILE_DATABASE As String = "SavedUserProfile.dat"
        Public Const ENTERPRISE_USER_PROFILE_HOSTS_DB_NAME As String = "UserprofileHost.lst"

        Public Const POWER_SEARCH As String = "Power Search"
        Public Const POWER_SEARCH_DB As String = "PowerSearch.dat"

        ''' <summary>
        ''' The bracketed form is the on-screen label for a search not yet saved, while
        ''' EXPORT_UNSAVED_SEARCH is the same text without angle brackets.
        ''' </summary>
        Public Const UNSAVED_SEARCH As String = "<New search(unsaved)>"
        Public Const EXPORT_UNSAVED_SEARCH As String = "New search(unsaved)"

        Public Const SCANPROF_COMPUTER As String = "SCPRCOMP"
        Public Const SCANPROF_USER As String = "SCPRUSER"
        Public Const SCANPROF_DOMAIN As String = "SCPRDOMAIN"
        Public Const DC_KEY As String = "DC"
        Public Const WK_KEY As String = "WKC"

        Public Const DC_TEXT As String = "Domain Controllers"
        Public Const WK_TEXT As String = "Workstations"

        Public Const SHARE_TAG As String = "#SHARE#"
        Public Const USER_TAG As String = "#USER_NAME#"

        Public Const SCANPROFILE_ROOT As String = "SCANROOT"
        Public Const SCANPROFILE_USER_ROOT As String = "SCANUSERROOT"
        Public Const ROOT_SCAN As String = "rootscan"
        Public Const EMPTY_PROFILE As String = "<No Profile found.>"

        Public Const SC_KEY As String = "Servers"
        Public Const SC_TEXT As String = "Servers"

        ''' <summary>
        ''' Declared as a variable rather than a constant, so other code can replace this default
        ''' report identifier at run time.
        ''' </summary>
        Public REPORT_ID As String = "Report255"
        Public IsFirstTimeLoad As Boolean = False
        Public gSource As String
        Public ReportName As String

        Private _cachedTextValue As String = String.Empty

        Public strmailsubject As String = String.Empty
        Public strfromaddress As String = String.Empty
        Public strmailbody As String = String.Empty
        Public strmailserver As String = String.Empty

        Public TreeLastRefreshed As Date
        Dim _inputGivenFlag As Boolean
        Dim _stopMergeFlag As Boolean
        Public GI_ActiveWindows As Short
        Dim _pendingFlag As Boolean = False
        Public Processing As Boolean
        Public glNumLicenses As Integer
        Dim _pendingText As String = String.Empty
        Dim _isSearchReportFlag As Boolean = False
        Public isReportCancelled As Boolean

        Public Event test As AppEventHandler
        Dim _domainProfileStore As String = String.Empty
        ''' <summary>
        ''' The type suffixes mark parameters and the return value as Integer (%) or String ($), and
        ''' the alias binds to the ANSI entry point of shell32.
        ''' </summary>
        Public Declare Function ShellExecute% Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd%, ByVal lpOperation$, ByVal lpFile$, ByVal lpParameters$, ByVal lpDirectory$, ByVal nShowCmd%)
        ''' <summary>
        ''' Used with an ABM_ message code such as ABM_GETTASKBARPOS, and the taskbar data is
        ''' written back into the ByRef AppBarData structure.
        ''' </summary>
        Private Declare Function SHAppBarMessage% Lib "shell32.dll" (ByVal dwMessage%, ByRef pData As AppBarData)

#End Region

#Region "CUSTOM BROWSE FOR FOLDER"
#Region "Structures For Custom Folder Select Dialog"


        ''' <summary>
        ''' Returns an item ID list pointer as an Integer, which SHGetPathFromIDList turns into a
        ''' path in a preallocated string buffer (MAX_PATH characters) before the pointer is
        ''' released with CoTaskMemFree.
        ''' </summary>
        Public Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseFolderInfo) As Integer
        Public Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal hMem As Integer)  'Frees our allocation
        Public Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, ByVal lpBuffer As String) As Integer

#End Region

#End Region

        ''' <summary>
        ''' The fill routines lock redraw of the tree's owning form with this call and release it by
        ''' passing 0.
        ''' </summary>
        Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer

        Public Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

        ''' <summary>
        ''' Two overloads of the same ANSI entry point; VB picks one by the type of the lParam
        ''' argument, passing either a String or a Long by reference.
        ''' </summary>
        Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer
        Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Long) As Integer
        Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
        Public Declare Function EnableWindow Lib "user32" (ByVal hwnd As Integer, ByVal fEnable As Integer) As Integer
        Public Declare Function ReleaseCapture Lib "user32" () As Integer
        Public Declare Function HideCaret Lib "user32" (ByVal hwnd As Integer) As Integer
        Public Declare Function ShowCaret Lib "user32" (ByVal hwnd As Integer) As Integer

        ''' <summary>
        ''' Created when the module initializes, so CommonForm returns this form until a caller
        ''' assigns another.
        ''' </summary>
        Private _commonFormInstance As Form = New Form

        Public previousnode As TreeNode

        ''' <summary>
        ''' Auto-implemented properties with no logic of their own, holding report query, database
        ''' name and date values set elsewhere.
        ''' </summary>
        Public Property ReportViewerSQLQuery() As String
        Public Property ReportDBName() As String
        Public Property ReportDate() As String

        Public Property CommonForm() As Form
            Get
                Return _commonFormInstance
            End Get
            Set(ByVal value As Form)
                _commonFormInstance = value
            End Set
        End Property

        Public Property DomainProfileName() As String
            Get
                Return _domainProfileStore
            End Get
            Set(ByVal value As String)
                _domainProfileStore = value
            End Set
        End Property

        Public Property IsSearchReport() As Boolean
            Get
                Return _isSearchReportFlag
            End Get
            Set(ByVal value As Boolean)
                _isSearchReportFlag = value
            End Set
        End Property

        Public Property StopMerge() As Boolean
            Get
                Return _stopMergeFlag
            End Get
            Set(ByVal value As Boolean)
                _stopMergeFlag = value
            End Set
        End Property

        Public Property IsInputAlreadyGiven() As Boolean
            Get
                Return _inputGivenFlag
            End Get
            Set(ByVal value As Boolean)
                _inputGivenFlag = value
            End Set
        End Property

        ''' <summary>
        ''' Each query returns every row and column of one Access table, and no filter or ordering
        ''' is applied here.
        ''' </summary>
        Public Const ARKWE_MDB_DOMAIN_QUERY As String = "Select * from [tblDomains]"
        Public Const ARKWE_MDB_COMPUTER_QUERY As String = "Select * from [tblServers]"
        Public Const ARKWE_MDB_FILTER_QUERY As String = "Select * from [tblFilter]"
        Public Const ARKWE_MDB_CUSTOMVIEW_QUERY As String = "Select * from [tblCustomView]"

        Public Const BYDATE As String = "By Date"
        Public Const ByREPORT As String = "By reports"


#Region "Enumeration"

        'This fucntion helps us to add domains in the treeview
        Public Sub FillTreeWithDomains(ByRef ATTreeView As System.Windows.Forms.TreeView, ByRef ABOnlyDomains As Boolean, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)

            ' Stays Nothing unless AddRootTreeNode fills it in, and the expand-and-select step at
            ' the end checks for this.
            Dim lotx_RootTreeNode As TreeNode = Nothing
            Cursor.Current = Cursors.WaitCursor
            ATTreeView.Refresh()

            ' Redraw of the whole owning form is suspended while nodes are added, and the Finally
            ' block releases it with LockWindowUpdate(0).
            LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

            ' Processing is reset in the Finally block, so an exception during enumeration does
            ' not leave it set.
            Processing = True
            Try

            ' Only a forced fill removes the existing nodes first.
            If AB_Forced Then
                ATTreeView.Nodes.Clear()
            End If

            ' The shared 16-by-16 image list must be attached before nodes are given image keys
            ' such as "net" or "computers".
            ATTreeView.ImageList = frmImageList.img16by16

            If ABWithRoot Then
                ' The root takes its text from GObj_DataHandler.GStr_Resource. When the tree sits
                ' on the form named frmChooseComputers, that text is replaced with "Enterprise",
                ' and the root is then drawn bold in the highlight colour.
                If AddRootTreeNode(ATTreeView, GObj_DataHandler.GStr_Resource, lotx_RootTreeNode, "net") = True Then
                    If ATTreeView.FindForm().Name = "frmChooseComputers" Then
                        lotx_RootTreeNode.Text = "Enterprise"
                    End If
                    lotx_RootTreeNode.ForeColor = SystemColors.Highlight
                    lotx_RootTreeNode.NodeFont = New Drawing.Font(System.Windows.Forms.Control.DefaultFont, FontStyle.Bold)
                    lotx_RootTreeNode.Text &= ""
                End If
            End If

            ' Because the profile name is cleared on the line before, the check below always
            ' passes and domains are always enumerated by mode.
            DomainProfileName = String.Empty

            If String.IsNullOrEmpty(DomainProfileName) Then
                ' Mode 0 uses GetDomains and mode 1 uses ADConnectionManager.GetDomainsAD. Any
                ' other mode adds nothing beyond the root.
                If ADConnectionManager.EnumerationMode = 0 Then
                    GetDomains(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
                ElseIf ADConnectionManager.EnumerationMode = 1 Then
                    ADConnectionManager.GetDomainsAD(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
                End If
            End If

            ' The root is expanded and selected only when one was requested and actually created.
            If ABWithRoot = True Then
                If Not lotx_RootTreeNode Is Nothing Then
                    lotx_RootTreeNode.Expand()
                    ATTreeView.SelectedNode = lotx_RootTreeNode
                End If
            End If

            Finally
            Processing = False
            LockWindowUpdate(0)

            Cursor.Current = Cursors.Default
            End Try

        End Sub

        'This fucntion helps us to get computers under that domain
        Public Sub FillTreeWithComputers1(ByRef ATTreeView As System.Windows.Forms.TreeView, ByRef ANodeDomain As TreeNode, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)

            ' Set False before enumeration and read after ShowStatusEnumeration1 returns, to
            ' choose between turning the domain node into a workgroup node and adding computer
            ' nodes under it.
            Dim GB_DelDomainADServers As Boolean
            Dim Gstr_DBTablesPrefix As String
            ' Unlike FillTreeWithDomains, the image list is assigned before the refresh and the
            ' redraw lock.
            Cursor.Current = Cursors.WaitCursor

            ATTreeView.ImageList = frmImageList.img16by16
            ATTreeView.Refresh()

            LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

            Processing = True
            Try
            GB_DelDomainADServers = False

            ' Mode 0 delegates the whole job to GetComputersInDomain1, and the rest of the method
            ' covers mode 1 and any other mode.
            If ADConnectionManager.EnumerationMode = 0 Then
                GetComputersInDomain1(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            ElseIf ADConnectionManager.EnumerationMode = 1 Then
                Dim lstr_DomainName As String = String.Empty

                ' The domain name comes from the node text only when a root is used and a node was
                ' passed. For example, with ABWithRoot False the name is AStr_DomainName, even if
                ' a node was supplied.
                If ABWithRoot And ANodeDomain IsNot Nothing Then
                    lstr_DomainName = ANodeDomain.Text
                Else
                    lstr_DomainName = AStr_DomainName
                End If

                ' The prefix is added only for BackEndDatabase 1. The SQL table then reads "[" &
                ' GetSQLTablesName & "MainDB" & "tblADServers]"; otherwise the prefix is empty.
                Gstr_DBTablesPrefix = String.Empty

                If ADConnectionManager.BackEndDatabase = 1 Then
                    Gstr_DBTablesPrefix = "MainDB"
                End If

                ' When binding options exist for the domain, credentials are looked up and a live
                ' enumeration runs. Otherwise the cached servers for that domain are deleted and
                ' nodes are built from what remains.
                If ADConnectionManager.GetBindingOptions(lstr_DomainName, False, Nothing) = True Then
                    ' Both credential properties are emptied before GetBindingCredentials receives
                    ' them for this domain.
                    ADConnectionManager.ServerEnumUserName = String.Empty
                    ADConnectionManager.ServerEnumPassword = String.Empty
                    Dim lb_IsLocalBinding As Boolean = False
                    ADConnectionManager.GetBindingCredentials(lstr_DomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, lb_IsLocalBinding)
                    ' Stored on ADConnectionManager so the enumeration call below and later code
                    ' see this domain's binding type.
                    ADConnectionManager.IsLocalBinding = lb_IsLocalBinding
                    ADConnectionManager.ShowStatusEnumeration1("enumerate", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, GB_DelDomainADServers)

                    ' When enumeration reports that the domain's servers are to be dropped, the
                    ' first child node is removed and the domain node is retagged "WorkGroup" with
                    ' the green computer icon. This requires the domain node to have at least one
                    ' child.
                    If GB_DelDomainADServers Then
                        ANodeDomain.Nodes(0).Remove()

                        ANodeDomain.SelectedImageKey = "greencomputer"
                        ANodeDomain.Tag = "WorkGroup"
                        ANodeDomain.ImageKey = "greencomputer"
                    Else
                        AddNodes1(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                    End If
                Else

                    ' BackEndDatabase 0 deletes rows from tblADServers in the ARKMain.lst file
                    ' under the current path, and any other value deletes from the SQL table. In
                    ' both cases the filter is "DomainName=" followed by the quoted domain name.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        Zap("tblADServers", CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(lstr_DomainName))
                    Else
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & Gstr_DBTablesPrefix & "tblADServers]", ADConnectionManager.GetSQLDBName, "DomainName=" & Quotes(lstr_DomainName))
                    End If

                    AddNodes1(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

                    ' After AddNodes1, a domain node carrying the "domainerror" icon has its first
                    ' child relabelled as the no-servers message with error icons. This needs
                    ' AddNodes1 to have left at least one child.
                    If ANodeDomain.ImageKey = "domainerror" Then
                        ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                        ANodeDomain.ImageKey = "domainerror"
                        ANodeDomain.FirstNode.ImageKey = "computererror"
                        ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                    End If
                End If
            Else
                ' Reached only for enumeration modes other than 0 and 1, where nodes are built
                ' straight from AddNodes1 and the same empty-domain marking is applied.
                AddNodes1(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                If ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If
            Finally
            ' The Finally block re-enables the owning form, whatever happened during enumeration.
            ATTreeView.FindForm.Enabled = True

            Processing = False
            LockWindowUpdate(0)

            Cursor.Current = Cursors.Default
            End Try

        End Sub

        'This fucntion helps us to get computers under that domain
        Public Sub FillTreeWithComputers(ByRef ATTreeView As System.Windows.Controls.TreeView, ByRef ANodeDomain As TreeViewItem, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)


            ' WPF counterpart of FillTreeWithComputers1 that works on TreeViewItem nodes. It
            ' follows the same mode and binding-option branches, but it does not lock the window
            ' or set an image list, and it runs without a Try/Finally.
            Cursor.Current = Cursors.WaitCursor

            Processing = True
            Dim GB_DelDomainADServers As Boolean

            GB_DelDomainADServers = False
            If ADConnectionManager.EnumerationMode = 0 Then

                ' Mode 0 delegates to GetComputersInDomain with the WPF tree and item.
                GetComputersInDomain(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            ElseIf ADConnectionManager.EnumerationMode = 1 Then
                Dim lstr_DomainName As String = String.Empty
                Dim sPanel As StackPanel
                Dim sText As TextBlock

                If ABWithRoot And ANodeDomain IsNot Nothing Then

                    ' The item header must be a StackPanel whose second child (index 1) is a
                    ' TextBlock holding the domain name. Option Strict Off allows these implicit
                    ' casts, which fail at run time if the header is built differently.
                    sPanel = ANodeDomain.Header
                    sText = sPanel.Children(1)
                    lstr_DomainName = sText.Text
                Else
                    lstr_DomainName = AStr_DomainName
                End If

                Dim Gstr_DBTablesPrefix As String = String.Empty

                ' As in the Windows Forms version, the "MainDB" prefix applies only to the SQL
                ' back end (BackEndDatabase 1).
                If ADConnectionManager.BackEndDatabase = 1 Then
                    Gstr_DBTablesPrefix = "MainDB"
                End If

                If ADConnectionManager.GetBindingOptions(lstr_DomainName, False, Nothing) = True Then
                    ADConnectionManager.ServerEnumUserName = String.Empty
                    ADConnectionManager.ServerEnumPassword = String.Empty
                    Dim lb_IsLocalBinding As Boolean = False
                    ADConnectionManager.GetBindingCredentials(lstr_DomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, lb_IsLocalBinding)
                    ADConnectionManager.IsLocalBinding = lb_IsLocalBinding
                    ' Unlike ShowStatusEnumeration1, this call receives the domain name string
                    ' rather than the tree node.
                    ADConnectionManager.ShowStatusEnumeration("enumerate", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, lstr_DomainName, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, GB_DelDomainADServers)
                    If GB_DelDomainADServers Then

                    Else
                        ' Computer items are added only when enumeration did not flag the domain's
                        ' servers for removal; in the flagged case nothing further is done here.
                        AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                    End If
                Else
                    ' The domain's cached rows are deleted from the file or SQL table, the same as
                    ' in FillTreeWithComputers1, before AddNodes rebuilds the items.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        Zap("tblADServers", CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(lstr_DomainName))
                    Else
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & Gstr_DBTablesPrefix & "tblADServers]", ADConnectionManager.GetSQLDBName, "DomainName=" & Quotes(lstr_DomainName))
                    End If


                    AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

                End If
            Else
                ' Enumeration modes other than 0 and 1 build items directly with AddNodes.
                AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            End If


            ' Clears the busy flag and any window-update lock held by the process, matching the
            ' end state of the other fill routines.
            Processing = False
            LockWindowUpdate(0)

            Cursor.Current = Cursors.Default

        End Sub

#End Region

    End Module
End Namespace
