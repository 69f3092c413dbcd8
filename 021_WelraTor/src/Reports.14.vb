' Collects share and file permission data for a report into database tables, choosing between two
' collectors and two database back ends. CollectPermissions first clears old rows when a search
' report is rerun, then builds parallel arrays of the folders to collect together with each
' folder's options, asking the user about folders whose last run was canceled. The kept folders go
' either to a late-bound collector object or to a BuiltinReports instance, depending on the object
' type, the search and audit flags and the report id. Insert recordsets are opened only on the
' path that uses them and are closed afterwards or on error, and status rows are written at the
' end.
Imports System.Windows.Forms
Imports IxtaVik
Imports Utilities

Partial Public Class Reports

#Region "Global Variables"

#End Region

#Region "Reports Methods"

    ''' <summary>
    ''' Runs one collection pass for the folders in vFolder under report sReportId. A WindowHandle
    ''' of zero means a non-interactive run: no prompt is shown and the PowerExport progress boxes
    ''' go to the collector. vFolder is used only when it is an array, and blank entries are skipped
    ''' everywhere. POSelectStatement is passed back holding the status text box's text when that
    ''' box exists.
    ''' </summary>
    Private Sub CollectPermissions(ByRef sReportId As String, ByRef WindowHandle As Int32, ByRef bIsSearchReport As Boolean, ByRef mFOType As Reports.ObjectTypeEnum, Optional ByRef vFolder As Object = Nothing, Optional ByRef POSelectStatement As String = Nothing)
        ' Purpose:  Creates a report on CIFS Shares
        Dim bIncludeSystemObjects As Boolean
        ' mSCL, mACL and sFolderName are refilled for each folder by
        ' GetFolderOptionsForSharedFolder and then copied into the parallel arrays below.
        Dim mSCL As Boolean
        Dim Status As System.Windows.Forms.DialogResult
        Dim mACL As Int16

        ' Any runtime error from here on jumps to errOut, which logs it, closes open recordsets
        ' and connections, and resumes at REntry so the arrays are cleared before returning.
        On Error GoTo errOut
        Dim sId As String
        Dim lCnt As Int16
        Dim mRow As Int16
        Dim iCnter As Int16
        Dim objReportStatus As Object
        Dim sTable() As String
        ' mvTmpFolder, vSCLArray, vACLArray and vFolderArray are parallel: index i of each
        ' describes the same kept folder.
        Dim mvTmpFolder() As Object = Nothing
        Dim vSCLArray() As Object = Nothing
        Dim vACLArray() As Object = Nothing
        Dim bypassthisBit As Boolean = False
        ' Used on the search paths for folders; the file path further down replaces it with a
        ' fresh instance.
        Dim objRptBuiltin As BuiltinReports = New BuiltinReports
        Dim sStatus As String = String.Empty
        Dim sFolderName As String = String.Empty
        Dim vFolderArray() As Object = Nothing
        Dim objADO_ConnectionShare As Object = Nothing
        Dim objADO_ConnectionShareSecurity As Object = Nothing
        Dim objRecordsetShareProp As Object = Nothing
        Dim objRecordsetShareSecurity As Object = Nothing

        With _dataHandler
            ' Setting the column count to zero empties the grid's columns before new data is
            ' collected.
            .GGrid.ColumnCount = 0

            Dim sEnumerator As String = .DbName("Enumerator")

            ' delete all values from the underlying tables for which search report has been selected to rerun
            If bIsSearchReport = True Then

                ' With BackEndDatabase 0 the tables are cleared through Zap against .DbName(".");
                ' otherwise ZapSQLTable is used against the SQL database, with the status table
                ' name built from GetSQLTablesName.
                If (SELLETOCommon.ADConnectionManager.BackEndDatabase = 0) Then

                    If Not IsNothing(vFolder) And IsArray(vFolder) Then
                        For lCnt = 0 To UBound(vFolder)
                            If (Trim(vFolder(lCnt)) <> "") Then
                                For iCnter = 0 To UBound(Tables)
                                    ' The empty filter clears every table in Tables completely,
                                    ' while the second call removes only this report's status
                                    ' rows. Both run inside the folder loop, so with three
                                    ' non-blank folders each table is cleared three times, which
                                    ' has the same result as clearing it once.
                                    Call DatabaseHelpers.Zap(Tables(iCnter), .DbName("."), "")
                                    Call DatabaseHelpers.Zap("tblStatus", .DbName("."), "ReportName = " & DatabaseHelpers.Quotes(sReportId))
                                Next iCnter
                            End If
                        Next lCnt
                    End If
                Else
                    If Not IsNothing(vFolder) And IsArray(vFolder) Then
                        For lCnt = 0 To UBound(vFolder)
                            If (Trim(vFolder(lCnt)) <> "") Then
                                For iCnter = 0 To UBound(Tables)
                                    ' Same clearing as the branch above, on the SQL side.
                                    Call DatabaseHelpers.ZapSQLTable(Tables(iCnter), SELLETOCommon.ADConnectionManager.GetSQLDBName, "")
                                    Call DatabaseHelpers.ZapSQLTable("[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "PowerSearchtblStatus]", SELLETOCommon.ADConnectionManager.GetSQLDBName, "ReportName = " & DatabaseHelpers.Quotes(sReportId))
                                Next iCnter
                            End If
                        Next lCnt
                    End If
                End If

            End If

            ' NewIndex counts the kept folders, and it alone decides whether any collection runs
            ' below.
            Dim NewIndex As Int16 = 0
            Dim TempCnt As Int16 = 0
            If Not IsNothing(vFolder) And IsArray(vFolder) Then

                ' Called once, before the folder loop. bIncludeSystemObjects is not assigned
                ' anywhere else in this method, so the value it carries into every sId and
                ' collector call is False unless this call sets it.
                Call LoadFolderPermissionOptions(IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), sReportId, bIncludeSystemObjects, bypassthisBit, False, False, True)

                For lCnt = 0 To UBound(vFolder)
                    If (Trim(vFolder(lCnt)) <> "") Then
                        ' As in every helper call here, BackEndDatabase 0 selects .DbName("."),
                        ' and any other value selects .SingleSQLDbName(".").
                        Call GetFolderOptionsForSharedFolder(vFolder(lCnt), IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), sReportId, mSCL, mACL, sFolderName)
                        ' sId joins the folder, mSCL, mACL and the system-objects flag with "|".
                        ' For example, folder X with mSCL True, mACL 2 and the flag False gives
                        ' "X|True|2|False". The same key is rebuilt when status is written at the
                        ' end, so the two must stay in step.
                        sId = vFolder(lCnt) & "|" & mSCL & "|" & mACL & "|" & bIncludeSystemObjects
                        ' Reads the stored status for this key into sStatus; a value of "C"
                        ' triggers the prompt below.
                        Call DatabaseHelpers.GetBuiltinReportStatus(sId, sReportId, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), sStatus, .GetTableResName("Power Search"))
                        ' Status is only asked in an interactive run when a folder's stored
                        ' status is "C", and is reset for every other folder. A folder that was
                        ' not asked about takes the else branch, which adds it the same way as
                        ' Yes. Answering No skips only that folder.
                        If sStatus = "C" And WindowHandle <> 0 Then
                            Status = MessageBox.Show("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", "SELLETO", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        Else
                            Status = System.Windows.Forms.DialogResult.None
                        End If
                        If Status = System.Windows.Forms.DialogResult.Yes Then
                            NewIndex = NewIndex + 1
                            ' ReDim Preserve to NewIndex leaves one spare slot after the last
                            ' filled one. After two kept folders, each array has indices 0 to 2,
                            ' with 0 and 1 filled and 2 left Nothing. The final status loop skips
                            ' that slot through its blank check.
                            ReDim Preserve mvTmpFolder(NewIndex)
                            mvTmpFolder(NewIndex - 1) = vFolder(lCnt)
                            ReDim Preserve vSCLArray(NewIndex)
                            vSCLArray(NewIndex - 1) = mSCL
                            ReDim Preserve vACLArray(NewIndex)
                            vACLArray(NewIndex - 1) = mACL
                            ReDim Preserve vFolderArray(NewIndex)
                            vFolderArray(NewIndex - 1) = sFolderName
                        ElseIf Status = System.Windows.Forms.DialogResult.No Then
                            ' This folder is not collected.
                        Else
                            ' Same four appends as the Yes branch, in the same order, so the
                            ' parallel arrays stay aligned.
                            NewIndex = NewIndex + 1
                            ReDim Preserve mvTmpFolder(NewIndex)
                            mvTmpFolder(NewIndex - 1) = vFolder(lCnt)
                            ReDim Preserve vSCLArray(NewIndex)
                            vSCLArray(NewIndex - 1) = mSCL
                            ReDim Preserve vACLArray(NewIndex)
                            vACLArray(NewIndex - 1) = mACL
                            ReDim Preserve vFolderArray(NewIndex)
                            vFolderArray(NewIndex - 1) = sFolderName
                        End If
                    End If
                Next lCnt
            End If

            ' With no kept folders nothing is collected and no status row is written.
            If NewIndex > 0 Then
                ' The collector is created by ProgID at run time, so its members are late bound; a
                ' wrong member name fails only when reached and sends control to errOut.
                objReportStatus = CreateObject("NTFSSecurityAuditorRPT.Resources")
                objReportStatus.WndHandle = WindowHandle
                objReportStatus.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                objReportStatus.DBFileName = .DbName(".")
                objReportStatus.ReportID = sReportId
                objReportStatus.ReportStatusWndHandle = PermissionsReportStatusWindowHandle
                objReportStatus.FolderNameWndHandle = PermissionsReportFolderNameWindowHandle
                objReportStatus.ReportCancelStatus = PermissionsReportCancelWindowHandle

                ' Clone gives a separate array holding the same table names. Every collector call
                ' below writes share properties to sTable(0) and share security to sTable(1).
                sTable = Tables.Clone

                ' Share Permission: check whether mdb or accessdb
                If (IsSearchReport = False) And (sReportId <> "Report214") And (sReportId <> "Report224") And (sReportId <> "Report215") And (sReportId <> "Report225") And (sReportId <> "Report255") Then

                    ' Recordsets are opened only on the direct-collector path and only when
                    ' BackEndDatabase is 1. The direct-collector path means the class member
                    ' IsSearchReport is False (not the bIsSearchReport parameter) and the report
                    ' id is not one of the five listed.
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                        ' open the recordsets to insert into the underlying tables
                        objReportStatus.IsMDB = False
                        ' The "Where 1=2" filter returns no rows but yields the table's columns,
                        ' so the recordset is ready for inserts. On failure the method returns at
                        ' once, without collecting or writing status.
                        If Not SELLETOCommon.mGlob.GetSQLRecordSet(objADO_ConnectionShare, objRecordsetShareProp, SELLETOCommon.ADConnectionManager.GetSQLDBName, "Select * from " & sTable(0) & " Where 1=2") Then
                            Exit Sub
                        End If
                        ' GetSQLRecordSet opens a new connection each time, so the second
                        ' recordset gets its own connection variable.
                        If Not SELLETOCommon.mGlob.GetSQLRecordSet(objADO_ConnectionShareSecurity, objRecordsetShareSecurity, SELLETOCommon.ADConnectionManager.GetSQLDBName, "Select * from " & sTable(1) & " Where 1=2") Then
                            SELLETOCommon.mGlob.CloseRecordsetEx(objRecordsetShareProp)
                            SELLETOCommon.mGlob.CloseDBConnectionEx(objADO_ConnectionShare)
                            SELLETOCommon.mGlob.CloseDBConnectionEx(objADO_ConnectionShareSecurity)
                            Exit Sub
                        End If
                        ' Hands both open recordsets to the collector, which is marked as not
                        ' using the MDB path.
                        objReportStatus.rsShareProp = objRecordsetShareProp
                        objReportStatus.rsShareSecurity = objRecordsetShareSecurity
                    ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        objReportStatus.IsMDB = True
                    End If
                End If

                ' Called with only the kept folders, before any collector runs.
                Call RemoveReportSecurityEntries(sReportId, mvTmpFolder, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")))
                ' For folders there are three routes. The direct GetFolderPermissions runs when
                ' IsSearchReport is False and the id is not Report214, Report224 or Report255. A
                ' search report that is not an audit goes to BuiltinReports with the full
                ' permission filters, and a search report that is an audit goes to BuiltinReports
                ' with paths and interactive settings only. A non-search run with one of those
                ' three ids matches none of these routes and collects nothing here.
                If mFOType = ObjectTypeEnum.ObjectTypeFolders Then

                    'Permission Report - it checks if report is Top-Level/Selected Path/Search Folder/Instant Search/Main Search Report
                    ' based on the condition of selecting objects and report combination
                    If (IsSearchReport = False) And (sReportId <> "Report214") And (sReportId <> "Report224") And (sReportId <> "Report255") Then
                        ' The direct collector receives the folders and their options but not
                        ' vFolderArray.
                        objReportStatus.GetFolderPermissions(mvTmpFolder, vSCLArray, vACLArray, sTable(0), sTable(1), bIncludeSystemObjects)
                    ElseIf IsSearchReport = True And IsAuditReport = False Then
                        objRptBuiltin.AppPath = DatabaseHelpers.GStr_AppPath
                        objRptBuiltin.ReportId = sReportId
                        objRptBuiltin.ConnectionMGRObject = _connectionManager
                        objRptBuiltin.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                        objRptBuiltin.MainWindowHandle = PermissionsReportFolderNameWindowHandle
                        ' These filter settings are copied from members of Reports; the audit
                        ' route below does not set them.
                        objRptBuiltin.SelectedAceTypes = SelectedAceTypes
                        objRptBuiltin.BasicPermissions = BasicPermissions
                        objRptBuiltin.CommonPermissions = CommonPermissions
                        objRptBuiltin.AdvancedPermissions = AdvancedPermissions
                        objRptBuiltin.ReportName = ReportName
                        objRptBuiltin.IsSearchReport = IsSearchReport
                        objRptBuiltin.ExactPermissions = ExactPermissions
                        objRptBuiltin.TimeStampName = _dataHandler.Gstr_TableTimeStamp
                        objRptBuiltin.InheritanceMode = InheritanceMode
                        objRptBuiltin.IsBasic = IsBasic
                        ' handle interactive mode
                        If WindowHandle <> 0 Then
                            objRptBuiltin.IsInteractive = "Y"
                            objRptBuiltin.PermissionReportFolderTexboxORG = PermissionReportFolderTexbox
                            objRptBuiltin.PermissionReportFolderProcessingTexboxORG = PermissionReportFolderProcessingTexbox
                            objRptBuiltin.PermissionReportCancel = PermissionReportCancel
                        Else
                            objRptBuiltin.PermissionReportFolderProcessingTexboxORG_PowerExport = PermissionReportFolderProcessingTexbox_PowerExport
                            objRptBuiltin.PermissionReportFolderTexboxORG_PowerExport = PermissionReportFolderTexbox_PowerExport
                            objRptBuiltin.IsInteractive = "N"
                        End If
                        ' IncludeFiles chooses between folder-only and folder-plus-file search.
                        ' Both calls receive the same parallel arrays plus vFolderArray.
                        If IncludeFiles = False Then
                            objRptBuiltin.SearchSharedFolderPermissions(mvTmpFolder, vSCLArray, vACLArray, sTable(0), sTable(1), bIncludeSystemObjects, vFolderArray)
                        Else
                            objRptBuiltin.SearchShareFilePermissions(mvTmpFolder, vSCLArray, vACLArray, sTable(0), sTable(1), bIncludeSystemObjects, vFolderArray)
                        End If
                    Else
                        If IsSearchReport = True And IsAuditReport = True Then
                            objRptBuiltin.AppPath = DatabaseHelpers.GStr_AppPath
                            objRptBuiltin.ReportId = sReportId
                            objRptBuiltin.ConnectionMGRObject = _connectionManager
                            objRptBuiltin.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                            ' handle interactive mode
                            If WindowHandle <> 0 Then
                                objRptBuiltin.IsInteractive = "Y"
                                objRptBuiltin.PermissionReportFolderTexboxORG = PermissionReportFolderTexbox
                                objRptBuiltin.PermissionReportFolderProcessingTexboxORG = PermissionReportFolderProcessingTexbox
                                objRptBuiltin.PermissionReportCancel = PermissionReportCancel
                            Else
                                objRptBuiltin.PermissionReportFolderProcessingTexboxORG_PowerExport = PermissionReportFolderProcessingTexbox_PowerExport
                                objRptBuiltin.PermissionReportFolderTexboxORG_PowerExport = PermissionReportFolderTexbox_PowerExport
                                objRptBuiltin.IsInteractive = "N"
                            End If
                            If IncludeFiles = False Then
                                objRptBuiltin.SearchSharedFolderPermissions(mvTmpFolder, vSCLArray, vACLArray, sTable(0), sTable(1), bIncludeSystemObjects, vFolderArray)
                            Else
                                objRptBuiltin.SearchShareFilePermissions(mvTmpFolder, vSCLArray, vACLArray, sTable(0), sTable(1), bIncludeSystemObjects, vFolderArray)
                            End If

                        End If
                    End If

                ElseIf mFOType = ObjectTypeEnum.ObjectTypeFiles Then
                    'Permission Report - mFOType checks if the report is share or file
                    ' report is for file share(s).
                    ' check whether the report is instant search report or not
                    If (IsSearchReport = False) And (sReportId <> "Report215") And (sReportId <> "Report225") Then
                        ' For files, the direct GetFilePermissions runs unless this is a search
                        ' report or the id is Report215 or Report225.
                        objReportStatus.GetFilePermissions(mvTmpFolder, vSCLArray, vACLArray, sTable(0), sTable(1), bIncludeSystemObjects)
                    Else

                        ' This fresh instance gets only paths, the id, the window handle and the
                        ' interactive settings, with no permission filters.
                        objRptBuiltin = New BuiltinReports
                        objRptBuiltin.AppPath = DatabaseHelpers.GStr_AppPath
                        objRptBuiltin.ReportId = sReportId
                        objRptBuiltin.ConnectionMGRObject = _connectionManager
                        objRptBuiltin.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                        objRptBuiltin.MainWindowHandle = PermissionsReportFolderNameWindowHandle
                        ' handle interactive mode
                        If WindowHandle <> 0 Then
                            objRptBuiltin.IsInteractive = "Y"
                            objRptBuiltin.PermissionReportFolderTexboxORG = PermissionReportFolderTexbox
                            objRptBuiltin.PermissionReportFolderProcessingTexboxORG = PermissionReportFolderProcessingTexbox
                            objRptBuiltin.PermissionReportCancel = PermissionReportCancel
                        Else
                            objRptBuiltin.IsInteractive = "N"
                            objRptBuiltin.PermissionReportFolderProcessingTexboxORG_PowerExport = PermissionReportFolderProcessingTexbox_PowerExport
                            objRptBuiltin.PermissionReportFolderTexboxORG_PowerExport = PermissionReportFolderTexbox_PowerExport
                        End If
                        objRptBuiltin.GetShareFilePermissions(mvTmpFolder, vSCLArray, vACLArray, sTable(0), sTable(1), bIncludeSystemObjects, vFolderArray)
                    End If

                End If

                ' Closed only for BackEndDatabase 1 and ids other than the four listed. On runs
                ' that never opened them the variables are still Nothing.
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                    If sReportId <> "Report214" And sReportId <> "Report224" And sReportId <> "Report215" And sReportId <> "Report225" Then
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRecordsetShareProp)
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRecordsetShareSecurity)
                        SELLETOCommon.mGlob.CloseDBConnectionEx(objADO_ConnectionShare)
                        SELLETOCommon.mGlob.CloseDBConnectionEx(objADO_ConnectionShareSecurity)
                    End If
                End If

                ' Writes a status row for each kept folder, keyed the same way as when the stored
                ' status was read.
                For mRow = 0 To UBound(mvTmpFolder)
                    If Trim(mvTmpFolder(mRow)) <> "" Then
                        sId = mvTmpFolder(mRow) & "|" & vSCLArray(mRow) & "|" & vACLArray(mRow) & "|" & bIncludeSystemObjects

                        If Not _statusTextBox Is Nothing Then
                            ' POSelectStatement is overwritten on each pass, so the caller
                            ' receives the box's text from the last pass made.
                            POSelectStatement = _statusTextBox.Text
                        End If

                        ' When the status box has text, that text is saved as the status of the
                        ' first non-blank folder only and the loop ends. Otherwise each folder is
                        ' marked "D".
                        If Not _statusTextBox Is Nothing AndAlso _statusTextBox.Text <> "" Then
                            Dim sTmpTime As Date
                            Dim sTmpStartDateTime As String
                            sTmpTime = Date.Now
                            ' The month name and AM/PM designator in this stamp come from the
                            ' current culture.
                            sTmpStartDateTime = sTmpTime.ToString("dd MMM, yyyy hh:mm:ss tt")

                            Call SetFolderPermissionReportStatus(sId, sReportId, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), _statusTextBox.Text, CurrentWindowHandle, sTmpStartDateTime)
                            Exit For
                        Else
                            Dim sTmpTime As Date
                            Dim sTmpStartDateTime As String
                            sTmpTime = Date.Now
                            sTmpStartDateTime = sTmpTime.ToString("dd MMM, yyyy hh:mm:ss tt")
                            Call SetFolderPermissionReportStatus(sId, sReportId, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), "D", CurrentWindowHandle, sTmpStartDateTime)
                        End If

                    End If
                Next mRow

            End If
        End With

REntry:
        ' release variables
        mvTmpFolder = Nothing
        vACLArray = Nothing
        vSCLArray = Nothing
        sTable = Nothing

        Exit Sub

errOut:
        ' We should track those reports for which, we give some report name others than that to be generated.
        If mFOType = ObjectTypeEnum.ObjectTypeFolders Then
            ' Report213 is logged under its own label. Object types other than folders and files
            ' write no log entry but still close the SQL objects below.
            If sReportId = "Report213" Then
                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "SearchSharedFolderPermissions - Folders-GetFolderPermissions(Builtin Report)")
            Else
                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "SearchSharedFolderPermissions - Folder")
            End If
        ElseIf mFOType = ObjectTypeEnum.ObjectTypeFiles Then
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "SearchSharedFolderPermissions - File")
        End If
        ' The SQL recordsets and connections still open are released; the helpers skip what is
        ' Nothing or already closed.
        SELLETOCommon.mGlob.CloseRecordsetEx(objRecordsetShareProp)
        SELLETOCommon.mGlob.CloseRecordsetEx(objRecordsetShareSecurity)
        SELLETOCommon.mGlob.CloseDBConnectionEx(objADO_ConnectionShare)
        SELLETOCommon.mGlob.CloseDBConnectionEx(objADO_ConnectionShareSecurity)
        ' Resume clears the error and continues at REntry, so the caller sees a normal return
        ' rather than the error.
        Resume REntry
    End Sub

#End Region

End Class
