' Splash form that runs the startup checks. CheckMDAC proves the data access stack works by
' building, opening, writing to and deleting a throwaway Jet database, then makes sure the local
' and optional SQL Server tables exist. Initialize builds the shared data handlers on mGlob and
' the global ConnectionManager, empties the cached domain, server and host tables, and loads the
' domain list. Both methods run under On Error Resume Next, so failures are caught only by
' Err.Number checks, and a fatal one shows a message and then ends the whole process with End.
' UpdateProcess reports progress on the splash label.
Imports Pelvera.Hyper_V.UI
Imports Hyper_V_Suite_Common
Partial Friend Class frmSplash
    Dim Gstr_DBName As String = ""

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        ' Turns off the cross-thread check for every control in the process, not just this form,
        ' so setting the label text from another thread does not raise an exception.
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        InitializeComponent()
    End Sub

    Private Sub frmSplash_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

    End Sub
    
    ''' <summary>
    ''' Brings the label to the front so other controls cannot hide it. The text only shows once
    ''' messages are pumped, which is why CheckMDAC calls DoEvents between steps.
    ''' </summary>
    Sub UpdateProcess(ByVal strStatus As String)
        lbldbcheck.BringToFront()
        lbldbcheck.Text = strStatus
        
    End Sub
    ''' <summary>
    ''' Returns nothing. Success means control reaches the end, while each fatal failure shows a
    ''' message and stops the application with End, deleting test.mdb first once it may exist.
    ''' </summary>
    Public Sub CheckMDAC()
        ' Under Resume Next a failing statement only sets Err and execution goes on, so each step
        ' is followed by an Err.Number test. Err.Clear before a step keeps an older error from
        ' being blamed on it.
        On Error Resume Next

        UpdateProcess("Removing old information")
        
        ' Kill with a wildcard deletes every matching file in the application folder. The .mdb
        ' pattern covers all databases there, not only the test file. A "no match" error is
        ' dropped by the Err.Clear below.
        Kill(Hyper_V_Suite_Common.mGlob.CurrentPath("*.ldb", True))
        Kill(Hyper_V_Suite_Common.mGlob.CurrentPath("*.ark", True))
        Kill(Hyper_V_Suite_Common.mGlob.CurrentPath("*.mdb", True))
        Err.Clear()
        UpdateProcess("Checking data access components...")
        ' Late-bound ADOX catalog. If the COM class is not registered, CreateObject fails and
        ' Err.Number becomes nonzero.
        Dim objCat As Object = CreateObject("ADOX.Catalog")
        If Err.Number <> 0 Then
            MsgBox("Unable to create MDAC component." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)
            End
        End If

        Err.Clear()

        'UPGRADE_WARNING: Couldn't resolve default property of object objCat. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        If Not System.IO.File.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Test.mdb", True)) Then _
                        objCat.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source =" & Hyper_V_Suite_Common.mGlob.CurrentPath("Test.mdb", True))


        ' The Create call above runs only when Test.mdb is absent, so this test catches a failed
        ' file creation. When the file already existed, nothing is created and Err stays clear.
        If Err.Number <> 0 Then
            MsgBox("Unable to create test database." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)

            ' Removes a partly created file before ending.
            Kill(Hyper_V_Suite_Common.mGlob.CurrentPath("test.mdb", True))
            objCat = Nothing
            End
        End If

        Err.Clear()

        ' Releases the catalog before the file is opened again through ADO.
        objCat = Nothing

        Dim objMdacs As Object = CreateObject("ADODB.Connection")
        If Err.Number <> 0 Then
            MsgBox("Unable to create MDAC component." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)
            End
        End If

        ' Pumps messages so the splash window can repaint while COM setup runs.
        System.Windows.Forms.Application.DoEvents()

        ' OpenConnection reports success as a Boolean. On failure the connection is closed before
        ' the file is deleted so the delete is not blocked.
        If Not Pelvera.Hyper_V.UI.mGloblive.OpenConnection(objMdacs, Hyper_V_Suite_Common.mGlob.CurrentPath("Test.mdb", True)) Then
            MsgBox("Unable to open the test database." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)
            ARKWECommon.mGlob.CloseConnection(objMdacs)
            Kill(Hyper_V_Suite_Common.mGlob.CurrentPath("test.mdb", True))
            End
        End If

        System.Windows.Forms.Application.DoEvents()

        Dim bolTblExist As Boolean = False

        ' A second, managed OleDb connection to the same file is opened only to read the table
        ' list, and the Using block disposes it before the DDL runs through the ADO connection.
        Using mdbConnection As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source =" & Hyper_V_Suite_Common.mGlob.CurrentPath("Test.mdb", True))
            mdbConnection.Open()
            Dim dtTable As DataTable = mdbConnection.GetSchema("Tables")

            For Each row As DataRow In dtTable.Rows
                ' The comparison is exact and case-sensitive. The Kill above normally removed any
                ' earlier Test.mdb, so the table is usually absent and gets created, and this
                ' check only matters when an old file survived.
                If "test table" = row.Field(Of String)("TABLE_NAME") Then
                    bolTblExist = True
                End If

            Next
        End Using

        If Not bolTblExist Then
            'UPGRADE_WARNING: Couldn't resolve default property of object objMdacs. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            objMdacs.Execute("Create table [test table] ([field one] text(12), [field two] integer, [field three] logical, [field four] Memo)")

        End If

        ' Err has not been cleared since the check after CreateObject, so a nonzero value here can
        ' come from the OpenConnection call, the schema read or the CREATE TABLE.
        If Err.Number <> 0 Then
            MsgBox("Unable to create table." & vbCrLf & vbCrLf & Err.Description, MsgBoxStyle.Critical)
            ARKWECommon.mGlob.CloseConnection(objMdacs)
            Kill(Hyper_V_Suite_Common.mGlob.CurrentPath("test.mdb", True))
            End
        End If

        System.Windows.Forms.Application.DoEvents()

        'UPGRADE_WARNING: Couldn't resolve default property of object objMdacs. Click for more: 'ms-help://MS.VSCC.2003/commoner/redir/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        objMdacs.Execute("insert into [test table] values ('one', 2, true,'Test')")
        If Err.Number <> 0 Then
            MsgBox("Unable to insert data.", MsgBoxStyle.Critical)
            ARKWECommon.mGlob.CloseConnection(objMdacs)
            Kill(Hyper_V_Suite_Common.mGlob.CurrentPath("test.mdb", True))
            End
        End If

        ' The connection is closed first so the file is no longer held open when it is deleted.
        ARKWECommon.mGlob.CloseConnection(objMdacs)

        Kill(Hyper_V_Suite_Common.mGlob.CurrentPath("test.mdb", True))
        Err.Clear()

        UpdateProcess("Checking default databases....")
        Err.Clear()
        ' Any error raised while constructing the handler is reported as the analyzer dependency
        ' being missing.
        Dim objDatahandler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler

        If Err.Number <> 0 Then
            MsgBox("The dependency file, HyperVAnalyzer.dll is missing", MsgBoxStyle.Critical, "SELLETO")
            End
        End If
        ' The folder is assigned before the CheckDb calls on the same object.
        objDatahandler.GStr_Path = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)

        objDatahandler.CheckDb("DomainList")
        objDatahandler.CheckDb("Filter")
        objDatahandler.CheckDb("Schedule")
        objDatahandler.CheckDb("EvalSettings")

        ' SQL tables are checked only when the back end is SQL Server 2008 and the server inputs
        ' pass validation. IIf passes True exactly when the auth mode is SQL Server
        ' authentication.
        If ADConnectionManager.BackEndDatabase = PublicVariables.DataBaseType.SQLSERVER2008 Then
            If Pelvera.Hyper_V.UI.mGlob.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = PublicVariables.AuthMode.SQLSERVER, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                ' The database name is set before CheckSQLDBTables runs.
                Hyper_V_Suite_Common.mGlob.VIRTUALIZATIONSQLDBNAME = Hyper_V_Suite_Common.mGlob.GetDBNameForSQL(ADConnectionManager.SQLDatabaseCreation)
                objDatahandler.CheckSQLDBTables("DomainList")
                objDatahandler.CheckSQLDBTables("Filter")
                objDatahandler.CheckSQLDBTables("Schedule")
                objDatahandler.CheckSQLDBTables("EvalSettings")
            End If
        End If
        ' This local handler is dropped here. Initialize creates the shared handlers separately.
        objDatahandler = Nothing

    End Sub

    ''' <summary>
    ''' Order: folders are created first, then the handlers, then the cached tables are emptied.
    ''' Next come the SQL table checks, the domain list load, the local CheckDb calls and finally
    ''' the SQL table clearing. An early Exit Sub on the SQL path skips everything after the domain
    ''' list query.
    ''' </summary>
    Public Sub Initialize()
        On Error Resume Next

        ' Errors from MkDir, for example when a parent folder is missing, are swallowed by Resume
        ' Next.
        If Not IO.Directory.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Export", True)) Then MkDir(Hyper_V_Suite_Common.mGlob.CurrentPath("Export", True))
        If Not IO.Directory.Exists(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True)) Then MkDir(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True))

        gobjConnectionMGR = New ConnectionManager()

        'Initilize the Object.
        Dim ObjARKInfo As Object
        Dim objSQLConnection As Object = Nothing
        Dim rsSQLConnct As Object = Nothing
        ' Both handlers are stored on mGlob so later code shares these instances.
        Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler
        Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler = New Hyper_V_Suite_Monitor_Analyzer.DataHandler

        ' Each of the five tables in HyperVMain.lst is passed to Zap with an empty third argument.
        ' This happens before the domain list is loaded into that file below.
        Call Hyper_V_Suite_Common.mGlob.Zap("tblDomains", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
        Call Hyper_V_Suite_Common.mGlob.Zap("tblServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
        Call Hyper_V_Suite_Common.mGlob.Zap("tblADDomains", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
        Call Hyper_V_Suite_Common.mGlob.Zap("tblADServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
        Call Hyper_V_Suite_Common.mGlob.Zap("tblHosts", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")


        ' Unlike CheckMDAC, the SQL database name is assigned before the inputs are validated.
        If ADConnectionManager.BackEndDatabase = PublicVariables.DataBaseType.SQLSERVER2008 Then
            Hyper_V_Suite_Common.mGlob.VIRTUALIZATIONSQLDBNAME = Hyper_V_Suite_Common.mGlob.GetDBNameForSQL(ADConnectionManager.SQLDatabaseCreation)
            If Pelvera.Hyper_V.UI.mGlob.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = PublicVariables.AuthMode.SQLSERVER, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                UpdateProcess("Creating SQL databases...")
                Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckSQLDBTables("DomainList")
                Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckSQLDBTables("Filter")
                Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckSQLDBTables("Schedule")
                Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckSQLDBTables("EvalSettings")
                Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckSQLDBTables("SavedProfiles")

                Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler.CheckSQLDBTables("MonitorSchedule")
                Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler.CheckSQLDBTables("DomainList")
                Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler.CheckSQLDBTables("SavedProfiles")
                Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler.CheckSQLDBTables("EvalSettings")
            End If
        End If

        Hyper_V_Suite_Common.mGlob.TreeLastRefreshed = Now
        ' If this COM class is not registered, ObjARKInfo stays Nothing and the member calls below
        ' fail silently under Resume Next.
        ObjARKInfo = CreateObject("HyperVSuiteSupport.ARKInfo")
        ObjARKInfo.ErrorLogFileName = Hyper_V_Suite_Common.mGlob.CurrentPath("SELLETOHyperVErrorLog.Log", True)
        If ADConnectionManager.BackEndDatabase = PublicVariables.DataBaseType.MDB Then
            ObjARKInfo.IsMDB = True
            ObjARKInfo.GetDomainList(Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
        ElseIf ADConnectionManager.BackEndDatabase = PublicVariables.DataBaseType.SQLSERVER2008 Then
            If Pelvera.Hyper_V.UI.mGlob.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = PublicVariables.AuthMode.SQLSERVER, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                ObjARKInfo.IsMDB = False
                Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckSQLDBTables("DomainList")
                ' The condition 1=2 matches no rows, so the query only yields the table's column
                ' layout in an empty recordset. That recordset is handed to ObjARKInfo. If the
                ' query fails, Exit Sub skips all the remaining CheckDb and clearing steps.
                If Not Hyper_V_Suite_Common.mGlob.GetSQLRecordSet(objSQLConnection, rsSQLConnct, ADConnectionManager.GetSQLDBName, "Select * from [" & _
                ADConnectionManager.GetSQLTablesName & "MainDBtblDomains] where 1=2") Then
                    Exit Sub
                End If
                ObjARKInfo.rsSQLConnct = rsSQLConnct
                ObjARKInfo.GetDomainList(Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
            End If
        End If
        If ADConnectionManager.BackEndDatabase = PublicVariables.DataBaseType.MDB Then Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsSQLConnct) : Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objSQLConnection)
        ObjARKInfo = Nothing
        ' The path is assigned before the CheckDb calls that follow.
        Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.GStr_Path = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
        Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckDb("Filter")

        UpdateProcess("Creating database...")
        Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckDb("DomainList")
        Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckDb("SavedProfiles")
        Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckDb("HyperVMonitor")
        Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckDb("Schedule")

        ' The monitor handler gets the same folder before its own CheckDb calls.
        Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler.GStr_Path = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
        Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler.CheckDb("MonitorSchedule")
        Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler.CheckDb("SavedProfiles")
        Pelvera.Hyper_V.UI.mGlob.GObj_Monitor_DataHandler.CheckDb("DomainList")
        If ADConnectionManager.BackEndDatabase = PublicVariables.DataBaseType.SQLSERVER2008 Then
            If Pelvera.Hyper_V.UI.mGlob.IsValidDBInputs(ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = PublicVariables.AuthMode.SQLSERVER, True, False), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword) Then
                ' Table names are built by prefixing the value of GetSQLTablesName to a fixed
                ' suffix inside brackets. With a prefix of P1_, the first one is
                ' [P1_MainDBtblDomains]. The five tables match the five cleared in HyperVMain.lst.
                Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & _
                    ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName, "")
                Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & _
                   ADConnectionManager.GetSQLTablesName & "MainDBtblServers]", ADConnectionManager.GetSQLDBName, "")
                Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & _
                    ADConnectionManager.GetSQLTablesName & "MainDBtblADDomains]", ADConnectionManager.GetSQLDBName, "")
                Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & _
                  ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName, "")
                Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & _
                    ADConnectionManager.GetSQLTablesName & "MainDBtblHosts]", ADConnectionManager.GetSQLDBName, "")
            End If
        End If
    End Sub
    Private Sub Command1_Click()
        Me.Close()
    End Sub

End Class
