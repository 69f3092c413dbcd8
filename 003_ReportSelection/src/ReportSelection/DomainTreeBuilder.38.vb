' Reads display settings and probes or manages database connections for the report-selection
' module, picking ADO or SqlClient helpers by checking ADConnectionManager.BackEndDatabase before
' each open and close. GetConfigPaneSetting pulls the ShowConfigPane and EnumMode rows from
' tblCustomPropertySettings. InitializeEnumSettings calls it, then reads an enumeration mode
' number from SQLServerDetails.xml in the settings folder to set
' ADConnectionManager.EnumerationMode and tick the matching option on ConfigurationSettingsForm.
' The rest maps a logical table name to a bracketed table name, tests whether a server can be
' reached, opens and closes SqlConnection objects built from ADConnectionManager settings, and
' deletes table rows.
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports Microsoft.Win32
Imports System.ComponentModel

Imports OleDb

Imports ARKWECommon
Imports WelraTor

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "Generic forms Settings"
    ''' <summary>
    ''' Returns True once at least one settings row has been read, so an empty table or a failed
    ''' open gives False. The ByRef outputs stay as passed in when their property row is absent, and
    ''' a later duplicate row overwrites an earlier one.
    ''' </summary>
    Public Function GetConfigPaneSetting(Optional ByRef strShowActionPane As String = "", _
                                Optional ByRef strAutoHideMode As String = "") As Boolean
        Dim adoConRef As Object = Nothing
        Dim bOpen As Boolean = False
        Dim bUSense As Boolean = False
        Dim adoRecRef As Object = Nothing
        Dim bRecOpen As Boolean = False

        Try
            bOpen = False
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then

                adoConRef = CreateObject("ADODB.Connection")
                adoRecRef = CreateObject("ADODB.Recordset")

                ' The SQL path opens the database named for "Filter" through mGlob; every other
                ' back end uses OpenDBConnectionEx with the single-database name instead.
                bOpen = mGlob.OpenConnection(adoConRef, GObj_DataHandler.DbName("Filter"))
            Else

                bOpen = OpenDBConnectionEx(adoConRef, GObj_DataHandler.SingleSQLDbName("Filter"))
            End If

            If bOpen = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    bRecOpen = ARKWECommon.mGlob.OpenRecordSet(adoRecRef, "Select * from tblCustomPropertySettings", adoConRef, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' On non-SQL back ends the table name is built from the tables prefix, the
                    ' "Filter" resource name and the base name, all inside one pair of square
                    ' brackets.
                    bRecOpen = mGlob.OpenRecordsetEx(adoConRef, adoRecRef, "Select * from [" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings]")
                End If
                If bRecOpen = True Then
                    Do While Not adoRecRef.EOF
                        ' Rows with any other property name are read past and ignored.
                        Select Case adoRecRef("Property Name").Value
                            Case "ShowConfigPane"
                                strShowActionPane = adoRecRef("Property Value").Value
                            Case "EnumMode"
                                strAutoHideMode = adoRecRef("Property Value").Value
                        End Select
                        adoRecRef.MoveNext()
                        ' Set on each pass, so the result is True only after the loop body has run
                        ' at least once.
                        GetConfigPaneSetting = True
                    Loop
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                        bUSense = True
                        mGlob.CloseRecordset(adoRecRef, bUSense)
                    Else
                        CloseRecordsetEx(adoRecRef)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    mGlob.CloseConnection(adoConRef)
                Else
                    CloseDBConnectionEx(adoConRef)
                End If
            End If
        Catch ex As Exception
            GetConfigPaneSetting = False
        Finally
            ' The Finally block closes the recordset and connection on every exit, including when
            ' an exception skipped the closes inside the Try block.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                bUSense = True
                mGlob.CloseRecordset(adoRecRef, bUSense)
            Else
                CloseRecordsetEx(adoRecRef)
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                mGlob.CloseConnection(adoConRef)
            Else
                CloseDBConnectionEx(adoConRef)
            End If
        End Try
    End Function

#End Region

#Region "Non_GadgetDivision"

    Public Sub InitializeEnumSettings()
        Try
            Dim strShowPane As String = String.Empty
            Dim strAutoHide As String = String.Empty
            Dim intautohideMode As Integer
            ' The pane setting comes from the database, while the numeric mode comes from the XML
            ' file through FindEnumMode; intautohideMode keeps its default of 0 if that call does
            ' not set it.
            GetConfigPaneSetting(strShowPane, strAutoHide)
            FindEnumMode(IO.Path.Combine(mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), intautohideMode)
            ' Only the exact string "Y" turns the pane flag on; an empty or missing setting leaves
            ' it False.
            Dim bshowActionPane As Boolean = IIf(strShowPane = "Y", True, False)
            ' Both branches apply the same rule: mode 0 selects BrowserService and any other value
            ' selects ActiveDirectory.
            If bshowActionPane = True Then
                If intautohideMode = 0 Then
                    ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService
                Else
                    ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
                End If
                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                    ' The form may not exist yet, so it is checked for Nothing before its option
                    ' is ticked.
                    If ConfigurationSettingsForm Is Nothing = False Then ConfigurationSettingsForm.NetBrowserOption.Checked = True
                ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                    If Not ConfigurationSettingsForm Is Nothing Then ConfigurationSettingsForm.ActiveDirectoryOption.Checked = True
                End If
            Else
                If intautohideMode = 0 Then
                    ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService
                Else
                    ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
                End If
                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                    If ConfigurationSettingsForm Is Nothing = False Then ConfigurationSettingsForm.NetBrowserOption.Checked = True
                ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                    If ConfigurationSettingsForm Is Nothing = False Then ConfigurationSettingsForm.ActiveDirectoryOption.Checked = True
                End If
            End If
        Catch ex As Exception
            ' Any failure, including one from FindEnumMode, is only logged, and EnumerationMode
            ' keeps whatever value was set before the failure.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "InitializeEnumSettings")

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns an array of table names. For "Domains-Summary" on an MDB back end the one element is
    ''' "[" followed by the tables prefix, then "StandardDomtblDomainSummary]"; any other name gives
    ''' an empty array.
    ''' </summary>
    Public ReadOnly Property GetTables(ByVal tabname As String) As Object
        Get

            Dim vResult As Object

            Dim sLayers As String
            Dim sTables() As String = {}

            sLayers = String.Empty

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ' Only MDB back ends add a layer prefix; SQL back ends leave it empty, giving
                ' "[<prefix>tblDomainSummary]".
                sLayers = "StandardDom"
            End If

            ' "Domains-Summary" is the only name handled; any other name leaves sTables empty.
            Select Case tabname
                Case "Domains-Summary"
                    ReDim sTables(0)
                    sTables(0) = "[" & ADConnectionManager.GetSQLTablesName() & sLayers & "tblDomainSummary]"
            End Select

            ' The caller receives a copy of the array, not the local array itself.
            vResult = sTables.Clone

            GetTables = vResult

        End Get
    End Property

#Region "SQLServer Extensions"

    ''' <summary>
    ''' Succeeds only if a connection to the master database opens and closes. Auth mode 1 uses SQL
    ''' login credentials, mode 0 uses Windows integrated security, and any other mode leaves the
    ''' connection string empty, so Open throws and the result is False.
    ''' </summary>
    Public Function CheckSQLExistence( _
                                    ByVal strServerName As String, ByVal DatabaseName As String, _
                                    Optional ByVal iAuthMode As Integer = 0, Optional ByVal strUserName As String = Nothing, _
                                    Optional ByVal strPassword As String = Nothing) As Boolean
        Dim err_num As Integer
        Dim err_desc As String
        Dim sql_connect As String = String.Empty
        Dim server_Name As String = String.Empty
        Dim sqlcon As SqlConnection
        CheckSQLExistence = False
        Dim sqlConnectionString As String = String.Empty

        Try
            If iAuthMode = 1 Then
                ' The builder sets the user and password as separate properties, so characters
                ' such as ";" in them do not split the connection string. Nothing credentials
                ' become empty strings.
                Dim objBuilder As New SqlConnectionStringBuilder("Data Source=" & strServerName & ";Initial Catalog=Master")
                objBuilder.UserID = If(strUserName, "")
                objBuilder.Password = If(strPassword, "")
                sqlConnectionString = objBuilder.ConnectionString
            ElseIf iAuthMode = 0 Then
                sqlConnectionString = "Data Source=" & strServerName & ";Initial Catalog=Master" & ";Integrated Security=SSPI"
            End If
            sqlcon = New SqlConnection(sqlConnectionString)
            sqlcon.Open()
            sqlcon.Close()
            CheckSQLExistence = True
        Catch ex As Exception
            err_num = Err.Number
            err_desc = Err.Description
            CheckSQLExistence = False

            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CheckSQLExistence")
            ' Every failure is both logged and shown to the user in a blocking message box before
            ' False is returned.
            System.Windows.Forms.MessageBox.Show("Error occured while opening connection " & vbCrLf & err_num & vbCrLf & err_desc, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Function

    ''' <summary>
    ''' Performs the same reachability test through an ADO connection created by late binding
    ''' instead of SqlClient, with the same return values and error reporting.
    ''' </summary>
    Public Function CheckSQLExistence_dfds( _
                                     ByVal strServerName As String, ByVal DatabaseName As String, _
                                     Optional ByVal iAuthMode As Integer = 0, Optional ByVal strUserName As String = Nothing, _
                                     Optional ByVal strPassword As String = Nothing) As Boolean
        Dim err_num As Integer
        Dim err_desc As String
        Dim sql_connect As String = String.Empty
        Dim server_Name As String = String.Empty
        Dim adoConRef As Object
        CheckSQLExistence_dfds = False
        adoConRef = Nothing
        Try
            adoConRef = CreateObject("ADODB.Connection")
            If iAuthMode = 1 Then
                ' Both forms name the sqloledb provider.
                adoConRef.ConnectionString = "Provider=sqloledb;Data Source=" & strServerName & ";Initial Catalog=Master" & ";User ID=" & strUserName & ";Password=" & strPassword
            ElseIf iAuthMode = 0 Then
                adoConRef.ConnectionString = "Provider=sqloledb;Data Source=" & strServerName & ";Initial Catalog=Master" & ";Integrated Security=SSPI"
            End If
            adoConRef.open()
            adoConRef.Close()
            CheckSQLExistence_dfds = True
        Catch ex As Exception
            err_num = Err.Number
            err_desc = Err.Description
            CheckSQLExistence_dfds = False

            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CheckSQLExistence")
            System.Windows.Forms.MessageBox.Show("Error occured while opening connection " & vbCrLf & err_num & vbCrLf & err_desc, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Function

    ''' <summary>
    ''' Builds the connection from the server, auth mode and credentials stored on
    ''' ADConnectionManager, using the given database, which defaults to Master. On success the
    ''' caller's ByRef variable holds an open connection that the caller must close, for example
    ''' with CloseSQLConnection.
    ''' </summary>
    Public Function OpenSQLConnection(ByRef objConnectionObject As SqlConnection, Optional ByVal strDatabaseName As String = "Master") As Boolean
        Dim lResult As Boolean = False

        Dim strConnection As String = String.Empty


        Try

            ' Only the SQL Server back end opens a connection; other back ends return False and
            ' leave objConnectionObject unchanged.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then

                If ADConnectionManager.CurrentAuthMode = 1 Then

                    Dim objBuilder As New SqlConnectionStringBuilder("Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDatabaseName)
                    objBuilder.UserID = If(ADConnectionManager.SQLServerUserName, "")
                    objBuilder.Password = If(ADConnectionManager.SQLServerUserPassword, "")
                    strConnection = objBuilder.ConnectionString
                ElseIf ADConnectionManager.CurrentAuthMode = 0 Then
                    strConnection = "Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & strDatabaseName & _
                                        ";Integrated Security=SSPI"
                End If

                ' The caller's reference is replaced before Open runs, so if Open throws it still
                ' points to the new, unopened connection rather than the one passed in.
                objConnectionObject = New SqlConnection(strConnection)
                objConnectionObject.Open()
                lResult = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "OpenSQLConnection")
            lResult = False
        Finally

        End Try

        OpenSQLConnection = lResult

    End Function

    ''' <summary>
    ''' Returns True only when it actually closed an open connection; a Nothing or already closed
    ''' connection gives False.
    ''' </summary>
    Public Function CloseSQLConnection(ByRef objConnectionObject As SqlConnection, Optional ByVal SetNothing As Boolean = False) As Boolean

        Dim lResult As Boolean = False

        Try

            If objConnectionObject Is Nothing = False Then


                If objConnectionObject.State = ConnectionState.Open Then
                    objConnectionObject.Close()
                    lResult = True
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CloseSQLConnection")
            lResult = False
        Finally
            ' With SetNothing the caller's variable is cleared even when closing failed or nothing
            ' was open.
            If SetNothing = True Then objConnectionObject = Nothing
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Deletes rows from the named table in the given database, for example ("tblX", "db", "ID =
    ''' 5") runs "Delete from tblX Where ID = 5". With no condition every row is deleted.
    ''' </summary>
    Public Function ZapSQLTable(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean

        ' ADO's ExecuteOption value 128 tells the provider that the command returns no records.
        Const adExecuteNoRecords As Short = 128

        Dim adoDevice As Object = Nothing

        Dim strQuery As String = String.Empty

        Try

            If OpenDBConnectionEx(adoDevice, Astr_DbName) = True Then
                ' The table name and condition are added to the text as given, so the caller
                ' supplies any brackets or quoting.
                adoDevice.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)
                ' The result stays False unless the delete ran without an exception, including
                ' when the connection could not be opened.
                ZapSQLTable = True
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ZapSQLTable")
        Finally
            ' The connection is closed whether or not the delete succeeded.
            CloseDBConnectionEx(adoDevice)
        End Try
    End Function

#End Region

End Module
End Namespace
