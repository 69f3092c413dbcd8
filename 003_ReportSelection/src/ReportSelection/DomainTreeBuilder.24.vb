' Links the scan-profile dialogs, the per-report host-input settings and the saved computer lists
' of scan profiles. The two Invoke functions show a profile dialog, then reload a profiles combo
' box and return whether the caller's selection changed. The Get, Set and Save HostInputOption
' routines read and rewrite rows of tblReportHostInputSettings, in the Schedule or
' TempScheduleInfo database, opening ADODB objects for an MDB backend and the Ex helpers
' otherwise. The profile lookups each build a fresh NorbeVo.ScanProfile, and
' SaveComputerListForScanProfile chains them to copy a profile's hosts into
' tblProfileComputerList. Most routines log errors through WriteToLog and return through their
' exit label.
Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Opens the profile manager and returns True when it applied a profile with pending changes,
    ''' or when the caller's current profile is missing from the reloaded combo. Optional arguments
    ''' left as the "IsMissing" sentinel are skipped.
    ''' </summary>
    Public Function InvokeScanProfileMgr(ByVal dialogButtons As AppConstants.DialogStyle, ByRef dialogResult As AppConstants.ProfileDialogResult, _
     Optional ByRef objProfilesCombo As ComboBox = Nothing, Optional ByVal strCurrentlyAppliedProfileName As String = "IsMissing", _
     Optional ByRef varNewlyAppliedProfileName As String = "IsMissing") As Boolean

        On Error GoTo ErrorHandler
        Dim objScanProfileMgr As Object

        Dim blnChangesApplied As Boolean
        blnChangesApplied = False
        objScanProfileMgr = Nothing
        ' The out name is cleared only when the caller supplied a real value, so an omitted
        ' argument keeps the sentinel text.
        If (varNewlyAppliedProfileName <> "IsMissing") Then
            varNewlyAppliedProfileName = ""
        End If

        ' The code below reads ProfileName and IsDirty from objScanProfileMgr, so it relies on
        ' this call having set that object whenever the result is Apply.
        dialogResult = ShowProfileManagerDialog(dialogButtons, objScanProfileMgr, 1)

        If (dialogResult = AppConstants.ProfileDialogResult.spDialogResultApply) Then
            If (varNewlyAppliedProfileName <> "IsMissing") Then
                varNewlyAppliedProfileName = objScanProfileMgr.ProfileName
            End If
            ' The result comes from IsDirty rather than being forced to True, so applying a
            ' profile without changes reports no change.
            blnChangesApplied = objScanProfileMgr.IsDirty
        End If

        ' The list is reloaded even after Cancel, since the manager may have added or removed
        ' profiles before closing.
        If (Not objProfilesCombo Is Nothing) Then
            LoadSavedProfiles(objProfilesCombo)
            If (blnChangesApplied) Then
                objProfilesCombo.Text = objScanProfileMgr.ProfileName
            ElseIf (Not ISEmpty(Trim(strCurrentlyAppliedProfileName))) Then
                ' Passing Nothing as the index means only presence is tested; the previous profile
                ' is kept selected when it still exists.
                If (IsItemPresentInList(objProfilesCombo, strCurrentlyAppliedProfileName, Nothing) = False) Then
                    ' The previous profile was removed, so the first entry is chosen and the
                    ' caller is told the selection changed. If the reloaded list is empty, this
                    ' assignment raises an error; the handler logs it and the function returns
                    ' False.
                    objProfilesCombo.SelectedIndex = 0
                    blnChangesApplied = True
                Else
                    objProfilesCombo.Text = strCurrentlyAppliedProfileName
                End If
            End If
        End If

ErrorHandlerExit:
        objScanProfileMgr = Nothing
        ' The result is set at the exit label, so an error returns whatever blnChangesApplied held
        ' when it occurred.
        InvokeScanProfileMgr = blnChangesApplied
        Exit Function
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "InvokeScanProfileMgr")
        Resume ErrorHandlerExit
    End Function

    ''' <summary>
    ''' Shows the single-profile dialog, either to create a profile or to edit the named one. It
    ''' returns True when the dialog was applied, or when the current profile is no longer in the
    ''' reloaded combo.
    ''' </summary>
    Public Function InvokeScanProfileDialog(ByRef objProfilesCombo As ComboBox, ByVal strCurrentlyAppliedProfileName As String, _
    ByVal creationDisposition As AppConstants.DispositionMode, ByRef strNewlyAppliedProfileName As String, Optional ByVal spFlags As Integer = 1) As Boolean
        On Error GoTo ErrorHandler

        Dim objScanProfile As Object
        Dim dialogResult As AppConstants.ProfileDialogResult
        Dim blnChangesApplied As Boolean
        blnChangesApplied = False
        objScanProfile = Nothing
        ' Cleared first, so callers see an empty name unless the dialog is applied.
        strNewlyAppliedProfileName = vbNullString

        ' For any other disposition no dialog is shown and dialogResult keeps its default value.
        If (creationDisposition = AppConstants.DispositionMode.spDispositionCreateNew) Then
            dialogResult = ShowScanProfileDialog(AppConstants.DispositionMode.spDispositionCreateNew, Nothing, objScanProfile, spFlags)
        ElseIf (creationDisposition = AppConstants.DispositionMode.spDispositionEditExisting) Then
            dialogResult = ShowScanProfileDialog(AppConstants.DispositionMode.spDispositionEditExisting, strCurrentlyAppliedProfileName, objScanProfile, spFlags)
        End If

        ' Unlike InvokeScanProfileMgr, any Apply counts as a change, with no dirty check.
        If (dialogResult = AppConstants.ProfileDialogResult.spDialogResultApply) Then
            strNewlyAppliedProfileName = objScanProfile.ProfileName
            blnChangesApplied = True
        End If

        ' Same refresh rule as InvokeScanProfileMgr: a newly applied profile is selected;
        ' otherwise the old one is kept if present, else index 0.
        If (Not objProfilesCombo Is Nothing) Then
            LoadSavedProfiles(objProfilesCombo)
            If (blnChangesApplied) Then
                objProfilesCombo.Text = objScanProfile.ProfileName
            ElseIf (Not ISEmpty(Trim(strCurrentlyAppliedProfileName))) Then
                If (IsItemPresentInList(objProfilesCombo, strCurrentlyAppliedProfileName, Nothing) = False) Then
                    objProfilesCombo.SelectedIndex = 0
                    blnChangesApplied = True
                Else
                    objProfilesCombo.Text = strCurrentlyAppliedProfileName
                End If
            End If
        End If
ErrorHandlerExit:
        ' Assigned at the exit label so the error path still returns the flag's current value.
        InvokeScanProfileDialog = blnChangesApplied
        objScanProfile = Nothing
        Exit Function
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "InvokeScanProfileDialog")
        Resume ErrorHandlerExit
    End Function

    ''' <summary>
    ''' Returns the stored host-input option for a report, and passes back its profile name and
    ''' type. When no row matches or an error occurs, the return is 0, the name is vbNullString and
    ''' the type is spTypeUnknown.
    ''' </summary>
    Public Function GetReportHostInputOption(ByVal strReportName As String, ByVal strTaskName As String, ByVal blnFromSchedule As Boolean, _
    ByRef strProfileName As String, ByRef ProfileType As AppConstants.ScanProfileType2) As Short
        On Error GoTo ErrorHandler

        Dim blnRetValue As Boolean
        Dim rsSettings As Object
        Dim cn As Object
        Dim blnSuccess As Boolean
        Dim strDBName As String
        Dim strHostInputOptionValue As Short
        Dim strSQLSelect As String
        Dim strWhere As String
        Dim strTableName As String = String.Empty

        blnRetValue = True
        blnSuccess = False
        strHostInputOptionValue = 0
        strProfileName = vbNullString
        ProfileType = AppConstants.ScanProfileType2.spTypeUnknown
        ' blnFromSchedule picks the TempScheduleInfo store, otherwise Schedule. Only non-MDB
        ' backends add a table-name part, so for MDB strTableName stays empty.
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            If (blnFromSchedule) Then
                strDBName = MainModule.GObj_DataHandler.DbName("TempScheduleInfo")
            Else
                strDBName = MainModule.GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If (blnFromSchedule) Then
                strDBName = MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")
                strTableName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
            Else
                strDBName = MainModule.GObj_DataHandler.SingleSQLDbName("Schedule")
                strTableName = MainModule.GObj_DataHandler.GetTableResName("Schedule")
            End If
        End If
        ' For example, with a prefix P from GetSQLTablesName and a table part T, the name is
        ' [PTtblReportHostInputSettings]; for MDB it is [PtblReportHostInputSettings].
        Dim tempTableName As String = "[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strTableName & "tblReportHostInputSettings]"
        ' With report "Sales" and task "Nightly", the filter is WHERE [Report Name] = <quoted
        ' Sales> And [TaskName] = <quoted Nightly>. With an empty task, any task row of the report
        ' can match.
        strWhere = " WHERE [Report Name] = " & Quotes(strReportName)
        If (Not ISEmpty(strTaskName)) Then
            strWhere = strWhere & " And [TaskName] = " & Quotes(strTaskName)
        End If
        ' The MDB path opens a read-only, forward-only client recordset, while other backends go
        ' through OpenRecordsetEx.
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            cn = CreateObject("ADODB.Connection")
            blnRetValue = ARKWECommon.mGlob.OpenConnection(cn, strDBName)
            If (blnRetValue) Then
                rsSettings = CreateObject("ADODB.Recordset")
                strSQLSelect = "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " + tempTableName + strWhere
                blnSuccess = ARKWECommon.mGlob.OpenRecordSet(rsSettings, strSQLSelect, cn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
            End If
        Else
            ' If the backend is SQL SERVER OR ORACLE...
            blnRetValue = OpenDBConnectionEx(cn, strDBName)
            If (blnRetValue) Then
                strSQLSelect = "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " + tempTableName + strWhere
                blnSuccess = ARKWECommon.mGlob.OpenRecordsetEx(cn, rsSettings, strSQLSelect)
            End If
        End If

        If (blnRetValue) Then
            If (blnSuccess) Then
                ' Only the first matching row is read; any further rows for the same filter are
                ' ignored.
                If (Not rsSettings.EOF) Then
                    strHostInputOptionValue = rsSettings("Host Input Option").Value
                    strProfileName = rsSettings("Profile Name").Value
                    ProfileType = rsSettings("Profile Type").Value
                End If
                If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                    ARKWECommon.mGlob.CloseRecordset(rsSettings, True)
                Else
                    CloseRecordsetEx(rsSettings)
                End If
            End If

            If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                Call ARKWECommon.mGlob.CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        End If
ErrorHandlerExit:
        ' The return is set before cleanup, so it holds 0 unless a row was read.
        GetReportHostInputOption = strHostInputOptionValue
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            Call ARKWECommon.mGlob.CloseRecordset(rsSettings, True)
        Else
            CloseRecordsetEx(rsSettings)
        End If
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            Call ARKWECommon.mGlob.CloseConnection(cn)
        Else
            CloseDBConnectionEx(cn)
        End If
        Exit Function
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetReportHostInputOption")
        Resume ErrorHandlerExit
    End Function

    ''' <summary>
    ''' Replaces the settings of a report: deletes the matching rows, then inserts one row. With an
    ''' empty task name the delete covers every task of the report when blnFromSchedule is set, and
    ''' otherwise only the rows with no task name.
    ''' </summary>
    Public Sub SetReportHostInputOption(ByVal strReportName As String, ByVal strTaskName As String, ByVal blnFromSchedule As Boolean, ByVal HostInputOption As AppConstants.HostInputOption2, _
    ByVal strProfileName As String, ByVal ProfileType As AppConstants.ScanProfileType2)
        ' The inserted row carries the option and profile values as given, with no checks on them.
        On Error GoTo ErrorHandler

        Dim blnRetValue As Boolean
        Dim rsSettings, cn As Object
        Dim blnSuccess As Boolean
        Dim strDBName As String
        Dim strSQLDelete As String
        Dim strSQLSelect As String
        Dim strTableName As String = String.Empty

        blnRetValue = True
        blnSuccess = False
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            If (blnFromSchedule) Then
                strDBName = MainModule.GObj_DataHandler.DbName("TempScheduleInfo")
            Else
                strDBName = MainModule.GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If (blnFromSchedule) Then
                strDBName = MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")
                strTableName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
            Else
                strDBName = MainModule.GObj_DataHandler.SingleSQLDbName("Schedule")
                strTableName = MainModule.GObj_DataHandler.GetTableResName("Schedule")
            End If
        End If
        Dim tempTableName As String = "[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strTableName & "tblReportHostInputSettings]"
        strSQLDelete = "Delete from " + tempTableName + " WHERE [Report Name] = " & Quotes(strReportName)
        If (Not ISEmpty(strTaskName)) Then
            strSQLDelete = strSQLDelete & " And [TaskName] = " & Quotes(strTaskName)
        ElseIf (Not blnFromSchedule) Then
            strSQLDelete = strSQLDelete & " And [TaskName] IS NULL"
        End If

        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            cn = CreateObject("ADODB.Connection")
            blnRetValue = ARKWECommon.mGlob.OpenConnection(cn, strDBName)
            If (blnRetValue) Then
                rsSettings = CreateObject("ADODB.Recordset")
                ' The condition 1=2 returns no rows, leaving an empty updatable recordset that has
                ' the table's columns for AddNew.
                strSQLSelect = "SELECT * FROM " + tempTableName + " WHERE 1=2"
                blnSuccess = ARKWECommon.mGlob.OpenRecordSet(rsSettings, strSQLSelect, cn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
            End If
        Else
            ' If the backend is SQL SERVER OR ORACLE...
            blnRetValue = OpenDBConnectionEx(cn, strDBName)
            If (blnRetValue) Then
                strSQLSelect = "SELECT * FROM " + tempTableName + " WHERE 1=2"
                blnSuccess = ARKWECommon.mGlob.OpenRecordsetEx(cn, rsSettings, strSQLSelect)
            End If
        End If

        If (blnRetValue) Then
            ' Runs only when the insert recordset opened, so existing rows are kept otherwise.
            ' The delete must come before AddNew or it would remove
            ' the new row as well. 128 is ADO's adExecuteNoRecords, so no recordset is built for
            ' the DELETE.
            If (blnSuccess) Then
                cn.Execute(strSQLDelete, , adExecuteNoRecords)
                rsSettings.AddNew
                rsSettings("Report Name") = strReportName
                rsSettings("Host Input Option") = HostInputOption
                ' With an empty task name the TaskName column is left unassigned.
                If (Not ISEmpty(strTaskName)) Then
                    rsSettings("TaskName") = strTaskName
                End If
                rsSettings("Profile Name") = strProfileName
                rsSettings("Profile Type") = ProfileType
                rsSettings.Update
                If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                    ARKWECommon.mGlob.CloseRecordset(rsSettings, True)
                Else
                    CloseRecordsetEx(rsSettings)
                End If
            End If

            If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                Call ARKWECommon.mGlob.CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        End If
ErrorHandlerExit:
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            Call ARKWECommon.mGlob.CloseRecordset(rsSettings, True)
        Else
            CloseRecordsetEx(rsSettings)
        End If
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            Call ARKWECommon.mGlob.CloseConnection(cn)
        Else
            CloseDBConnectionEx(cn)
        End If
        Exit Sub
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SetReportHostInputOption")
        Resume ErrorHandlerExit
    End Sub

    ''' <summary>
    ''' Returns True only when the profile component initializes and reports the type; otherwise
    ''' ProfileType stays spTypeUnknown.
    ''' </summary>
    Public Function GetScanProfileType(ByVal strProfileName As String, ByRef ProfileType As AppConstants.ScanProfileType2) As Boolean
        On Error GoTo ErrorHandler

        ProfileType = AppConstants.ScanProfileType2.spTypeUnknown
        Dim retVal As Boolean = False
        Dim objScanProfile As New NorbeVo.ScanProfile
        ' Initialize receives the current path, the ARKWEErrorLog.Log path and a fixed "9.0"
        ' argument. If it fails, the lookup is skipped and False is returned.
        If (objScanProfile.Initialize(ARKWECommon.mGlob.CurrentPath(Nothing, True), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), "9.0")) Then
            retVal = objScanProfile.GetProfileType(strProfileName, ProfileType)
        End If
ErrorHandlerExit:
        objScanProfile = Nothing
        GetScanProfileType = retVal
        Exit Function
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetScanProfileType")
        Resume ErrorHandlerExit
    End Function

    ''' <summary>
    ''' Fills varComputerList and varEntriesRead from the named profile for one domain. It returns
    ''' False if initialization or the lookup fails, or if an error is raised, and the outputs are
    ''' then left as the profile component left them.
    ''' </summary>
    Public Function GetComputerListForScanProfile(ByVal strProfileName As String, ByVal strDomainName As String, ByRef varComputerList As Object, ByRef varEntriesRead As Object) As Boolean
        On Error GoTo ErrorHandler

        Dim retVal As Boolean = False
        Dim objScanProfile As New NorbeVo.ScanProfile
        If (objScanProfile.Initialize(ARKWECommon.mGlob.CurrentPath(Nothing, True), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), "9.0")) Then
            retVal = objScanProfile.GetProfileComputerList(strProfileName, strDomainName, varComputerList, varEntriesRead)
        End If
ErrorHandlerExit:
        objScanProfile = Nothing
        GetComputerListForScanProfile = retVal
        Exit Function
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetComputerListForScanProfile")
        Resume ErrorHandlerExit
    End Function

    ''' <summary>
    ''' Same pattern as GetComputerListForScanProfile, but returns the profile's domain list and
    ''' count.
    ''' </summary>
    Public Function GetDomainListForScanProfile(ByVal strProfileName As String, ByRef varDomainList As Object, ByRef varEntriesRead As Object) As Boolean
        On Error GoTo ErrorHandler

        Dim retVal As Boolean = False
        Dim objScanProfile As New NorbeVo.ScanProfile
        If (objScanProfile.Initialize(ARKWECommon.mGlob.CurrentPath(Nothing, True), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), "9.0")) Then
            retVal = objScanProfile.GetProfileDomainList(strProfileName, varDomainList, varEntriesRead)
        End If
ErrorHandlerExit:
        objScanProfile = Nothing
        GetDomainListForScanProfile = retVal
        Exit Function
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetDomainListForScanProfile")
        Resume ErrorHandlerExit
    End Function


    ''' <summary>
    ''' Replaces the stored hosts of a profile in tblProfileComputerList with one row per host from
    ''' the profile for the given domain. It returns True only after every row is written.
    ''' </summary>
    Public Function SaveComputerListForScanProfile(ByVal strDatabaseName As String, ByVal strProfileName As String, ByVal strDomainName As String) As Boolean
        On Error GoTo ErrorHandler

        Dim cn As Object
        Dim rsProfileComputerList As Object
        Dim objComputerList As Object = Nothing
        Dim objEntriesRead As Object = Nothing
        Dim ProfileType As AppConstants.ScanProfileType2
        cn = Nothing
        rsProfileComputerList = Nothing
        Dim retVal As Boolean = False
        Dim strHostName As String
        Dim blnResult As Boolean

        objComputerList = New List(Of String)()

        ' A blank or whitespace name returns False before anything is deleted.
        If (ISEmpty(Trim(strProfileName))) Then
            GoTo ErrorHandlerExit
        End If

        ' Old rows are deleted before the lookups, so a failed type or list lookup leaves the
        ' profile with no stored hosts and returns False.
        Call Zap("tblProfileComputerList", strDatabaseName, "[Profile Name] = " & Quotes(strProfileName))

        If (GetScanProfileType(strProfileName, ProfileType) = False) Then
            GoTo ErrorHandlerExit
        End If

        If (GetComputerListForScanProfile(strProfileName, strDomainName, objComputerList, objEntriesRead) = False) Then
            GoTo ErrorHandlerExit
        End If

        ' The list is replaced through the ByRef argument, so it can come back as Nothing even
        ' after a successful call.
        If (IsNothing(objComputerList)) Then
            GoTo ErrorHandlerExit
        End If

        cn = CreateObject("ADODB.Connection")
        blnResult = ARKWECommon.mGlob.OpenConnection(cn, strDatabaseName)
        If (blnResult = False) Then
            GoTo ErrorHandlerExit
        End If

        rsProfileComputerList = CreateObject("ADODB.Recordset")
        blnResult = ARKWECommon.mGlob.OpenRecordSet(rsProfileComputerList, "SELECT * FROM tblProfileComputerList WHERE 1=2", cn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
        If (blnResult) Then
            ' Each item is taken as a host name, and every row repeats the profile name, type and
            ' domain. An empty list writes nothing but still returns True.
            For Each strHostName In objComputerList
                rsProfileComputerList.AddNew
                rsProfileComputerList("Profile Name") = strProfileName
                rsProfileComputerList("Profile Type") = ProfileType
                rsProfileComputerList("DomainName") = strDomainName
                rsProfileComputerList("Host Name") = strHostName
                rsProfileComputerList.Update
            Next

            ' Set only after the loop, so an error in any Update leaves the result False, with the
            ' rows already added before it remaining.
            retVal = True
            ARKWECommon.mGlob.CloseRecordset(rsProfileComputerList, True)
        End If
        ARKWECommon.mGlob.CloseConnection(cn)
ErrorHandlerExit:
        If (Not rsProfileComputerList Is Nothing) Then
            Call ARKWECommon.mGlob.CloseRecordset(rsProfileComputerList, True)
        End If

        If (Not cn Is Nothing) Then
            Call ARKWECommon.mGlob.CloseConnection(cn)
        End If
        If (Not objComputerList Is Nothing) Then
            objComputerList = Nothing
        End If
        SaveComputerListForScanProfile = retVal
        Exit Function
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "SaveComputerListForScanProfile")
        Resume ErrorHandlerExit
    End Function

    ''' <summary>
    ''' Selects a named profile in the combo. A blank name does nothing, and a name not in the list
    ''' shows a warning instead of changing the selection.
    ''' </summary>
    Public Sub LoadSelectedScanProfile(ByVal strProfileName As String, ByRef ScanProfilesComboBox As System.Windows.Forms.ComboBox)
        On Error GoTo ErrorHandler

        Dim index As Short

        If (Not ISEmpty(Trim(strProfileName))) Then
            ' index is passed ByRef and checked before use, so the text is set only for a
            ' non-negative position.
            If (IsItemPresentInList(ScanProfilesComboBox, strProfileName, index)) Then
                If (index >= 0) Then
                    ScanProfilesComboBox.Text = strProfileName
                End If
            Else
                MsgBox("The Profile " + Quotes(strProfileName) + " was not found.", vbExclamation + vbOKOnly, "ARKWE")
            End If
        End If

ErrorHandlerExit:
        Exit Sub
ErrorHandler:
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadSelectedScanProfile")
        Resume ErrorHandlerExit
    End Sub

    ''' <summary>
    ''' Clears the stored setting for a report and writes a new row only for
    ''' HostInputOptionFromScanProfile. With no On Error here, errors raised in this routine reach
    ''' the caller.
    ''' </summary>
    Public Sub SaveReportHostInputOption(ByRef strReportName As String, ByRef strTaskName As String, ByRef blnFromSchedule As Boolean, ByRef ReportHostInputOption As AppConstants.HostInputOption2, ByRef strProfileName As String, ByRef ScanProfileType As AppConstants.ScanProfileType2)

        Dim strWhere As String
        Dim strDBName As String
        Dim strTableName As String = String.Empty
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            If (blnFromSchedule) Then
                strDBName = MainModule.GObj_DataHandler.DbName("TempScheduleInfo")
            Else
                strDBName = MainModule.GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If (blnFromSchedule) Then
                strTableName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
                strDBName = MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")
            Else
                strTableName = MainModule.GObj_DataHandler.GetTableResName("Schedule")
                strDBName = MainModule.GObj_DataHandler.SingleSQLDbName("Schedule")
            End If
        End If

        Dim tempTableName As String = "[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strTableName & "tblReportHostInputSettings]"
        strWhere = "[Report Name] = " & Quotes(strReportName)
        ' The filter differs by source. From a schedule with an empty task, it matches every row
        ' of the report. Outside a schedule, it matches only rows with a NULL TaskName, even when
        ' a task name is passed.
        If (blnFromSchedule) Then
            If (Not ISEmpty(strTaskName)) Then
                strWhere = strWhere & " And [TaskName] = " & Quotes(strTaskName)
            End If
        Else
            strWhere = strWhere + " AND [TaskName] IS NULL"
        End If
        ' MDB stores are cleared with Zap and other backends with ZapSQLTable, both given the
        ' bracketed table name and the filter without WHERE.
        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
            Call Zap(tempTableName, strDBName, strWhere)
        Else
            Call ZapSQLTable(tempTableName, strDBName, strWhere)
        End If
        If (ReportHostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile) Then
            ' SetReportHostInputOption deletes again with its own filter, which for an empty task
            ' name matches the filter used here. Options other than
            ' HostInputOptionFromScanProfile only clear the row, and GetReportHostInputOption then
            ' returns 0.
            Call SetReportHostInputOption(strReportName, strTaskName, blnFromSchedule, ReportHostInputOption, strProfileName, ScanProfileType)
        End If
    End Sub


    ''' <summary>
    ''' Shows the profile component's preview of the named profile. Failures are logged and reported
    ''' in a message box, and nothing is returned.
    ''' </summary>
    Public Sub PreviewScanProfile(ByVal strProfileName As String)
        On Error GoTo ErrorHandler

        Dim objScanProfile As New NorbeVo.ScanProfile
        Dim ErrorNumber As Integer
        Dim ErrorDescription As String
        If (objScanProfile.Initialize(ARKWECommon.mGlob.CurrentPath(Nothing, True), ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True), "9.0")) Then
            objScanProfile.ShowPreview(strProfileName)
        End If
ErrorHandlerExit:
        objScanProfile = Nothing
        Exit Sub
ErrorHandler:
        ' Err is copied before WriteToLog, so the message box shows the original error even if the
        ' logging call resets Err.
        ErrorNumber = Err.Number
        ErrorDescription = Err.Description
        Call ARKWECommon.mGlob.WriteToLog(ErrorNumber, ErrorDescription, "ARKWE-Main-mGlob", "PreviewScanProfile")
        MsgBox("The following error occurred previewing the profile: " & vbCrLf & ErrorDescription, vbExclamation + vbOKOnly, "ARKWE")
        Resume ErrorHandlerExit
    End Sub

End Module
End Namespace
