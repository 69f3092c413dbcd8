' Reads saved search-report settings from a back end that is either an Access MDB file or SQL
' Server, as chosen by ADConnectionManager.BackEndDatabase. Each data method follows the same
' sequence: open a connection of the matching kind, open a recordset filtered by task name, and
' copy fields into ByRef parameters or a list. It then closes the recordset only when it was
' opened, and closes the connection last. Exceptions are caught and logged rather than rethrown,
' so callers get whatever values were assigned before the failure. A check of database connection
' inputs and a mapping from tab name to timestamp key sit alongside.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.XPath
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "Initialize Database Settings"
    ''' <summary>
    ''' Looks up the tblSearchReports row whose TaskName equals ReportName and writes its columns
    ''' into the ByRef parameters. Only the first matching row is read. When no row matches, every
    ''' output keeps the value the caller passed in, or the optional default for omitted arguments.
    ''' Callers therefore should not treat the defaults as proof that a row was found.
    ''' </summary>
    Public Sub GetReportDetails(ByVal ReportName As String,
                                ByRef blnIsAllUsers As Boolean,
                                ByRef iInheritanceMode As Integer,
                                ByRef UserProfileName As String,
                                Optional ByRef Description As String = Nothing, Optional ByRef User As Boolean = True,
                                Optional ByRef LocalGroup As Boolean = True, Optional ByRef GlobalGroup As Boolean = True,
                                Optional ByRef ReportType As String = "DACL", Optional ByRef IsBasic As String = Nothing)
        ' The connection and recordset are held as late-bound Object because the MDB path uses
        ' ADODB COM objects created here, while the SQL path receives them through the ByRef
        ' helpers.
        Dim objSearchDbConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim blnIsConnectionOpen As Boolean = False
        Dim blnStatus As Boolean = False

        Dim ReportGet As String = String.Empty
        Dim UserGet As String = String.Empty
        Dim LocalGroupGet As String = String.Empty
        Dim GlobalGroupGet As String = String.Empty

        Try

            ' The MDB branch creates the ADODB connection itself before opening it. The SQL branch
            ' passes Nothing and relies on OpenDBConnectionEx to supply the connection through its
            ' ByRef argument.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objSearchDbConnection = CreateObject("ADODB.Connection")
                blnIsConnectionOpen = OpenConnection(objSearchDbConnection, GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnIsConnectionOpen = OpenDBConnectionEx(objSearchDbConnection, GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If

            ' If the connection failed to open, nothing is queried or closed, and all outputs stay
            ' as passed in.
            If (blnIsConnectionOpen) Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objRecordSet = CreateObject("ADODB.Recordset")
                    blnStatus = OpenRecordSet(objRecordSet, "Select * from [tblSearchReports] where [TaskName]=" & Quotes(ReportName),
                                       objSearchDbConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' On SQL the physical table name is built by joining GetSQLTablesName,
                    ' GetTableResName(POWER_SEARCH) and tblSearchReports, so one logical table
                    ' maps to a prefixed name.
                    blnStatus = OpenRecordsetEx(objSearchDbConnection, objRecordSet, "Select * from [" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName(POWER_SEARCH) & "tblSearchReports] where [TaskName]=" & Quotes(ReportName))
                End If


                If blnStatus Then
                    Err.Clear()
                    If Err.Number = 0 AndAlso Not objRecordSet.EOF Then
                        'Get the required details
                        Description = objRecordSet.Fields("Description").value.ToString
                        ReportGet = objRecordSet.Fields("Type").value.ToString
                        UserProfileName = objRecordSet.Fields("UserProfile").value.ToString
                        ' The column value is converted from text to Integer implicitly. Text that
                        ' is not numeric raises an exception, which goes to the Catch, so the
                        ' fields after this one are not assigned.
                        iInheritanceMode = objRecordSet.Fields("Inheritance Mode").value.ToString
                        UserGet = objRecordSet.Fields("User").value.ToString
                        LocalGroupGet = objRecordSet.Fields("LocalGroup").value.ToString
                        GlobalGroupGet = objRecordSet.Fields("GlobalGroup").value.ToString

                        ' Each flag becomes True only when the stored text is exactly "Y". For
                        ' example, "Y" gives True, while "N" or an empty value gives False.
                        blnIsAllUsers = IIf(ReportGet = "Y", True, False)
                        User = IIf(UserGet = "Y", True, False)
                        LocalGroup = IIf(LocalGroupGet = "Y", True, False)
                        GlobalGroup = IIf(GlobalGroupGet = "Y", True, False)
                        ReportType = objRecordSet.Fields("ReportType").value.ToString
                        IsBasic = objRecordSet.Fields("IsBasic").value.ToString
                    End If

                    ' The recordset is closed with the helper that matches its back end, and only
                    ' inside this branch, because it is open only when blnStatus is True.
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(objRecordSet)
                    Else
                        CloseRecordsetEx(objRecordSet)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(objSearchDbConnection)
                Else
                    CloseDBConnectionEx(objSearchDbConnection)
                End If

            End If
        Catch ex As Exception
            ' The exception is swallowed after logging. Outputs assigned before the failing field
            ' keep their new values, and the rest keep the caller's values.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetReportDetails")
        End Try
    End Sub


    ''' <summary>
    ''' This Function would be used to get the list of the folder path attached to the Share permission/Registry report.
    ''' </summary>
    ''' <param name="strReportType"></param>
    ''' <param name="strTaskName"></param>
    ''' <param name="lstItems"></param>
    ''' <remarks>It now fetches the Folder attributes also.</remarks>
    Public Sub GetSavedShareFolderList(ByVal strReportType As String, ByVal strTaskName As String, ByRef lstItems() As Object, ByRef ShareFolderwrapper As AuditInfoSelection)
        ' Collects every tblSharedFoldersList row for the task into lstItems. For SACL reports it
        ' also appends a ShareFolderWrapper per row to ShareFolderwrapper.ShareWrapper, which must
        ' already exist or the Add fails and is logged.
        Dim objSearchDbConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim blnIsConnectionOpen As Boolean = False
        Dim blnStatus As Boolean = False
        Dim Count As Integer
        Dim shareFolderwrapperInstance As ShareFolderWrapper
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objSearchDbConnection = CreateObject("ADODB.Connection")
                blnIsConnectionOpen = OpenConnection(objSearchDbConnection, GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnIsConnectionOpen = OpenDBConnectionEx(objSearchDbConnection, GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If
            If (blnIsConnectionOpen) Then

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objRecordSet = CreateObject("ADODB.Recordset")
                    blnStatus = OpenRecordSet(objRecordSet, "Select * from [tblSharedFoldersList] where [TaskName]=" & Quotes(strTaskName),
                                       objSearchDbConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnStatus = OpenRecordsetEx(objSearchDbConnection, objRecordSet, "Select * from [" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName(POWER_SEARCH) & "tblSharedFoldersList] where [TaskName]=" & Quotes(strTaskName))
                End If
                If blnStatus Then
                    If Err.Number = 0 Then
                        ' Count tracks rows read and sets the array size, so the final array
                        ' length equals the number of rows. With no rows, lstItems is left exactly
                        ' as the caller passed it.
                        Count = 0
                        While Not objRecordSet.Eof
                            Count += 1
                            ' The array grows before the null check, so a row with a null Folder
                            ' Path still takes a slot that stays Nothing. For example, three rows
                            ' with the second one null give a length-3 array whose index 1 is
                            ' Nothing. A longer array passed in is cut down to the row count.
                            ReDim Preserve lstItems(Count - 1)
                            If IsDBNull(objRecordSet.Fields("Folder Path").value) = False Then
                                lstItems(Count - 1) = objRecordSet.Fields("Folder Path").value.ToString
                                ' Only a report type of exactly "SACL" builds wrapper objects. Any
                                ' other type fills only the path array.
                                If strReportType = "SACL" Then
                                    shareFolderwrapperInstance = New ShareFolderWrapper
                                    With shareFolderwrapperInstance
                                        .ShareName = objRecordSet.Fields("Folder Path").Value.ToString
                                        .ServerName = objRecordSet.Fields("Server Name").Value.ToString
                                        .ShareFolderLevel = objRecordSet.Fields("Folder Level").Value.ToString
                                        .DomainName = objRecordSet.Fields("DomainName").Value.ToString
                                    End With
                                    ' Wrappers are appended, so entries already in ShareWrapper
                                    ' are kept, and repeated calls add duplicates.
                                    ShareFolderwrapper.ShareWrapper.Add(shareFolderwrapperInstance)
                                End If
                            End If
                            objRecordSet.Movenext()
                        End While
                    End If
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(objRecordSet)
                    Else
                        CloseRecordsetEx(objRecordSet)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(objSearchDbConnection)
                Else
                    CloseDBConnectionEx(objSearchDbConnection)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetSavedShareFolderList")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same tblSharedFoldersList query but appends each non-null Folder Path to the
    ''' caller's list. Null rows are skipped without a placeholder, unlike the array version. The
    ''' caller must supply a created list, and any existing entries are kept.
    ''' </summary>
    Public Sub GetSavedSearchShareFolderList(ByVal strTaskName As String, ByRef lstItems As List(Of String))
        Dim objSearchDbConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim blnIsConnectionOpen As Boolean = False
        Dim blnStatus As Boolean = False

        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objSearchDbConnection = CreateObject("ADODB.Connection")
                blnIsConnectionOpen = OpenConnection(objSearchDbConnection, GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnIsConnectionOpen = OpenDBConnectionEx(objSearchDbConnection, GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If

            If (blnIsConnectionOpen) Then


                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objRecordSet = CreateObject("ADODB.Recordset")
                    blnStatus = OpenRecordSet(objRecordSet, "Select * from [tblSharedFoldersList] where [TaskName]=" & Quotes(strTaskName),
                                       objSearchDbConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnStatus = OpenRecordsetEx(objSearchDbConnection, objRecordSet, "Select * from [" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName(POWER_SEARCH) & "tblSharedFoldersList] where [TaskName]=" & Quotes(strTaskName))
                End If

                If blnStatus Then
                    If Err.Number = 0 Then

                        ' Rows are read with a forward-only cursor, so each row is visited once in
                        ' the order the query returns.
                        While Not objRecordSet.Eof
                            If IsDBNull(objRecordSet.Fields("Folder Path").value) = False Then
                                lstItems.Add(objRecordSet.Fields("Folder Path").value.ToString)
                            End If
                            objRecordSet.Movenext()
                        End While

                    End If
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(objRecordSet)
                    Else
                        CloseRecordsetEx(objRecordSet)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(objSearchDbConnection)
                Else
                    CloseDBConnectionEx(objSearchDbConnection)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetSavedSearchShareFolderList")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Account Name of every tblAccountsList row for the report. The connection comes
    ''' from CurrentPath(POWER_SEARCH_DB) or GetSQLDBName rather than the data handler used above.
    ''' The SQL table name uses a fixed PowerSearch prefix instead of GetTableResName.
    ''' </summary>
    Public Function GetSelectedAccountsForSearch(ByRef strReportName As String) As List(Of String)
        Dim blnIsConnectionOpen As Boolean = False
        Dim objSearchDbConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim blnStatus As Boolean = False
        Dim lstAccountNames As New List(Of String)

        Try

            ' Only the MDB and SQL values are handled. For any other back-end value no connection
            ' opens and an empty list is returned.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objSearchDbConnection = CreateObject("ADODB.Connection")
                blnIsConnectionOpen = OpenConnection(objSearchDbConnection, mGlob.CurrentPath(POWER_SEARCH_DB))
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                blnIsConnectionOpen = OpenDBConnectionEx(objSearchDbConnection, ADConnectionManager.GetSQLDBName())
            End If
            If (blnIsConnectionOpen) Then

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objRecordSet = CreateObject("ADODB.Recordset")
                    ' This query opens read-only, whereas the other lookups use an optimistic
                    ' lock. It only reads rows either way.
                    blnStatus = mGlob.OpenRecordSet(objRecordSet, "Select * from [tblAccountsList] where [TaskName] = " & Quotes(strReportName),
                                            objSearchDbConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then

                    blnStatus = OpenRecordsetEx(objSearchDbConnection, objRecordSet, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "PowerSearchtblAccountsList] where [TaskName] = " & Quotes(strReportName))

                End If
                If blnStatus Then
                    While objRecordSet.EOF = False
                        lstAccountNames.Add(objRecordSet("Account Name").Value)
                        objRecordSet.MoveNext()
                    End While
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(objRecordSet)
                    Else
                        CloseRecordsetEx(objRecordSet)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(objSearchDbConnection)
                Else
                    CloseDBConnectionEx(objSearchDbConnection)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetSelectedAccountsForSearch")
        End Try

        ' The list is returned even after an exception, holding the accounts read before the
        ' failure, or nothing at all.
        Return lstAccountNames
    End Function

    ''' <summary>
    ''' Opens the database settings view through ShowDatabaseSettings with the "sqlnode" key. Any
    ''' exception is logged instead of reaching the caller.
    ''' </summary>
    Public Sub InitializeDatabaseSettings()
        Try
            ShowDatabaseSettings("sqlnode")
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "InitializeDatabaseSettings")
        End Try
    End Sub

    ''' <summary>
    ''' Has no As clause, so the Boolean result is returned as Object. A server name is always
    ''' required. Windows authentication needs nothing more, while SQL authentication also needs a
    ''' non-empty user name and password. For example, ("srv", False, "user", "") gives False, and
    ''' ("srv", True, "", "") gives True.
    ''' </summary>
    Public Function IsValidDBInputs(ByVal Servername As String, ByVal IsWindows As Boolean, ByVal Username As String, ByVal password As String)
        Dim IsValidInput As Boolean = False
        Try
            If String.IsNullOrEmpty(Servername) = False Then
                If IsWindows = False Then
                    If String.IsNullOrEmpty(Username) = False Then
                        If String.IsNullOrEmpty(password) = False Then
                            IsValidInput = True
                        End If
                    End If
                Else
                    IsValidInput = True
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "IsValidDBInputs")
        End Try
        Return IsValidInput
    End Function
#End Region

#Region "Generating Reports"

    ''' <summary>
    ''' Maps a tab caption to the key used for its timestamp: Resources gives Resource, Domains
    ''' gives StandardDom and Users gives Users. Any other caption, including Nothing, returns an
    ''' empty string.
    ''' </summary>
    Public Function SetTimeStamp(ByVal TabName As String) As String
        Dim strTimeStampTo As String = String.Empty
        Try

            If TabName = "Resources" Then
                strTimeStampTo = "Resource"
            ElseIf TabName = "Domains" Then
                strTimeStampTo = "StandardDom"
            ElseIf TabName = "Users" Then
                strTimeStampTo = "Users"
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "SetTimeStamp")
        End Try

        Return strTimeStampTo
    End Function


#End Region

End Module
End Namespace
