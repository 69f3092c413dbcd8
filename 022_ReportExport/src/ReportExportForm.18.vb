' Supports the report export form with database and file-system helpers: it records exports in an
' archive-history table, classifies reports by name, opens and closes SQL Server connections,
' drops task-specific SQL tables, reads folder-permission report options and checks access to each
' folder below a share. Each database helper opens its own local connection and recordset and
' releases them in a Finally block or cleanup label, so no open connection is shared between
' calls. Most failures are written to an error log instead of being raised, so callers see them
' only as a False return or unchanged output values. The share check runs from ValidatePath into
' the recursive TraverseDirectory, which calls ValidateFolderPathPermissions for each folder and
' writes results to the caller's StreamWriter.
Imports System.Data.SqlClient
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADExportManager
Imports System.IO

Partial Class ReportExportForm
    Inherits System.Windows.Forms.Form

#Region "Date 20140806 Controls for Maintain History"

    ''' <summary>
    ''' Date        -   08 Aug 2014
    ''' Purpose     -   SaveArchiveHistory create entries in mdb with required details
    ''' </summary>
    ''' <param name="ServerReportName"></param>
    ''' <param name="ExportPath"></param>
    ''' <param name="strRptName"></param>
    ''' <param name="strReportID"></param>
    ''' <param name="strEpdDate"></param>
    ''' <param name="strSrcName"></param>
    ''' <remarks></remarks>
    Private Sub SaveArchiveHistory(ByVal ServerReportName As String, ByVal ExportPath As String, ByVal strRptName As String, ByVal strReportID As String, ByVal strEpdDate As String, ByVal strSrcName As String)
        ' Late-bound ADO objects. They stay Nothing until opened, so the Finally block can close
        ' them whatever point the Try reached.
        Dim objConnection As Object = Nothing
        Dim objRs As Object = Nothing
        Dim strQuery As String = String.Empty
        'get category name
        Dim strRootCategory As String = String.Empty
        Dim strCategory As String = String.Empty

        ' The two category lookups fill their ByRef strings before the archive database is opened.
        ' The root category, not strRptName, is what ends up in the ReportName column.
        Try
            'get root category
            Call GetRootCategory_For_StandardReports(ServerReportName.ToString, strRootCategory)
            'get selected category
            Call GetCategoryForReports(strRootCategory.ToString, strCategory)

            ' The history goes to the database file resolved by ApplicationPath for "Archive.src",
            ' not to the SQL back end used elsewhere in this form.
            If OpenConnection(objConnection, ApplicationPath("Archive.src")) Then
                'write details in to DB
                strQuery = "Select * from [tblArchiveHistory]"
                ' Selecting the whole table with an optimistic lock gives an updatable recordset,
                ' so AddNew and Update can append one row without writing an INSERT statement.
                If OpenRecordSet(objRs, strQuery, objConnection, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, CursorLocation.adUseServer) Then
                    objRs.AddNew()
                    objRs("Archive Name").Value = _taskName.ToString
                    objRs("ServerReportName").Value = ServerReportName.ToString
                    objRs("ExportPath").Value = ExportPath.ToString
                    objRs("ReportName").Value = strRootCategory.ToString
                    objRs("ReportCategory").Value = strCategory.ToString
                    'Maintain history date time
                    objRs("Exported Date").Value = strEpdDate.ToString
                    objRs("Source Name").value = strSrcName.ToString
                    objRs.Update()
                End If
            End If

        Catch ex As Exception
            ' Any failure, including an open or update error, is only logged. The caller cannot
            ' tell whether the history row was written.
            WriteToLogFile(SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "MaintainHistoryInMDB", "")
        Finally
            CloseRecordset(objRs, True)
            CloseConnection(objConnection)
        End Try
    End Sub

    ''' <summary>
    ''' Functions to check if the selected report  is from Built-in reports file
    ''' </summary>
    ''' <param name="reportname">as String</param>
    ''' <returns>as Boolean</returns>
    Public Function IsOnlyDomainReport(ByVal reportname As String) As Boolean
        Try

            ' Only an exact match with one of the seven listed names returns True. Every other
            ' name returns False.
            Select Case reportname
                Case "Report1", "Report2", "Report3", "Report4", "Report5", "Report6", "Report7"
                    'No need to enumerate the entire domain users, since the report can be generated
                    'based on the security group selection.
                    IsOnlyDomainReport = True
                Case Else
                    IsOnlyDomainReport = False
            End Select
        Catch ex As Exception
            WriteToLogFile(SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "IsOnlyDomainReport", "")
        End Try
    End Function

    ''' <summary>
    ''' It is used to check is the selected report is a CustomExport enabled report
    ''' </summary>
    ''' <param name="reportname"></param>
    ''' <returns></returns>
    Public Function ISCustomExport(ByVal reportname As String) As Boolean
        Try
            Select Case reportname
                Case "List of permiss"

            End Select
        Catch ex As Exception
            WriteToLogFile(SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "ISCustomExport", "")
        End Try
    End Function

    ''' <summary>
    ''' Function is used to Create and open connection to the SQL Server
    ''' and return back the connection object
    ''' Created On  -  18th Feb 2009
    ''' </summary>
    ''' <param name="objConnectionObject">as Object</param>
    ''' <param name="strDatabaseName">as String</param>
    ''' <returns>as Boolean</returns>
    ''' <remarks></remarks>
    Public Function OpenSQLConnection(ByRef objConnectionObject As System.Data.SqlClient.SqlConnection, Optional ByVal strDatabaseName As String = "Master") As Boolean
        ' The builder escapes server, database and credential values into a valid connection
        ' string, so none are joined by hand.
        Dim objSqlBuilder As New SqlConnectionStringBuilder
        OpenSQLConnection = False
        'Populate Connection Strings per SQLAuthType
        Dim strConnectionString As String = String.Empty
        Try
            Try
                ' If the auth mode is neither SQL Server nor Windows, the string stays empty and
                ' Open throws. The inner Catch then logs the error and returns False.
                If CurrentAuthMode = AuthenticationMode.SQLServer Then
                    objSqlBuilder.DataSource = SQLServerName
                    ' With no database name given, the connection opens on Master.
                    objSqlBuilder.InitialCatalog = strDatabaseName
                    objSqlBuilder.UserID = SQLServerUserName
                    objSqlBuilder.Password = SQLServerUserPassword
                    strConnectionString = objSqlBuilder.ConnectionString
                ElseIf CurrentAuthMode = AuthenticationMode.Windows Then
                    objSqlBuilder.DataSource = SQLServerName
                    objSqlBuilder.InitialCatalog = strDatabaseName
                    ' Windows mode uses the identity of the running process, so no user name or
                    ' password is set.
                    objSqlBuilder.IntegratedSecurity = True
                    strConnectionString = objSqlBuilder.ConnectionString
                End If
                objConnectionObject = New SqlConnection(strConnectionString)
                objConnectionObject.Open()
                OpenSQLConnection = True
            Catch ex As Exception
                WriteToLogFile(SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "OpenSQLConnection", "")
                OpenSQLConnection = False
            End Try
        Finally
            'Dispose the SQlConnectionStringBuilder object
            objSqlBuilder = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Function is used to Close and Set the connection object to nothing
    ''' Created On  -  18th Feb 2009
    ''' </summary>
    ''' <param name="objConnectionObject">as Object</param>
    ''' <param name="SetNothing">as Boolean</param>
    ''' <returns>as Boolean</returns>
    ''' <remarks>
    ''' Function is used to Close the connection object
    ''' </remarks>
    Public Function CloseSQLConnection(ByRef objConnectionObject As System.Data.SqlClient.SqlConnection, Optional ByVal SetNothing As Boolean = False) As Boolean
        CloseSQLConnection = False
        Try
            'Close the connection if connection state = open
            If Not (objConnectionObject Is Nothing) AndAlso objConnectionObject.State = ConnectionState.Open Then
                objConnectionObject.Close()
                CloseSQLConnection = True
            End If
        Catch Ex As Exception
            WriteToLogFile(SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "CloseSQLConnection", "")
            CloseSQLConnection = False
        Finally
            'user want to set objConnectionObject to nothing
            If SetNothing Then
                objConnectionObject = Nothing
            End If
        End Try
    End Function

    Public Function DropTaskSQLTables_test(ByVal strDatabase As String) As Boolean
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim strSQLQuery As String = String.Empty
        Try
            ' Runs only when the back end is SQL Server. With any other back end the method does
            ' nothing.
            If BackEndDatabase = AuthenticationMode.SQLServer Then
                If OpenDBConnectionEx(objConn, strDatabase) Then
                    ' Matches every object whose name starts with the SQL table prefix plus the
                    ' task timestamp. For example, a prefix "P_" and timestamp "T1" match
                    ' "P_T1Users" and "P_T1Groups", and each is dropped in turn.
                    strSQLQuery = "Select name from sys.objects where name like " & Quotes(SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "%")
                    If OpenRecordsetEx(objConn, objRs, strSQLQuery) Then
                        Do While Not objRs.Eof
                            objConn.Execute("Drop table [dbo]. [" & objRs("name").Value & "]")
                            objRs.MoveNext()
                        Loop
                    End If
                    CloseRecordsetEx(objRs)
                End If
                CloseDBConnectionEx(objConn)
            End If

        Catch ex As Exception
            WriteToLogFile(SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "DropSQLTables", "")
        Finally
            CloseRecordsetEx(objRs)
            CloseDBConnectionEx(objConn)
        End Try
    End Function

    Public Function DropTaskSQLTablesNew(ByVal strDatabase As String) As Boolean
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim strSQLQuery As String = String.Empty
        Try
            ' Same flow as the method above: only for a SQL Server back end, and every object
            ' named with the prefix and timestamp is dropped, one Execute per row.
            If BackEndDatabase = AuthenticationMode.SQLServer Then
                If OpenDBConnectionEx(objConn, strDatabase) Then
                    strSQLQuery = "Select name from sys.objects where name like " & Quotes(SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "%")
                    If OpenRecordsetEx(objConn, objRs, strSQLQuery) Then
                        Do While Not objRs.Eof
                            objConn.Execute("Drop table [dbo]. [" & objRs("name").Value & "]")
                            objRs.MoveNext()
                        Loop
                    End If
                    CloseRecordsetEx(objRs)
                End If
                CloseDBConnectionEx(objConn)
            End If

        Catch ex As Exception
            WriteToLogFile(SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "DropSQLTables", "")
        Finally
            CloseRecordsetEx(objRs)
            CloseDBConnectionEx(objConn)
        End Try
    End Function

    Public Sub GetFolderPermBuiltinReportLevelOptions(ByVal strDBFullPath As String, ByVal strReportID As String, _
                                                        ByRef blnHideIdenticalPermissions As Boolean, ByVal strResName As String, _
                                                        ByRef blnIncludeMembership As Boolean, ByRef blnIncludeSid As Boolean, _
                                                        ByRef strValidate As String, ByRef strSkipCollection As String, _
                                         ByRef ValdSMTPServer As String, ByRef ValdMailBody As String, _
                                         ByRef ValdMailSubject As String, ByRef ValdFromAddress As String, _
                                         ByRef ValdToAddress As String, _
                                                    Optional ByVal strTaskName As String = "")

        ' Errors jump to ErrHandler, which logs them and resumes at CleanUp, so open objects are
        ' released on failure too.
        On Error GoTo ErrHandler
        Dim objConnection As Object = Nothing
        Dim objReport As Object = Nothing
        Dim blnOK As Boolean = False
        Dim blnRecordSetOpen As Boolean = False

        ' Only this output is reset. The other ByRef outputs keep the caller's values unless a row
        ' is found.
        blnHideIdenticalPermissions = False

        ' Runs when either the report ID or the task name is given. The report ID plays no other
        ' part in the query.
        If ISEmpty(strReportID) = False Or ISEmpty(strTaskName) = False Then

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = AuthenticationMode.Windows Then
                objConnection = CreateObject("ADODB.Connection")
                blnOK = OpenConnection(objConnection, strDBFullPath)
                ' For the file-based back end the resource-name infix is dropped, so the table
                ' name is just the prefix plus tblFolderPermReportLevelOptions.
                strResName = ""
            Else
                blnOK = OpenDBConnectionEx(objConnection, strDBFullPath)
            End If

            If blnOK = True Then

                Dim strSQL2 As String = Nothing
                Dim strFieldList As String = Nothing

                strSQL2 = "SELECT * FROM [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & strResName & "tblFolderPermReportLevelOptions] "

                'Taskname specific
                If ISEmpty(strTaskName) = False Then
                    If ISEmpty(strFieldList) = False Then
                        strFieldList = " AND [TaskName] = " & Quotes(strTaskName)
                    Else
                        strFieldList = " WHERE [TaskName] = " & Quotes(strTaskName)
                    End If
                End If

                strSQL2 &= strFieldList

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = AuthenticationMode.Windows Then
                    objReport = CreateObject("ADODB.Recordset")
                    blnRecordSetOpen = OpenRecordSet(objReport, strSQL2, objConnection, CursorType.adOpenForwardOnly, LockType.adLockReadOnly, CursorLocation.adUseServer)
                Else
                    blnRecordSetOpen = OpenRecordsetEx(objConnection, objReport, strSQL2)
                End If

                If blnRecordSetOpen = True Then
                    ' Values come from the first row only. "Y" maps to True and any other value to
                    ' False.
                    If Not objReport.EOF Then
                        blnHideIdenticalPermissions = IIf(objReport("Hide Identical Permissions").Value = "Y", True, False)
                        blnIncludeMembership = IIf(objReport("Include Membership").Value = "Y", True, False)
                        blnIncludeSid = IIf(objReport("Include SID").Value = "Y", True, False)

                        ' These text settings are copied with ToString, so a database null arrives
                        ' as an empty string.
                        strValidate = objReport("CanValidate").Value.ToString()
                        strSkipCollection = objReport("SkipCollection").Value.ToString()
                        ValdSMTPServer = objReport("ValdSMTPServer").Value.ToString()
                        ValdMailBody = objReport("ValdMailBody").Value.ToString()
                        ValdMailSubject = objReport("ValdMailSubject").Value.ToString()
                        ValdFromAddress = objReport("ValdFromAddress").Value.ToString()
                        ValdToAddress = objReport("ValdToAddress").Value.ToString()

                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = AuthenticationMode.Windows Then
                        CloseRecordset(objReport, True)
                    Else
                        CloseRecordsetEx(objReport)
                    End If

                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = AuthenticationMode.Windows Then
                    CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If

            End If

        End If

' Reached both after the normal path and through Resume CleanUp after an error, so objects are
' closed whichever way the method ends.
CleanUp:
        If Not objReport Is Nothing Then
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = AuthenticationMode.Windows Then
                CloseRecordset(objReport, True)
            Else
                CloseRecordsetEx(objReport)
            End If
        End If

        If Not objConnection Is Nothing Then
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = AuthenticationMode.Windows Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

        Exit Sub
ErrHandler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetFolderPermBuiltinReportLevelOptions")
        Resume CleanUp
    End Sub

    Public Sub ValidatePath(ByVal SharePath As String, ByRef FolderCount As UInt64, ByRef swWriter As System.IO.StreamWriter)
        Try
            swWriter.WriteLine("Started at: " & Date.Now())

            ' FolderCount is not reset here, so the caller's starting value is added to. For
            ' example, a share with two subfolders, one of which has three children, adds 5. The
            ' share root itself is not counted.
            TraverseDirectory(True, SharePath, swWriter, FolderCount)
            swWriter.WriteLine("Ended at: " & Date.Now())
            swWriter.WriteLine("Total Folders: " & FolderCount)
        Catch ex As Exception
            ' Any failure, including a write to swWriter, is shown to the user in a dialog and not
            ' logged.
            MessageBox.Show(ex.Message)
        Finally

        End Try
    End Sub

    Public Sub TraverseDirectory(ByVal blnEnumSubFolder As Boolean, ByVal targetDirectory As String, ByRef swWriter As System.IO.StreamWriter, ByRef FolderCount As UInt64)
        ' Errors do not stop the walk. If GetDirectories fails, subfolders stays Nothing and this
        ' folder is skipped.
        On Error Resume Next
        Dim singlefolderPath As String

        Dim subfolders As String() = Directory.GetDirectories(targetDirectory)

        If Not subfolders Is Nothing Then
            For Each singlefolderPath In subfolders

                ' An empty entry ends the loop for this folder instead of being skipped.
                If Not String.IsNullOrEmpty(singlefolderPath) Then
                    ' Each folder is counted before its access check and before its children are
                    ' visited, so a folder whose check fails is still counted.
                    FolderCount += 1
                    ValidateFolderPathPermissions(singlefolderPath, swWriter)

                    If blnEnumSubFolder Then
                        TraverseDirectory(blnEnumSubFolder, singlefolderPath, swWriter, FolderCount)
                    End If
                Else
                    Exit For
                End If

                ' Any error raised while handling a folder or its subtree is written to the log
                ' against that folder's path.
                If Err.Number <> 0 Then
                    swWriter.WriteLine("Folder Path " & singlefolderPath & " resulted in error :" & Err.Description)
                End If
            Next
        End If

    End Sub

    Public Function ValidateFolderPathPermissions(ByVal SharepathToValidate As String, ByRef swWriter As System.IO.StreamWriter) As Boolean
        ValidateFolderPathPermissions = False
        Try

            Dim DirSecurity As System.Security.AccessControl.DirectorySecurity

            ' Reading the folder's access control list is the test: success returns True. Any
            ' exception, such as denied access, is written to the log and returns False.
            DirSecurity = Directory.GetAccessControl(SharepathToValidate)
            ValidateFolderPathPermissions = True
            DirSecurity = Nothing

        Catch ex As Exception
            swWriter.WriteLine("Accessing path " & SharepathToValidate & " resulted in error :" & Err.Description)
            ValidateFolderPathPermissions = False
        End Try
    End Function


#End Region
End Class
