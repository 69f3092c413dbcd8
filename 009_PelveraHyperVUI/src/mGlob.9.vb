' Reads and writes the application's settings: connection profiles as XML into the shared
' ConnectionTable, the backend choice and SQL credentials from SQLServerDetails.xml, SMTP details
' through XmlSerializer, and a startup flag in the custom property table. Routines that touch
' SQLServerDetails.xml rebuild it with CheckandCreateDatabaseSettings from module-level state
' (auth mode, server, user, enumeration mode, creation flag, module display mode), so that state
' must be current before they run. GetConfigOptions reads the file back into BackEndDatabase,
' CurrentAuthMode and the SQL fields, and SetStartupWizardVisibleSetting branches on
' BackEndDatabase. The tree and selection routines record the resource, domain, host and VM on
' GObj_DataHandler. Most routines catch errors and log them through WriteToLog instead of
' rethrowing.
Imports System.IO
Imports Microsoft.Win32
Imports System.Management
Imports System.Security
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Reflection
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports VssLic.CVssLic
Imports Hyper_V_Suite_Common

Partial Public Module mGlob

    ''' <summary>
    ''' Writes ConnectionTable over the file as XML only when the file already exists; a missing
    ''' path is skipped without logging, so the file has to be created elsewhere first.
    ''' </summary>
    Public Sub WriteExistingConnection(ByVal strFilePath As String)
        Try
            If Not File.Exists(strFilePath) Then Exit Sub
            ConnectionTable.WriteXml(strFilePath)
        Catch Ex As Exception
            WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "WriteExistingConnection")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the file into a new DataSet and, when it has a "Profile Details" table, makes that
    ''' table the shared ConnectionTable. It then resets "Connection Status" to "Not Connected" on
    ''' each row that is not flagged both as logon context and as credential saved, so only rows
    ''' with both flags keep the status stored in the file.
    ''' </summary>
    Public Sub ReadExistingConnection(ByVal strFilePath As String)
        Dim bytLogonContext As Boolean
        Dim bytCredentialSave As Boolean
        Dim drConnectionRow As DataRow
        Dim dsConnection As DataSet

        dsConnection = New DataSet("CONNECTIONPROFILE")
        Dim conCollection() As DataRow

        Try
            If Not File.Exists(strFilePath) Then Exit Sub
            dsConnection.ReadXml(strFilePath)
            If dsConnection.Tables.Count <= 0 Then Exit Sub
            If dsConnection.Tables.Count > 0 Then
                ' If the file has no "Profile Details" table, ConnectionTable is left as it was.
                Dim dtProfile As DataTable = dsConnection.Tables("Profile Details")
                If dtProfile Is Nothing Then Exit Sub
                ' Duplicate domain names in the file make setting the key throw. ConnectionTable
                ' is only replaced after the key has been set.
                If dtProfile.Columns.Contains("Domain Name") Then dtProfile.PrimaryKey = New DataColumn() {dtProfile.Columns("Domain Name")}
                ConnectionTable = dtProfile
                For Each drConnectionRow In ConnectionTable.Rows
                    ' The column values are converted to Boolean implicitly; "true"/"false" text
                    ' converts, but a DBNull or other text throws and is logged below, and by then
                    ' ConnectionTable has already been replaced and may be partly reset.
                    bytLogonContext = drConnectionRow.Item("Is LogonContext")
                    bytCredentialSave = drConnectionRow.Item("Is Credential Saved")
                    ' Or evaluates both sides and either False flag is enough: LogonContext True
                    ' with Credential Saved False still gives "Not Connected".
                    If bytLogonContext = False Or bytCredentialSave = False Then
                        drConnectionRow.Item("Connection Status") = "Not Connected"
                    End If
                Next
            End If
            If ConnectionTable.Rows.Count > 0 Then Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "LoadExistingConnection")
        Finally
            conCollection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes "Y" or "N" into the 'Startup' row of tblCustomPropertySettings in the backend chosen
    ''' by BackEndDatabase. The argument is ByRef but only read. Nothing is written when the
    ''' connection fails to open, and no error is raised in that case.
    ''' </summary>
    Public Sub SetStartupWizardVisibleSetting(ByRef blnActionPaneAlertSetting As Boolean)
        Dim strSql As String
        Dim dbconne As Object
        Dim rcds As Object
        dbconne = Nothing
        rcds = Nothing
        Try
            If BackEndDatabase = DataBase.ACCESS Then
                dbconne = CreateObject("ADODB.Connection")
                rcds = CreateObject("ADODB.Recordset")
                ' For Access the Filter database is opened by its name from GObj_DataHandler.
                If mGloblive.OpenConnection(dbconne, GObj_DataHandler.DbName("Filter")) Then
                    strSql = "Update tblCustomPropertySettings set [Property Value] = '" & IIf(blnActionPaneAlertSetting, "Y", "N") & "' WHERE [Property Name] = 'Startup'"
                    ' adExecuteNoRecords tells ADO that no result set is expected, which fits an
                    ' UPDATE.
                    dbconne.Execute(strSql, , adExecuteNoRecords)
                    Hyper_V_Suite_Common.mGlob.CloseConnection(dbconne)
                End If
            Else
                If OpenDBConnectionEx(dbconne, GObj_DataHandler.SingleSQLDbName("Filter")) Then
                    ' For SQL the table name joins the SQL table prefix, the Filter resource
                    ' prefix and the base name: prefixes "A_" and "F_" give
                    ' [A_F_tblCustomPropertySettings].
                    strSql = "Update [" & GetSQLTablesName() & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings] set [Property Value] = '" & IIf(blnActionPaneAlertSetting, "Y", "N") & "' WHERE [Property Name] = 'Startup'"
                    dbconne.Execute(strSql, , adExecuteNoRecords)
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(dbconne)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "SetStartupWizardVisibleSetting")
        Finally
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rcds, True)
            Hyper_V_Suite_Common.mGlob.CloseConnection(dbconne)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ShowModules value of the first "Database Details" row that passes the filter
    ''' built from Quotes(""), or String.Empty when the file is missing, has no tables, or no row
    ''' passes.
    ''' </summary>
    Public Function FindShowModules(ByVal FilePath As String) As String
        Dim listString As String = String.Empty
        Dim dsDatabase As DataSet
        Dim drModules() As DataRow
        dsDatabase = New DataSet("DATABASEPROFILE")
        Try
            If Not File.Exists(FilePath) Then
                Return listString
            End If
            dsDatabase.ReadXml(FilePath)
            If dsDatabase.Tables.Count <= 0 Then
                Return listString
            End If
            ' If the file has tables but none named "Database Details", Tables returns Nothing and
            ' Select throws; that is logged and the empty string is returned.
            drModules = dsDatabase.Tables("Database Details").Select("[ShowModules]<>" & Hyper_V_Suite_Common.mGlob.Quotes(""))
            Dim drModule As DataRow
            For Each drModule In drModules
                ' The loop stops after the first matching row, so only that row's value is used,
                ' in the order DataTable.Select returns rows.
                listString = drModule("ShowModules").ToString
                Exit For
            Next
            Return listString
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "ShowModules")
        End Try
        Return listString
    End Function

    ''' <summary>
    ''' Makes sure SQLServerDetails.xml exists, seeding it with "MDB" and the current state, then
    ''' reads it through FindDatabase, which fills server, user, the encode flag and the creation
    ''' flag by reference. "MDB" selects Access and any other value selects SQL. The encode flag
    ''' picks Windows authentication when True; otherwise SQL password authentication is used and
    ''' the password comes from the stored profile for that user.
    ''' </summary>
    Public Sub GetConfigOptions()
        Dim encodeFlag As Boolean
        Dim sqlDbCreation As Boolean
        Dim sqldatabase As String
        Try
            If Not File.Exists(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml")) Then
                CheckandCreateDatabaseSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", IIf(CurrentAuthMode = SQLAuthenticationMode.WindowsAuthentication, True, False), SQLServerName, SQLServerUserName, EnumerationMode, CBool(SQLDatabaseCreation), IIf(ADConnectionManager.DisplayModules = DisplayModulesMode.ShowAllModules, "ShowAll", "LicensedOnly"))
            End If
            ' Both flags start False before FindDatabase, so unless it sets them the outcome is
            ' SQL password authentication and AlreadyExecuted.
            encodeFlag = False
            sqlDbCreation = False
            Dim sqlDbFile As String = Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml")
            ' Server and user go in as locals and are written back after the call, so the globals
            ' end up with whatever FindDatabase returned.
            Dim serverName As String = SQLServerName
            Dim sqluser As String = SQLServerUserName
            sqldatabase = FindDatabase(sqlDbFile, encodeFlag, serverName, sqluser, sqlDbCreation)
            SQLServerUserName = sqluser
            SQLServerName = serverName
            ' Any text other than "MDB", including an empty result, selects the SQL backend.
            Select Case sqldatabase
                Case "MDB"
                    BackEndDatabase = DataBase.ACCESS
                Case Else
                    BackEndDatabase = DataBase.SQL
            End Select
            If sqlDbCreation = True Then
                SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.FirstTimeExecute
            Else
                SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.AlreadyExecuted
            End If
            ' An early return leaves SQL password authentication in place; reaching the assignment
            ' below means the encode flag came back True.
            If encodeFlag = False Then
                CurrentAuthMode = SQLAuthenticationMode.SqlPasswordAuthentication
                SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(SQLServerUserName)
                Return
            End If
            CurrentAuthMode = SQLAuthenticationMode.WindowsAuthentication
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "GetConfigOptions")
        End Try
    End Sub

    ''' <summary>
    ''' Serializes an EmailSettings holding the server and from-address, overwriting
    ''' EmailSettings.xml since append is False. The writer is closed in Finally so a failed
    ''' serialization does not keep the file open.
    ''' </summary>
    Public Sub StoreConfigSettings(ByVal SmtpServerName As String, ByVal emailaddress As String)
        Dim XMLemailserializer As XmlSerializer
        Dim objEmailSettings As New EmailSettings
        Dim emailFilepath As String = IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "EmailSettings.xml")
        Dim fs As StreamWriter = Nothing
        Try
            XMLemailserializer = New XmlSerializer(GetType(EmailSettings))
            objEmailSettings.SMTPServer = SmtpServerName
            objEmailSettings.FromAddress = emailaddress
            fs = New StreamWriter(emailFilepath, False)
            XMLemailserializer.Serialize(fs, objEmailSettings)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "StoreConfigSettings")
        Finally
            If fs IsNot Nothing Then fs.Close()
            XMLemailserializer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads SMTP server and from-address back from EmailSettings.xml. A missing file is first
    ''' written with empty values, so a first call returns empty strings instead of landing in the
    ''' error handler. If reading fails, both ByRef arguments keep the caller's values.
    ''' </summary>
    Public Sub GetPreviousSettings(ByRef SmtpServerName As String, ByRef emailaddress As String)
        Dim fs As StreamReader = Nothing
        Dim XMLemailserializer As XmlSerializer
        Dim objEmailSettings As New EmailSettings
        Dim emailFilepath As String = IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "EmailSettings.xml")
        Try
            If Not File.Exists(emailFilepath) Then StoreConfigSettings("", "")
            XMLemailserializer = New XmlSerializer(GetType(EmailSettings))
            fs = New StreamReader(emailFilepath)
            objEmailSettings = CType(XMLemailserializer.Deserialize(fs), EmailSettings)
            SmtpServerName = objEmailSettings.SMTPServer
            emailaddress = objEmailSettings.FromAddress
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "GetPreviousSettings")
        Finally
            objEmailSettings = Nothing
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the chosen backend to SQLServerDetails.xml with the current state and sets
    ''' BackEndDatabase to match. When the file is absent it is created with "MDB" whatever was
    ''' passed, and the argument is overwritten to "MDB", so that call always selects Access. A
    ''' value other than "MDB" or "SQL" is written to the file but leaves BackEndDatabase as it was.
    ''' </summary>
    Public Sub SetConfigOptions(ByVal strdatabase As String)
        Try
            If Not File.Exists(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml")) Then
                CheckandCreateDatabaseSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", IIf(CurrentAuthMode = SQLAuthenticationMode.WindowsAuthentication, True, False), SQLServerName, SQLServerUserName, EnumerationMode, CBool(SQLDatabaseCreation), IIf(ADConnectionManager.DisplayModules = DisplayModulesMode.ShowAllModules, "ShowAll", "LicensedOnly"))
                strdatabase = "MDB"
            Else
                CheckandCreateDatabaseSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), strdatabase, IIf(CurrentAuthMode = SQLAuthenticationMode.WindowsAuthentication, True, False), SQLServerName, SQLServerUserName, EnumerationMode, CBool(SQLDatabaseCreation), IIf(ADConnectionManager.DisplayModules = DisplayModulesMode.ShowAllModules, "ShowAll", "LicensedOnly"))
            End If
            If strdatabase = "MDB" Then
                BackEndDatabase = DataBase.ACCESS
                Return
            End If
            If strdatabase = "SQL" Then BackEndDatabase = DataBase.SQL
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "SetConfigOptions")
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites SQLServerDetails.xml from the current state so a changed EnumerationMode is stored,
    ''' writing the backend as "MDB" for Access and "SQL" otherwise. The Finally block picks the
    ''' Access or SQL close helpers from BackEndDatabase.
    ''' </summary>
    Public Sub SetEnumerationSetting()
        Dim objConnection As Object
        Dim rs As Object
        objConnection = Nothing
        rs = Nothing
        Try
            CheckandCreateDatabaseSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), IIf(BackEndDatabase = DataBase.ACCESS, "MDB", "SQL"), IIf(CurrentAuthMode = SQLAuthenticationMode.WindowsAuthentication, True, False), SQLServerName, SQLServerUserName, EnumerationMode, CBool(SQLDatabaseCreation), IIf(ADConnectionManager.DisplayModules = DisplayModulesMode.ShowAllModules, "ShowAll", "LicensedOnly"))
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "SetEnumerationSetting")
        Finally
            If BackEndDatabase = DataBase.ACCESS Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rs)
            End If
            If BackEndDatabase = DataBase.ACCESS Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes the form the current one for GObj_DataHandler, clears domain and host, records the
    ''' resource, and selects the tab through SetTabSel. If the form has a selected domain,
    ''' SetNodeSel reapplies domain, host and VM and updates the caption. AFrm is late bound, so it
    ''' must expose SelectedDomain, SelectedHost and SelectedVM or the access fails at run time.
    ''' </summary>
    Public Sub SetDataHandler(ByRef AFrm As Object, ByVal AStr_Resource As String)
        With AFrm
            GObj_DataHandler.GFrm = AFrm
            GObj_DataHandler.GStr_Domain = ""
            GObj_DataHandler.GStr_Host = ""
            GObj_DataHandler.GStr_Resource = AStr_Resource
            GObj_DataHandler.Gstr_TableTimeStamp = Nothing ' '' Avoid regenerating Timestamp
            SetTabSel(AFrm, AStr_Resource, False)

            If .SelectedDomain IsNot Nothing Then
                SetNodeSel(.SelectedDomain, .SelectedHost, .SelectedVM, AFrm)
            End If
        End With

    End Sub 'SetDataHandler

    ''' <summary>
    ''' Fills the tree with domains under an optional root node, with a wait cursor and window
    ''' updates locked until the end. Existing nodes are cleared only when AB_Forced is True.
    ''' Domains come from the NT API or the AD API according to EnumerationMode; any other mode adds
    ''' none. Processing is True for the duration and the root, if added, ends expanded and
    ''' selected.
    ''' </summary>
    Public Sub FillTreeWithDomains(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, ByRef imgList As System.Windows.Forms.ImageList, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
        Dim TreeNode As TreeNode = Nothing
        Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        Processing = True
        If AB_Forced = True Then ATTreeView.Nodes.Clear()
        ATTreeView.ImageList = imgList
        'Process root node
        If ABWithRoot Then
            If (AddRootTreeNode(ATTreeView, GObj_DataHandler.GStr_Resource, TreeNode, "net")) Then
                ' Only on frmChooseComputers is the root renamed "Enterprise"; elsewhere it keeps
                ' the text AddRootTreeNode gave it.
                If ATTreeView.FindForm.Name = "frmChooseComputers" Then
                    TreeNode.Text = "Enterprise"
                End If
                TreeNode.ForeColor = System.Drawing.SystemColors.Highlight
                TreeNode.NodeFont = New Font(Control.DefaultFont, FontStyle.Bold)
                TreeNode.Text = TreeNode.Text & ""
            End If

        End If


        ' Because DomainProfileName is cleared just above, the empty check always passes and
        ' enumeration runs on every call, leaving the profile name empty afterwards.
        DomainProfileName = String.Empty
        If String.IsNullOrEmpty(DomainProfileName) = True Then
            If EnumerationMode = DomainEnumerationMode.NT_API Then
                GetDomains(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
            ElseIf EnumerationMode = DomainEnumerationMode.AD_API Then
                ADConnectionManager.GetDomainsAD(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
            End If
        End If

        If ABWithRoot = True Then
            If TreeNode IsNot Nothing Then
                TreeNode.Expand()
                ATTreeView.SelectedNode = TreeNode
            End If
        End If
        Processing = False
        ' Passing 0 releases the lock taken at the start, so the tree repaints once with all the
        ' added nodes.
        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Copies the selected domain, host and VM into GObj_DataHandler and refreshes the form caption
    ''' through SetCaption.
    ''' </summary>
    Public Sub SetNodeSel(ByRef SelectedDomain As String, ByRef SelectedHost As String, ByRef SelectedVM As String, ByRef objFrm As Object)
        Dim blnResourceMatched As Boolean
        If GObj_DataHandler.GStr_Resource = "Domains" Or GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "Replication" Or GObj_DataHandler.GStr_Resource = "Memory" Or GObj_DataHandler.GStr_Resource = "CurrentStatus" Or GObj_DataHandler.GStr_Resource = "DVDDrive" Or GObj_DataHandler.GStr_Resource = "IntegrationServices" Or GObj_DataHandler.GStr_Resource = "Summary" Or GObj_DataHandler.GStr_Resource = "Processor" Or GObj_DataHandler.GStr_Resource = "Networking" Or GObj_DataHandler.GStr_Resource = "Snapshots" Or GObj_DataHandler.GStr_Resource = "HardDisk" Then
            blnResourceMatched = True
        Else
            blnResourceMatched = False
        End If
        GObj_DataHandler.GStr_Domain = SelectedDomain
        GObj_DataHandler.GStr_Host = SelectedHost
        GObj_DataHandler.Gstr_VM = SelectedVM
        SetCaption(objFrm, False)
    End Sub

    ''' <summary>
    ''' For the listed resources the selected node's text becomes the domain and the host is
    ''' cleared; for any other resource, "Domains" included, the text after the first backslash
    ''' becomes the host and the domain is cleared. "CORP\HV01" and "HV01" both give host "HV01".
    ''' With no selected node the access throws and the handler logs it.
    ''' </summary>
    Public Sub SetDomain_Host(ByRef ATree As TreeView, ByRef AStr_Resource As String)
        On Error GoTo ErrHandler
        If ATree Is Nothing Then Exit Sub
        With ATree
            If AStr_Resource = "NetworkConfigurations" Or AStr_Resource = "Memory" Or AStr_Resource = "IntegrationServices" Or AStr_Resource = "CurrentStatus" Or AStr_Resource = "DVDDrive" Or AStr_Resource = "HardDisk" Or AStr_Resource = "Replication" Or AStr_Resource = "Summary" Or AStr_Resource = "Processor" Or AStr_Resource = "Networking" Or AStr_Resource = "Snapshots" Then
                GObj_DataHandler.GStr_Domain = .SelectedNode.Text
                GObj_DataHandler.GStr_Host = ""
            Else
                GObj_DataHandler.GStr_Host = IIf(InStr(.SelectedNode.Text, "\") = 0, .SelectedNode.Text, Mid(.SelectedNode.Text, InStr(.SelectedNode.Text, "\") + 1))
                GObj_DataHandler.GStr_Domain = ""
            End If
        End With
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetDomain_Host")
    End Sub

End Module
