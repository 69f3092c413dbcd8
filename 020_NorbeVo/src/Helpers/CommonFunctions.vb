Namespace Helpers
''' <summary>
''' Store helpers of the user and share profiles: the log file, creating the Access file or the SQL
''' Server database of a store, and reading the saved profiles back. The Access stores are read
''' through ADODB; the SQL Server ones through 018's OpenDBConnectionEx, with the table prefix of
''' ADConnectionManager.GetSQLTablesName.
''' </summary>
Public Module CommonFunctions

    Public Function ISEmpty(ByVal strValue As String) As Boolean
        Return ARKWECommon.mGlob.ISEmpty(strValue)
    End Function

    ''' <summary>Appends one dated line to the log; an empty path writes nothing.</summary>
    Public Sub WriteToLogFile(ByVal strLogFilePathName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String, Optional ByVal strHostName As String = "")
        On Error Resume Next
        If ISEmpty(strLogFilePathName) Then Exit Sub
        System.IO.File.AppendAllText(strLogFilePathName, Format(Now, "MM-dd-yyyy HH:mm:ss") & Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & lngErrorNumber & vbTab & strErrorMessage & vbCrLf)
    End Sub

    ''' <summary>Creates an empty Access file (Jet 4) at strPath.</summary>
    Public Function CreateMDB(ByVal strPath As String, ByVal strLogFile As String) As Boolean
        Try
            Dim objCatalog As Object = CreateObject("ADOX.Catalog")
            objCatalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath)
            objCatalog = Nothing
            Return True
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, ex.Message, "CommonFunctions", "CreateMDB")
            Return False
        End Try
    End Function

    ''' <summary>True when the SQL Server database strDatabaseName can be opened.</summary>
    Public Function CheckSQLExistence(ByVal strDatabaseName As String, ByVal strLogFile As String) As Boolean
        Dim objCn As Object = Nothing
        Try
            Return ARKWECommon.mGlob.OpenDBConnectionEx(objCn, strDatabaseName)
        Finally
            ARKWECommon.mGlob.CloseDBConnectionEx(objCn)
        End Try
    End Function

    ''' <summary>Creates the SQL Server database strDatabaseName through the master catalog.</summary>
    Public Function CreateSQLDatabase(ByVal strDatabaseName As String, ByVal strLogFile As String) As Boolean
        Dim objCn As Object = Nothing
        Try
            If Not ARKWECommon.mGlob.OpenDBConnectionEx(objCn, "master") Then Return False
            objCn.Execute("CREATE DATABASE [" & Replace(strDatabaseName, "]", "]]") & "]", , adExecuteNoRecords)
            Return True
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, ex.Message, "CommonFunctions", "CreateSQLDatabase")
            Return False
        Finally
            ARKWECommon.mGlob.CloseDBConnectionEx(objCn)
        End Try
    End Function

    ''' <summary>True when the open SQL Server connection has a table named strTableName.</summary>
    Public Function ResourceTableExistsSQL(ByVal objCn As Object, ByVal strTableName As String, ByVal strLogFile As String) As Boolean
        Try
            Dim objCmd As Object = CreateObject("ADODB.Command")
            objCmd.ActiveConnection = objCn
            objCmd.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = ?"
            objCmd.Parameters.Append(objCmd.CreateParameter("TableName", 202, 1, Math.Max(1, Len(strTableName)), strTableName))
            Dim objRs As Object = objCmd.Execute()
            Return CInt(objRs.Fields(0).Value) > 0
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, ex.Message, "CommonFunctions", "ResourceTableExistsSQL")
            Return False
        End Try
    End Function

    ''' <summary>True when the SQL Server database strDatabaseName holds the table strTableName.</summary>
    Public Function CheckProfileTableExistence(ByVal strDatabaseName As String, ByVal strLogFile As String, ByVal strTableName As String) As Boolean
        Dim objCn As Object = Nothing
        Try
            If Not ARKWECommon.mGlob.OpenDBConnectionEx(objCn, strDatabaseName) Then Return False
            Return ResourceTableExistsSQL(objCn, strTableName, strLogFile)
        Finally
            ARKWECommon.mGlob.CloseDBConnectionEx(objCn)
        End Try
    End Function

    ''' <summary>The distinct profile names of the share profile store, in name order.</summary>
    Public Sub GetShareSavedProfileListFromDB(ByVal strDatabasePath As String, ByRef lstProfileList As List(Of String), ByVal strLogFile As String)
        ReadColumn(strDatabasePath, "SELECT DISTINCT [Profile Name] FROM [" & StoreTable("SCPRSHARE", "tblShareSavedProfileDetails") & "] ORDER BY [Profile Name]", lstProfileList, strLogFile)
    End Sub

    ''' <summary>The shares saved under strProfileName, each with its domain.</summary>
    Public Function GetShareProfileSavedShares(ByVal strProfileName As String, ByVal strDatabasePath As String) As List(Of ARKWECommon.ShareDomainWrapper)
        Dim lstShares As New List(Of ARKWECommon.ShareDomainWrapper)
        Dim objCn As Object = Nothing
        If Not OpenStore(objCn, strDatabasePath) Then Return lstShares
        Try
            Dim objRs As Object = Run(objCn, "SELECT [Share Path], [DomainName] FROM [" & StoreTable("SCPRSHARE", "tblShareSavedProfileDetails") & "] WHERE [Profile Name] = ?", strProfileName)
            Do While Not objRs.EOF
                Dim objShare As New ARKWECommon.ShareDomainWrapper
                objShare.SharePath = objRs("Share Path").Value & ""
                objShare.DomainName = objRs("DomainName").Value & ""
                lstShares.Add(objShare)
                objRs.MoveNext()
            Loop
        Finally
            CloseStore(objCn)
        End Try
        Return lstShares
    End Function

    ''' <summary>The profile names of the account profile store, in name order.</summary>
    Public Sub GetUserSavedProfileListFromDB(ByVal strDatabasePath As String, ByRef lstProfileList As List(Of String), ByVal strLogFile As String)
        ReadColumn(strDatabasePath, "SELECT [Profile Name] FROM [" & StoreTable("SCPRUSER", "tblUserSavedProfiles") & "] ORDER BY [Profile Name]", lstProfileList, strLogFile)
    End Sub

    ''' <summary>
    ''' The accounts saved under strProfileName, grouped by host: each key is a host name, its list
    ''' the accounts as "name|type". False when the store cannot be read.
    ''' </summary>
    Public Function GetUserProfileSavedAccounts(ByVal strProfileName As String, ByVal strDatabasePath As String, ByRef dctAccount As Dictionary(Of String, List(Of String)), ByVal strLogFile As String) As Boolean
        Dim objCn As Object = Nothing
        If dctAccount Is Nothing Then dctAccount = New Dictionary(Of String, List(Of String))
        Try
            If Not OpenStore(objCn, strDatabasePath) Then Return False
            Dim objRs As Object = Run(objCn, "SELECT [Host Name], [Account Name], [Account Type] FROM [" & StoreTable("SCPRUSER", "tblUserSavedProfileDetails") & "] WHERE [Profile Name] = ?", strProfileName)
            Do While Not objRs.EOF
                Dim strHost As String = objRs("Host Name").Value & ""
                If Not dctAccount.ContainsKey(strHost) Then dctAccount.Add(strHost, New List(Of String))
                dctAccount(strHost).Add(objRs("Account Name").Value & "|" & objRs("Account Type").Value)
                objRs.MoveNext()
            Loop
            Return True
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, ex.Message, "CommonFunctions", "GetUserProfileSavedAccounts")
            Return False
        Finally
            CloseStore(objCn)
        End Try
    End Function

    ''' <summary>Opens an OLE DB connection to the Access file DataSource.</summary>
    Public Function OpenOLEDBConnection(ByRef dbConnection As System.Data.OleDb.OleDbConnection, ByVal DataSource As String) As Boolean
        Try
            dbConnection = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DataSource)
            dbConnection.Open()
            Return True
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, "CommonFunctions", "OpenOLEDBConnection")
            Return False
        End Try
    End Function

    Public Function CloseOLEDBConnection(ByRef dbConnection As System.Data.OleDb.OleDbConnection) As Boolean
        If dbConnection Is Nothing Then Return False
        dbConnection.Close()
        dbConnection = Nothing
        Return True
    End Function

    ' The table of a store: the Access name, or on SQL Server the prefixed name with the store's tag.
    Friend Function StoreTable(ByVal strSqlTag As String, ByVal strTable As String) As String
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then Return strTable
        Return ARKWECommon.ADConnectionManager.GetSQLTablesName() & strSqlTag & strTable
    End Function

    ' Opens the Access file or the SQL Server database of a store.
    Friend Function OpenStore(ByRef objCn As Object, ByVal strDatabasePath As String) As Boolean
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then Return ARKWECommon.mGlob.OpenConnection(objCn, strDatabasePath)
        Return ARKWECommon.mGlob.OpenDBConnectionEx(objCn, strDatabasePath)
    End Function

    Friend Sub CloseStore(ByRef objCn As Object)
        If objCn Is Nothing Then Exit Sub
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then ARKWECommon.mGlob.CloseConnection(objCn) Else ARKWECommon.mGlob.CloseDBConnectionEx(objCn)
    End Sub

    ' Runs strSql with its "?" values bound in order (text) and returns the recordset.
    Friend Function Run(ByVal objCn As Object, ByVal strSql As String, ByVal ParamArray arrValues() As Object) As Object
        Dim objCmd As Object = CreateObject("ADODB.Command")
        objCmd.ActiveConnection = objCn
        objCmd.CommandText = strSql
        For Each objValue As Object In arrValues
            objCmd.Parameters.Append(objCmd.CreateParameter("", 202, 1, Math.Max(1, Len(CStr(objValue))), CStr(objValue)))
        Next
        Return objCmd.Execute()
    End Function

    Private Sub ReadColumn(ByVal strDatabasePath As String, ByVal strSql As String, ByRef lstValues As List(Of String), ByVal strLogFile As String)
        Dim objCn As Object = Nothing
        If lstValues Is Nothing Then lstValues = New List(Of String)
        Try
            If Not OpenStore(objCn, strDatabasePath) Then Exit Sub
            Dim objRs As Object = Run(objCn, strSql)
            Do While Not objRs.EOF
                lstValues.Add(objRs.Fields(0).Value & "")
                objRs.MoveNext()
            Loop
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, ex.Message, "CommonFunctions", "ReadColumn")
        Finally
            CloseStore(objCn)
        End Try
    End Sub

End Module
End Namespace
