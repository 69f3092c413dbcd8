' Reads and writes small settings and state tables through ADO, choosing the back end from
' ADConnectionManager.BackEndDatabase. A value of 0 uses the local-file helpers (OpenConnection,
' OpenRecordSet, Zap). Any other value uses the SQL helpers (OpenDBConnectionEx, OpenRecordsetEx,
' ZapSQLTable) with a table-name prefix. The domain scan profile is kept as a one-row table:
' SetDomainProfileStatus empties and refills it, GetDomainProfileStatus reads it back, and
' ClearDomainProfile empties it. Evaluation computers move between a computer-to-domain dictionary
' and tblEvalComputerInfo. GetConfigOptions sets the back-end, authentication and
' database-creation values that the database routines read, so it has to run before them.
Imports System.IO
Imports ARKWECommon


Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Stores the flag as 'Y' or 'N' in the 'Startup' row of tblCustomPropertySettings; the flag is
    ''' only read despite being ByRef. An UPDATE changes only existing rows, so if no 'Startup' row
    ''' exists nothing is written and no error is raised.
    ''' </summary>
    Public Sub SetStartupWizardVisibleSetting(ByRef blnActionPaneAlertSetting As Boolean)
        Dim cnMain As Object = Nothing
        Dim rsMain As Object = Nothing
        Try
            ' GetConfigOptions sets 0 when the settings file names MDB_DATABASE and 1 otherwise,
            ' so 0 here means the local database file.
            If ADConnectionManager.BackEndDatabase = 0 Then
                cnMain = CreateObject("ADODB.Connection")
                rsMain = CreateObject("ADODB.Recordset")
                If OpenConnection(cnMain, MainModule.GObj_DataHandler.DbName("Filter")) Then
                    cnMain.Execute("Update tblCustomPropertySettings set [Property Value] = '" & IIf(blnActionPaneAlertSetting, "Y", "N") & "' WHERE [Property Name] = 'Startup'", , adExecuteNoRecords)
                    CloseConnection(cnMain)
                End If
            Else
                If OpenDBConnectionEx(cnMain, MainModule.GObj_DataHandler.SingleSQLDbName("Filter")) Then
                    ' On SQL the bracketed table name is the shared table prefix, then the
                    ' "Filter" resource name, then tblCustomPropertySettings, all inside one pair
                    ' of brackets.
                    cnMain.Execute("Update [" & ADConnectionManager.GetSQLTablesName & MainModule.GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings] set [Property Value] = '" & IIf(blnActionPaneAlertSetting, "Y", "N") & "' WHERE [Property Name] = 'Startup'", , adExecuteNoRecords)
                    CloseDBConnectionEx(cnMain)
                End If
            End If
        Catch ex As Exception
            ' Failures are only logged; the caller gets no result telling it whether the setting
            ' was saved.
            WriteToLog(Err.Number, Err.Description, "mGlob", "SetStartupWizardVisibleSetting")
        Finally
            ' The Finally block runs after both success and an exception, so the connection is
            ' closed even when Execute throws between open and close.
            CloseRecordset(rsMain, True)
            CloseConnection(cnMain)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the settings dialog modally with the node to select preselected, and does nothing if
    ''' the dialog is already showing.
    ''' </summary>
    Public Sub ShowDatabaseSettings(ByVal strNodeName As String)
        Try
            If My.Forms.ConfigurationSettingsForm.Visible = False Then
                My.Forms.ConfigurationSettingsForm.ToSelectNodeTag = strNodeName
                My.Forms.ConfigurationSettingsForm.ShowDialog()
                ' Setting the My.Forms default instance to Nothing disposes it, so the next call
                ' builds a fresh form instead of reusing the closed one.
                My.Forms.ConfigurationSettingsForm = Nothing
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ShowDatabaseSettings")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the stored domain profile with this name: the table is emptied first and one row is
    ''' added, so it holds at most the latest name.
    ''' </summary>
    Public Sub SetDomainProfileStatus(ByVal strProfileName As String)
        Dim cnMain As Object = Nothing
        Dim rsMain As Object = Nothing
        Dim strSQL As String = String.Empty
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                cnMain = CreateObject("ADODB.Connection")
                rsMain = CreateObject("ADODB.Recordset")
                ' Emptying before the insert is what keeps the table to a single row;
                ' GetDomainProfileStatus returns the last row it reads.
                Zap("[tblDomainScanProfileList]", CurrentPath("NTFSSAinfo.src", True), "")
                If OpenConnection(cnMain, CurrentPath("NTFSSAinfo.src", True)) Then
                    ' The 1=2 filter matches no rows, so the recordset opens with only the table
                    ' schema, ready for AddNew without loading existing data.
                    strSQL = "Select * from [tblDomainScanProfileList] where 1=2"
                    If OpenRecordSet(rsMain, strSQL, cnMain, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        rsMain.AddNew()
                        rsMain("Profile Name") = strProfileName
                        rsMain.Update()
                    End If
                    CloseRecordset(rsMain, True)
                End If
                CloseConnection(cnMain)
            Else
                ' On SQL the table is the prefix plus "InfotblDomainScanProfileList" in the
                ' database from GetSQLDBName, not the per-resource database used for settings.
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblDomainScanProfileList]", ADConnectionManager.GetSQLDBName(), "")
                If OpenDBConnectionEx(cnMain, ADConnectionManager.GetSQLDBName) Then
                    strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName & "InfotblDomainScanProfileList] where 1=2"
                    If OpenRecordsetEx(cnMain, rsMain, strSQL) Then
                        rsMain.AddNew()
                        rsMain("Profile Name") = strProfileName
                        rsMain.Update()
                    End If
                    CloseRecordsetEx(rsMain)
                End If
                CloseDBConnectionEx(cnMain)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetDomainProfileStatus")
        End Try
    End Sub

    ''' <summary>
    ''' Empties the domain profile table on the chosen back end and, unless the caller passes True
    ''' to refresh on its own, refreshes the source tree view.
    ''' </summary>
    Public Sub ClearDomainProfile(Optional ByVal blnCustomRefresh As Boolean = False)
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                Zap("[tblDomainScanProfileList]", CurrentPath("NTFSSAinfo.src", True), "")
            Else
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "InfotblDomainScanProfileList]", ADConnectionManager.GetSQLDBName(), "")
            End If
            If blnCustomRefresh = False Then
                RefreshData(116, AppConstants.SourceControl2.SourceControlTreeView)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ClearDomainProfile")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the profile name into the status label; an empty or Nothing name shows "No profile
    ''' applied", and "Finance" shows "Applied profile - [Finance]". Any exception is swallowed
    ''' without logging.
    ''' </summary>
    Public Sub SetAppliedProfileStatus(ByVal ProfileName As String, ByRef tslStatus As ToolStripLabel)
        Try
            If Not String.IsNullOrEmpty(ProfileName) Then
                tslStatus.Text = "Applied profile - [" + ProfileName + "]"
            Else
                tslStatus.Text = "No profile applied"
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only if at least one row was read from the profile table, and then puts the
    ''' profile name in strProfileName. With an empty table the argument is left as the caller
    ''' passed it.
    ''' </summary>
    Public Function GetDomainProfileStatus(ByRef strProfileName As String) As Boolean
        Dim cnMain As Object = Nothing
        Dim rsMain As Object = Nothing
        Dim Connected As Boolean = False
        Dim Opened As Boolean = False

        GetDomainProfileStatus = False
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                cnMain = CreateObject("ADODB.Connection")
                rsMain = CreateObject("ADODB.Recordset")
                Connected = OpenConnection(cnMain, CurrentPath("NTFSSAInfo.src", True))
            Else
                Connected = OpenDBConnectionEx(cnMain, ADConnectionManager.GetSQLDBName)
            End If

            ' Nothing is read unless the connection opened, so a failed connection returns False
            ' without an exception.
            If Connected Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Opened = OpenRecordSet(rsMain, "Select * from [tblDomainScanProfileList]", cnMain, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    Opened = OpenRecordsetEx(cnMain, rsMain, "Select * from [" & ADConnectionManager.GetSQLTablesName & "InfotblDomainScanProfileList]")
                End If

                If Opened Then
                    ' Each row overwrites strProfileName, so with several rows the last one read
                    ' wins; SetDomainProfileStatus keeps the table to one row.
                    Do While Not rsMain.EOF
                        strProfileName = rsMain("Profile Name").Value
                        rsMain.MoveNext()
                        GetDomainProfileStatus = True
                    Loop
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(rsMain, True)
                    Else
                        CloseRecordsetEx(rsMain)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(cnMain)
                Else
                    CloseDBConnectionEx(cnMain)
                End If
            End If
        Catch ex As Exception
            ' An exception forces False even if a name was already copied into strProfileName, so
            ' callers should trust the return value over the argument.
            GetDomainProfileStatus = False
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetDomainProfileStatus")
        Finally
            ' The Finally block closes again on both paths so that a failure after opening still
            ' releases the recordset and connection.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(rsMain, True)
            Else
                CloseRecordsetEx(rsMain)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(cnMain)
            Else
                CloseDBConnectionEx(cnMain)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites tblEvalComputerInfo in ARKevn.dat from the dictionary, one row per key with the key
    ''' as "Server Name" and the value as "DomainName". The table is emptied even when the
    ''' dictionary is empty, in which case the function returns False. It always uses the local-file
    ''' helpers whatever the back end.
    ''' </summary>
    Public Function SaveEvaluationComputersName(ByVal EvalComputers As Dictionary(Of String, String)) As Boolean
        On Error GoTo Err_Trap
        Dim cnEvalComputers As Object = Nothing
        Dim rsEvalComputers As Object = Nothing
        Dim IsConnected As Boolean = False
        Dim blnOpened As Boolean = False

        ' The result becomes True only after a row has been written, so a recordset that fails to
        ' open leaves it False even with entries to save.
        SaveEvaluationComputersName = False

        Zap("tblEvalComputerInfo", CurrentPathNew("ARKevn.dat", True), "")
        If EvalComputers.Count > 0 Then
            cnEvalComputers = CreateObject("ADODB.Connection")
            IsConnected = OpenConnection(cnEvalComputers, CurrentPathNew("ARKevn.dat", True))
            If IsConnected Then
                rsEvalComputers = CreateObject("ADODB.Recordset")
                blnOpened = OpenRecordSet(rsEvalComputers, "SELECT * FROM [tblEvalComputerInfo] WHERE 1=2", cnEvalComputers, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                For Each strComputer As String In EvalComputers.Keys
                    Dim strDomainName As String = String.Empty
                    ' Each key comes from Keys, so the lookup always finds its domain value.
                    EvalComputers.TryGetValue(strComputer, strDomainName)
                    If blnOpened Then
                        rsEvalComputers.AddNew()
                        rsEvalComputers("DomainName") = strDomainName
                        rsEvalComputers("Server Name") = strComputer
                        rsEvalComputers.Update()
                        SaveEvaluationComputersName = True
                    End If
                Next
            End If
        End If
GoToExit:
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(rsEvalComputers, True)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseConnection(cnEvalComputers)
        End If
        Exit Function
' Any runtime error lands here through On Error GoTo; the log is written and the result forced to
' False.
Err_Trap:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "SaveEvaluationComputersName")
        SaveEvaluationComputersName = False
        ' Resume clears the error and continues at GoToExit, so the same close steps run on the
        ' error path as on success.
        Resume GoToExit
    End Function

    ''**************************************************************************************************************************
    '''' <summary>
    '''' Reads the evaluation domain list into the given array
    '''' </summary>
    '''' <param name="varEvaluationDomainList"> array of evaluation domains</param>
    '''' <returns>Boolean indicating success of operations</returns>
    '''' <remarks></remarks>
    ''''*****************************************************************************************************************************
    Public Function GetAppEvalDomainList(ByRef varEvaluationDomainList As Object) As Boolean
        ' Returns True once tblEvalInfo opens, even with no rows. An empty table leaves the
        ' argument as Nothing, and otherwise it becomes a one-element array holding the first
        ' row's DomainName.
        On Error GoTo Err_Trap
        Dim cnEvalComputers As Object = Nothing
        Dim rsEvalComputers As Object = Nothing
        Dim IsConnected As Boolean = False
        Dim blnIsOpened As Boolean = False
        Dim IsSuccess As Boolean = False
        Dim intRowIndex As Short

        ' The argument is cleared first, so a table with no rows never leaves the caller's old
        ' contents in place.
        If Not IsNothing(varEvaluationDomainList) Then
            varEvaluationDomainList = Nothing
        End If

        cnEvalComputers = CreateObject("ADODB.Connection")
        IsConnected = OpenConnection(cnEvalComputers, CurrentPath("ARKevn.dat", True))
        If IsConnected = True Then
            rsEvalComputers = CreateObject("ADODB.Recordset")
            rsEvalComputers.CursorLocation = 3 'Use client-cursor
            blnIsOpened = OpenRecordSet(rsEvalComputers, "SELECT * FROM [tblEvalInfo]", cnEvalComputers, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            If blnIsOpened = True Then
                ' The array is dimensioned only when a row exists; with no rows the loop below
                ' ends at once, so it never indexes the Nothing value.
                If Not rsEvalComputers.EOF And Not rsEvalComputers.Bof Then
                    ReDim varEvaluationDomainList(0)
                End If
                intRowIndex = 0
                ' The cap of 1 matches the single-element array, so any rows after the first are
                ' ignored.
                Do While Not rsEvalComputers.EOF And intRowIndex < 1
                    varEvaluationDomainList(intRowIndex) = Nvl(rsEvalComputers("DomainName").Value, Nothing)
                    intRowIndex = intRowIndex + 1
                    rsEvalComputers.MoveNext()
                Loop
                IsSuccess = True
            End If
        End If
GoToExit:
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(rsEvalComputers, True)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseConnection(cnEvalComputers)
        End If
        GetAppEvalDomainList = IsSuccess
        Exit Function
Err_Trap:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetAppEvalDomainList")
        IsSuccess = False
        Resume GoToExit
    End Function

    ''' <summary>
    ''' Adds up to three new computers from tblEvalComputerInfo to the caller's dictionary, keyed by
    ''' server name with the domain as value. The dictionary is not cleared, and a Nothing
    ''' dictionary raises an error that ends in a False return.
    ''' </summary>
    Public Function GetAppEvalComputerList(ByRef EvaluationComputerList As Dictionary(Of String, String)) As Boolean
        On Error GoTo Err_Trap
        Dim cnEvalComputers As Object = Nothing
        Dim rsEvalComputers As Object = Nothing
        Dim IsConnected As Boolean = False
        Dim blnIsOpened As Boolean = False
        Dim IsSuccess As Boolean = False
        Dim intRowIndex As Short

        cnEvalComputers = CreateObject("ADODB.Connection")
        IsConnected = OpenConnection(cnEvalComputers, CurrentPathNew("ARKevn.dat", True))
        If IsConnected = True Then
            rsEvalComputers = CreateObject("ADODB.Recordset")
            rsEvalComputers.CursorLocation = 3 'Use client-cursor
            blnIsOpened = OpenRecordSet(rsEvalComputers, "SELECT * FROM [tblEvalComputerInfo]", cnEvalComputers, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            If blnIsOpened = True Then
                intRowIndex = 0
                ' Only added entries count toward the cap of 3: rows A, A, B, C, D add A, B and C,
                ' skip the second A without counting it, and never read D.
                Do While Not rsEvalComputers.EOF And intRowIndex < 3
                    If Not EvaluationComputerList.ContainsKey(rsEvalComputers("Server Name").Value) Then
                        EvaluationComputerList.Add(rsEvalComputers("Server Name").Value, rsEvalComputers("DomainName").Value)
                        intRowIndex = intRowIndex + 1
                    End If
                    rsEvalComputers.MoveNext()
                Loop
                ' Success means the recordset opened, not that anything was added; an empty table
                ' or all-duplicate rows still return True.
                IsSuccess = True
            End If
        End If
GoToExit:
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseRecordset(rsEvalComputers, True)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            CloseConnection(cnEvalComputers)
        End If
        GetAppEvalComputerList = IsSuccess
        Exit Function
Err_Trap:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetAppEvalComputerList")
        IsSuccess = False
        Resume GoToExit
    End Function

    ''**************************************************************************************************************************
    '''' <summary>
    '''' Formats the evaluation computer list as a comma-separated string
    '''' </summary>
    '''' <remarks></remarks>
    ''''*****************************************************************************************************************************
    Public Function MakeFormattedEvalServerName() As String
        ' Each entry is put in front of the text built so far as "domain\server , ". For {S1:D1,
        ' S2:D2} the first pass gives "D1\S1 , " and the second gives "D2\S2 , D1\S1 , ".
        MakeFormattedEvalServerName = String.Empty
        Dim strServer As String
        Dim strDomainName As String

        Try
            For Each strServer In AppConstants.EvalComputers.Keys
                strDomainName = String.Empty
                AppConstants.EvalComputers.TryGetValue(strServer, strDomainName)
                MakeFormattedEvalServerName = strDomainName + "\" + strServer + " , " + MakeFormattedEvalServerName
            Next
            ' Removing the trailing three-character separator turns the example into "D2\S2 ,
            ' D1\S1", so the output lists entries in reverse enumeration order. An empty
            ' dictionary returns an empty string.
            If MakeFormattedEvalServerName.EndsWith(" , ") Then
                MakeFormattedEvalServerName = MakeFormattedEvalServerName.Remove(MakeFormattedEvalServerName.Length - 3, 3)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "MakeFormattedEvalServerName")
        End Try
    End Function

    ''' <summary>
    ''' Loads the database settings from Settings\SQLServerDetails.xml into ADConnectionManager,
    ''' creating the file first from the current values if it is missing.
    ''' </summary>
    Public Sub GetConfigOptions()
        Try

            If File.Exists(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml")) = False Then
                ' A new file is seeded with MDB_DATABASE as the back end, and Windows
                ' authentication is recorded as True when the current auth mode is 0.
                ARKWECommon.mGlob.CheckandCreateDatabaseSettings(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), MDB_DATABASE, IIf(ADConnectionManager.CurrentAuthMode = 0, True, False), ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.EnumerationMode, ADConnectionManager.SQLDatabaseCreation)
            End If
            Dim blnIsWindowsAuthentication As Boolean = False
            Dim blnDBCreation As Boolean = False
            Dim BackEnd As String = String.Empty
            ' FindDatabase returns the back-end name and fills the authentication and
            ' database-creation flags, which start as False before the call.
            BackEnd = MainModule.FindDatabase(Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), blnIsWindowsAuthentication, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, blnDBCreation)
            If BackEnd = MDB_DATABASE Then
                ADConnectionManager.BackEndDatabase = 0
            Else
                ADConnectionManager.BackEndDatabase = 1
            End If

            ' A True creation flag selects one database per resource (MultipleDB); False selects a
            ' single shared database.
            If blnDBCreation = True Then
                ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB
            Else
                ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB
            End If

            ' Auth mode 0 means Windows authentication and 1 means a SQL login, matching the check
            ' used when the file is created. Only the SQL-login case looks up a stored password
            ' for the user name.
            If blnIsWindowsAuthentication = False Then
                ADConnectionManager.CurrentAuthMode = 1
                ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(ADConnectionManager.SQLServerUserName)
            Else
                ADConnectionManager.CurrentAuthMode = 0
            End If
        Catch ex As Exception
            ' Errors are only logged, so any values assigned before the failure stay in
            ' ADConnectionManager.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetConfigOptions")
        End Try
    End Sub

End Module
End Namespace
