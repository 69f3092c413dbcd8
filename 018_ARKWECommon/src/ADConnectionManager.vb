' Holds shared state for Active Directory domain enumeration and connection profiles, and starts
' status-tracked operations through one shared updater. Each Show method copies its arguments into
' Shared properties and then calls StartProcess with an operation id such as "enumerate",
' "AllDomains" or "BIND", so the properties must be set before that call. GetDomainsAD can clear
' the cached domain and server tables, refreshes the domain list, then reads domains from the file
' database (BackEndDatabase 0) or SQL Server (1) into TreeView nodes. LoadADDomainList_temp walks
' the WinNT: provider and appends each domain name to the domain table. All state is Shared, so
' each call replaces the inputs left by the previous one.
Imports System.IO
Imports ARKWECommon.mGlob
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms
Imports Pelvera.Windows.Application.UI


Partial Public Class ADConnectionManager

    Private Shared mIsCancelled As Boolean
    ''' <summary>
    ''' Passed as the module argument of WriteToLog in the Catch blocks, so log entries from these
    ''' methods can be traced here; GetDomainsAD's error path logs under a different module string.
    ''' </summary>
    Public Const MODULE_NAME As String = "ARKWE-Main-ADConnectionManager"
    Public Shared blnDomainAddedInCmgr As Boolean = True
    Public Shared blnEmptyClose As Boolean = False
    ''' <summary>
    ''' The one updater that every Show method starts; WithEvents lets its events be bound with
    ''' Handles clauses.
    ''' </summary>
    Public Shared WithEvents processupdater As ProcessStatusUpdater = New ProcessStatusUpdater(False)
    ''' <summary>
    ''' The id and grid are stored in shared fields so they outlive the Show call that set them;
    ''' ShowStatus replaces only the grid, leaving the previous id in place.
    ''' </summary>
    Private Shared mCommonEventid As String = String.Empty
    Private Shared mCommonGrid As DataGridView
    ''' <summary>
    ''' Credentials shared by every enumeration and bind call; each Show call that takes credentials
    ''' overwrites both.
    ''' </summary>
    Private Shared mUserName As String = String.Empty
    Private Shared mPassword As String = String.Empty
    ''' <summary>
    ''' Separate from mIsLocalBinding, and the Show methods set only this one through LocalBinding,
    ''' so the two flags can disagree.
    ''' </summary>
    Private Shared mLocalBinding As Boolean = False
    Private Shared mATree As TreeView
    ' Kept as Object (AWPFTree keeps the WPF type) so that the class loads where WPF is absent.
    Private Shared mAWPFTree As Object
    Private Shared mANodeDomain As TreeNode
    Private Shared mAWPFNodeDomain As String
    Private Shared mReferenceCombo As ComboBox
    Private Shared mANodeDomainName As String
    Private Shared mABWithSelectedPicture As Boolean
    Private Shared mAStr_SelPict As String
    Private Shared mAStr_DomainName As String
    Private Shared mABWithRoot As Boolean
    Private Shared mBuiltDomainName As String = String.Empty
    Private Shared mAuxiliaryName As String = String.Empty
    ''' <summary>
    ''' Holds the same dictionary object the caller passed to ShowStatusForAllDomains, so entries
    ''' added through DomainMachines show up in the caller's variable; Nothing until that call.
    ''' </summary>
    Private Shared mDomainMachines As Dictionary(Of String, String)
    Private Shared mBuiltServerName As String = String.Empty
    ''' <summary>
    ''' Created at class load, so DomainTree returns a usable TreeView unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Private Shared mDomainTree As TreeView = New TreeView()
    Private Shared mOnlyDomains As Boolean = False
    Private Shared mDomainWithRoot As Boolean = False
    Private Shared mDomainSelPict As String = String.Empty
    Private Shared mDomainForced As Boolean = False
    ''' <summary>
    ''' Forest and non-forest profile tables are kept apart; both connection tables share the name
    ''' "Profile Details" and both temp tables "ProfileTable", and each property setter swaps in a
    ''' whole new table.
    ''' </summary>
    Private Shared mForestConnectionTable As DataTable = New DataTable("Profile Details")
    Private Shared mConnectionTable As DataTable = New DataTable("Profile Details")
    Private Shared mTempProfileTable As DataTable = New DataTable("ProfileTable")
    Private Shared mForestTempProfileTable As DataTable = New DataTable("ProfileTable")
    ''' <summary>
    ''' Chooses the storage branch everywhere in this class: 0 opens the file database found through
    ''' CurrentPath("ARKMain.lst"), 1 opens the SQL Server database from GetSQLDBName; any other
    ''' value opens nothing, so GetDomainsAD returns False.
    ''' </summary>
    Private Shared mBackEndDatabase As Integer = 0
    Private Shared mSQLServerName As String = String.Empty
    Private Shared mSQLServerUserName As String = String.Empty
    Private Shared mCurrentAuthMode As Integer = 0
    Private Shared mSQLServerUserPassword As String = String.Empty
    Private Shared mForestEnumUserName As String = String.Empty
    Private Shared mForestEnumPassword As String = String.Empty
    Private Shared mServerEnumUserName As String = String.Empty
    Private Shared mServerEnumPassword As String = String.Empty
    Private Shared mIsLocalBinding As Boolean = False
    Private Shared mIsServer As Boolean = False
    Private Shared _BackEndDatabaseBackUp As Integer
    Private Shared _SQLDatabaseCreation As mGlob.SQLDatabaseCreation

    ''' <summary>
    ''' Win32 call that cancels a network connection by resource or local device name; fForce
    ''' cancels even with open files, and a return of zero means success.
    ''' </summary>
    Private Declare Auto Function WNetCancelConnection2 Lib "mpr.dll" (ByVal lpName As String, ByVal dwFlags As Integer, ByVal fForce As Boolean) As Integer

    Public Shared Property IsLocalBinding() As Boolean
        Get
            Return mIsLocalBinding
        End Get
        Set(value As Boolean)
            mIsLocalBinding = value
        End Set
    End Property

    Public Shared Property ServerEnumUserName() As String
        Get
            Return mServerEnumUserName
        End Get
        Set(value As String)
            mServerEnumUserName = value
        End Set
    End Property

    Public Shared Property ServerEnumPassword() As String
        Get
            Return mServerEnumPassword
        End Get
        Set(value As String)
            mServerEnumPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes mGlob.iEnumerationMode directly instead of a field of this class, so code
    ''' using the module global sees the same value.
    ''' </summary>
    Public Shared Property EnumerationMode() As Integer
        Get
            Return mGlob.iEnumerationMode
        End Get
        Set(value As Integer)
            mGlob.iEnumerationMode = value
        End Set
    End Property

    Public Shared Property ForestEnumUserName() As String
        Get
            Return mForestEnumUserName
        End Get
        Set(value As String)
            mForestEnumUserName = value
        End Set
    End Property

    Public Shared Property ForestEnumPassword() As String
        Get
            Return mForestEnumPassword
        End Get
        Set(value As String)
            mForestEnumPassword = value
        End Set
    End Property

    Public Shared Property BackEndDatabase() As Integer
        Get
            Return mBackEndDatabase
        End Get
        Set(value As Integer)
            mBackEndDatabase = value
        End Set
    End Property

    ''' <summary>
    ''' Independent storage; setting BackEndDatabase does not change it, so any copy between the two
    ''' has to be made explicitly.
    ''' </summary>
    Public Shared Property BackEndDatabaseBackUp() As Integer
        Get
            Return _BackEndDatabaseBackUp
        End Get
        Set(value As Integer)
            _BackEndDatabaseBackUp = value
        End Set
    End Property

    Public Shared Property SQLServerName() As String
        Get
            Return mSQLServerName
        End Get
        Set(value As String)
            mSQLServerName = value
        End Set
    End Property

    Public Shared Property SQLServerUserPassword() As String
        Get
            Return mSQLServerUserPassword
        End Get
        Set(value As String)
            mSQLServerUserPassword = value
        End Set
    End Property

    Public Shared Property SQLServerUserName() As String
        Get
            Return mSQLServerUserName
        End Get
        Set(value As String)
            mSQLServerUserName = value
        End Set
    End Property

    Public Shared Property CurrentAuthMode() As Integer
        Get
            Return mCurrentAuthMode
        End Get
        Set(value As Integer)
            mCurrentAuthMode = value
        End Set
    End Property

    Public Shared Property ForestConnectionTable() As DataTable
        Get
            Return mForestConnectionTable
        End Get
        Set(value As DataTable)
            mForestConnectionTable = value
        End Set
    End Property

    Public Shared Property ForestTempProfileTable() As DataTable
        Get
            Return mForestTempProfileTable
        End Get
        Set(value As DataTable)
            mForestTempProfileTable = value
        End Set
    End Property

    Public Shared Property ConnectionTable() As DataTable
        Get
            Return mConnectionTable
        End Get
        Set(value As DataTable)
            mConnectionTable = value
        End Set
    End Property

    Public Shared Property TempProfileTable() As DataTable
        Get
            Return mTempProfileTable
        End Get
        Set(value As DataTable)
            mTempProfileTable = value
        End Set
    End Property

    Public Shared Property DomainForced() As Boolean
        Get
            Return mDomainForced
        End Get
        Set(value As Boolean)
            mDomainForced = value
        End Set
    End Property

    Public Shared Property DomainWithRoot() As Boolean
        Get
            Return mDomainWithRoot
        End Get
        Set(value As Boolean)
            mDomainWithRoot = value
        End Set
    End Property

    Public Shared Property DomainSelPict() As String
        Get
            Return mDomainSelPict
        End Get
        Set(value As String)
            mDomainSelPict = value
        End Set
    End Property

    Public Shared Property OnlyDomains() As Boolean
        Get
            Return mOnlyDomains
        End Get
        Set(value As Boolean)
            mOnlyDomains = value
        End Set
    End Property

    Public Shared Property DomainTree() As TreeView
        Get
            Return mDomainTree
        End Get
        Set(value As TreeView)
            mDomainTree = value
        End Set
    End Property

    Public Shared Property BuiltServerName() As String
        Get
            Return mBuiltServerName
        End Get
        Set(value As String)
            mBuiltServerName = value
        End Set
    End Property

    Public Shared Property isCancelled() As Boolean
        Get
            Return mIsCancelled
        End Get
        Set(value As Boolean)
            mIsCancelled = value
        End Set
    End Property

    Public Shared Property DomainMachines() As Dictionary(Of String, String)
        Get
            Return mDomainMachines
        End Get
        Set(value As Dictionary(Of String, String))
            mDomainMachines = value
        End Set
    End Property

    Public Shared Property BuiltDomainName() As String
        Get
            Return mBuiltDomainName
        End Get
        Set(value As String)
            mBuiltDomainName = value
        End Set
    End Property

    Public Shared Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(value As String)
            mUserName = value
        End Set
    End Property

    Public Shared Property Password() As String
        Get
            Return mPassword
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Shared Property LocalBinding() As Boolean
        Get
            Return mLocalBinding
        End Get
        Set(value As Boolean)
            mLocalBinding = value
        End Set
    End Property

    Public Shared Property ATree() As TreeView
        Get
            Return mATree
        End Get
        Set(value As TreeView)
            mATree = value
        End Set
    End Property

    ''' <summary>
    ''' The getter converts the Object field back to the WPF type on return; since the setter only
    ''' accepts a WPF TreeView or Nothing, that conversion holds for anything stored through this
    ''' property.
    ''' </summary>
    Public Shared Property AWPFTree() As System.Windows.Controls.TreeView
        Get
            Return mAWPFTree
        End Get
        Set(value As System.Windows.Controls.TreeView)
            mAWPFTree = value
        End Set
    End Property

    Public Shared Property ReferenceCombo() As ComboBox
        Get
            Return mReferenceCombo
        End Get
        Set(value As ComboBox)
            mReferenceCombo = value
        End Set
    End Property

    Public Shared Property ANodeDomainName() As String
        Get
            Return mANodeDomainName
        End Get
        Set(value As String)
            mANodeDomainName = value
        End Set
    End Property

    Public Shared Property ANodeDomain() As TreeNode
        Get
            Return mANodeDomain
        End Get
        Set(value As TreeNode)
            mANodeDomain = value
        End Set
    End Property

    Public Shared Property AWPFNodeDomain() As String
        Get
            Return mAWPFNodeDomain
        End Get
        Set(value As String)
            mAWPFNodeDomain = value
        End Set
    End Property

    Public Shared Property ABWithSelectedPicture() As Boolean
        Get
            Return mABWithSelectedPicture
        End Get
        Set(value As Boolean)
            mABWithSelectedPicture = value
        End Set
    End Property

    Public Shared Property AStr_SelPict() As String
        Get
            Return mAStr_SelPict
        End Get
        Set(value As String)
            mAStr_SelPict = value
        End Set
    End Property

    Public Shared Property AStr_DomainName() As String
        Get
            Return mAStr_DomainName
        End Get
        Set(value As String)
            mAStr_DomainName = value
        End Set
    End Property

    Public Shared Property ABWithRoot() As Boolean
        Get
            Return mABWithRoot
        End Get
        Set(value As Boolean)
            mABWithRoot = value
        End Set
    End Property

    Public Shared Property CommonGrid() As DataGridView
        Get
            Return mCommonGrid
        End Get
        Set(value As DataGridView)
            mCommonGrid = value
        End Set
    End Property

    Public Shared Property CommonEventid() As String
        Get
            Return mCommonEventid
        End Get
        Set(value As String)
            mCommonEventid = value
        End Set
    End Property

    Public Shared Property IsServer() As Boolean
        Get
            Return mIsServer
        End Get
        Set(value As Boolean)
            mIsServer = value
        End Set
    End Property

    Public Shared Property SQLDatabaseCreation() As mGlob.SQLDatabaseCreation
        Get
            Return _SQLDatabaseCreation
        End Get
        Set(value As mGlob.SQLDatabaseCreation)
            _SQLDatabaseCreation = value
        End Set
    End Property

    ''' <summary>
    ''' Records the event id and grid, then starts the operation whose id is the same string; any
    ''' exception is logged and swallowed, so the caller gets no signal of failure.
    ''' </summary>
    Public Shared Sub ShowProcessStatus(id As String, ByRef dgGrid As DataGridView)
        Try
            CommonEventid = id
            CommonGrid = dgGrid
            processupdater.StartProcess(Nothing, id, Nothing)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowProcessStatus")
        End Try
    End Sub

    ''' <summary>
    ''' CreateCells builds the cells from the grid's column templates and fills them from values in
    ''' column order; if that or the Add fails, the error is logged and the grid is left without the
    ''' row.
    ''' </summary>
    Public Shared Sub AddRow(ContentGrid As DataGridView, values As Object())
        Try
            Dim row As DataGridViewRow = New DataGridViewRow()

            row.CreateCells(ContentGrid, values)
            ContentGrid.Rows.Add(row)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddRow")
        End Try
    End Sub

    ''' <summary>
    ''' Always starts the fixed "LoadExistingConnections" operation; only CommonGrid is replaced, so
    ''' CommonEventid keeps whatever an earlier call stored.
    ''' </summary>
    Public Shared Sub ShowStatus(ByRef dgGrid As DataGridView)
        Try
            CommonGrid = dgGrid
            processupdater.StartProcess(Nothing, "LoadExistingConnections", Nothing)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatus")
        End Try
    End Sub


    ''' <summary>
    ''' WinForms variant: stores the tree, domain node and picture settings, then starts
    ''' "enumerateex"; the id argument goes only into CommonEventid, not into StartProcess.
    ''' </summary>
    Public Shared Sub ShowStatusEnumeration1(id As String, stUserName As String, stPassword As String, blLocalBinding As Boolean, ByRef trATree As TreeView, ByRef tnANodeDomain As TreeNode,
                                                         ByRef blABWithSelectedPicture As Boolean, ByRef stAStr_SelPict As String, Optional ByRef stAStr_DomainName As String = "",
                                                         Optional ByRef blABWithRoot As Boolean = True, Optional ByRef blnIsServer As Boolean = False)
        Try
            CommonEventid = id
            UserName = stUserName
            Password = stPassword
            LocalBinding = blLocalBinding
            ATree = trATree '---- treeview
            ANodeDomain = tnANodeDomain
            ABWithSelectedPicture = blABWithSelectedPicture
            AStr_SelPict = stAStr_SelPict
            AStr_DomainName = stAStr_DomainName
            ABWithRoot = blABWithRoot
            ' IsServer must be set before StartProcess, because it is the only input that tells a
            ' domain enumeration from a server one.
            IsServer = blnIsServer ' To differentiate vssdomain and servers
            processupdater.StartProcess(Nothing, "enumerateex", Nothing)
            ' Copies IsServer back into the caller's ByRef flag after StartProcess returns, so any
            ' change made to IsServer by then reaches the caller.
            blnIsServer = IsServer
        Catch ex As Exception
            ' Logs under the name "ShowStatusEnumeration", the same as the WPF variant, so the two
            ' cannot be told apart in the log.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusEnumeration")
        End Try

    End Sub


    ''' <summary>
    ''' WPF variant of the call above: the tree goes into AWPFTree and the domain is passed as a
    ''' name string, not a TreeNode, and the operation id is "enumerate"; IsServer is written back
    ''' to the caller the same way.
    ''' </summary>
    Public Shared Sub ShowStatusEnumeration(id As String, stUserName As String, stPassword As String, blLocalBinding As Boolean, ByRef trATree As System.Windows.Controls.TreeView, ByRef tnANodeDomain As String,
                                                         ByRef blABWithSelectedPicture As Boolean, ByRef stAStr_SelPict As String, Optional ByRef stAStr_DomainName As String = "",
                                                         Optional ByRef blABWithRoot As Boolean = True, Optional ByRef blnIsServer As Boolean = False)
        Try
            CommonEventid = id
            UserName = stUserName
            Password = stPassword
            LocalBinding = blLocalBinding
            AWPFTree = trATree '---- treeview
            AWPFNodeDomain = tnANodeDomain
            ABWithSelectedPicture = blABWithSelectedPicture
            AStr_SelPict = stAStr_SelPict
            AStr_DomainName = stAStr_DomainName
            ABWithRoot = blABWithRoot
            IsServer = blnIsServer ' To differentiate vssdomain and servers
            processupdater.StartProcess(Nothing, "enumerate", Nothing)
            blnIsServer = IsServer
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusEnumeration")
        End Try
    End Sub

    ''' <summary>
    ''' ComboBox variant: stores the combo and the domain name, then starts "enumerateCombo";
    ''' IsServer is not touched, so it keeps the value from the last tree enumeration.
    ''' </summary>
    Public Shared Sub ShowStatusEnumerationCombo(strDCName As String, id As String, stUserName As String, stPassword As String, blLocalBinding As Boolean, ByRef cboRefenceCombo As ComboBox, ByRef strANodeDomain As String,
                                                         ByRef blABWithSelectedPicture As Boolean, ByRef stAStr_SelPict As String, Optional ByRef stAStr_DomainName As String = "",
                                                         Optional ByRef blABWithRoot As Boolean = True)
        Try
            CommonEventid = id
            UserName = stUserName
            Password = stPassword
            LocalBinding = blLocalBinding
            ReferenceCombo = cboRefenceCombo
            ANodeDomainName = strANodeDomain
            ABWithSelectedPicture = blABWithSelectedPicture
            AStr_SelPict = stAStr_SelPict
            AStr_DomainName = stAStr_DomainName
            ABWithRoot = blABWithRoot

            processupdater.StartProcess(Nothing, "enumerateCombo", Nothing)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusEnumerationCombo")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the domain name and the caller's dictionary before starting "AllDomains"; because the
    ''' dictionary is passed by reference, it is the same object the caller holds.
    ''' </summary>
    Public Shared Sub ShowStatusForAllDomains(strDomainName As String, ByRef dctMachines As Dictionary(Of String, String))
        Try
            BuiltDomainName = strDomainName
            DomainMachines = dctMachines
            processupdater.StartProcess(Nothing, "AllDomains", Nothing)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusForAllDomains")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the domain and credentials, then starts "BIND"; these overwrite the credentials any
    ''' earlier enumeration stored.
    ''' </summary>
    Public Shared Sub ShowBinding(strDomainName As String, strUserName As String, strPassword As String)
        Try
            BuiltDomainName = strDomainName
            UserName = strUserName
            Password = strPassword
            processupdater.StartProcess(Nothing, "BIND", Nothing)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowBinding")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the database cannot be opened or any error is logged; if the domain
    ''' recordset cannot be opened, no nodes are added but the result stays True.
    ''' </summary>
    Public Shared Function GetDomainsAD(ByRef ATree As TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        ' Every runtime error, including .NET exceptions from tree indexing, jumps to ErrProc,
        ' which logs and returns False after closing the handles.
        On Error GoTo ErrProc
        Dim cnADO As Object = Nothing
        Dim rsADO As Object = Nothing
        Dim nodDomain As New TreeNode
        Dim blnDB As Boolean = False
        Dim blnRS As Boolean = False
        Dim strDBType As String = String.Empty
        ' Set to True up front and changed to False when the database could not be opened or
        ' an error was logged.
        GetDomainsAD = True
        '---- delete DBs if selected
        If ABForced Then
            ' The SQL table names are the GetSQLTablesName prefix plus "MainDB" plus the table:
            ' with a prefix P, the domain table is [PMainDBtblADDomains].
            If BackEndDatabase = 0 Then
                Call Zap("tblADDomains", CurrentPath("ARKMain.lst", True), "")
                Call Zap("tblADServers", CurrentPath("ARKMain.lst", True), "")
            ElseIf BackEndDatabase = 1 Then
                Call ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                Call ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "")
            End If

        End If
        ' strDBType is filled only for SQL Server and is used only in the SQL select below, so the
        ' file database reads plain tblADDomains.
        If BackEndDatabase = 1 Then
            strDBType = "MainDB"
        End If

        ' TreeLastRefreshed is stamped only when the picture key is "greencomputer"; other picture
        ' keys leave the last refresh time as it was.
        If AStr_SelPict = "greencomputer" Then
            TreeLastRefreshed = Now
        End If

        ' Runs after the forced clear and before the select, so the rows read below include
        ' whatever LoadADDomainList stores.
        Call LoadADDomainList()

        '---- get domains
        If BackEndDatabase = 0 Then
            ' The ADODB objects are created late bound for the file database; on SQL Server both
            ' stay Nothing here and are handed to the Ex helpers.
            cnADO = CreateObject("ADODB.Connection")
            rsADO = CreateObject("ADODB.Recordset")
            blnDB = OpenConnection(cnADO, CurrentPath("ARKMain.lst", True))
        ElseIf BackEndDatabase = 1 Then
            blnDB = OpenDBConnectionEx(cnADO, GetSQLDBName())
        End If
        GetDomainsAD = blnDB
        If blnDB Then
            If BackEndDatabase = 0 Then
                ' DISTINCT drops repeated rows, and a forward-only read-only client cursor is
                ' enough since each row is read once.
                blnRS = OpenRecordSet(rsADO, "Select distinct * from tblADDomains", cnADO, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = 1 Then
                blnRS = OpenRecordsetEx(cnADO, rsADO, "Select distinct * from [" & GetSQLTablesName() & strDBType & "tblADDomains]")
            End If
            If blnRS Then
                Do While Not rsADO.EOF
                    '---- set node
                    Dim strKey As String = CStr(rsADO.Fields("DomainName").Value)
                    ' Example: domain "CORP" on frmChooseComputers with ABOnlyDomains False gives
                    ' key "DCORP"; in every other case the key is just "CORP".
                    If Not ABOnlyDomains AndAlso ATree.FindForm.Name = "frmChooseComputers" Then strKey = "D" & strKey
                    ' With a root, Nodes(0) must exist; on an empty tree the index throws, ErrProc
                    ' catches it and the function returns False.
                    If ABWithRoot Then
                        ' The node key is the domain name (with the "D" prefix on the chooser
                        ' form), so a name already in the tree is reused, not added a second time.
                        If Not ATree.Nodes(0).Nodes.ContainsKey(strKey) Then
                            ' The new node's key is the bare domain name and AStr_SelPict is used
                            ' for both its image and selected image; the key is replaced further
                            ' down when the prefixed form is needed.
                            nodDomain = ATree.Nodes(0).Nodes.Add(rsADO.Fields("DomainName").Value, rsADO.Fields("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            nodDomain = ATree.Nodes(0).Nodes(strKey)
                        End If
                    Else
                        If Not ATree.Nodes.ContainsKey(strKey) Then
                            nodDomain = ATree.Nodes.Add(rsADO.Fields("DomainName").Value, rsADO.Fields("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            nodDomain = ATree.Nodes(strKey)
                        End If
                    End If

                    '---- add sub items
                    If Not ABOnlyDomains Then
                        ' One "Searching computers..." child with the "torch" image is added per
                        ' domain; the key check stops repeat runs from stacking placeholders.
                        If Not nodDomain.Nodes.ContainsKey("Searching computers...") Then
                            nodDomain.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If
                        ' Renaming the node to "D" plus its text makes its key match strKey, so
                        ' for "CORP" the next run finds "DCORP" and reuses the node instead of
                        ' adding one.
                        If ATree.FindForm.Name = "frmChooseComputers" Then
                            nodDomain.Name = "D" & nodDomain.Text
                        End If
                    Else
                        ' When only domains are listed, the key is set back to the bare text,
                        ' matching the unprefixed strKey used above.
                        nodDomain.Name = nodDomain.Text
                    End If

                    rsADO.MoveNext()
                Loop
            End If
        End If

'---- close DB
ExitProc:
        ' Reached both after the normal read and through Resume from ErrProc, so handles are
        ' closed on every path with the helper that matches the backend.
        If BackEndDatabase = 0 Then
            Call CloseRecordset(rsADO, True)
        Else
            Call CloseRecordsetEx(rsADO)
        End If
        If BackEndDatabase = 0 Then
            Call CloseConnection(cnADO)
        Else
            Call CloseDBConnectionEx(cnADO)
        End If
        Exit Function

'---- handle errors
ErrProc:
        ' Logs under "ARKWE-mGlob" rather than MODULE_NAME.
        Call WriteToLog(Err.Number, Err.Description, "ARKWE-mGlob", "GetDomainsAD")
        GetDomainsAD = False
        ' Resume clears the error state and jumps to ExitProc, so the handles are closed even
        ' after a failure.
        Resume ExitProc
    End Function


    ''' <summary>
    ''' Appends one row to the domain table for each named domain under the WinNT: provider, using
    ''' the backend chosen by BackEndDatabase; errors are logged, and the handles are closed in the
    ''' Catch.
    ''' </summary>
    Public Shared Sub LoadADDomainList_temp()
        ' Created before the Try so the Finally block can always dispose it.
        Dim cnt As New DirectoryServices.DirectoryEntry
        Dim cnnADO As Object = Nothing
        Dim rsConfig As Object = Nothing
        Dim blnDBOpen As Boolean = False
        Dim blnRecordset As Boolean = False
        Try
            If BackEndDatabase = 0 Then
                cnnADO = CreateObject("ADODB.Connection")
                rsConfig = CreateObject("ADODB.Recordset")
                blnDBOpen = OpenConnection(cnnADO, CurrentPath("ARKMain.lst", True))
            ElseIf BackEndDatabase = 1 Then
                blnDBOpen = OpenDBConnectionEx(cnnADO, GetSQLDBName())
            End If
            If blnDBOpen Then
                If BackEndDatabase = 0 Then
                    ' The 1=2 filter returns no rows but gives an updatable recordset with the
                    ' table's columns, and the optimistic lock is what lets AddNew and Update
                    ' write.
                    blnRecordset = OpenRecordSet(rsConfig, "select * from [tblADDomains] where 1=2",
                                                 cnnADO, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    blnRecordset = OpenRecordsetEx(cnnADO, rsConfig, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnRecordset Then
                    ' Binding the entry to "WinNT:" makes its Children the top-level containers
                    ' the provider lists; only those whose schema class is "Domain" are stored.
                    cnt.Path = "WinNT:"
                    For Each objDomains As DirectoryServices.DirectoryEntry In cnt.Children
                        If objDomains.SchemaClassName = "Domain" Then
                            If Not String.IsNullOrEmpty(objDomains.Name) Then
                                ' Rows are appended without checking for existing names, so
                                ' repeated runs can store a name twice; GetDomainsAD's SELECT
                                ' DISTINCT and its node key checks collapse those repeats.
                                rsConfig.Addnew()
                                rsConfig("DomainName") = objDomains.Name
                                rsConfig.Update()
                            End If
                        End If
                        ' Each child entry is disposed once it has been read, whether or not it
                        ' was stored.
                        objDomains.Dispose()
                    Next
                End If
                ' The recordset is closed only inside the opened-connection branch, while the
                ' connection close below runs whatever the open result.
                If BackEndDatabase = 0 Then
                    Call CloseRecordset(rsConfig, True)
                Else
                    Call CloseRecordsetEx(rsConfig)
                End If
            End If
            If BackEndDatabase = 0 Then
                Call CloseConnection(cnnADO)
            Else
                Call CloseDBConnectionEx(cnnADO)
            End If

        Catch ex As Exception
            ' The Catch closes both the recordset and the connection with the helpers for the
            ' current backend, even when the failure came before either was opened.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadADDomainList_temp")
            If BackEndDatabase = 0 Then
                Call CloseRecordset(rsConfig, True)
                Call CloseConnection(cnnADO)
            Else
                Call CloseRecordsetEx(rsConfig)
                Call CloseDBConnectionEx(cnnADO)
            End If
        Finally
            ' The directory entry is disposed on every path, and the COM handles are then set to
            ' Nothing.
            cnt.Dispose()
            If Not cnnADO Is Nothing Then
                cnnADO = Nothing
            End If
            If Not rsConfig Is Nothing Then
                rsConfig = Nothing
            End If
        End Try
    End Sub

End Class
