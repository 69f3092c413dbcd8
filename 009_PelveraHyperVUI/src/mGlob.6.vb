' Provides UI-side helpers for the Hyper-V module: reading a report's stored status, selecting a
' scan profile in a combo box, reading a report's host-input settings, creating report-analyzer
' objects from a key string, and exporting a report through the report services library. The
' database helpers branch on ADConnectionManager.BackEndDatabase. For Access they use late-bound
' ADO objects; for SQL Server they use the shared OpenDBConnectionEx and OpenRecordsetEx helpers.
' Each one opens a connection, reads at most the first row and closes what it opened. Failures are
' logged through WriteToLog and turned into a default result rather than thrown to the caller.
Imports Hyper_V_Suite_Common

Partial Public Module mGlob

#Region "ReportExecution"

#End Region

#Region "TaskScheduling"

    ''' <summary>
    ''' Runs strQuery against Astr_DbName and maps the first row's ReportStatus column to a word.
    ''' "C" gives "Canceled" and "D" gives "Done", and both copy ReportDate into
    ''' ReportGeneratedDate. An empty result gives "NotCollected" with an empty date, and any
    ''' exception gives "Error". Any other status letter, or a connection or recordset that did not
    ''' open, leaves ReportStatus and ReportGeneratedDate as the caller passed them. The query must
    ''' select columns named ReportStatus and ReportDate. The returned string is the same value
    ''' written to ReportStatus.
    ''' </summary>
    Function GetReportStatusWithTableName(ByRef strQuery As String, ByVal Astr_DbName As String, ByRef ReportGeneratedDate As String, ByRef ReportStatus As String) As String

        Dim cnReportCombo As Object
        Dim rsReportCombo As Object
        Dim itmX As Object
        Dim Ierrnum As Integer
        Dim SErrDesc As String
        Dim strReportInfo As String
        Dim isScanned As Short

        strReportInfo = String.Empty

        isScanned = 0

        SErrDesc = String.Empty

        Dim tbldomain As String
        Try
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
                cnReportCombo = CreateObject("ADODB.Connection")
                rsReportCombo = CreateObject("ADODB.Recordset")
                ' For Access, the connection is opened directly on the database file path given in
                ' Astr_DbName.
                cnReportCombo.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & (Astr_DbName))
            Else
                Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnReportCombo, Astr_DbName)
            End If
            ' ADO State is nonzero only when the object is open, so a closed connection skips all
            ' reading.
            If cnReportCombo.State Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
                    rsReportCombo.Open(strQuery, cnReportCombo, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cnReportCombo, rsReportCombo, strQuery)
                End If
                If rsReportCombo.State Then
                    ' Only the first row is examined; further rows returned by the query are
                    ' ignored.
                    If rsReportCombo.EOF Then
                        ReportStatus = "NotCollected"
                        ReportGeneratedDate = String.Empty
                    Else
                        If rsReportCombo("ReportStatus").Value = "C" Then
                            ReportStatus = "Canceled"
                            ReportGeneratedDate = rsReportCombo("ReportDate").Value.ToString
                        ElseIf rsReportCombo("ReportStatus").Value = "D" Then
                            ReportStatus = "Done"
                            ReportGeneratedDate = rsReportCombo("ReportDate").Value.ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Ierrnum = Err.Number
            SErrDesc = Err.Description
            ' Errors with this one number still produce "Error" but are not written to the log.
            If Ierrnum <> -2147467259 Then
                Hyper_V_Suite_Common.mGlob.WriteToLog(Ierrnum, SErrDesc, "modGlob", "GetReportStatusWithTableName")
            End If
            ReportStatus = "Error"
        Finally
            ' The Finally block runs on success and failure alike, so the cursor is reset and any
            ' opened recordset and connection are closed even after an exception.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            If Not rsReportCombo Is Nothing Then
                If rsReportCombo.State Then rsReportCombo.Close()
            End If
            If Not cnReportCombo Is Nothing Then
                If cnReportCombo.State Then cnReportCombo.Close()
            End If
            cnReportCombo = Nothing
            rsReportCombo = Nothing
        End Try
        Return ReportStatus
    End Function

#End Region




    ''' <summary>
    ''' Selects strProfileName in the combo box by setting its Text, but only when
    ''' IsItemPresentInList reports it present. A blank or whitespace-only name does nothing, and a
    ''' name not in the list shows a warning box. Any runtime error is logged and the sub exits
    ''' quietly through the handler.
    ''' </summary>
    Sub LoadSelectedScanProfile(ByVal strProfileName As String,  ByRef ScanProfilesComboBox As ComboBox)
        On Error GoTo ErrHandler
        Dim blnIsItemPresent As Boolean
        Dim intReturn As Short

        If Not Hyper_V_Suite_Common.mGlob.ISEmpty(Trim(strProfileName)) Then
            blnIsItemPresent = Hyper_V_Suite_Common.mGlob.IsItemPresentInList(ScanProfilesComboBox, strProfileName, intReturn)
            If blnIsItemPresent Then
                ' intReturn is filled by IsItemPresentInList; the Text is set only when it is zero
                ' or greater.
                If intReturn >= 0 Then
                    ScanProfilesComboBox.Text = strProfileName
                End If
            Else
                MsgBox("The Profile " & Hyper_V_Suite_Common.mGlob.Quotes(strProfileName) & " was not found.", MsgBoxStyle.Exclamation, "ARKWE")
            End If
        End If

ExitHandler:
        Exit Sub
ErrHandler:
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "LoadSelectedScanProfile")
        Resume ExitHandler
    End Sub
    ''' <summary>
    ''' Looks up the host-input settings row for a report in tblReportHostInputSettings, filtered by
    ''' report name and, when given, task name. It returns Host Input Option and passes Profile Name
    ''' and Profile Type out through the ByRef arguments. When no row matches or anything fails, it
    ''' returns 0 with strProfileName Nothing and ProfileType 0.
    ''' </summary>
    Function GetReportHostInputOption(ByVal strReportName As String, ByVal strTaskName As String, ByVal blnFromSchedule As Boolean, ByRef strProfileName As String, ByRef ProfileType As ScanProfileTypeEnum) As Short
        On Error GoTo ErrHandler
        Dim hostInputOption As Short
        Dim connection As Object
        Dim recordSet As Object
        Dim blnRet As Boolean
        Dim blnRecordsetOpen As Boolean
        Dim strSQL As String
        Dim strStorage As String
        Dim DbName As String
        Dim strTableResName As String = String.Empty

        ' Outputs are reset first, so a failure or missing row never leaves the caller's earlier
        ' values in place.
        strProfileName = Nothing
        ProfileType = 0
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
            If blnFromSchedule Then
                DbName = GObj_DataHandler.DbName("Schedule")
            Else
                DbName = GObj_DataHandler.DbName("Schedule")
            End If
        Else
            ' For SQL Server, the database name and a table-name fragment come from
            ' GObj_DataHandler. The fragment is spliced into the table name below and stays empty
            ' for Access.
            If blnFromSchedule Then
                DbName = GObj_DataHandler.SingleSQLDbName("Schedule")
                strTableResName = GObj_DataHandler.GetTableResName("Schedule")
            Else
                DbName = GObj_DataHandler.SingleSQLDbName("Schedule")
                strTableResName = GObj_DataHandler.GetTableResName("Schedule")
            End If
        End If

        ' The bracketed table name is the GetSQLTablesName prefix, then the fragment, then the
        ' base name. For example, prefix "a_" and fragment "b_" give
        ' [a_b_tblReportHostInputSettings].
        strStorage = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strTableResName & "tblReportHostInputSettings]"
        strSQL = " WHERE [Report Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strReportName)
        ' Without a task name, the filter is on report name only, and the first matching row
        ' returned is used.
        If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then
            strSQL = strSQL & " And [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        End If

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
            connection = CreateObject("ADODB.Connection")
            blnRet = mGloblive.OpenConnection(connection, DbName)
            If blnRet Then
                recordSet = CreateObject("ADODB.Recordset")
                ' Opened client-side, forward-only and read-only, since the row is only read once.
                blnRecordsetOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(recordSet, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strStorage & strSQL, connection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            End If
        Else
            blnRet = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connection, DbName)
            If blnRet Then
                blnRecordsetOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connection, recordSet, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strStorage & strSQL)
            End If
        End If

        ' Stays 0 when the connection or recordset did not open or no row matched.
        hostInputOption = 0
        If blnRet Then
            If blnRecordsetOpen Then
                If Not recordSet.EOF Then
                    hostInputOption = recordSet("Host Input Option").Value
                    strProfileName = recordSet("Profile Name").Value
                    ProfileType = recordSet("Profile Type").Value
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(recordSet, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(recordSet)
                End If
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(connection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connection)
            End If
        End If
' Both the normal path and the error handler (via Resume) arrive here. The return value is set and
' the close calls run again, which covers an error that skipped the closes above.
ExitHandler:
        GetReportHostInputOption = hostInputOption
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(recordSet, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(recordSet)
        End If
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(connection)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connection)
        End If
        Exit Function
ErrHandler:
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetReportHostInputOption")
        Resume ExitHandler
    End Function

    ''' <summary>
    ''' Maps a fixed key string to a new analyzer object of the matching type. An unrecognised key
    ''' returns Nothing. An exception from a constructor is logged and also returns Nothing, so
    ''' callers must check the result before using it.
    ''' </summary>
    Function CreateObjectForHyperVManager(ByVal strClassName As String) As Object
        Try
            Select Case strClassName
                Case "DataHandler"
                    Return New Hyper_V_Suite_Reporter_Analyzer.DataHandler()
                Case "CurrentStatus"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMCurrentStatusInfo()
                Case "DVDDrive"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMDVDDriveInfo()
                Case "IntegrationServices"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMIntegerationServicesInfo()
                Case "HardDisk"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMHardDiskInfo()
                Case "Snapshots"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMSnapshotsInfo()
                Case "Replication"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMReplicationStatusInfo()
                Case "Networking"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMNetworkingStatusInfo()
                Case "Memory"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMMemoryStatusInfo()
                Case "Processor"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMProcessorInfo()
                Case "Summary"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMSummaryInfo()
                Case "VMSettings"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMSettingsInfo()
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Main", "CreateObjectForManager ")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Exports a report through the report services library. It builds header properties, works out
    ''' the evaluation row limit and creates the library object. It then exports through the Access
    ''' path, the SQL-format path or the SQL Server path, and finishes with EndCustomExportprocess.
    ''' Returns True only if every step completes without an exception, which is logged otherwise.
    ''' </summary>
    Function ExportReportUsingReportServicesForReports(ByRef objExportSettings As ARKWECommon.ExportSettingsInfo, ByVal strDatabaseName As String, ByVal strQuery As String, Optional ByVal FrmVMSettings As Boolean = False, Optional ByVal grdData As DataTable = Nothing) As Boolean
        Dim objExcelApp As Object = Nothing
        Dim objSQLExport As Hyper_V_Suite_Common.SQLExportInfo = Nothing
        Dim blnEvalChk As Boolean
        Dim blnRet As Boolean = False
        Dim Props As Dictionary(Of String, String) = Nothing
        Dim lLimit As Long
        Dim strSource As String
        Dim objSQLQuery As String
        Dim BGCollection As Dictionary(Of String, String) = Nothing
        Dim objLicenseInfo As New CommonProject.LicenseInfo()
        Dim ReportServicesLibrary As Pelvera.ReportServices.Main = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor
            ' CheckEval sets Valuestore.gVssEvalType, which decides whether this export runs in
            ' evaluation mode.
            objLicenseInfo.CheckEval(False, "Hyper-V", "2.0")
            If CommonProject.Valuestore.gVssEvalType = CommonProject.Valuestore.VSSEvalType.VssEvalTypeEval Then
                blnEvalChk = True
            Else
                blnEvalChk = False
            End If
            ' Report Name is always added. Generated on, Host and VM Name are added only when
            ' non-empty. Domain is preferred over Server when both are set, and keys with trailing
            ' spaces are used exactly as written.
            Props = New Dictionary(Of String, String)
            With Props
                .Add("Report Name", objExportSettings.ReportName)
                If Not String.IsNullOrEmpty(objExportSettings.ReportGenerateDate) Then
                    .Add("Generated on", objExportSettings.ReportGenerateDate)
                End If
                If (String.IsNullOrEmpty(objExportSettings.DomainName) = False) Or (String.IsNullOrEmpty(objExportSettings.ServerName) = False) Then
                    If objExportSettings.DomainName <> "" Then
                        .Add("Domain ", objExportSettings.DomainName)
                    Else
                        .Add("Server ", objExportSettings.ServerName)
                    End If
                End If
                If String.IsNullOrEmpty(objExportSettings.HostName) = False Then
                    .Add("Host ", objExportSettings.HostName)
                End If
                If String.IsNullOrEmpty(objExportSettings.VMName) = False Then
                    .Add("VM Name", objExportSettings.VMName)
                End If

            End With
            ' The section-to-colour map is built only for a VM settings export; otherwise
            ' BGCollection stays Nothing when passed to the library.
            If FrmVMSettings Then
                BGCollection = New Dictionary(Of String, String)
                With BGCollection
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If
            strSource = ""
            strSource = CommonProject.Valuestore.HyperVEvalLimit
            ' Row limit: "Unlimited" gives -1, a numeric string such as "25" gives 25, and an
            ' empty value gives 10. A non-numeric value makes CLng throw, so the export returns
            ' False.
            If strSource = "Unlimited" Then
                lLimit = -1
            ElseIf Not Hyper_V_Suite_Common.mGlob.ISEmpty(strSource) Then
                lLimit = CLng(strSource)
            Else
                lLimit = 10
            End If
            ReportServicesLibrary = New Pelvera.ReportServices.Main("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", Hyper_V_Suite_Common.mGlob.CurrentPath("", True), Hyper_V_Suite_Common.mGlob.CurrentPath("ARKWEHyperVErrorLog.Log", True), blnEvalChk, objExportSettings.ReportName, "", objExcelApp, Props, lLimit, "HTML", False, 0, Hyper_V_Suite_Common.mGlob.gstrReportsLicenseType, FrmVMSettings)
            ' With Access, each query in SQLQueryListExpEmail is exported in turn; strQuery is
            ' used only when that list is empty.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseType.Access Then

                If objExportSettings.SQLQueryListExpEmail.Count > 0 Then
                    For Each objSQLQuery In objExportSettings.SQLQueryListExpEmail
                        ReportServicesLibrary.ExportReportsInteractivewithMDB(objExcelApp, strDatabaseName, objSQLQuery, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, BGCollection, "", grdData, False)
                    Next
                Else
                    ReportServicesLibrary.ExportReportsInteractivewithMDB(objExcelApp, strDatabaseName, strQuery, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, BGCollection, "", grdData, False)
                End If
            ElseIf ReportServicesLibrary.IsSQLFormatSelected Then
                objSQLExport = New Hyper_V_Suite_Common.SQLExportInfo()
                If Not blnEvalChk Then
                    ' strQuery is added to the caller's SQLQueryList, which is reached through the
                    ' ByRef settings object, so the caller sees the change after return.
                    If (objExportSettings.SQLQueryList.Count = 0) And (String.IsNullOrEmpty(strQuery) = False) Then
                        objExportSettings.SQLQueryList.Add(strQuery)
                    End If
                    If (objExportSettings.SQLQueryList.Count > 0) Then
                        objSQLExport.ExportTOSQLInInteractiveMode(objExportSettings.ReportName, objExportSettings.SQLQueryList, Date.Now.ToString, "", Nothing)
                    End If
                Else
                    objSQLExport.ExportDataGridContentsToSQL(objExportSettings.Grd, objExportSettings.ReportName, Date.Now.ToString, "", Nothing)
                End If
                System.Windows.MessageBox.Show("Report exported successfully.", "ARKWEHyper-V", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
            Else

                If objExportSettings.SQLQueryListExpEmail.Count > 0 Then
                    For Each objSQLQuery In objExportSettings.SQLQueryListExpEmail
                        ' The SQL Server path passes server name, authentication mode and
                        ' credentials from ADConnectionManager for each query.
                        ReportServicesLibrary.ExportReportsInteractivewithSQL(objExcelApp, objSQLQuery, strDatabaseName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, BGCollection, "", grdData, False)
                    Next
                Else
                    ReportServicesLibrary.ExportReportsInteractivewithSQL(objExcelApp, strQuery, strDatabaseName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, BGCollection, "", grdData, False)
                End If
            End If
            ' Called on every branch, including the SQL-format one, after all export calls have
            ' finished.
            ReportServicesLibrary.EndCustomExportprocess(objExcelApp, "")
            blnRet = True
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWEHyperV-mMain", "ExportReportUsingReportServicesForReports")
            blnRet = False
        Finally
            ' The Finally block assigns the function result, so blnRet's value is returned on both
            ' the success and exception paths.
            objExcelApp = Nothing
            ReportServicesLibrary = Nothing
            Props = Nothing
            ExportReportUsingReportServicesForReports = blnRet
        End Try
    End Function

End Module
