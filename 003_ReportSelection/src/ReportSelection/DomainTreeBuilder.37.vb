' Reads and writes report account lists, profile account data and UI or enumeration settings
' against either an Access (MDB) database through ADO or SQL Server, picking the path from
' ADConnectionManager.BackEndDatabase on every call. Each database routine opens its own
' connection, runs one query or one insert loop, and closes the recordset and connection with the
' helper that matches the backend: mGlob for MDB, the Ex helpers for SQL. The SQL paths build
' table names from ADConnectionManager.GetSQLTablesName() plus a resource name in front of the MDB
' table name. Smaller helpers validate profile names, reset and search grid colours, and build
' unique domain\computer strings. Errors are written to mGlob.WriteToLog rather than raised, so
' callers see failure only through return values such as False or -1.
Option Strict Off
Option Explicit On

Imports System.IO
Imports ARKWE
Imports ARKWECommon
Imports NorbeVo

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "Changes done to fix 2 hours delay"

#Region "Get record count in the table"
    ''' <summary>
    ''' Returns the row count of strTableName, optionally filtered, or -1 after an error. The
    ''' condition is pasted into the SQL as it is, for example strCondition "A = 1" gives "Select
    ''' distinct count(*) as Field1 from tblX Where A = 1", and an empty or Nothing condition (Len
    ''' gives 0) drops the Where clause.
    ''' </summary>
    Public Function GetRecordCount(ByVal strTableName As String, ByVal strDatabase As String, ByVal strCondition As String) As Int32
        ' Any runtime error jumps to Err_GoTo, which logs it, sets -1 and resumes at Exit_GoTo, so
        ' the close calls there run on both the normal and the error path.
        On Error GoTo Err_GoTo
        Dim objConnection As Object = Nothing
        Dim objRecord As Object = Nothing
        Dim OpenDatabaseFlag As Boolean = False
        Dim lCount As Boolean = False
        Dim intCount As Int32 = 0
        ' For a backend that is neither MDB nor SQL, OpenDatabaseFlag stays False and the function
        ' returns 0 without touching a database.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            'Creating object of recordset and connection
            objConnection = CreateObject("ADODB.Connection")
            objRecord = CreateObject("ADODB.RecordSet")
            OpenDatabaseFlag = mGlob.OpenConnection(objConnection, strDatabase)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            ' objConnection is still Nothing here, so the Execute below relies on
            ' OpenDBConnectionEx filling it through its argument.
            OpenDatabaseFlag = OpenDBConnectionEx(objConnection, strDatabase)
        End If
        If OpenDatabaseFlag Then
            objRecord = CreateObject("ADODB.RecordSet")
            objRecord = objConnection.Execute("Select distinct count(*) as Field1 " & "from " & strTableName & _
                                                                                        IIf(Len(strCondition) > 0, " Where " & strCondition, ""))
            If Not objRecord Is Nothing Then
                ' A non-zero State means the returned recordset is open; if it is not open, the
                ' count stays 0.
                If objRecord.State Then
                    If Not objRecord.EOF Then
                        ' A value above Int32's range makes CInt fail, which routes to the handler
                        ' and turns the result into -1.
                        intCount = CInt(objRecord("Field1").Value)
                    End If
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        'Release the open recordset
                        mGlob.CloseRecordset(objRecord, True)
                    Else
                        CloseRecordsetEx(objRecord)
                    End If
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If
Exit_GoTo:
        ' The result is taken from intCount here, which already holds -1 when control arrived
        ' through the error handler.
        GetRecordCount = intCount
        'if connection is open if crash occurs.
        If Not objConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If
        'if recordset is open if crash occurs.
        If Not objConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseRecordset(objRecord, True)
            Else
                CloseRecordsetEx(objRecord)
            End If
        End If
        Exit Function
Err_GoTo:
        mGlob.WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "GetRecordCount")
        ' -1 tells callers an error happened, as opposed to 0, which means an empty table or one
        ' that was never opened.
        intCount = -1
        Resume Exit_GoTo
    End Function

#End Region

#Region " Get Saved User Accounts "

    ''' <summary>
    ''' Get Saved User Accounts
    ''' </summary>
    ''' <returns> </returns>
    ''' <remarks></remarks>
    Public Function GetSavedUserAccounts(ByVal ProfileName As String, ByRef dctUserAccount As Dictionary(Of String, List(Of String))) As Boolean

        ' Stays False unless GetProfileDetails reports success, so both an exception and a failed
        ' lookup return False.
        Dim blnReturnFlg As Boolean = False
        Dim objUserProfile As New UserProfile
        Try
            ' The application path and error log file are set on the UserProfile before the
            ' lookup, which fills dctUserAccount through its ByRef parameter.
            objUserProfile.AppPath = mGlob.CurrentPath("", False)
            objUserProfile.ErrorLogFileName = mGlob.CurrentPath("ARKWEErrorLog.Log", True)

            If objUserProfile.GetProfileDetails(ProfileName, dctUserAccount) Then
                blnReturnFlg = True
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "GetSavedUserAccounts")
        End Try
        Return blnReturnFlg

    End Function
#End Region

#Region "Save Accounts to selected Account List to Database"
    ''' <summary>
    ''' MDB-only version: replaces the tblAccountsList rows for strReportID with one row per
    ''' ListView item, taking the server from each item's SubItems(1).Tag and the account from the
    ''' item's text.
    ''' </summary>
    Public Sub SaveAccountsListForScanProfile(ByRef objListView As ListView, ByVal strTaskName As String, ByVal strReportID As String, ByVal strDBName As String)
        ' With Resume Next, a failing row or call is skipped and the loop goes on; nothing is
        ' logged and the caller is not told.
        On Error Resume Next
        Dim i As Short
        Dim objConn = Nothing
        Dim objRs = Nothing

        objConn = CreateObject("ADODB.Connection")
        If mGlob.OpenConnection(objConn, strDBName) Then
            objRs = CreateObject("ADODB.Recordset")
            ' "where 1=2" matches no rows, so the recordset opens empty but carries the table's
            ' columns, which is all AddNew needs.
            If mGlob.OpenRecordSet(objRs, "Select * from [tblAccountsList] where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                'Delete all account list for the selected report before inserting again.
                Zap("tblAccountsList", strDBName, "[ReportID] = " & Quotes(strReportID))
                For i = 0 To objListView.Items.Count - 1
                    objRs.AddNew()
                    If Not ISEmpty(Trim(strTaskName)) Then objRs("TaskName").Value = strTaskName
                    Dim tmpserver As String = String.Empty
                    ' The Tag is converted to String implicitly (Option Strict Off); a leading
                    ' "\\" is removed, so "\\SRV01" is stored as "SRV01".
                    tmpserver = objListView.Items(i).SubItems(1).Tag
                    If Not String.IsNullOrEmpty(tmpserver) Then
                        If tmpserver.StartsWith("\\") Then tmpserver = tmpserver.Remove(0, 2)
                    End If

                    objRs("Server Name").Value = tmpserver
                    objRs("Account Name").Value = objListView.Items(i).Text
                    objRs("ReportID").Value = strReportID
                    objRs.Update()
                Next i
                Call mGlob.CloseRecordset(objRs, True)
            End If
            Call mGlob.CloseConnection(objConn)
        End If
    End Sub

    ''' <summary>
    ''' Power Export
    ''' </summary>
    ''' <param name="objListView"></param>
    ''' <param name="strTaskName"></param>
    ''' <param name="strReportID"></param>
    ''' <param name="strDBName"></param>
    ''' <param name="strResName"></param>
    ''' <remarks></remarks>
    Public Sub SaveAccountsListForScanProfilePowerExport(ByRef objListView As ListView, ByVal strTaskName As String, ByVal strReportID As String, ByVal strDBName As String, ByVal strResName As String)
        ' Same replace-then-insert as the MDB-only version, but it works with both backends and
        ' reads the server from the item's own Tag. On SQL the table name is the prefix plus
        ' strResName plus tblAccountsList, so prefix "P_" and strResName "R1" give
        ' [P_R1tblAccountsList].
        Dim objConn = Nothing
        Dim objRs = Nothing
        Try
            Dim i As Short
            Dim isopenflag As Boolean = False

            'Delete all account list for the selected report before inserting again.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ' The delete runs before the connection opens, so the old rows are gone even if
                ' the insert loop below never runs.
                Zap("tblAccountsList", strDBName, "[ReportID] = " & Quotes(strReportID))
                objConn = CreateObject("ADODB.Connection")
                isopenflag = mGlob.OpenConnection(objConn, strDBName)
            Else
                ZapSQLTable(("[" & ADConnectionManager.GetSQLTablesName() & strResName & "tblAccountsList]"), strDBName, "[ReportID] = " & Quotes(strReportID))
                isopenflag = OpenDBConnectionEx(objConn, strDBName)
            End If

            If isopenflag Then
                Dim isrsopen As Boolean = False
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    objRs = CreateObject("ADODB.Recordset")
                    isrsopen = mGlob.OpenRecordSet(objRs, "Select * from [tblAccountsList] where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    isrsopen = mGlob.OpenRecordsetEx(objConn, objRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblAccountsList] where 1=2")
                End If
                If isrsopen Then
                    For i = 0 To objListView.Items.Count - 1
                        objRs.AddNew()
                        If Not ISEmpty(Trim(strTaskName)) Then objRs("TaskName").Value = strTaskName

                        Dim tmpserver As String
                        tmpserver = objListView.Items(i).Tag
                        If Not String.IsNullOrEmpty(tmpserver) Then
                            If tmpserver.StartsWith("\\") Then tmpserver = tmpserver.Remove(0, 2)
                        End If

                        ' Unlike the MDB-only version, Server Name is left unassigned when the Tag
                        ' is empty.
                        If Not String.IsNullOrEmpty(tmpserver) Then objRs("Server Name").Value = tmpserver

                        objRs("Account Name").Value = objListView.Items(i).Text ' Account
                        objRs("ReportID").Value = strReportID
                        objRs.Update()
                    Next i
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        Call mGlob.CloseRecordset(objRs, True)
                    Else
                        CloseRecordsetEx(objRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    Call mGlob.CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If
            End If
        Catch ex As Exception
            ' The close calls below may receive objects that are still Nothing if the failure
            ' happened before they were created or opened.
            mGlob.WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "SaveAccountsListForScanProfilePowerExport")
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseRecordset(objRs, True)
                mGlob.CloseConnection(objConn)
            Else
                CloseRecordsetEx(objRs)
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub
#End Region

#Region " Searh Text Function "
    ''' <summary>
    ''' Paints every cell white so highlights from an earlier search do not remain before the next
    ''' one is drawn.
    ''' </summary>
    Private Function ClearGridBackColors(ByVal grdData As DataGridView) As Boolean
        Try
            Dim row, col As Integer
            For row = 0 To grdData.Rows.Count - 1
                For col = 0 To grdData.Columns.Count - 1
                    grdData.Rows(row).Cells(col).Style.BackColor = Drawing.Color.White
                Next
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "SetDefault")
        End Try
    End Function

    Public Sub SearchData(ByVal SearchKey As String, ByVal dgGrid As DataGridView)
        Try


            Dim objFind As FindData
            objFind = New FindData

            ' An empty or Nothing key does nothing at all, so colours from the previous search
            ' stay on the grid.
            If Not String.IsNullOrEmpty(SearchKey) Then
                ClearGridBackColors(dgGrid)
                objFind.FindDataInReport(dgGrid, SearchKey)
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "SearchData")
        End Try
    End Sub


#Region "Checking Invalid Characters"

    ''' <summary>
    ''' Function checks the invalid profilename chars
    ''' </summary>
    ''' <param name="strAccountName"></param>
    ''' <param name="itemtocheck"></param>
    ''' <returns>Returns Boolean</returns>
    ''' <remarks></remarks>
    Public Function IsValidProfileName(ByVal strAccountName As String, ByVal itemtocheck As String) As Boolean
        Try
            Dim finalstr As String
            Dim UsernameQuery As Short
            Dim DomainNameQuery As String
            Dim strlocal As String
            IsValidProfileName = False
            '13063 - Profile Name acceptance when invalid character is first or last character 
            finalstr = Trim(strAccountName)
            ' IndexOf gives -1 when the separator is missing, so such names fail the "> 0" test,
            ' as do names that begin with it. A position beyond Short's range throws, and the
            ' Catch returns False.
            UsernameQuery = CShort(finalstr.IndexOf(itemtocheck))
            If String.IsNullOrEmpty(finalstr) = False AndAlso UsernameQuery > 0 AndAlso UsernameQuery <> finalstr.Length - 1 Then
                DomainNameQuery = finalstr.Substring(0, UsernameQuery)
                strlocal = finalstr.Substring(UsernameQuery + 1)
                '13147 - Profile Name acceptance when invalid character is Escape Sequence or Tab or NewLine  
                '13516 - profile is getting when some invalid characters are inserted in textbox(leading space invalid)  
                If DomainNameQuery.EndsWith(Space(1)) = False AndAlso strlocal.StartsWith(Space(1)) = False Then
                    strlocal = Trim(DomainNameQuery) + itemtocheck + Trim(strlocal)
                    ' Equal first and last positions mean exactly one separator. The second test
                    ' rejects names whose part after the separator is just ".".
                    If strlocal.IndexOf(itemtocheck) = strlocal.LastIndexOf(itemtocheck) _
                        AndAlso strlocal.Substring(strlocal.IndexOf(itemtocheck) + 1) <> "." Then
                        '13063 - Profile Name acceptance when invalid character is first or last character 

                        ' INVALID CHARACTERS 
                        ' / " [ ] : | < > + = ; , ? * 
                        If Not HasInvalidProfileNameChars(strlocal) Then

                            ' With one separator, this compares the text before it with the text
                            ' after it, so "abc\abc" is rejected.
                            If Mid(strlocal, 1, InStr(1, strlocal, itemtocheck, CompareMethod.Binary) - 1) = _
                           Mid(strlocal, InStrRev(strlocal, itemtocheck, -1, CompareMethod.Binary) + 1) Then
                                'Same text before and after the character is not accepted
                            Else
                                IsValidProfileName = True
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "IsValidProfileName")
            IsValidProfileName = False
        End Try
    End Function

    ''' <summary>
    ''' Function Check String have invalid character or not.
    ''' </summary>
    ''' <param name="strAccountName">Text to be check</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function HasInvalidProfileNameChars(ByVal strAccountName As String) As Boolean
        Try
            HasInvalidProfileNameChars = False
            Dim tmp As String
            tmp = strAccountName
            If tmp.IndexOfAny(New [Char]() {"/"c, _
                                            """"c, _
                                            "["c, _
                                            "]"c, _
                                            ":"c, _
                                            "|"c, _
                                            "<"c, _
                                            ">"c, _
                                            "+"c, _
                                            "="c, _
                                            ";"c, _
                                            ","c, _
                                            "?"c, _
                                            "*"c}) = -1 Then
                HasInvalidProfileNameChars = False
                Exit Function
            Else
                HasInvalidProfileNameChars = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "HasInvalidProfileNameChars")
        End Try
    End Function

#End Region

#End Region

#End Region

#Region "Domain ,Computer List  "

    ''' <summary>
    ''' Fills computerlist with "domain\computer" entries for every domain saved in the profile, for
    ''' example domain CORP and computer PC1 give "CORP\PC1". The list is cleared first, so it holds
    ''' only this profile's entries.
    ''' </summary>
    Public Sub GetDomianwithComputerListView(ByVal profilename As String, ByRef computerlist As List(Of String))
        Dim domainlist As New Object
        Dim computerName As New Object
        Try
            computerlist.Clear()
            If GetDomainListForScanProfile(profilename, domainlist, computerName) AndAlso domainlist IsNot Nothing Then
                For Each domainname As Object In domainlist
                    Dim computer As New Object
                    Dim ou As New Object
                    ' The result of this lookup is not checked. The Object filled here is
                    ' enumerated late-bound, and each element is treated as a String.
                    GetComputerListForScanProfile(profilename, domainname, computer, ou)
                    For Each singlecomputer As String In computer
                        ' List.Contains compares strings ordinally, so entries that differ only in
                        ' case are both kept.
                        If Not computerlist.Contains(domainname & "\" & singlecomputer) Then
                            computerlist.Add(domainname & "\" & singlecomputer)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "GetDomianComputerListView")
        End Try

    End Sub

#End Region

#Region " Method to set the Config Pane Visibility Setting "

    ''' <summary>
    ''' Stores "Y" or "N" for the ShowConfigPane property in tblCustomPropertySettings of the Filter
    ''' database. The ByRef flag is only read. If the connection does not open, nothing is written
    ''' and nothing is logged.
    ''' </summary>
    Public Sub SetConfigPaneVisibleSetting(ByRef blnActionPaneAlertSetting As Boolean)
        Dim objConn = Nothing
        Dim objRs = Nothing
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                If mGlob.OpenConnection(objConn, MainModule.GObj_DataHandler.DbName("Filter")) Then
                    ' adExecuteNoRecords tells ADO the statement returns no rows. The Exit Sub
                    ' still runs the Finally block, so the close helpers are called again after
                    ' this close.
                    objConn.Execute("Update tblCustomPropertySettings set [Property Value] = '" & IIf(blnActionPaneAlertSetting, "Y", "N") & "' WHERE [Property Name] = 'ShowConfigPane'", , adExecuteNoRecords)
                    mGlob.CloseConnection(objConn)
                    Exit Sub
                End If
            Else
                If OpenDBConnectionEx(objConn, MainModule.GObj_DataHandler.SingleSQLDbName("Filter")) Then
                    ' On SQL the table name is the tables prefix plus the Filter resource name
                    ' plus tblCustomPropertySettings, matching how the other SQL paths here build
                    ' table names.
                    objConn.Execute("Update [" & ADConnectionManager.GetSQLTablesName() & MainModule.GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings] set [Property Value] = '" & IIf(blnActionPaneAlertSetting, "Y", "N") & "' WHERE [Property Name] = 'ShowConfigPane'", , adExecuteNoRecords)
                    CloseDBConnectionEx(objConn)
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "mGlob", "SetConfigPaneVisibleSetting")
        Finally
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseRecordset(objRs, True)
                mGlob.CloseConnection(objConn)
            Else
                CloseRecordsetEx(objRs)
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Method to set the Enumeration Mode Setting. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetEnumerationSetting()
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Try
            ' Passes Settings\SQLServerDetails.xml, the backend name constant, True for
            ' authentication mode 0 and False otherwise, the SQL server and user names, the
            ' enumeration mode and the database-creation flag to CheckandCreateDatabaseSettings.
            mGlob.CheckandCreateDatabaseSettings(Path.Combine(mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, MDB_DATABASE, SQL_DATABASE)), CBool(IIf(ADConnectionManager.CurrentAuthMode = 0, True, False)), ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.EnumerationMode, CBool(ADConnectionManager.SQLDatabaseCreation))

        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "mGlob", "SetEnumerationSetting")
        Finally
            ' objRs and objConn are never assigned in this method, so these close helpers always
            ' receive Nothing.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub


End Module
End Namespace
