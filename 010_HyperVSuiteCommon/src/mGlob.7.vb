' Fills a domain's server tree from the stored server list, turns a security identifier into a
' domain\account name with a type label, writes a task-log banner, and keeps a one-row database
' settings XML file. AddNodes picks the Access or SQL back end from
' ADConnectionManager.BackEndDatabase and uses the open, query and close helpers that match that
' back end. TranslateAccountSid passes the numeric account type from its lookup to GetSidUsage to
' get a label. CheckandCreateDatabaseSettings makes sure the settings file exists before
' CreateDatabaseXMLFile reads and rewrites it. Most routines write failures to the log instead of
' raising them.
Imports System.Security.Principal

Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Xml

Partial Public Module mGlob

    'Constant used for window caption

    '' Constant Declarations

    'Constants used for sub classifications


#Region "Browse Functions"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function is used to add nodes based on the sub classification Server Types
    ''' </summary>
    ''' <param name="ATree">Mean TreeView</param>
    ''' <param name="ANodeDomain">Mean Start Node Root</param>
    ''' <param name="ABWithSelectedPicture">Mean Flag to Check the With Selection</param>
    ''' <param name="AStr_SelPict">Mean String with Picture</param>
    ''' <param name="AStr_DomainName">Mean Particular Domain Name</param>
    ''' <param name="ABWithRoot">Mean Flag to Check with Root</param>
    ''' -----------------------------------------------------------------------------
    Public Sub AddNodes(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        Dim IStr_Value As String
        Dim IInt_Value As Int16
        Dim IObj_ChildNode As TreeNode

        Dim IStr_DomainName As String = String.Empty

        Dim IBo_ConnStatus As Boolean
        Dim IBl_RecSelStatus As Boolean
        Dim ICon_Domain As Object = Nothing
        Dim ICom_Recordset As Object = Nothing

        ' Relative name handed to CurrentPath to locate the Access database file; only the
        ' MSAccess branch uses it.
        Dim sStr_Path As String = "HyperVMain.lst"
        IBo_ConnStatus = False
        IBl_RecSelStatus = False

        Try
            '==============================================
            If ABWithRoot = True And ANodeDomain IsNot Nothing Then
                ' With a root node, the domain comes from the node's own text and AStr_DomainName
                ' is ignored; otherwise the parameter supplies it.
                IStr_DomainName = ANodeDomain.Text
            Else
                IStr_DomainName = AStr_DomainName
            End If
            ' Each back end has its own connection, recordset and close helpers; the same test is
            ' repeated below so that each object is closed by the helper family that opened it.
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                ICon_Domain = CreateObject("ADODB.Connection")
                ICom_Recordset = CreateObject("ADODB.Recordset")
                IBo_ConnStatus = OpenConnection(ICon_Domain, CurrentPath(sStr_Path, True))
            Else
                IBo_ConnStatus = OpenDBConnectionEx(ICon_Domain, ADConnectionManager.GetSQLDBName())
            End If
            If IBo_ConnStatus Then
                If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                    ' Single quotes in the domain are doubled, so ab'c becomes ab''c inside the
                    ' SQL literal. The forward-only, read-only client cursor suits the single pass
                    ' made over the rows below.
                    IBl_RecSelStatus = OpenRecordSet(ICom_Recordset, "Select distinct * from tblADServers where DomainName='" & Replace(IStr_DomainName, "'", "''") & "'", ICon_Domain, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    ' The SQL table name is the prefix from GetSQLTablesName followed by
                    ' MainDBtblADServers, wrapped in brackets; the domain is quoted the same way
                    ' as in the Access query.
                    IBl_RecSelStatus = OpenRecordsetEx(ICon_Domain, ICom_Recordset, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(IStr_DomainName, "'", "''") & "'")
                End If
                '===============================================
                If IBl_RecSelStatus Then
                    IInt_Value = 0
                    'If Global.Create root node then add nodes else add node to existing node
                    If ABWithRoot = True And ANodeDomain IsNot Nothing Then
                        ' An empty result relabels the domain's first child and sets error images,
                        ' so this branch expects the node to already hold a placeholder child; no
                        ' servers are listed.
                        If ICom_Recordset.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            If ANodeDomain.Nodes.Item(0) IsNot Nothing Then
                                ' With rows present, the first child, taken to be the placeholder,
                                ' is removed before the grouping nodes are added.
                                ANodeDomain.Nodes.Item(0).Remove()
                            End If
                            'Loops through all the Domain Controllers
                            While Not ICom_Recordset.EOF
                                'Prepare string to add item to list box
                                IStr_Value = ICom_Recordset("Server Type").value.ToString
                                ' Rows whose Server Type equals DC_KEY go under a DC_KEY group
                                ' node; every other type goes under the WK_KEY group.
                                If IStr_Value = DC_KEY Then
                                    If ANodeDomain IsNot Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            ' The group node is created only on first need, keyed
                                            ' by DC_KEY and tagged with the same key.
                                            IObj_ChildNode = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            IObj_ChildNode.Tag = DC_KEY
                                        End If
                                        'Prepare string to add item to list box
                                        If ANodeDomain IsNot Nothing And Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value) Then
                                            ' Child keys are D, the domain text, a backslash and
                                            ' the host name; for domain CORP and host SRV01 the
                                            ' key is DCORP\SRV01. The ContainsKey check above
                                            ' skips a host already listed, so repeated rows add
                                            ' one node only.
                                            ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value, ICom_Recordset("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                            '11-07-07
                                            If ABWithSelectedPicture Then
                                                ' The selected image is replaced only when
                                                ' ABWithSelectedPicture is set; otherwise
                                                ' AStr_SelPict serves for both the normal and the
                                                ' selected state.
                                                ANodeDomain.Nodes(DC_KEY).Nodes("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value).SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & IStr_DomainName & "\" & ICom_Recordset("Host Name").value, ICom_Recordset("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If
                                Else
                                    If ANodeDomain IsNot Nothing Then
                                        'Prepare string to add item to list box
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            ' Same first-need creation as the DC group, keyed and
                                            ' tagged with WK_KEY.
                                            IObj_ChildNode = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            IObj_ChildNode.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value) Then
                                            ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value, ICom_Recordset("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                            '11-07-07
                                            If ABWithSelectedPicture Then
                                                ANodeDomain.Nodes(WK_KEY).Nodes("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value).SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & IStr_DomainName & "\" & ICom_Recordset("Host Name").value, ICom_Recordset("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If
                                End If
                                'Move to next record
                                ICom_Recordset.MoveNext()
                            End While
                        End If
                    Else
                        ' Without a root node, the whole tree is emptied before it is refilled.
                        ATree.Nodes.Clear()
                        If ICom_Recordset.EOF Then
                            ' An empty result shows a single message node with the domainerror
                            ' image and an empty key.
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        End If
                        'Loops through all the Domain Controllers
                        While Not ICom_Recordset.EOF
                            'Prepare string to add item to list box
                            IStr_Value = ICom_Recordset("Server Type").value.ToString
                            If IStr_Value = DC_KEY Then
                                If ANodeDomain IsNot Nothing Then
                                    If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                        IObj_ChildNode = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                        IObj_ChildNode.Tag = DC_KEY
                                    End If
                                    'Prepare string to add item to list box
                                    If Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value) Then
                                        ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value, ICom_Recordset("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                        If ABWithSelectedPicture Then
                                            ANodeDomain.Nodes(DC_KEY).Nodes("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value).SelectedImageKey = "greencomputersel"
                                        End If
                                    End If
                                Else
                                    ' Without a domain node, hosts are added flat at the tree's
                                    ' top level, keyed the same way but with the domain taken from
                                    ' IStr_DomainName.
                                    ATree.Nodes.Add("D" & IStr_DomainName & "\" & ICom_Recordset("Host Name").value, ICom_Recordset("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                End If
                            Else
                                If ANodeDomain IsNot Nothing Then
                                    'Prepare string to add item to list box
                                    If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                        IObj_ChildNode = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                        IObj_ChildNode.Tag = WK_KEY
                                    End If
                                    If Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value) Then
                                        ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value, ICom_Recordset("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                        If ABWithSelectedPicture Then
                                            ANodeDomain.Nodes(WK_KEY).Nodes("D" & ANodeDomain.Text & "\" & ICom_Recordset("Host Name").value).SelectedImageKey = "greencomputersel"
                                        End If
                                    End If
                                Else
                                    ATree.Nodes.Add("D" & IStr_DomainName & "\" & ICom_Recordset("Host Name").value, ICom_Recordset("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                End If
                            End If
                            'Move to next record
                            ICom_Recordset.MoveNext()
                        End While
                    End If
                End If
                ' ---------------------------------------------------------------------------------

                If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                    ' The recordset is closed only when the connection opened; the connection
                    ' close below runs in either case.
                    CloseRecordset(ICom_Recordset, True)
                Else
                    CloseRecordsetEx(ICom_Recordset)
                End If
            End If

            ' ----------------------------------------------------------------------------------
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                CloseConnection(ICon_Domain)
            Else
                CloseDBConnectionEx(ICon_Domain)
            End If
        Catch Ex As Exception
            ' On any failure the error is logged, both objects are closed with the back end's
            ' helpers and released, and the error is not raised to the caller.
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "AddNodes")
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                CloseRecordset(ICom_Recordset, True)
                CloseConnection(ICon_Domain)
            Else
                CloseRecordsetEx(ICom_Recordset)
                CloseDBConnectionEx(ICon_Domain)
            End If
            If ICon_Domain IsNot Nothing Then
                ICon_Domain = Nothing
            End If
            If ICom_Recordset IsNot Nothing Then
                ICom_Recordset = Nothing
            End If
        Finally
        End Try
    End Sub

#End Region

#Region "Account and Sid"

    Public Function TranslateAccountSid(ByVal sid As SecurityIdentifier, ByVal systemname As String, ByRef username As String, ByRef Type As String) As String

        ' pSid spans indices 0 to 100, so it holds 101 bytes for the binary SID form.
        Const SIZE_SID_BUFFER = 100
        Dim pSid(SIZE_SID_BUFFER) As Byte
        Dim cbAccount As Integer
        Dim cbDomainName As Integer

        Dim domain_and_name As String = ""
        Dim lRetVal As Long = 0
        Dim use_type As Long
        Dim accountName As String = String.Empty
        Dim DomainName As String = String.Empty

        Try
            ' Cleared first so that any failure below leaves an empty result.
            username = ""
            ' Writes the SID's binary form into pSid starting at offset 0.
            sid.GetBinaryForm(pSid, 0)

            ' The first lookup passes empty strings and zero counts; the code relies on it to set
            ' cbAccount and cbDomainName to the lengths the names need.
            lRetVal = LookupAccountSid( _
            systemname, _
            pSid, _
            accountName, _
            cbAccount, _
            DomainName, _
            cbDomainName, _
            use_type)

            ' Buffers are sized one character past the reported lengths and filled with spaces for
            ' the second lookup to write into.
            accountName = StrDup(cbAccount + 1, " ")
            DomainName = StrDup(cbDomainName + 1, " ")

            lRetVal = LookupAccountSid( _
            systemname, _
            pSid, _
            accountName, _
            cbAccount, _
            DomainName, _
            cbDomainName, _
            use_type)
            ' Only the reported lengths are kept, dropping the padding. For domain BUILTIN and
            ' account Users this yields BUILTIN\Users.
            domain_and_name = DomainName.Substring(0, cbDomainName) & "\" & accountName.Substring(0, cbAccount)

            ' An empty domain leaves a leading backslash; every backslash is then removed and the
            ' result trimmed, so \Everyone becomes Everyone.
            If domain_and_name.StartsWith("\") Then
                domain_and_name = Trim(domain_and_name.Replace("\", ""))
            End If
            ' With both names empty the string was a lone backslash and is now empty, so
            ' UNKNOWN_ACCOUNT is reported instead.
            If String.IsNullOrEmpty(domain_and_name) Then
                username = UNKNOWN_ACCOUNT
            Else
                username = domain_and_name
            End If
            ' The numeric account type from the second lookup becomes a label through GetSidUsage,
            ' written into the ByRef Type.
            GetSidUsage(use_type, Type)
            'this lookup returns the type of sid the account is. It is in the one out variable.
            '1 = a user sid user sids typically belong to people
            '2 = a group sid, group sids are sids that represent multiple user accounts
            '3 = domain sids, domain sids are the sids that represent the domain.
            '4 = alias this represents a local group.
            '5 = Well known sid these are SIDs that represent well known groups like the world group Sid. or the everyday world Sid.
            '6 = deleted account
            '7 = unknown sid these are sids that are corrupt or are unresolvable
            '8 = a computer sid
        Catch ex As Exception
            ' On failure username keeps the empty value set at the start, and that is what the
            ' function returns; Type stays as the caller passed it when the failure comes before
            ' GetSidUsage.
            domain_and_name = ""
        Finally
            accountName = Nothing
            DomainName = Nothing
        End Try
        ' The result is both returned and left in the ByRef username.
        Return username
    End Function

    ''' <summary>
    ''' Maps the lookup's account type numbers 1 to 9 to display labels. Any other value leaves
    ''' SidType empty.
    ''' </summary>
    Public Sub GetSidUsage(ByVal iType As Long, ByRef SidType As String)
        Try
            ' Cleared up front so that a value outside the cases returns an empty label.
            SidType = ""

            Select Case iType
                Case 1
                    SidType = ("User")
                Case 2
                    SidType = ("Group")
                Case 3
                    SidType = ("Domain Sid")
                Case 4
                    SidType = ("Alias")
                Case 5
                    SidType = ("Well Known Sid")
                Case 6
                    SidType = ("Deleted Account")
                Case 7
                    SidType = ("Unknown")
                ' Types 7 and 8 share the Unknown label.
                Case 8
                    SidType = ("Unknown")
                Case 9
                    SidType = ("Computer")
                Case Else
                    SidType = ""
            End Select

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetSidUsage")
        End Try

    End Sub

#End Region

#Region "Write Info to TaskLog"

    Public Sub InitTaskLog(ByVal InputPath As String, ByRef InputWriter As StreamWriter)
        InputWriter.WriteLine(Space(24) + DefaultCaption + Space(1))
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
        InputWriter.WriteLine(CopyRight)
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
        ' COMPUTERNAME is read from the process environment.
        InputWriter.WriteLine("Current Server   : " & Environ("COMPUTERNAME"))
        InputWriter.WriteLine("Operating System : " & My.Computer.Info.OSFullName)
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
    End Sub

    Public Sub CheckandCreateDatabaseSettings(ByVal SettingsFileName As String, ByVal Database As String, Optional ByVal IsWindows As Boolean = False, Optional ByVal SQLServerName As String = "", Optional ByVal SQLServerUserName As String = "", Optional ByVal EnumSettings As Integer = 0, Optional ByVal DatabaseOption As Boolean = True, Optional ByVal ShowModules As String = "ShowAll")
        ' The DataSet name DATABASE_PROFILE becomes the root element when the empty file is
        ' written.
        Dim DataBase_Profiles As New DataSet(DATABASE_PROFILE)
        Try
            ' A missing file is first written as an empty DataSet so that CreateDatabaseXMLFile
            ' has a file to open and read.
            If Not System.IO.File.Exists(SettingsFileName) Then
                DataBase_Profiles.WriteXml(SettingsFileName)
            End If
            ' DatabaseOption moves to the third argument here to match the callee's parameter
            ' order.
            CreateDatabaseXMLFile(SettingsFileName, Database, DatabaseOption, IsWindows, SQLServerName, SQLServerUserName, EnumSettings, ShowModules)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CheckandCreateDatabaseSettings")
        Finally
            DataBase_Profiles = Nothing
        End Try
    End Sub
    Public Sub CreateDatabaseXMLFile(ByVal FilePath As String, ByVal Database As String, ByVal DatabaseOption As Boolean, Optional ByVal IsWindows As Boolean = False, Optional ByVal SQLServerName As String = Nothing, Optional ByVal SQLServerUserName As String = Nothing, Optional ByVal EnumSettings As Integer = 0, Optional ByVal ShowModules As String = "ShowAll")
        Dim DataBase_Profiles As New DataSet(DATABASE_PROFILE)
        Try
            'Get current Database Profiles
            Dim Reader_Settings As New XmlReaderSettings()
            ' The reader refuses DTDs and resolves no external resources while loading the
            ' settings file.
            Reader_Settings.DtdProcessing = DtdProcessing.Prohibit
            Reader_Settings.XmlResolver = Nothing
            Using Profile_Reader As XmlReader = XmlReader.Create(FilePath, Reader_Settings)
                DataBase_Profiles.ReadXml(Profile_Reader)
            End Using
            'Append current data base to Database XMl file
            If DataBase_Profiles.Tables.Count <= 0 Then
                Dim DataBase_Details_Table As New DataTable("Database Details")
                DataBase_Details_Table.Columns.Add("DATABASE")
                DataBase_Details_Table.Columns.Add("Iswindows")
                DataBase_Details_Table.Columns.Add("SQLServerName")
                DataBase_Details_Table.Columns.Add("SQLServerUserName")
                DataBase_Details_Table.Columns.Add("EnumMode")
                DataBase_Details_Table.Columns.Add("IsSingleDatabaseSupported")
                DataBase_Details_Table.Columns.Add("ShowModules")
                Dim DataBase_Details_Row As DataRow = DataBase_Details_Table.NewRow
                ' Values are set by index, so the order must match the Columns.Add order above:
                ' database, Windows flag, server, user, enum mode, single-database flag, modules.
                DataBase_Details_Row(0) = Database
                DataBase_Details_Row(1) = IsWindows
                DataBase_Details_Row(2) = SQLServerName
                DataBase_Details_Row(3) = SQLServerUserName
                DataBase_Details_Row(4) = EnumSettings
                DataBase_Details_Row(5) = DatabaseOption
                DataBase_Details_Row(6) = ShowModules
                DataBase_Details_Table.Rows.Add(DataBase_Details_Row)
                DataBase_Details_Row = Nothing
                If Not DataBase_Profiles.Tables.Contains(DataBase_Details_Table.TableName) Then
                    DataBase_Profiles.Tables.Add(DataBase_Details_Table)
                End If
                DataBase_Details_Table = Nothing
            Else
                ' For an existing file, every row of the first table is dropped and one new row
                ' added, so the file always holds one settings row. The code expects that table to
                ' have at least seven columns in the same order.
                DataBase_Profiles.Tables(0).Rows.Clear()
                Dim DataBase_Details_Row As DataRow = DataBase_Profiles.Tables(0).NewRow
                DataBase_Details_Row(0) = Database
                DataBase_Details_Row(1) = IsWindows
                DataBase_Details_Row(2) = SQLServerName
                DataBase_Details_Row(3) = SQLServerUserName
                DataBase_Details_Row(4) = EnumSettings
                DataBase_Details_Row(5) = DatabaseOption
                DataBase_Details_Row(6) = ShowModules
                DataBase_Profiles.Tables(0).Rows.Add(DataBase_Details_Row)
                DataBase_Details_Row = Nothing
            End If
            ' Rows are marked unchanged, then WriteXml overwrites the file with the whole DataSet.
            DataBase_Profiles.AcceptChanges()
            DataBase_Profiles.WriteXml(FilePath)
        Catch ex As Exception
            ' Errors are logged and not raised, so callers get no signal that the settings were
            ' not saved.
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CreateDatabaseXMLFile")
        Finally
            DataBase_Profiles = Nothing
        End Try
    End Sub
#End Region

End Module
