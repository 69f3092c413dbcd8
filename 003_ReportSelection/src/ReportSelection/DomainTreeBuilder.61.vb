' Holds the report-selection helpers. They fill share-profile combo boxes, show profile tooltips,
' and send report export and e-mail requests to external export and mailer components. Profile
' lookups create a share-profile object, point it at the application path and error log, and then
' fill lists that the caller owns. The export and e-mail paths first settle the evaluation flag
' and record limit and build report header entries. They then branch on whether the back end is an
' MDB file or SQL Server. Apart from the two tooltip routines, each routine catches its own
' exceptions and writes them to the log instead of rethrowing them.
Option Explicit On
Imports ARKWECommon
Imports CommonProject

Namespace ReportSelection

  Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Shows the scan-profile guidance balloon over Control through the shared ShowTip helper, with
    ''' an information icon.
    ''' </summary>
    Public Sub ShowTipForComputerProfileStrip(ByVal infotip As ToolTip, ByRef Control As IWin32Window, ByRef cbo As ToolStripComboBox)

      ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the application toolbar.", Control, _
      "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)
      ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the application toolbar.", Control, _
      "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)
    End Sub


    ''' <summary>
    ''' Shows the same balloon text and title as the computer-profile variant, so a wording change
    ''' has to be made in both routines.
    ''' </summary>
    Public Sub ShowTipForUserProfilestrip(ByVal infotip As ToolTip, ByRef Control As IWin32Window, ByRef cbo As ToolStripComboBox)

      ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the application toolbar.", Control, _
      "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)
      ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the application toolbar.", Control, _
      "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)
    End Sub
    ''' <summary>
    ''' Refills the combo box from saved share profiles. When any exist, a placeholder item with
    ''' value -1 comes first and the names follow, so index 0 is never a real profile. When none
    ''' exist or the lookup fails, only the EMPTY_PROFILE placeholder is added.
    ''' </summary>
    Sub LoadSavedShareProfiles(ByRef objComboBox As System.Windows.Forms.ComboBox)
      Dim lstAccountProfiles As List(Of String) = New List(Of String)
      Dim i As Integer = 0
      Dim alUserCount As Long = 0
      Cursor.Current = Cursors.WaitCursor
      Try
        objComboBox.Items.Clear()
        ' GetSavedShareProfiles returns True only when at least one name was found, so this branch
        ' always adds names after the placeholder.
        If GetSavedShareProfiles(lstAccountProfiles) Then
          objComboBox.Items.Add(New Microsoft.VisualBasic.Compatibility.VB6.ListBoxItem("--Select a Profile--", -1))
          If lstAccountProfiles.Count > 0 Then
            For Each strName As String In lstAccountProfiles
              objComboBox.Items.Add(strName)
            Next
          End If
        Else
          objComboBox.Items.Add(New Microsoft.VisualBasic.Compatibility.VB6.ListBoxItem(EMPTY_PROFILE, -1))
        End If

      Catch ex As Exception
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadSavedShareProfiles")
      Finally
        ' Runs even after a caught error, so the first item, normally a placeholder, is left
        ' selected. Setting index 0 on an empty list would throw, which is why the count is
        ' checked.
        If objComboBox.Items.Count > 0 Then
          objComboBox.SelectedIndex = 0
        End If
        Cursor.Current = Cursors.Default
      End Try
    End Sub
    ''' <summary>
    ''' Fills the caller's list with saved share profile names and returns True only if at least one
    ''' was found. The list is cleared first, so on False it is empty unless an exception stopped
    ''' the fill partway.
    ''' </summary>
    Public Function GetSavedShareProfiles(ByRef lstAccountProfiles As List(Of String)) As Boolean
      Dim isSuccess As Boolean = False
      Dim objScanProfileScanProfile As NorbeVo.ShareProfile
      Try
        objScanProfileScanProfile = New NorbeVo.ShareProfile
        lstAccountProfiles.Clear()
        ' The profile object gets the application path and the error log file before it is asked
        ' for saved profiles.
        With objScanProfileScanProfile
          .AppPath = CurrentPath("", False)
          .ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)
        End With
        objScanProfileScanProfile.GetSavedShareProfile(lstAccountProfiles)
        If lstAccountProfiles.Count > 0 Then
          isSuccess = True
        Else
          isSuccess = False
        End If
      Catch exp As Exception
        ' The exception is logged and not rethrown, and isSuccess stays False.
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetSavedshareProfiles")
      End Try
      Return isSuccess
    End Function
    ''' <summary>
    ''' Asks a share-profile object for the details of ProfileName and places them in the caller's
    ''' list, returning the lookup's own success value. This routine does not clear the list before
    ''' the lookup, and any exception is logged with a False result.
    ''' </summary>
    Function GetSavedShareFolders(ByVal ProfileName As String,
                                 ByRef dctShareAccounts As List(Of ShareDomainWrapper)) As Boolean
      Dim isSuccess As Boolean = False
      Dim objScanProfileScanProfile As New NorbeVo.ShareProfile

      Try
        With objScanProfileScanProfile
          .AppPath = CurrentPath("", False)
          .ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log", True)
        End With

        If objScanProfileScanProfile.GetProfileDetails(ProfileName, dctShareAccounts) Then
          isSuccess = True
        End If
      Catch exp As Exception
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetSavedUserAccounts")
      End Try

      Return isSuccess

    End Function

    ''' <summary>
    ''' Shows the export options dialog for the settings object. Only when the user confirms with OK
    ''' does it export the grid contents through the interactive export process. Returns True only
    ''' after a confirmed export finishes without an exception; cancelling leaves the result False.
    ''' </summary>
    Public Function ExportReportsUsingCustomExport(ByRef objExportSettings As ARKWECommon.ExportSettingsInfo) As Boolean
      Dim bExecutionSuccess As Boolean
      Dim bIsEvaluation As Boolean
      Dim strReportName As String = ""
      Try
        If ARKWECommon.mGlob.gVssEvalType = ARKWECommon.mGlob.VSSEvalType.VssEvalTypeEval Then '22436 , for showing properties in Evaluation verion
          bIsEvaluation = True
        Else
          bIsEvaluation = False
        End If
        ' The evaluation flag and record cap are written into the shared settings object before
        ' the options dialog is built from it, so both the dialog and the export process see them.
        objExportSettings.IsEval = bIsEvaluation
        objExportSettings.MaxEvalRecordCount = EVAL_RECORD_COUNT
        strReportName = objExportSettings.ReportName

        Cursor.Current = Cursors.WaitCursor
        Dim objExpOptions As New ARKWECommon.ExportOptions(objExportSettings)
        Dim Ret As DialogResult = objExpOptions.ShowDialog()
        If Ret = Windows.Forms.DialogResult.OK Then
          ' LockWindowUpdate suspends drawing of the parent form while the grid is exported.
          ' Passing 0 releases it, which is done here and again in the Catch block, so an export
          ' error does not leave the form frozen.
          LockWindowUpdate(objExportSettings.ParentForm.Handle.ToInt32())
          Dim objinteractiveExportProcess As New ARKWECommon.InteractiveExportProcess
          objinteractiveExportProcess.objExportSettingsInfo = objExportSettings
          objinteractiveExportProcess.ExportFromGridView()
          objinteractiveExportProcess = Nothing
          LockWindowUpdate(0)
          MessageBox.Show("Report exported successfully.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
          bExecutionSuccess = True
        End If

      Catch ex As Exception
        LockWindowUpdate(0)
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ShowReportViewerForPermissionReports")
        bExecutionSuccess = False
      Finally
        ' Assigning to the function name inside Finally sets the return value on every exit path.
        ExportReportsUsingCustomExport = CBool(bExecutionSuccess)
      End Try
    End Function
    ''' <summary>
    ''' Exports a report through the external report-services component. It builds header entries
    ''' and resolves the evaluation record limit. It then does one of three things: exports each
    ''' query against the MDB file, writes SQL output when that format was chosen, or runs
    ''' interactive SQL Server exports. Returns True only if every step, including the closing call,
    ''' finishes without an exception.
    ''' </summary>
    Public Function ExportReportUsingReportServices(ByRef objExportSettings As ExportSettingsInfo, _
                                                    ByVal strDatabaseName As String, _
                                                    ByVal strQuery As String) As Boolean

      Dim bIsEvaluation As Boolean
      Dim dicHeader As Dictionary(Of String, String) = Nothing
      Dim alEvaluationParameters As String
      Dim lngEvaluationCount As Long
      Dim objIntegrator As Pelvera.ReportServices.Main = Nothing

      Dim objExportSettingsInfo As SQLExportInfo = Nothing
      Dim objConnection As Object = Nothing

      Dim bExecutionSuccess As Boolean = False
      Dim objLicenseInfo As New LicenseInfo
      Try
        Cursor.Current = Cursors.WaitCursor
        ' Runs before the evaluation flag is read. That flag comes from Valuestore here, not from
        ' mGlob as in the custom-export routine.
        objLicenseInfo.CheckEval(False, "Windows", "9.0")
        If Valuestore.gVssEvalType = Valuestore.VSSEvalType.VssEvalTypeEval Then '22436 , for showing properties in Evaluation verion
          bIsEvaluation = True
        Else
          bIsEvaluation = False
        End If
        ' Header entries go into a Dictionary, where Add throws on a repeated key, so each label
        ' added here must stay distinct.
        dicHeader = New Dictionary(Of String, String)

        With dicHeader
          .Add("Report Name", objExportSettings.ReportName)
          If String.IsNullOrEmpty(objExportSettings.ReportGenerateDate) = False Then
            .Add("Generated on", objExportSettings.ReportGenerateDate)
          End If

          ' An entry is added when either name is non-empty. Domain is written when DomainName is
          ' set, otherwise Server.
          If String.IsNullOrEmpty(objExportSettings.DomainName) = False Or String.IsNullOrEmpty(objExportSettings.ServerName) = False Then
            If objExportSettings.DomainName <> "" Then
              .Add("Domain ", objExportSettings.DomainName)
            Else
              .Add("Server ", objExportSettings.ServerName)
            End If
          End If
        End With
        alEvaluationParameters = ""
        ' Limit rule: the text Unlimited gives -1, any other non-empty text is converted to a
        ' number, and an empty value falls back to EVAL_RECORD_COUNT. For example, "500" gives
        ' 500. Text that is not a number makes the implicit conversion throw, which lands in the
        ' Catch and returns False.
        alEvaluationParameters = Valuestore.WindowsEvalLimit
        If alEvaluationParameters = "Unlimited" Then
          lngEvaluationCount = -1 'unlimited
        ElseIf ISEmpty(alEvaluationParameters) = False Then
          lngEvaluationCount = alEvaluationParameters
        Else
          lngEvaluationCount = EVAL_RECORD_COUNT
        End If

        ' The argument just after "HTML" is True only when BackEndDatabase equals 1 and the
        ' settings do not report SQL export support.
        objIntegrator = New Pelvera.ReportServices.Main("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", CurrentPath(String.Empty, True), CurrentPath("ARKWEErrorLog.Log", True), _
                                bIsEvaluation, objExportSettings.ReportName, String.Empty, objConnection, dicHeader, _
                                lngEvaluationCount, "HTML", ADConnectionManager.BackEndDatabase = 1 AndAlso Not objExportSettings.IsSQLExportSupported, 0, gstrLicenseType, False)

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
          ' When SQLQueryListExpEmail has entries, each one is exported in turn and strQuery is
          ' not used; otherwise strQuery alone is exported.
          If objExportSettings.SQLQueryListExpEmail.Count > 0 Then
            For Each strSQLQuery As String In objExportSettings.SQLQueryListExpEmail
              objIntegrator.ExportReportsInteractivewithMDB(objConnection, strDatabaseName, strSQLQuery, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", Nothing, False)
            Next
          Else
            objIntegrator.ExportReportsInteractivewithMDB(objConnection, strDatabaseName, strQuery, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", Nothing, False)
          End If

        Else
          ' IsSQLFormatSelected is read from the integrator after construction. It decides between
          ' a SQL-format write and the interactive SQL Server export.
          If objIntegrator.IsSQLFormatSelected = True Then
            objExportSettingsInfo = New SQLExportInfo
            ' Outside evaluation, the stored query list is exported. strQuery is appended to the
            ' caller's SQLQueryList only when that list is empty, so the caller's settings object
            ' still holds it afterwards. If both are empty, nothing is written, but the success
            ' message below still appears.
            If bIsEvaluation = False Then
              If objExportSettings.SQLQueryList.Count = 0 And Not String.IsNullOrEmpty(strQuery) Then
                objExportSettings.SQLQueryList.Add(strQuery)
              End If
              If objExportSettings.SQLQueryList.Count > 0 Then
                objExportSettingsInfo.ExportTOSQLInInteractiveMode(objExportSettings.ReportName, objExportSettings.SQLQueryList, Date.Now.ToString, "", Nothing)
              End If
            Else
              ' In evaluation, the rows already shown in the grid are written instead of rerunning
              ' the queries.
              objExportSettingsInfo.ExportDataGridContentsToSQL(objExportSettings.Grd, objExportSettings.ReportName, Date.Now.ToString, "", Nothing)
            End If

            MessageBox.Show("Report exported successfully.", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
          Else
            ' Follows the same query-list rule as the MDB branch, passing the SQL Server name,
            ' authentication mode and credentials held by ADConnectionManager.
            If objExportSettings.SQLQueryListExpEmail.Count > 0 Then
              For Each strSQLQuery As String In objExportSettings.SQLQueryListExpEmail
                objIntegrator.ExportReportsInteractivewithSQL(objConnection, strSQLQuery, strDatabaseName, ADConnectionManager.SQLServerName, ADConnectionManager.CurrentAuthMode, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", Nothing, False)
              Next
            Else
              objIntegrator.ExportReportsInteractivewithSQL(objConnection, strQuery, strDatabaseName, ADConnectionManager.SQLServerName, ADConnectionManager.CurrentAuthMode, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", Nothing, False)
            End If
          End If

        End If

        'After completing the export, the export process has to be closed
        objIntegrator.EndCustomExportprocess(objConnection, String.Empty)
        ' Reached only when every export call and the closing call returned without an exception.
        ' An exception skips the closing call entirely.
        bExecutionSuccess = True
      Catch ex As Exception
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ExportReportUsingReportServices")
        bExecutionSuccess = False
      Finally
        objConnection = Nothing
        objIntegrator = Nothing
        dicHeader = Nothing
        ExportReportUsingReportServices = CBool(bExecutionSuccess)
      End Try

    End Function

    ''' <summary>
    ''' E-mails a report built from several queries. It sanitises the report name, resolves the
    ''' evaluation limit, creates the mailer with the last used SMTP server and sender, and adds
    ''' header entries. It then shows the e-mail dialog for the MDB file or for SQL Server. Returns
    ''' True unless an exception occurs.
    ''' </summary>
    Public Function EmailReportViewerDataEXForPermissionDataUpdated(ByRef lstQuery As List(Of String), _
                                                                   ByVal ObjFrm As Object, _
                                                                   ByVal strDBFullPath As String, _
                                                                   Optional ByVal FieldDisplayName As String = "", _
                                                                   Optional ByVal strDomainName As String = "Nothing", _
                                                                   Optional ByVal strHostName As String = "Nothing", _
        Optional ByVal isregistryreport As Boolean = False, _
        Optional ByVal IsPermissionReport As Boolean = False, _
        Optional ByVal ReportGeneratedDate As String = Nothing _
        ) As Boolean
      Dim RowArr As Integer = -1
      Dim ColArr As Integer = -1
      Dim bIsEvaluation As Boolean
      Dim intResult As Short
      Dim strReportHeaderName As String
      Dim iRecordCount As Integer
      Dim strTempReportHeaderName As String = ""
      Dim _lngCsvDelimiter As String = String.Empty
      Dim dataset As System.Data.DataSet = Nothing
      Dim conn As Object = Nothing
      Dim v_strLastExportedReport() As String = Nothing
      Dim dta As Object = Nothing
      Dim dbName As String = String.Empty
      Dim v_prevSMTPServerName As String = String.Empty
      Dim v_prevFromAddress As String = String.Empty

      Dim bExecutionSuccess As Boolean = False
      Dim objLicenseInfo As New LicenseInfo
      Dim objEmailReportVewer As Pelvera.DirectoryServices.Mailer = Nothing
      Try
        objLicenseInfo.CheckEval(False, "Windows", "9.0")
        If Valuestore.gVssEvalType = Valuestore.VSSEvalType.VssEvalTypeEval Then
          bIsEvaluation = True
        Else
          bIsEvaluation = False
        End If
        ' ObjFrm is typed Object, so ReportHeaderName and Handle are resolved at run time. A form
        ' lacking either raises an exception that the Catch logs.
        strReportHeaderName = ObjFrm.ReportHeaderName
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim hwnd As Integer = ObjFrm.Handle.ToInt32()
        ' Drawing of the form stays suspended until Finally passes 0, and Finally runs on every
        ' exit path.
        Call LockWindowUpdate(hwnd)
        ' Each "<" and ">" is replaced, including a lone one. The Replace
        ' calls run only when at least one listed character is present.
        If strReportHeaderName.Contains("/") Or strReportHeaderName.Contains("\") Or _
          strReportHeaderName.Contains("|") Or strReportHeaderName.Contains("<") Or strReportHeaderName.Contains(">") Or strReportHeaderName.Contains("*") Or _
          strReportHeaderName.Contains("?") Or strReportHeaderName.Contains(":") Or strReportHeaderName.Contains(ControlChars.Quote) Then
          ' Example: "Sales/Q1:Top" becomes "Sales_Q1_Top", leaving none of the characters that
          ' Windows forbids in file names.
          strReportHeaderName = strReportHeaderName.Replace("/", "_")
          strReportHeaderName = strReportHeaderName.Replace("\", "_")
          strReportHeaderName = strReportHeaderName.Replace("|", "_")
          strReportHeaderName = strReportHeaderName.Replace("<", "_").Replace(">", "_")
          strReportHeaderName = strReportHeaderName.Replace("*", "_")
          strReportHeaderName = strReportHeaderName.Replace("?", "_")
          strReportHeaderName = strReportHeaderName.Replace(":", "_")
          strReportHeaderName = strReportHeaderName.Replace(ControlChars.Quote, "_")
        End If
        ' Loads the previously stored SMTP server and sender address, which are handed to the
        ' mailer constructor below.
        GetPreviousSettings(v_prevSMTPServerName, v_prevFromAddress)
        Dim alEvaluationParameters As String
        Dim lngEvaluationCount As Long
        alEvaluationParameters = ""
        ' Follows the same limit rule as ExportReportUsingReportServices. Here the result is also
        ' narrowed with CInt, so a limit beyond the Integer range throws and the routine returns
        ' False.
        alEvaluationParameters = Valuestore.WindowsEvalLimit
        If alEvaluationParameters = "Unlimited" Then
          lngEvaluationCount = -1 'unlimited
        ElseIf ISEmpty(alEvaluationParameters) = False Then
          lngEvaluationCount = alEvaluationParameters
        Else
          lngEvaluationCount = EVAL_RECORD_COUNT
        End If

        ' The mailer receives the underscore-sanitised name. The dash replacements below change
        ' only the header text.
        objEmailReportVewer = New Pelvera.DirectoryServices.Mailer("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", strReportHeaderName, CurrentPath("Export", True), CurrentPath("ARKWEErrorLog.Log", True), bIsEvaluation, CInt(lngEvaluationCount), v_prevSMTPServerName, v_prevFromAddress)

        intResult = 2
        ' intResult is set to 2 just above, so this block always runs. The variable is then reused
        ' for the dialog result.
        If intResult = 2 Then
          ' Colons and slashes were already replaced by underscores, so in practice only equals
          ' signs change here: "A=B" becomes "A-B".
          strReportHeaderName = strReportHeaderName.Replace(":", "-")
          strReportHeaderName = strReportHeaderName.Replace("/", "-")
          strReportHeaderName = strReportHeaderName.Replace("=", "-")
          objEmailReportVewer.AddReportHeader("Report Name", strReportHeaderName)
          If String.IsNullOrEmpty(ReportGeneratedDate) = False Then
            objEmailReportVewer.AddReportHeader("Generated on", ReportGeneratedDate)
          End If
          If (String.IsNullOrEmpty(strDomainName) = False Or String.IsNullOrEmpty(strHostName) = False) Then
            ' The optional defaults are the literal text "Nothing", not null. A header is added
            ' only when at least one of the two names differs from that text, and Domain is used
            ' whenever it is neither empty nor that text.
            If strDomainName <> "Nothing" Or strHostName <> "Nothing" Then
              If strDomainName <> "" And strDomainName <> "Nothing" Then
                objEmailReportVewer.AddReportHeader("Domain ", strDomainName)
              Else
                objEmailReportVewer.AddReportHeader("Server ", strHostName)
              End If
            End If
          End If
        End If
        intResult = 0
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
          ' MakeQueryForMultiple combines the query list into one query for the dialog. The MDB
          ' variant also receives the original list and the license type.
          intResult = objEmailReportVewer.ShowEmailDialogForMDB(objEmailReportVewer.MakeQueryForMultiple(lstQuery), strDBFullPath, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", lstQuery, gstrLicenseType)
        Else
          Dim query As String
          query = objEmailReportVewer.MakeQueryForMultiple(lstQuery)
          intResult = objEmailReportVewer.ShowEmailDialog(objEmailReportVewer.MakeQueryForMultiple(lstQuery), ADConnectionManager.CurrentAuthMode, strDBFullPath, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", gstrLicenseType)
        End If
        ' Settings are saved only for dialog results 2 or 0, and only when the mailer reports a
        ' sender address, so the next call starts from them.
        If (intResult = 2 Or intResult = 0) Then
          If Not String.IsNullOrEmpty(objEmailReportVewer.FromAddress) Then
            StoreConfigSettings(objEmailReportVewer.SMTPServerName, objEmailReportVewer.FromAddress)
          End If
        End If
        bExecutionSuccess = True
      Catch ex As Exception
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "EmailReportViewerDataExForPermissionDataUpdated")
        bExecutionSuccess = False
      Finally
        Call LockWindowUpdate(0)
        objEmailReportVewer = Nothing
        EmailReportViewerDataEXForPermissionDataUpdated = CBool(bExecutionSuccess)
        dataset = Nothing
      End Try
    End Function

    ''' <summary>
    ''' Single-query counterpart of the permission e-mail routine. It returns False without showing
    ''' anything when strQuery is empty, and it shortens long registry report names. It may add both
    ''' Domain and Server headers instead of choosing one.
    ''' </summary>
    Public Function EmailReportViewerDataEXUpdated(ByRef grd As DataGridView, ByVal ObjFrm As Object, ByVal strQuery As String, ByVal strDBFullPath As String, Optional ByVal FieldDisplayName As String = "", Optional ByVal strDomainName As String = "", Optional ByVal strHostName As String = "", Optional ByVal isregistryreport As Boolean = False, _
                                              Optional ByVal IsPermissionReport As Boolean = False, Optional ByVal ReportGeneratedDate As String = Nothing) As Boolean
      Dim RowArr As Integer = -1
      Dim ColArr As Integer = -1
      Dim bIsEvaluation As Boolean
      Dim intResult As Short
      Dim strReportHeaderName As String
      Dim oleAdap As OleDb.OleDbDataAdapter = Nothing
      Dim oleConn As OleDb.OleDbConnection = Nothing
      Dim SqlAdap As SqlClient.SqlDataAdapter = Nothing
      Dim SQLConn As SqlClient.SqlConnection = Nothing
      Dim iRecordCount As Integer
      Dim strTempReportHeaderName As String = ""
      Dim _lngCsvDelimiter As String = String.Empty
      Dim dataset As System.Data.DataSet = Nothing
      Dim conn As Object = Nothing
      Dim v_strLastExportedReport() As String = Nothing
      Dim dta As Object = Nothing
      Dim dbName As String = String.Empty
      Dim v_prevSMTPServerName As String = String.Empty
      Dim v_prevFromAddress As String = String.Empty

      Dim bExecutionSuccess As Boolean = False
      Dim objEmailReportVewer As Pelvera.DirectoryServices.Mailer = Nothing
      Try
        ' Evaluation state comes from mGlob here, not from Valuestore as in the other e-mail
        ' routine, although the record limit below still comes from Valuestore.
        mGlob.CheckEval(False)
        If ARKWECommon.mGlob.gVssEvalType = ARKWECommon.mGlob.VSSEvalType.VssEvalTypeEval Then
          bIsEvaluation = True
        Else
          bIsEvaluation = False
        End If
        strReportHeaderName = ObjFrm.ReportHeaderName
        ' Exit Try jumps to Finally, so the result is False and LockWindowUpdate(0) runs even
        ' though no window was locked yet.
        If ISEmpty(strQuery) Then
          Exit Try
        End If
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim hwnd As Integer = ObjFrm.Handle.ToInt32()
        Call LockWindowUpdate(hwnd)
        If isregistryreport = True Then
          ' Names of 50 characters or more are cut to their first 48, and the cut is logged. Both
          ' a 60-character name and one of exactly 50 end up 48 characters long.
          If strReportHeaderName.Length >= 50 Then
            WriteToLog(0, "Report name is longer than 50 characters and has been truncated", "ARKWE-Main-mGlob", "cmdSend_Click")
            strReportHeaderName = strReportHeaderName.Substring(0, 48)
          End If
        End If

        ' Uses the same character replacement as the permission variant. It runs after truncation,
        ' so the shortened name is the one that gets sanitised.
        If strReportHeaderName.Contains("/") Or strReportHeaderName.Contains("\") Or _
          strReportHeaderName.Contains("|") Or strReportHeaderName.Contains("<") Or strReportHeaderName.Contains(">") Or strReportHeaderName.Contains("*") Or _
          strReportHeaderName.Contains("?") Or strReportHeaderName.Contains(":") Or strReportHeaderName.Contains(ControlChars.Quote) Then
          strReportHeaderName = strReportHeaderName.Replace("/", "_")
          strReportHeaderName = strReportHeaderName.Replace("\", "_")
          strReportHeaderName = strReportHeaderName.Replace("|", "_")
          strReportHeaderName = strReportHeaderName.Replace("<", "_").Replace(">", "_")
          strReportHeaderName = strReportHeaderName.Replace("*", "_")
          strReportHeaderName = strReportHeaderName.Replace("?", "_")
          strReportHeaderName = strReportHeaderName.Replace(":", "_")
          strReportHeaderName = strReportHeaderName.Replace(ControlChars.Quote, "_")
        End If
        GetPreviousSettings(v_prevSMTPServerName, v_prevFromAddress)
        Dim alEvaluationParameters As String
        Dim lngEvaluationCount As Long
        alEvaluationParameters = ""
        alEvaluationParameters = Valuestore.WindowsEvalLimit
        If alEvaluationParameters = "Unlimited" Then
          lngEvaluationCount = -1 'unlimited
        ElseIf ISEmpty(alEvaluationParameters) = False Then
          lngEvaluationCount = alEvaluationParameters
        Else
          lngEvaluationCount = EVAL_RECORD_COUNT
        End If
        ' Unlike the permission variant, the mailer here receives CurrentPath with an empty name
        ' instead of "Export".
        objEmailReportVewer = New Pelvera.DirectoryServices.Mailer("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", strReportHeaderName, CurrentPath("", True), CurrentPath("ARKWEErrorLog.Log", True), bIsEvaluation, CInt(lngEvaluationCount), v_prevSMTPServerName, v_prevFromAddress)

        strReportHeaderName = strReportHeaderName.Replace(":", "-")
        strReportHeaderName = strReportHeaderName.Replace("/", "-")
        strReportHeaderName = strReportHeaderName.Replace("=", "-")
        objEmailReportVewer.AddReportHeader("Report Name", strReportHeaderName)
        If String.IsNullOrEmpty(ReportGeneratedDate) = False Then
          objEmailReportVewer.AddReportHeader("Generated on", ReportGeneratedDate)
        End If
        ' Each name gets its own header when non-empty, so both Domain and Server can appear. The
        ' empty-string defaults add neither.
        If String.IsNullOrEmpty(strDomainName) = False Then
          objEmailReportVewer.AddReportHeader("Domain ", strDomainName)
        End If
        If String.IsNullOrEmpty(strHostName) = False Then
          objEmailReportVewer.AddReportHeader("Server ", strHostName)
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
          ' The MDB dialog receives Nothing in the place where the permission variant passes its
          ' query list.
          intResult = objEmailReportVewer.ShowEmailDialogForMDB(strQuery, strDBFullPath, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", Nothing, gstrLicenseType)
        Else
          intResult = objEmailReportVewer.ShowEmailDialog(strQuery, ADConnectionManager.CurrentAuthMode, strDBFullPath, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", gstrLicenseType)
        End If
        ' Uses the same rule for storing the last SMTP server and sender address as the
        ' multi-query variant.
        If (intResult = 2 Or intResult = 0) Then
          If Not String.IsNullOrEmpty(objEmailReportVewer.FromAddress) Then
            StoreConfigSettings(objEmailReportVewer.SMTPServerName, objEmailReportVewer.FromAddress)
          End If
        End If
        bExecutionSuccess = True
      Catch ex As Exception
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "EmailReportViewerDataExUpdated")
        bExecutionSuccess = False
      Finally
        Call LockWindowUpdate(0)
        objEmailReportVewer = Nothing
        EmailReportViewerDataEXUpdated = CBool(bExecutionSuccess)
        dataset = Nothing
      End Try
    End Function
  End Module

End Namespace
