' Runs and checks shared-folder permission reports for the Reports class. Both routines follow one
' path: they build four parallel arrays from a share list, with one entry per non-blank share
' holding the share name, SID option, instance count and domain. They then hand those arrays,
' together with the first two entries of Tables, to a configured IxtaVik.BuiltinReports object.
' The search routine may first empty the result and status tables, and afterwards writes one
' status row per share. Every database call picks its target from
' ADConnectionManager.BackEndDatabase: .DbName(".") for Access and .SingleSQLDbName(".") for SQL
' Server.
Imports ARKWECommon
Imports Utilities

Partial Public Class Reports

#Region "Public Functions"

    ''' <summary>
    ''' Takes its shares from AuditReportInfoSelection.ShareWrapper, not from a parameter. WndHandle
    ''' chooses between the interactive and the export text boxes. blnDeleteExisting empties prior
    ''' results before collection. strStatusText receives the status text box contents when that box
    ''' exists.
    ''' </summary>
    Private Sub SearchSharedFolderPermissions(ByRef strReportID As String, ByRef WndHandle As Integer, ByRef blnDeleteExisting As Boolean, Optional ByRef strStatusText As String = Nothing)
        ' Any runtime error jumps to Err_Handler, which logs it and resumes at ExitProc, so the
        ' routine never raises to its caller.
        On Error GoTo Err_Handler '  **** eHandler ****
        '***********************************************************
        Dim IsInclude As Boolean
        Dim blnIncludeSID As Boolean
        Dim varButtonClicked As DialogResult
        Dim ShareNameInstances As Short
        Dim ReportStatus As String = String.Empty
        Dim IsShareNamesFromList As Boolean
        Dim i As Short, j As Short, k As Short, n As Short
        Dim SearchFoldersReportClass As IxtaVik.BuiltinReports
        Dim strValue As String
        Dim fReportStatus As String
        Dim strTables() As String
        Dim varIncludeSIDs() As Object
        Dim varShareNames() As Object
        Dim ShareFolderDomainName() As Object
        Dim varShareInstances() As Object
        IsShareNamesFromList = False
        SearchFoldersReportClass = New IxtaVik.BuiltinReports
        With _dataHandler
            ' Clears the shared grid's columns before a new run fills it.
            .GGrid.ColumnCount = 0

            Dim Enumerator As String = .DbName("Enumerator")

            'This is added for deleting the record from the SQL server table.
            If blnDeleteExisting = True Then
                ' The Access and SQL Server branches do the same work through different helpers:
                ' Zap against the Access file, and ZapSQLTable against the SQL database with a
                ' table name built from the configured prefix.
                If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                    If IsNothing(AuditReportInfoSelection) = False Then
                        If AuditReportInfoSelection.ShareWrapper.Count > 0 Then
                            Dim ListEnumerator As System.Collections.Generic.List(Of SELLETOCommon.ShareFolderWrapper).Enumerator = AuditReportInfoSelection.ShareWrapper.GetEnumerator()
                            Do While ListEnumerator.MoveNext
                                Dim ShareFolderObject As SELLETOCommon.ShareFolderWrapper = ListEnumerator.Current
                                If Trim(ShareFolderObject.ShareName) <> "" Then
                                    ' Each pass empties every table in Tables (the empty filter
                                    ' matches all rows) and deletes only this report's status
                                    ' rows. The work is the same for every non-blank share, and a
                                    ' list with no non-blank share deletes nothing.
                                    For k = 0 To UBound(Tables, 1)
                                        DatabaseHelpers.Zap(Tables(k), .DbName("."), "")
                                        DatabaseHelpers.Zap("tblStatus", .DbName("."), "ReportName = " & DatabaseHelpers.Quotes(strReportID))
                                    Next
                                End If
                            Loop
                            ' The List enumerator is a structure; Dispose is called once the loop
                            ' has finished with it.
                            ListEnumerator.Dispose()

                        End If
                    End If
                Else
                    If IsNothing(AuditReportInfoSelection) = False Then
                        If AuditReportInfoSelection.ShareWrapper.Count > 0 Then
                            Dim ListEnumerator As System.Collections.Generic.List(Of SELLETOCommon.ShareFolderWrapper).Enumerator = AuditReportInfoSelection.ShareWrapper.GetEnumerator()
                            Do While ListEnumerator.MoveNext
                                Dim ShareFolderObject As SELLETOCommon.ShareFolderWrapper = ListEnumerator.Current

                                If Trim(ShareFolderObject.ShareName) <> "" Then
                                    For k = 0 To UBound(Tables, 1)
                                        ' Same clearing as the Access branch, done in the SQL
                                        ' Server database named by GetSQLDBName.
                                        DatabaseHelpers.ZapSQLTable(Tables(k), ADConnectionManager.GetSQLDBName, "")
                                        DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "PowerSearchtblStatus]", ADConnectionManager.GetSQLDBName, "ReportName = " & DatabaseHelpers.Quotes(strReportID))
                                    Next
                                End If
                            Loop
                            ListEnumerator.Dispose()

                        End If
                    End If
                End If
            End If

            ' j counts the shares accepted so far and becomes the upper bound of the four parallel
            ' arrays.
            j = 0
            i = 0

            If IsNothing(AuditReportInfoSelection) = False Then
                If AuditReportInfoSelection.ShareWrapper.Count > 0 Then
                    ' Loads the report-wide folder options once, before the per-share loop;
                    ' IsInclude goes into every share's status key after this call.
                    Me.LoadFolderPermissionOptions(IIf(ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess, .DbName("."), .SingleSQLDbName(".")), strReportID, IsInclude, IsShareNamesFromList, False, False, True)
                    Dim Enumerator1 As System.Collections.Generic.List(Of SELLETOCommon.ShareFolderWrapper).Enumerator = AuditReportInfoSelection.ShareWrapper.GetEnumerator()
                    Do While Enumerator1.MoveNext
                        Dim ShareFolderObject As SELLETOCommon.ShareFolderWrapper = Enumerator1.Current

                        If Trim(ShareFolderObject.ShareName) <> "" Then
                            ' Looks up this share's SID option and instance count, which are then
                            ' used to build the status key.
                            Me.GetFolderOptionsForSharedFolder(ShareFolderObject.ShareName, IIf(ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess, .DbName("."), .SingleSQLDbName(".")), strReportID, blnIncludeSID, ShareNameInstances, ShareFolderObject.DomainName)
                            ' The status key joins four fields with "|". A share "Data" with SIDs
                            ' included, one instance and IsInclude False gives
                            ' "Data|True|1|False", since VB writes Booleans as True or False when
                            ' concatenating.
                            strValue = ShareFolderObject.ShareName & "|" & blnIncludeSID & "|" & ShareNameInstances & "|" & IsInclude
                            DatabaseHelpers.GetBuiltinReportStatus(strValue, strReportID, IIf(ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess, .DbName("."), .SingleSQLDbName(".")), ReportStatus, .GetTableResName("Power Search"))
                            ' Only a status of "C" for this key prompts the user; any other status
                            ' leaves varButtonClicked as it was.
                            If ReportStatus = "C" Then
                                varButtonClicked = MessageBox.Show("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", "SELLETO", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                            End If
                            ' varButtonClicked starts as DialogResult.None, so without a prompt
                            ' the Else branch adds the share, exactly as a Yes answer does.
                            If varButtonClicked = DialogResult.Yes Then
                                j = j + 1
                                ' ReDim Preserve varShareNames(j) makes j + 1 slots, so each array keeps one
                                ' empty slot at the end. After two shares, varShareNames runs from 0 to 2 and
                                ' varShareNames(2) is Nothing. The four arrays are filled together, so one
                                ' index means the same share in all of them.
                                ReDim Preserve varShareNames(j)
                                varShareNames(j - 1) = ShareFolderObject.ShareName
                                ReDim Preserve varIncludeSIDs(j)
                                varIncludeSIDs(j - 1) = blnIncludeSID
                                ReDim Preserve varShareInstances(j)
                                varShareInstances(j - 1) = ShareNameInstances
                                ReDim Preserve ShareFolderDomainName(j)
                                ShareFolderDomainName(j - 1) = ShareFolderObject.DomainName
                            ElseIf varButtonClicked = DialogResult.No Then
                                ' Answering No leaves the whole routine at once. Shares gathered
                                ' earlier are dropped, and nothing is searched or written to
                                ' status.
                                Exit Sub
                            Else
                                j = j + 1
                                ReDim Preserve varShareNames(j)
                                varShareNames(j - 1) = ShareFolderObject.ShareName
                                ReDim Preserve varIncludeSIDs(j)
                                varIncludeSIDs(j - 1) = blnIncludeSID
                                ReDim Preserve varShareInstances(j)
                                varShareInstances(j - 1) = ShareNameInstances
                                ReDim Preserve ShareFolderDomainName(j)
                                ShareFolderDomainName(j - 1) = ShareFolderObject.DomainName
                            End If
                        End If
                    Loop
                    Enumerator1.Dispose()
                End If
            End If

            ' j = 0 means no share was accepted, so the arrays were never allocated and the search
            ' and status steps are skipped.
            If j > 0 Then
                ' The clone gives the report object its own array of table names; only entries 0
                ' and 1 are passed on, so Tables must hold at least two.
                strTables = CType(Tables.Clone(), String())

                ' Clears earlier security entries for these shares before new ones are collected;
                ' the array still carries its empty last slot.
                Me.RemoveReportSecurityEntries(strReportID, varShareNames, IIf(ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess, .DbName("."), .SingleSQLDbName(".")))

                ' And evaluates both flags. The search runs only when both are True, but the
                ' status rows below are written either way.
                If Me.IsSearchReport And Me.IsAuditReport Then
                    ' A non-zero window handle marks an interactive run that reports progress
                    ' through the on-screen text boxes and cancel control. Zero uses the
                    ' _PowerExport text boxes instead.
                    If WndHandle <> 0 Then
                        SearchFoldersReportClass.IsInteractive = "Y"
                        SearchFoldersReportClass.PermissionReportFolderTexboxORG = Me.PermissionReportFolderTexbox
                        SearchFoldersReportClass.PermissionReportFolderProcessingTexboxORG = Me.PermissionReportFolderProcessingTexbox
                        SearchFoldersReportClass.PermissionReportCancel = Me.PermissionReportCancel
                    Else
                        SearchFoldersReportClass.PermissionReportFolderProcessingTexboxORG_PowerExport = Me.PermissionReportFolderProcessingTexbox_PowerExport
                        SearchFoldersReportClass.PermissionReportFolderTexboxORG_PowerExport = Me.PermissionReportFolderTexbox_PowerExport
                        SearchFoldersReportClass.IsInteractive = "N"
                    End If
                    SearchFoldersReportClass.AuditReportInfoSelection = Me.AuditReportInfoSelection
                    ' The same Permissions() result is set on the report object and on this class.
                    SearchFoldersReportClass.AdvancedPermissions = Me.AuditReportInfoSelection.Permissions()
                    Me.AdvancedPermissions = Me.AuditReportInfoSelection.Permissions()
                    SearchFoldersReportClass.AppPath = DatabaseHelpers.GStr_AppPath
                    SearchFoldersReportClass.ReportId = strReportID
                    SearchFoldersReportClass.ConnectionMGRObject = Me._connectionManager
                    SearchFoldersReportClass.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                    SearchFoldersReportClass.MainWindowHandle = Me.PermissionsReportFolderNameWindowHandle
                    SearchFoldersReportClass.ReportName = ReportName
                    SearchFoldersReportClass.IsSearchReport = Me.IsSearchReport
                    SearchFoldersReportClass.TimeStampName = _dataHandler.Gstr_TableTimeStamp
                    ' IncludeFiles selects the folder-level search or the file-level search; both
                    ' take the same arguments.
                    If AuditReportInfoSelection.IncludeFiles = False Then
                        SearchFoldersReportClass.SearchSharedFolderAuditPermissions(varShareNames, varIncludeSIDs, varShareInstances, strTables(0), strTables(1), IsInclude, ShareFolderDomainName)
                    Else
                        SearchFoldersReportClass.SearchShareFileAuditPermissions(varShareNames, varIncludeSIDs, varShareInstances, strTables(0), strTables(1), IsInclude, ShareFolderDomainName)
                    End If

                End If

                ' The blank check skips the empty last slot, because Trim(Nothing) gives "". The
                ' loop only runs when j > 0, so varShareNames is always allocated here.
                For n = 0 To UBound(varShareNames)

                    If Trim(varShareNames(n)) <> "" Then
                        ' Rebuilds the same four-field key used for the status lookup, so the
                        ' written row matches the one read earlier.
                        fReportStatus = (varShareNames(n)) & "|" & (varIncludeSIDs(n)) & "|" & (varShareInstances(n)) & "|" & IsInclude

                        ' The text box contents are copied out through the ByRef strStatusText
                        ' whenever the box exists, even when it is empty.
                        If Not _statusTextBox Is Nothing Then
                            strStatusText = _statusTextBox.Text
                        End If
                        ' With a non-empty status text box, that text is stored as the status of
                        ' the first non-blank share and the loop ends, so later shares get no row.
                        ' Otherwise each share gets status "D".
                        If Not _statusTextBox Is Nothing AndAlso _statusTextBox.Text <> "" Then
                            Dim timeOfDay As Date = Date.Now
                            ' The start time is a 12-hour string with an AM/PM designator and an
                            ' abbreviated month name, formatted with the current culture.
                            Dim AuditStartTime As String = timeOfDay.ToString("dd MMM, yyyy hh:mm:ss tt")

                            Me.SetFolderPermissionReportStatus(fReportStatus, strReportID, IIf(ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess, .DbName("."), .SingleSQLDbName(".")), _statusTextBox.Text, CurrentWindowHandle, AuditStartTime)
                            Exit For
                        Else
                            Dim timeOfDay As Date = Date.Now
                            Dim AuditStartTime As String = timeOfDay.ToString("dd MMM, yyyy hh:mm:ss tt")

                            Me.SetFolderPermissionReportStatus(fReportStatus, strReportID, IIf(ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess, .DbName("."), .SingleSQLDbName(".")), "D", CurrentWindowHandle, AuditStartTime)

                        End If
                    End If
                Next n
            End If
        End With
ExitProc:
        ' Both the normal path and Err_Handler pass through here, so the arrays are released on
        ' either exit.
        varShareNames = Nothing
        varShareInstances = Nothing
        varIncludeSIDs = Nothing
        strTables = Nothing
        Exit Sub

Err_Handler:
        ' Logs the error number and description under this routine's name before Resume ExitProc
        ' clears the arrays.
        mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "SearchSharedFolderPermissions - Folder")
        Resume ExitProc
    End Sub

    'This procedure is added as we were using single procedure to call the Access and SQL Server.
    Public Sub ValidateFolderPermissionsInputs(ByRef strReportID As String, ByRef WndHandle As Integer, ByRef ABForced As Boolean, ByRef ObjectType As ObjectTypeEnum, ByRef varSharedFolders As Object, ByRef ValidationStatus As Boolean)
        ' Validates instead of searching: shares come from the varSharedFolders argument, not from
        ' AuditReportInfoSelection, and the result comes back through ValidationStatus. No status
        ' rows are written and nothing is deleted.
        On Error GoTo Err_Handler
        Dim IsInclude As Boolean
        Dim blnIncludeSID As Boolean
        Dim varMultipleShareNameInstances As Short
        Dim ValidationResourcesClass As Object
        Dim ValidationRptClass As IxtaVik.BuiltinReports
        Dim strValue As String = String.Empty
        Dim DomainName As String = String.Empty

        Dim strTables() As String
        Dim j As Short, k As Short
        Dim varIncludeSIDs() As Object
        Dim varShareNames() As Object
        Dim varShareInstances() As Object
        Dim varDomainNames() As Object
        With _dataHandler
            .GGrid.ColumnCount = 0
            Dim Enumerator As String = .DbName("Enumerator")
            ' The shares must arrive as an array; Nothing or a single value leaves j at 0, so
            ' nothing runs and ValidationStatus keeps the value passed in.
            If IsNothing(varSharedFolders) = False And IsArray(varSharedFolders) = True Then
                ' Unlike the search routine, this call passes IncludeMembership and IncludeSID,
                ' which are later copied onto the report object.
                Call Me.LoadFolderPermissionOptions(IIf(ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess, .DbName("."), .SingleSQLDbName(".")), strReportID, IsInclude, False, IncludeMembership, IncludeSID, True)
                For k = 0 To UBound(varSharedFolders)
                    If Trim(varSharedFolders(k)) <> "" Then
                        ' DomainName is shared across iterations, so each share's domain is
                        ' whatever this call leaves in it.
                        Call Me.GetFolderOptionsForSharedFolder(varSharedFolders(k), IIf(ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess, .DbName("."), .SingleSQLDbName(".")), strReportID, blnIncludeSID, varMultipleShareNameInstances, DomainName)
                        strValue = varSharedFolders(k) & "|" & blnIncludeSID & "|" & varMultipleShareNameInstances & "|" & IsInclude
                        ' Same growth pattern as the search routine: after n shares, each array
                        ' runs 0 to n and its last slot is empty.
                        j = j + 1
                        ReDim Preserve varShareNames(j)
                        varShareNames(j - 1) = varSharedFolders(k)
                        ReDim Preserve varIncludeSIDs(j)
                        varIncludeSIDs(j - 1) = blnIncludeSID
                        ReDim Preserve varShareInstances(j)
                        varShareInstances(j - 1) = varMultipleShareNameInstances
                        ReDim Preserve varDomainNames(j)
                        varDomainNames(j - 1) = DomainName
                    End If
                Next k
            End If

            If j > 0 Then
                ' Late-bound COM object created from a ProgID; its properties are set here by name
                ' and checked only at run time.
                ValidationResourcesClass = CreateObject("NTFSSecurityAuditorRPT.Resources")
                ValidationResourcesClass.WndHandle = WndHandle
                ValidationResourcesClass.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                ValidationResourcesClass.DBFileName = .DbName(".")
                ValidationResourcesClass.ReportID = strReportID
                ValidationResourcesClass.ReportStatusWndHandle = PermissionsReportStatusWindowHandle
                ValidationResourcesClass.FolderNameWndHandle = PermissionsReportFolderNameWindowHandle
                ValidationResourcesClass.ReportCancelStatus = PermissionsReportCancelWindowHandle
                ' As in the search routine, only the first two cloned table names are handed to
                ' the validator.
                strTables = CType(Tables.Clone(), String())

                If ObjectType = ObjectTypeEnum.ObjectTypeFolders Then
                    ' For folders, only these four report IDs are validated; any other ID skips
                    ' validation and leaves ValidationStatus unchanged.
                    If strReportID = "Report214" Or strReportID = "Report224" Or strReportID = "Report211" Or strReportID = "Report222" Then
                        ValidationRptClass = New IxtaVik.BuiltinReports
                        ValidationRptClass.AppPath = DatabaseHelpers.GStr_AppPath
                        ValidationRptClass.ReportId = strReportID
                        ValidationRptClass.ConnectionMGRObject = Me._connectionManager
                        ValidationRptClass.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                        ValidationRptClass.MainWindowHandle = PermissionsReportFolderNameWindowHandle
                        ValidationRptClass.TimeStampName = _dataHandler.Gstr_TableTimeStamp
                        ValidationRptClass.IncludeMembership = IncludeMembership
                        ValidationRptClass.IncludeSID = IncludeSID
                        ValidationRptClass.ValidatorInfo = Me.ValidatorInfo
                        ' The same interactive and export split as the search routine: a non-zero
                        ' handle uses the on-screen boxes and cancel control.
                        If WndHandle <> 0 Then
                            ValidationRptClass.IsInteractive = "Y"
                            ValidationRptClass.PermissionReportFolderTexboxORG = Me.PermissionReportFolderTexbox
                            ValidationRptClass.PermissionReportFolderProcessingTexboxORG = Me.PermissionReportFolderProcessingTexbox
                            ValidationRptClass.PermissionReportCancel = Me.PermissionReportCancel
                        Else
                            ValidationRptClass.PermissionReportFolderProcessingTexboxORG_PowerExport = Me.PermissionReportFolderProcessingTexbox_PowerExport
                            ValidationRptClass.PermissionReportFolderTexboxORG_PowerExport = Me.PermissionReportFolderTexbox_PowerExport
                            ValidationRptClass.IsInteractive = "N"
                        End If
                        ' The validator receives the parallel arrays with their empty last slot
                        ' and sets ValidationStatus through the ByRef argument.
                        ValidationRptClass.ValidateShareFolderPermissions(varShareNames, varIncludeSIDs, varShareInstances, strTables(0), strTables(1), IsInclude, varDomainNames, ValidationStatus)
                    End If
                ElseIf ObjectType = ObjectTypeEnum.ObjectTypeFiles Then
                    ValidationRptClass = New IxtaVik.BuiltinReports
                    ValidationRptClass.AppPath = DatabaseHelpers.GStr_AppPath
                    ValidationRptClass.ReportId = strReportID
                    ValidationRptClass.ConnectionMGRObject = Me._connectionManager
                    ValidationRptClass.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                    ValidationRptClass.MainWindowHandle = PermissionsReportFolderNameWindowHandle
                    ValidationRptClass.TimeStampName = _dataHandler.Gstr_TableTimeStamp
                    ValidationRptClass.IncludeMembership = IncludeMembership
                    ValidationRptClass.IncludeSID = IncludeSID
                    ValidationRptClass.ValidatorInfo = Me.ValidatorInfo

                    If WndHandle <> 0 Then
                        ValidationRptClass.IsInteractive = "Y"
                        ValidationRptClass.PermissionReportFolderTexboxORG = Me.PermissionReportFolderTexbox
                        ValidationRptClass.PermissionReportFolderProcessingTexboxORG = Me.PermissionReportFolderProcessingTexbox
                        ValidationRptClass.PermissionReportCancel = Me.PermissionReportCancel
                    Else
                        ValidationRptClass.IsInteractive = "N"
                        ValidationRptClass.PermissionReportFolderProcessingTexboxORG_PowerExport = Me.PermissionReportFolderProcessingTexbox_PowerExport
                        ValidationRptClass.PermissionReportFolderTexboxORG_PowerExport = Me.PermissionReportFolderTexbox_PowerExport
                    End If

                    ValidationRptClass.ValidateShareFilePermissions(varShareNames, varIncludeSIDs, varShareInstances, strTables(0), strTables(1), IsInclude, varDomainNames, ValidationStatus)
                End If

            End If
        End With
ExitProc:

        ' Reached on success and after logging, so the arrays are cleared on both paths.
        varShareNames = Nothing
        varShareInstances = Nothing
        varIncludeSIDs = Nothing
        strTables = Nothing
        Exit Sub

Err_Handler:
        ' The log label depends on the object type and, for folders, on the report ID. With
        ' ObjectTypeAll no branch matches and the error is not logged before Resume.
        If ObjectType = ObjectTypeEnum.ObjectTypeFolders Then
            If strReportID = "Report213" Then
                mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - Folders-GetFolderPermissions(Builtin Report)")
            Else
                mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - Folder")
            End If
        ElseIf ObjectType = ObjectTypeEnum.ObjectTypeFiles Then
            mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - File")
        End If
        Resume ExitProc
    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' The values are explicit, so an unset variable of this type reads as ReportCategory_Unknown
    ''' (0).
    ''' </summary>
    Private Enum ReportCategory
        ReportCategory_Unknown = 0
        ReportCategory_DOMAIN_USER_RESOURCE_REPORTS = 1
        ReportCategory_PERMISSIONS_REPORTS = 2
    End Enum

#End Region

    ''' <summary>
    ''' Chooses folder or file validation in ValidateFolderPermissionsInputs. ObjectTypeAll is 0,
    ''' the default of an unset variable, and matches neither branch there.
    ''' </summary>
    Public Enum ObjectTypeEnum
        ObjectTypeAll = 0
        ObjectTypeFolders = 1
        ObjectTypeFiles = 2
    End Enum

End Class
