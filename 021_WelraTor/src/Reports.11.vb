Imports System.IO
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon
Imports IxtaVik
Imports Utilities.DatabaseHelpers

Partial Public Class Reports

#Region "Private Function"
    ''' <summary>
    ''' This function get Shared folder selected in report
    ''' </summary>
    ''' <param name="SearchFileReportID">This variable contain the report ID</param>
    ''' <param name="FileFolder">This variable specify the folder path/folder name</param>
    Private Function GetSelectedSharedFolders(ByRef SearchFileReportID As String, Optional ByVal FileFolder As String = "[Folder Path]") As String

        ' Errors are logged and the function still returns through ExitHandler, which closes
        ' whatever was opened.
        On Error GoTo ErrorHandler

        Dim ADORs As Object
        Dim ADOCn As Object
        Dim StrValPath As String

        ADORs = Nothing
        ADOCn = Nothing

        StrValPath = ""
        GetSelectedSharedFolders = ""

        ADORs = CreateObject("ADODB.Recordset")
        ADOCn = CreateObject("ADODB.Connection")
        ' The result is reset to Nothing here. If anything fails before the filter is built,
        ' callers get Nothing and not an empty string, so they must handle both.
        GetSelectedSharedFolders = Nothing

        ' The Access back end opens the Jet provider on the Reports database. SQL Server uses the
        ' prefixed and timestamped table.
        If BackEndDatabase = BackEnd.SQL_Server Then
            OpenDBConnectionEx(ADOCn, GetSQLDBName())

            ADORs.Open("Select [Folder Path] from [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblSharedFoldersList] where [ReportID] = " & Quotes(SearchFileReportID), ADOCn, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly)
        Else
            ADOCn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))

            ADORs.Open("Select [Folder Path] from tblSharedFoldersList where [ReportID] = " & Quotes(SearchFileReportID), ADOCn, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly)
        End If

        Do While Not ADORs.EOF
            ' Each folder row adds one clause, and clauses are joined with " or ". For rows
            ' \\srv\a and \\srv\b with the default column this gives ([Folder Path] like
            ' '%\\srv\a%') or ([Folder Path] like '%\\srv\b%'). The % wildcards on both sides also
            ' match any path that merely contains the folder, such as its subfolders.
            StrValPath = StrValPath & IIf(StrValPath = "", "", " or ") & "(" & FileFolder & " like " & Quotes("%" & ADORs("folder path").Value & "%") & ")"

            ADORs.MoveNext()
        Loop

        If StrValPath <> "" Then
            GetSelectedSharedFolders = "(" & StrValPath & ")"
        End If

ExitHandler:
        If ADORs IsNot Nothing Then
            CloseRecordset(ADORs, True)
        End If
        If ADOCn IsNot Nothing Then
            CloseConnection(ADOCn)
        End If

        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "Reports", "GetSelectedSharedFolders")
        ' On any failure the result is Nothing, even if part of the filter was already built.
        GetSelectedSharedFolders = Nothing
        Resume ExitHandler

    End Function

    ''' <summary>
    ''' This function get the options folder added for folder permission report
    ''' </summary>
    ''' <param name="SharedFolderPath">This variable specify the folder path/folder name</param>
    ''' <param name="strDBName">This variable specify the tool back-end database path</param>
    ''' <param name="SearchFileReportID">This variable contain the report ID</param>
    ''' <param name="IncludeSubfolder">This variable specify to include the sub-folders or not</param>
    ''' <param name="FolderLevel">This variable specify the folder level if Include Sub-folder is Y</param>
    ''' <param name="strDomainName">This variable specify the report domain name</param>
    Private Sub GetFolderOptionsForSharedFolder(ByRef SharedFolderPath As Object, ByVal strDBName As String, ByVal SearchFileReportID As String, ByRef IncludeSubfolder As Boolean, ByRef FolderLevel As Short, ByRef strDomainName As String)
        Dim ADORsFolder As Object
        Dim ADOCnFolder As Object
        Dim strQuery As String

        ADOCnFolder = Nothing
        ADORsFolder = Nothing

        Try
            ' The defaults are set before the lookup, so a folder with no matching row comes back
            ' as no subfolders and level 0. strDomainName is only written when a row is found.
            IncludeSubfolder = False
            FolderLevel = 0

            If BackEndDatabase = BackEnd.Access_MDB Then

                'Open connection to report db
                ADOCnFolder = CreateObject("ADODB.Connection")
                ADOCnFolder.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBName)

                'Check if the ADO connection is open or not
                If ADOCnFolder.State Then
                    ADORsFolder = CreateObject("ADODB.Recordset")
                    strQuery = String.Empty

                    ' Search reports key their rows by TaskName, and other reports by ReportID.
                    ' The same ID string is matched against a different column.
                    If IsSearchReport Then
                        strQuery = "SELECT * FROM [tblSharedFoldersList] WHERE [Folder Path] = " & Quotes(SharedFolderPath) & " AND [TaskName] = " & Quotes(SearchFileReportID)
                    Else
                        strQuery = "SELECT * FROM [tblSharedFoldersList] WHERE [Folder Path] = " & Quotes(SharedFolderPath) & " AND [ReportID] = " & Quotes(SearchFileReportID)
                    End If

                    'Open recordset for a query.
                    'SearchFileReportID - Query for which data need to get 
                    ADORsFolder.Open(strQuery, ADOCnFolder, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly)

                    'Check if the ADO recordset is initialized or not
                    If ADORsFolder.State Then
                        ' Only the first matching row is read, so duplicate rows for one folder
                        ' and report are ignored.
                        If Not ADORsFolder.EOF Then
                            IncludeSubfolder = ADORsFolder("Include subFolders").Value
                            FolderLevel = ADORsFolder("Folder Level").Value
                            strDomainName = ADORsFolder("DomainName").Value
                        End If
                        ADORsFolder.Close()
                    End If
                    ADOCnFolder.Close()
                End If
            ElseIf BackEndDatabase = BackEnd.SQL_Server Then

                OpenDBConnectionEx(ADOCnFolder, strDBName)
                If ADOCnFolder.State Then
                    Dim strQry As String = String.Empty

                    If IsSearchReport Then
                        ' On SQL Server, table names carry the GetSQLTablesName() prefix plus the
                        ' handler's timestamp. A query that omits either will address a different
                        ' table.
                        strQry = "SELECT * FROM [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblSharedFoldersList] WHERE [Folder Path] = " & Quotes(SharedFolderPath) & " AND [TaskName] = " & Quotes(SearchFileReportID)
                    Else
                        strQry = "SELECT * FROM [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblSharedFoldersList] WHERE [Folder Path] = " & Quotes(SharedFolderPath) & " AND [ReportID] = " & Quotes(SearchFileReportID)
                    End If

                    OpenRecordsetEx(ADOCnFolder, ADORsFolder, strQry)
                    If ADORsFolder.State Then
                        If Not ADORsFolder.EOF Then
                            IncludeSubfolder = ADORsFolder("Include subFolders").Value
                            FolderLevel = ADORsFolder("Folder Level").Value
                            strDomainName = ADORsFolder("DomainName").Value
                        End If
                        ADORsFolder.Close()
                    End If
                    ADOCnFolder.Close()
                End If
            End If
        Catch ex As Exception
            ' Only objects that were created and are still open are closed, so this is safe to
            ' reach after a failure at any step.
            If Not ADORsFolder Is Nothing Then
                If ADORsFolder.State Then
                    ADORsFolder.Close()
                End If
            End If

            If Not ADOCnFolder Is Nothing Then
                If ADOCnFolder.State Then
                    ADOCnFolder.Close()
                End If
            End If

            ADOCnFolder = Nothing
            ADORsFolder = Nothing

            WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "GetFolderOptionsForSharedFolder")

        End Try
    End Sub

    ''' <summary>
    ''' This function get folder permission report properites
    ''' </summary>
    ''' <param name="strDBName">This variable specify the tool back-end database path</param>
    ''' <param name="SearchFileReportID">This variable contain the report ID</param>
    ''' <param name="HideIdenticalPermissions">This variable specify to hide the identical permission or not</param>
    ''' <param name="IncludeFiles">This variable specify to include the files or not</param>
    ''' <param name="IncludeMembershipOnSharedPermission">This variable specify the membership permission to include or not</param>
    ''' <param name="IncludeSid">This variable specify the SID to include or not</param>
    ''' <param name="Include_Files_Default">This parameter indicates to get the default value for include file or not.</param>
    Private Sub LoadFolderPermissionOptions(ByVal strDBName As String, ByVal SearchFileReportID As String, ByRef HideIdenticalPermissions As Boolean, ByRef IncludeFiles As Boolean, ByRef IncludeMembershipOnSharedPermission As Boolean, ByRef IncludeSid As Boolean, Optional ByRef Include_Files_Default As Boolean = True)

        Dim rsFoldersOptions As Object
        Dim cn As Object
        Dim strRetrieveFieldRs As String
        On Error GoTo ErrorHandler

        cn = Nothing
        rsFoldersOptions = Nothing

        ' Only this flag is reset here. The other outputs keep the caller's values when no options
        ' row exists.
        HideIdenticalPermissions = False

        If BackEndDatabase = BackEnd.Access_MDB Then

            If OpenConnection(cn, strDBName) Then
                Dim strRs As String
                strRs = String.Empty

                If IsSearchReport Then
                    strRs = "SELECT * FROM [tblFolderPermReportLevelOptions] WHERE [TaskName] = " & Quotes(SearchFileReportID)
                Else
                    strRs = "SELECT * FROM [tblFolderPermReportLevelOptions] WHERE [ReportID] = " & Quotes(SearchFileReportID)
                End If

                If OpenRecordSet(rsFoldersOptions, strRs, cn, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly, RecordsetCursorLocation.adUseServer) Then
                    If Not rsFoldersOptions.EOF Then
                        ' Flags are stored as "Y"; any other value, including "N", reads as False.
                        HideIdenticalPermissions = IIf(rsFoldersOptions("Hide Identical Permissions").Value = "Y", True, False)
                        IncludeMembershipOnSharedPermission = IIf(rsFoldersOptions("Include Membership").Value = "Y", True, False)
                        IncludeSid = IIf(rsFoldersOptions("Include SID").Value = "Y", True, False)
                        ' IncludeFiles is only read for search reports. For other reports it keeps
                        ' the value passed in.
                        If IsSearchReport Then
                            IncludeFiles = IIf(rsFoldersOptions("Include Files").Value = "Y", True, False)
                        End If

                    End If
                    CloseRecordset(rsFoldersOptions, True)
                End If
                CloseConnection(cn)
            End If
        ElseIf BackEndDatabase = BackEnd.SQL_Server Then

            If OpenDBConnectionEx(cn, strDBName) Then
                strRetrieveFieldRs = String.Empty
                If IsSearchReport Then
                    strRetrieveFieldRs = "SELECT * FROM [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolderPermReportLevelOptions]  WHERE [TaskName] = " & Quotes(SearchFileReportID)
                Else
                    strRetrieveFieldRs = "SELECT * FROM [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolderPermReportLevelOptions]  WHERE [ReportID] = " & Quotes(SearchFileReportID)
                End If

                If OpenRecordsetEx(cn, rsFoldersOptions, strRetrieveFieldRs) Then
                    If Not rsFoldersOptions.EOF Then
                        ' On SQL Server only these two flags are read.
                        ' IncludeMembershipOnSharedPermission and IncludeSid keep the caller's
                        ' values.
                        HideIdenticalPermissions = IIf(rsFoldersOptions("Hide Identical Permissions").Value = "Y", True, False)
                        If IsSearchReport Then
                            IncludeFiles = IIf(rsFoldersOptions("Include Files").Value = "Y", True, False)
                        End If
                    End If
                    CloseRecordsetEx(rsFoldersOptions)
                End If
                CloseDBConnectionEx(cn)
            End If
        End If

' Execution falls through to this label on success as well as on error, so this cleanup always
' runs. The State checks skip objects that were already closed above.
ErrorHandler:
        If Err.Number <> 0 Then
            WriteToLog(Err.Number, Err.Description, "Reports", "LoadFolderPermissionOptions")
        End If
        If BackEndDatabase = BackEnd.Access_MDB Then
            If Not rsFoldersOptions Is Nothing Then
                If rsFoldersOptions.State Then
                    rsFoldersOptions.Close()
                End If
            End If

            If Not cn Is Nothing Then
                If cn.State Then
                    cn.Close()
                End If
            End If

            cn = Nothing
            rsFoldersOptions = Nothing
        ElseIf BackEndDatabase = BackEnd.SQL_Server Then
            CloseRecordsetEx(rsFoldersOptions)
            CloseDBConnectionEx(cn)
        End If
    End Sub

    ''' <summary>
    ''' This functio set folder permission report status
    ''' </summary>
    ''' <param name="strFolderPath">This variable specify the folder path/folder name</param>
    ''' <param name="strReportName">This variable specify the Report ID</param>
    ''' <param name="strDBName">This variable specify the tool back-end database path</param>
    ''' <param name="strStatus">This variable specify the current status</param>
    Private Sub SetFolderPermissionReportStatus(ByRef strFolderPath As String, ByRef strReportName As String, ByRef strDBName As String, ByRef strStatus As String, ByRef strCurrentWindowHandle As String, ByVal ReportDate As String)
        ' Failures are logged and the status row is simply not written. Nothing is raised to the
        ' caller.
        On Error GoTo ErrorHandler

        Dim ADOCn As Object
        Dim strTableName As String
        Dim cnShare As New SqlClient.SqlConnection


        ADOCn = CreateObject("ADODB.Connection")
        strTableName = strReportName

        If BackEndDatabase = BackEnd.Access_MDB Then

            If OpenConnection(ADOCn, strDBName) Then

                'This Query is used to set the Report Status
                ADOCn.Execute("insert into tblstatus ([Folder Path], [ReportName], [ReportStatus],[CurrentWindowHandle],[ReportDate])  values('" & Replace(strFolderPath, "'", "''") & "','" & Replace(strReportName, "'", "''") & "','" & Replace(strStatus, "'", "''") & "','" & Replace(strCurrentWindowHandle, "'", "''") & "'," & Quotes(ReportDate) & ")", , adExecuteNoRecords)
                CloseConnection(ADOCn)

            End If
        ElseIf BackEndDatabase = BackEnd.SQL_Server Then

            If OpenDBConnectionEx(ADOCn, strDBName) Then
                ' Same insert as the Access branch, aimed at the prefixed and timestamped status
                ' table.
                ADOCn.Execute("insert into [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblstatus] ([Folder Path], [ReportName], [ReportStatus],[CurrentWindowHandle],[ReportDate])  values('" & Replace(strFolderPath, "'", "''") & "','" & Replace(strReportName, "'", "''") & "','" & Replace(strStatus, "'", "''") & "','" & Replace(strCurrentWindowHandle, "'", "''") & "'," & Quotes(ReportDate) & ")", , adExecuteNoRecords)
                CloseDBConnectionEx(ADOCn)
            End If
        End If

' The success path also reaches this label, so the connection is closed again here. It is also
' closed when an error jumped past the branch above.
ExitHandler:
        If ADOCn IsNot Nothing Then
            CloseConnection(ADOCn)
        End If
        If BackEndDatabase = BackEnd.SQL_Server Then
            CloseDBConnectionEx(cnShare)
        End If
        Exit Sub

ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "Reports", "SetFolderPermissionReportStatus")
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' This function starts collecting the shares and their security for the report
    ''' </summary>
    ''' <param name="strSearchReportID">This variable contain the report ID</param>
    ''' <param name="intIsInteractive">Greater than zero for an interactive search</param>
    ''' <param name="strDBName">The database path</param>
    ''' <param name="dictArrayExcludeFolder">The folders to exclude</param>
    ''' <param name="strReportColumnValueQry">The queries of the report column values</param>
    ''' <param name="strAbsolutePath">The absolute paths</param>
    ''' <param name="mountPoint">The mount points</param>
    ''' <param name="strMapFolder">The mapped folders</param>
    ''' <param name="strIsMapped">The mapped flags</param>
    Private Sub StartSharedFolderCollection(ByRef strSearchReportID As String, ByRef intIsInteractive As Integer, ByVal strDBName As String, Optional ByRef dictArrayExcludeFolder As Object = Nothing, Optional ByRef strReportColumnValueQry As Object = Nothing, Optional ByRef strAbsolutePath As Object = Nothing, Optional ByRef mountPoint As Object = Nothing, Optional ByRef strMapFolder As Object = Nothing, _
                         Optional ByRef strIsMapped As Object = Nothing)

        Dim Include_Files_Default As Boolean
        Dim oDbShare As BuiltinReports = Nothing
        Dim strTableName As String

        strTableName = Nothing

        Dim oDataHandler As DataHandler = _dataHandler

        ' Only "Report17" defaults to including files, and every other report ID defaults to not
        ' including them.
        If strSearchReportID = "Report17" Then
            Include_Files_Default = True
        Else
            Include_Files_Default = False
        End If

        oDbShare = New BuiltinReports
        ' Any positive value marks the search as interactive. Zero or a negative value gives "N".
        If intIsInteractive > 0 Then    'for Interactive Search
            oDbShare.IsInteractive = "Y"
        Else
            oDbShare.IsInteractive = "N"
        End If

        If BackEndDatabase = BackEnd.Access_MDB Then

            ' For Access the database name comes from the data handler. For SQL Server it comes
            ' from GetSQLDBName().
            strTableName = oDataHandler.DbName(".")
            ' The condition 1=2 is never true, so this query returns the columns of tblShare with
            ' no rows.
            oDbShare.ShareDiskquery = "Select * from [tblShare] where 1=2"

            'Shared with permission report
            oDbShare.ShareSecurityQuery = "Select * from [tblShareSecurity] where 1=2"


        ElseIf BackEndDatabase = BackEnd.SQL_Server Then
            strTableName = GetSQLDBName()
            ' The SQL Server table names need the same prefix and timestamp as the other queries
            ' in this class.
            oDbShare.ShareDiskquery = "Select * from [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare] Where 1=2"


            oDbShare.ShareSecurityQuery = "Select * from [" & GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShareSecurity] Where 1=2"

        End If
        oDbShare.CollectAllShares(strReportColumnValueQry, strMapFolder, strIsMapped, dictArrayExcludeFolder, strAbsolutePath, mountPoint, Include_Files_Default, False, strTableName, strSearchReportID)

        oDataHandler = Nothing
        oDbShare = Nothing

    End Sub
#End Region


End Class
