Imports System.IO

''' <summary>
''' The runner's own globals: the back end and SQL Server sign-in of the task (set at start), the
''' export folder of the running report, and the host selection of a report read from the schedule
''' database (tblScheduleTaskDetails and tblHostsCredential as 015's DataHandler makes them; on SQL
''' Server with the table prefix and "Info"). Everything else the runner uses is 010's
''' Hyper_V_Suite_Common.mGlob.
''' </summary>
Public Module mGlob

    Public BackEndDatabase As Integer
    Public SQLServerName As String = String.Empty
    Public SQLServerUserName As String = String.Empty
    Public SQLServerUserPassword As String = String.Empty
    Public CurrentAuthMode As Integer
    Public ReportExportPath As String = String.Empty

    Public Sub WriteToLogFile(ByVal strLogFilePathName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String, Optional ByVal strHostName As String = "")
        Hyper_V_Suite_Common.mGlob.WriteToLogFile(strLogFilePathName, lngErrorNumber, strErrorMessage, strModuleName, strFunctionName, strHostName)
    End Sub

    ''' <summary>A file in the export folder of the running report.</summary>
    Public Function ReportExportFolderPath(ByVal strFileName As String) As String
        Return ReportExportPath & IIf(Right(ReportExportPath, 1) = "\", "", "\") & strFileName
    End Function

    Public Function CreateFolder(ByVal strFolderPathName As String) As Boolean
        Try
            MkDir(strFolderPathName)
            Return True
        Catch ex As Exception
            WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "CreateFolder")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The database of the first "Database Details" row of SQLServerDetails.xml that names one,
    ''' with its Windows sign-in flag, SQL Server and user; empty when the file holds none.
    ''' </summary>
    Public Function FindDatabase(ByVal FilePath As String, ByRef blnIsWindows As Boolean, ByRef strSQLServerName As String, ByRef strSQLServerUserName As String) As String
        Dim strDatabase As String = String.Empty
        Dim ds As New DataSet("DATABASEPROFILE")
        Try
            If File.Exists(FilePath) Then
                ds.ReadXml(FilePath)
                For Each row As DataRow In ds.Tables("Database Details").Select("[DATABASE]<>''")
                    strDatabase = row("DATABASE").ToString()
                    blnIsWindows = CBool(row("Iswindows").ToString())
                    strSQLServerName = row("SQLServerName").ToString()
                    strSQLServerUserName = row("SQLServerUserName").ToString()
                    Exit For
                Next
            End If
        Catch ex As Exception
            WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "FindDatabase")
        End Try
        Return strDatabase
    End Function

    ''' <summary>Hosts chosen for a report of the task: host name to IsHostResource ("Y" whole host, "N" chosen VMs).</summary>
    Public Sub GetSelectedHosts(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByRef lstHosts As Dictionary(Of String, String))
        For Each row As DataRow In ReadSchedule(strDatabaseName, "SELECT [Host Name], [IsHostResource] FROM [{0}tblScheduleTaskDetails] WHERE [TaskName] = ? AND [Report Name] = ?", strTaskName, strReportName).Rows
            If Not lstHosts.ContainsKey(row("Host Name")) Then lstHosts.Add(row("Host Name"), row("IsHostResource"))
        Next
    End Sub

    Public Sub GetHsotDomain(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef strDomainName As String)
        For Each row As DataRow In ReadSchedule(strDatabaseName, "SELECT DomainName FROM [{0}tblScheduleTaskDetails] WHERE [TaskName] = ? AND [Report Name] = ? AND [Host Name] = ?", strTaskName, strReportName, strHostName).Rows
            strDomainName = row("DomainName")
        Next
    End Sub

    ''' <summary>The account the task connects to a host with (stored under the host's name); unchanged when none is stored.</summary>
    Public Sub GetDomainCredential(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef strUserName As String, ByRef strPassword As String)
        For Each row As DataRow In ReadSchedule(strDatabaseName, "SELECT [User Name], [Password] FROM [{0}tblHostsCredential] WHERE [TaskName] = ? AND DomainName = ?", strTaskName, strHostName).Rows
            strUserName = row("User Name")
            strPassword = row("Password")
        Next
    End Sub

    Public Sub GetSelectedHostVMS(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef lstVMs As List(Of String))
        For Each row As DataRow In ReadSchedule(strDatabaseName, "SELECT [VM Name] FROM [{0}tblScheduleTaskDetails] WHERE [TaskName] = ? AND [Report Name] = ? AND [Host Name] = ?", strTaskName, strReportName, strHostName).Rows
            If Not String.IsNullOrEmpty(row("VM Name")) AndAlso Not lstVMs.Contains(row("VM Name")) Then lstVMs.Add(row("VM Name"))
        Next
    End Sub

    ''' <summary>
    ''' Rows of a query on the schedule database (the Access file by path, or the SQL Server
    ''' database by name), the values bound to its "?" parameters; no rows when it cannot be read.
    ''' </summary>
    Private Function ReadSchedule(ByVal strDatabaseName As String, ByVal strQuery As String, ByVal ParamArray Values() As Object) As DataTable
        Dim dtRows As New DataTable
        Dim objConn As Object = Nothing
        Dim objCommand As Object
        Dim objRS As Object
        Try
            If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                If Not Hyper_V_Suite_Common.mGlob.OpenConnection(objConn, strDatabaseName) Then Return dtRows
                strQuery = String.Format(strQuery, "")
            Else
                If Not Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConn, strDatabaseName) Then Return dtRows
                strQuery = String.Format(strQuery, Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "Info")
            End If
            objCommand = CreateObject("ADODB.Command")
            objCommand.ActiveConnection = objConn
            objCommand.CommandText = strQuery
            For Each value As Object In Values
                objCommand.Parameters.Append(objCommand.CreateParameter("", 200, 1, 255, value))
            Next
            objRS = objCommand.Execute()
            For i As Integer = 0 To objRS.Fields.Count - 1
                dtRows.Columns.Add(objRS.Fields(i).Name)
            Next
            Do While Not objRS.EOF
                Dim row As DataRow = dtRows.NewRow()
                For i As Integer = 0 To objRS.Fields.Count - 1
                    row(i) = IIf(IsDBNull(objRS.Fields(i).Value), "", objRS.Fields(i).Value)
                Next
                dtRows.Rows.Add(row)
                objRS.MoveNext()
            Loop
            objRS.Close()
        Catch ex As Exception
            WriteToLogFile(Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "ReadSchedule")
        Finally
            Hyper_V_Suite_Common.mGlob.CloseConnection(objConn)
        End Try
        Return dtRows
    End Function

End Module
