' Shows, read-only, what a report or scheduled task was set up with: its servers and domains (or
' an applied scan profile), its shared folders with their folder-level settings, or its user and
' group accounts, chosen by gCurrentAction. The caller fills the public fields before showing the
' form. Load lays out the controls and clears state, and the first Activated event works out the
' schedule database name and table name and then calls one of three loaders. Each loader opens an
' MDB or SQL connection through mGlob, queries one table, appends one grid row per record and
' closes everything while window painting is locked. When a scan profile applies,
' lngAppliedFolderLevelColIndex marks the column that the two mouse handlers treat as a preview
' link.
Option Strict Off
Option Explicit On
Imports ARKWECommon
Namespace ReportSelection
Friend Class ReportHostsForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Passed to mGlob.WriteToLog as the source name when an error is logged.
    ''' </summary>
    Const Init_FORM As String = "ARKWE-Main-frmReportHosts"
    ''' <summary>
    ''' Column count InitDataGrid uses when the caller gives none.
    ''' </summary>
    Private Const NUMBER_OF_COLUM_COLUMNS As Short = 2
    Private Const MAX_COLUMN_WIDTH As Short = 250
    ''' <summary>
    ''' Default tab-separated header list; InitDataGrid splits it on vbTab, so "DomainName" heads
    ''' column 0 and "Server Name" heads column 1.
    ''' </summary>
    Const servnames As String = "DomainName" & vbTab & "Server Name"
    ''' <summary>
    ''' The public fields below are set by the caller before the form is shown, and Load and
    ''' Activated read them.
    ''' </summary>
    Public gstrReportTitle As String
    Public gstrReportID As String
    Public gstrTaskName As String
    ''' <summary>
    ''' Decides how domain-only source rows are shown and how many columns remain at the end of
    ''' CheckOtherReportHostInputOptions.
    ''' </summary>
    Public gTaskType As DomainTreeBuilder.TaskType
    ''' <summary>
    ''' When True, queries drop the TaskName filter and the TempScheduleInfo database is used in
    ''' place of Schedule.
    ''' </summary>
    Public gblnIsForSchdule As Boolean
    ''' <summary>
    ''' Selects the listing: hosts, shared folders or accounts, and the matching window title and
    ''' layout.
    ''' </summary>
    Public gCurrentAction As ARKWECommon.SearchInfo.PowerExportActionEnum
    ''' <summary>
    ''' Reset to False in Load and set in Activated for built-in reports only;
    ''' CheckOtherReportHostInputOptions reads it to hide the server column.
    ''' </summary>
    Private IsOnlyDomainReport As Boolean
    ''' <summary>
    ''' Load clears it and Activated sets it before loading, so the grid is filled on the first
    ''' activation only, not each time the form regains focus.
    ''' </summary>
    Private gblnAtFormLoad As Boolean
    Private mobjtype As AppConstants.PermissionObjectType
    ''' <summary>
    ''' Height of the title bar and borders (outer height minus client height), added back when the
    ''' form is resized to fit cmdClose.
    ''' </summary>
    Private gintScreenHight As Integer
    Const LENGTH_BTW_CMDCLOSE_FROM_HW_LBL As Short = 1750
    ''' <summary>
    ''' Index of the column whose cells act as a preview link; Load sets -1, which matches no data
    ''' column, until an applied scan profile is shown.
    ''' </summary>
    Private lngAppliedFolderLevelColIndex As Short

    ''' <summary>
    ''' Styles the cell at Row, Col as a blue underlined link. The guard returns unless Row is the
    ''' last row and Col the last column, e.g. with 1 row and 2 columns only (0, 1) is styled.
    ''' </summary>
    Private Sub AdjustControls(ByVal Row As Short, ByVal Col As Short)
        If flxHosts.RowCount - 1 > Row Or flxHosts.ColumnCount - 1 > Col Then Exit Sub
        Dim lngCollVisibeOnlyOnCondtion As Short
        lngCollVisibeOnlyOnCondtion = flxHosts.ColumnCount - 1
        flxHosts.Rows(Row).Cells(Col).Style.ForeColor() = Color.Blue
        flxHosts.Rows(Row).Cells(Col).Style.Font = New Font(Control.DefaultFont, FontStyle.Underline)
    End Sub

    ''' <summary>
    ''' Asks DomainTreeBuilder.GetReportHostInputOption how hosts were chosen for the report. A
    ''' result of 0 lists explicit domains and servers from the schedules table, 1 shows the applied
    ''' scan profile as one preview row, and any other value leaves the grid empty. For schedules
    ''' the task name is passed as Nothing, so the lookup goes by report id alone.
    ''' </summary>
    Private Sub CheckAppliedFileScanProfileinReport(ByRef DBname As String, ByRef taskname As String, ByRef IsSchduleTasks As Boolean, ByRef Rid As String, _
                                               ByRef IsOnlyDomainReport As Boolean, ByVal UsedModel As String)
        Dim hostInputOption As Short
        Dim profileType As AppConstants.ScanProfileType2
        Dim strheadertext As String = ""
        If IsSchduleTasks Then
            hostInputOption = DomainTreeBuilder.GetReportHostInputOption(Rid, Nothing, IsSchduleTasks, strheadertext, profileType)
        Else
            hostInputOption = DomainTreeBuilder.GetReportHostInputOption(Rid, taskname, IsSchduleTasks, strheadertext, profileType)
        End If
        If hostInputOption = 0 Then
            ' Headers are set here because CheckOtherReportHostInputOptions ends with
            ' InitDataGrid(False, ...), which changes only the column count and keeps these
            ' headers.
            Me.InitDataGrid(True, servnames, 2)
            CheckOtherReportHostInputOptions(DBname, taskname, Rid, IsOnlyDomainReport, UsedModel)
        ElseIf hostInputOption = 1 Then
            LoadAppliedScanProfileForReport(Rid, strheadertext, profileType)
        End If
    End Sub

    ''' <summary>
    ''' Builds a two-column grid with one row: column 0 holds the header text from the host-option
    ''' lookup and column 1 holds the preview prompt, styled as a link. Errors are written to the
    ''' log and not raised.
    ''' </summary>
    Private Sub LoadAppliedScanProfileForReport(ByRef Rid As String, ByRef strheadertext As String, ByRef ApplliedScanProfile As AppConstants.ScanProfileType2)
        On Error GoTo errorHandel
        InitDataGrid(True, "Applied Scan Profile" & vbTab & "Servers/Domains", 2)

        flxHosts.RowCount = flxHosts.RowCount + 1
        flxHosts.Rows(flxHosts.RowCount - 1).Cells(0).Value = strheadertext
        flxHosts.Rows(flxHosts.RowCount - 1).Cells(1).Value = "Click here to preview"
        ' The new row is the last row and column 1 is the last column, so AdjustControls' guard
        ' lets the styling through.
        AdjustControls(flxHosts.RowCount - 1, flxHosts.ColumnCount - 1)
        ' Storing 1 here makes the mouse handlers show a hand cursor over this column and open the
        ' preview on click.
        lngAppliedFolderLevelColIndex = flxHosts.ColumnCount - 1
        Exit Sub
errorHandel:
        Call mGlob.WriteToLog(Err.Number, Err.Description, Init_FORM, "LoadAppliedScanProfileForReport")
    End Sub

    ''' <summary>
    ''' Reads the [Src Name] entries stored for report SrcTab in the schedules table and appends
    ''' grid rows. An entry with a backslash is a workgroup and server pair. Otherwise it is a
    ''' domain, shown as "All Servers", as its selected hosts, or alone, depending on task type and
    ''' scan option. The column count is set at the end: the server column is dropped when only
    ''' domains matter.
    ''' </summary>
    Private Sub CheckOtherReportHostInputOptions(ByRef DBname As String, ByRef taskname As String, ByRef SrcTab As String, ByRef bIsOnlyDomainReport As Boolean, _
                                                ByVal UsedModel As String)
        Dim rs As Object = Nothing, rs1 As Object = Nothing
        Dim SqlSel As String
        Dim Cn1 As Object = Nothing
        Dim WorkgroupName As String, ServerName As String
        Dim bServerFlag As Boolean, RecFlag As Boolean, RecFlag1 As Boolean
        Dim SelOpt As Short
        Dim lngTaskType As Short
        Dim bIsAllServersOptionSelected As Boolean
        Dim strResourceName As String
        Dim strScanTitle As String

        bServerFlag = False
        RecFlag1 = False
        RecFlag = False

        Dim hWnd As System.IntPtr = Me.Handle
        ' Stops the form from repainting while rows are added; the call with 0 at the end of the
        ' method releases the lock.
        Call DomainTreeBuilder.LockWindowUpdate(hWnd.ToInt32)

        If gblnIsForSchdule Then
            ' Table name = prefix from GetSQLTablesName + UsedModel + "tblSchedules". Scheduled
            ' reports filter on STab only, and task reports also filter on TaskName.
            SqlSel = "Select [Src Name],[RLevel], [STab] from [" & ADConnectionManager.GetSQLTablesName() & UsedModel & "tblSchedules] where [STab] = " & mGlob.Quotes(SrcTab)
        Else
            SqlSel = "Select [Src Name],[RLevel], [STab] from [" & ADConnectionManager.GetSQLTablesName() & UsedModel & "tblSchedules] where TaskName=" & mGlob.Quotes(taskname) & " and [STab] = " & mGlob.Quotes(SrcTab)
        End If

        ' For MDB, an ADODB.Connection is created by late binding before it is opened. The SQL
        ' branch passes Cn1, still Nothing, to OpenDBConnectionEx.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Cn1 = CreateObject("ADODB.Connection")
            bServerFlag = mGlob.OpenConnection(Cn1, DBname)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            bServerFlag = mGlob.OpenDBConnectionEx(Cn1, DBname)
        End If

        ' If neither backend matches or the open fails, no rows are added, but the column count is
        ' still set and painting is unlocked below.
        If bServerFlag Then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                rs1 = CreateObject("ADODB.Recordset")
                RecFlag1 = mGlob.OpenRecordSet(rs1, SqlSel, Cn1, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                RecFlag1 = mGlob.OpenRecordsetEx(Cn1, rs1, SqlSel)
            End If

            If RecFlag1 Then
                Do While rs1.EOF = False
                    ' The first character is skipped. For a value cWG\SRV1, where c is any one
                    ' character, InStr returns 4, so WorkgroupName = Mid(s, 2, 2) = "WG" and
                    ' ServerName = Mid(s, 5) = "SRV1".
                    If InStr(1, rs1("Src Name").value, "\") <> 0 Then
                        WorkgroupName = Mid(rs1("Src Name").value, 2, InStr(rs1("Src Name").value, "\") - 2)
                        ServerName = Mid(rs1("Src Name").value, InStr(rs1("Src Name").value, "\") + 1)
                        ' A server-level entry keeps the Server Name column visible when the
                        ' column count is chosen after the loop.
                        bIsAllServersOptionSelected = True
                        flxHosts.RowCount = flxHosts.RowCount + 1
                        flxHosts.Rows(flxHosts.RowCount - 1).Cells(0).Value = WorkgroupName
                        flxHosts.Rows(flxHosts.RowCount - 1).Cells(1).Value = ServerName
                    Else
                        ' Without a backslash the whole value is taken as a domain or workgroup
                        ' name.
                        WorkgroupName = rs1("Src Name").value
                        If gTaskType = DomainTreeBuilder.TaskType.TaskTypeStandard Then
                            ' Splits SrcTab at its first "-": "domains-summary" gives "domains"
                            ' and "summary".
                            strScanTitle = Mid(SrcTab, 1, InStr(SrcTab, "-") - 1)
                            strResourceName = Mid(SrcTab, InStr(SrcTab, "-") + 1)
                            ' Only these three domain-level report ids, compared
                            ' case-insensitively, look up the per-domain scan option.
                            If LCase(SrcTab) = "domains-summary" Or LCase(SrcTab) = "domains-shares" Or _
                               LCase(SrcTab) = "domains-applications" Then
                                If gblnIsForSchdule Then
                                    SelOpt = DomainTreeBuilder.GetDomainScanOption(WorkgroupName, SrcTab, "", gblnIsForSchdule)
                                Else
                                    SelOpt = DomainTreeBuilder.GetDomainScanOption(WorkgroupName, SrcTab, taskname, gblnIsForSchdule)
                                End If

                                ' Option 0 means the whole domain is covered and gives one "All
                                ' Servers" row. Any other value lists the domain's chosen hosts
                                ' from tblDomainSummaryHostsList, one row each.
                                If SelOpt = 0 Then
                                    flxHosts.RowCount = flxHosts.RowCount + 1
                                    flxHosts.Rows(flxHosts.RowCount - 1).Cells(0).Value = WorkgroupName
                                    flxHosts.Rows(flxHosts.RowCount - 1).Cells(1).Value = "All Servers"
                                Else
                                    ' Set before the host query, so the server column stays even
                                    ' if the host list turns out empty.
                                    bIsAllServersOptionSelected = True
                                    If gblnIsForSchdule Then
                                        SqlSel = "Select * from [" & ADConnectionManager.GetSQLTablesName() & UsedModel & "tblDomainSummaryHostsList] where DomainName = " & mGlob.Quotes(WorkgroupName)
                                    Else
                                        SqlSel = "Select * from [" & ADConnectionManager.GetSQLTablesName() & UsedModel & "tblDomainSummaryHostsList] where DomainName = " & mGlob.Quotes(WorkgroupName) & " and [TaskName]=" & mGlob.Quotes(taskname)
                                    End If

                                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                                        rs = CreateObject("ADODB.Recordset")
                                        ' A forward-only, read-only recordset suffices because the
                                        ' host list is read once; it shares the outer connection
                                        ' Cn1.
                                        RecFlag = mGlob.OpenRecordSet(rs, SqlSel, Cn1, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                                    Else
                                        RecFlag = mGlob.OpenRecordsetEx(Cn1, rs, SqlSel)
                                    End If

                                    If RecFlag Then
                                        Do While rs.EOF = False
                                            ' Overwrites WorkgroupName, which the outer loop has
                                            ' already written to the grid.
                                            WorkgroupName = rs("DomainName").value
                                            ServerName = rs("Host Name").value
                                            flxHosts.RowCount = flxHosts.RowCount + 1
                                            flxHosts.Rows(flxHosts.RowCount - 1).Cells(0).Value = WorkgroupName
                                            flxHosts.Rows(flxHosts.RowCount - 1).Cells(1).Value = ServerName
                                            rs.MoveNext()
                                        Loop
                                        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                                            mGlob.CloseRecordset(rs, True)
                                        Else
                                            mGlob.CloseRecordsetEx(rs)
                                        End If
                                    End If
                                End If
                            Else
                                ' Other Standard reports show only the domain; column 1 stays
                                ' empty.
                                flxHosts.RowCount = flxHosts.RowCount + 1
                                flxHosts.Rows(flxHosts.RowCount - 1).Cells(0).Value = WorkgroupName
                            End If
                        Else
                            ' For task types other than Standard, each domain-only entry is shown
                            ' with "All Servers".
                            flxHosts.RowCount = flxHosts.RowCount + 1
                            flxHosts.Rows(flxHosts.RowCount - 1).Cells(0).Value = WorkgroupName
                            flxHosts.Rows(flxHosts.RowCount - 1).Cells(1).Value = "All Servers"
                        End If
                    End If
                    rs1.MoveNext()
                Loop
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(rs1, True)
                Else
                    mGlob.CloseRecordsetEx(rs1)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(Cn1)
            Else
                mGlob.CloseDBConnectionEx(Cn1)
            End If
        End If

        ' lngTaskType here is the final column count: 2 by default, 1 for built-in domain-only
        ' reports or for Standard tasks with no server-level entry. The check reads the form field
        ' IsOnlyDomainReport, not the bIsOnlyDomainReport parameter.
        lngTaskType = 2

        If gTaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin Then
            If IsOnlyDomainReport = True Then
                lngTaskType = 1
            End If
        ElseIf gTaskType = DomainTreeBuilder.TaskType.TaskTypeStandard Then
            If bIsAllServersOptionSelected = False Then
                lngTaskType = 1
            End If
        End If
        ' ResetColumns False keeps the headers; a count of 1 removes the Server Name column from
        ' the end of the grid.
        InitDataGrid(False, "DomainName" & vbTab & "Server Name", lngTaskType)
        Call DomainTreeBuilder.LockWindowUpdate(0&)
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub
    ''' <summary>
    ''' Runs its body once per Load because of gblnAtFormLoad. It resolves the database name (held
    ''' in UsedModel here and passed as each loader's DBname) and, for SQL, the table name
    ''' (strTableName, passed as each loader's UsedModel) for the Schedule or TempScheduleInfo
    ''' store. Then it calls the loader for gCurrentAction.
    ''' </summary>
    Private Sub frmReportHosts_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        Dim LoginUsed As Boolean
        Dim UserPermission As Boolean, SidInfo As Boolean
        Dim objReports As Object
        Dim UsedModel As String = String.Empty

        If gblnAtFormLoad = True Then Exit Sub

        UserPermission = False
        SidInfo = False
        Dim strTableName As String
        Dim LoginName As String = String.Empty
        Dim LoginID As String, LoginDomain As String, LoginIDDomain As String
        Dim strReportOption1 As String, strReportOption2 As String, strReportOption3 As String
        LoginID = String.Empty
        LoginDomain = String.Empty
        LoginIDDomain = String.Empty
        strReportOption1 = String.Empty
        strReportOption2 = String.Empty
        strReportOption3 = String.Empty

        Cursor.Current = Cursors.WaitCursor
        ' Set before the slow work, so an activation raised while loading does not start the load
        ' again.
        gblnAtFormLoad = True
        ' Paints the form before the database work begins.
        Me.Refresh()
        strTableName = String.Empty
        If gTaskType = DomainTreeBuilder.TaskType.TaskTypeBuiltin Then
            ' Built-in reports only: the report object gets the shared data handler, and the
            ' handler's GStr_Tab is pointed at this report before IsOnlyDomainReport is asked.
            objReports = New WelraTor.Reports
            objReports.GObj_DataHandler = MainModule.GObj_DataHandler
            MainModule.GObj_DataHandler.GStr_Tab = gstrReportID
            IsOnlyDomainReport = objReports.IsOnlyDomainReport(gstrReportID)
            objReports = Nothing
        End If

        '---For SMT-- Used temp table in case of schedule reports
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            ' For MDB only a database name is resolved, and strTableName stays empty.
            If gblnIsForSchdule = True Then
                UsedModel = MainModule.GObj_DataHandler.DbName("TempScheduleInfo")
            Else
                UsedModel = MainModule.GObj_DataHandler.DbName("Schedule")
            End If
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            If gblnIsForSchdule = True Then
                UsedModel = MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")
                strTableName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
            Else
                UsedModel = MainModule.GObj_DataHandler.SingleSQLDbName("Schedule")
                strTableName = MainModule.GObj_DataHandler.GetTableResName("Schedule")
            End If
        End If
        ' Any other action value loads nothing and leaves the grid with no columns.
        If gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionDefaultHostSelection Then
            CheckAppliedFileScanProfileinReport(UsedModel, gstrTaskName, gblnIsForSchdule, gstrReportID, IsOnlyDomainReport, strTableName)
        ElseIf gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExoprtActionSharedFolderSelection Then
            LoadSharedFolderName(UsedModel, gstrTaskName, gstrReportID, strTableName)
            ' Reads the saved report-level options; only LoginUsed, UserPermission and SidInfo are
            ' used, and each sets one checkbox.
            DomainTreeBuilder.GetFolderPermBuiltinReportLevelOptions(UsedModel, gstrReportID, LoginUsed, strTableName, UserPermission, SidInfo, LoginName, LoginID, LoginDomain, LoginIDDomain, strReportOption1, strReportOption2, strReportOption3, "")
            ' IIf returns Object, which Option Strict Off lets convert to CheckState.
            chkHideIdenticalPermissions.CheckState = IIf(LoginUsed = True, CheckState.Checked, CheckState.Unchecked)
            chkIncludeMembership.CheckState = IIf(UserPermission = True, CheckState.Checked, CheckState.Unchecked)
            chkIncludeSid.CheckState = IIf(SidInfo = True, CheckState.Checked, CheckState.Unchecked)
        ElseIf gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionUserAndGroupSelection Then
            LoadSourceAccountsName(UsedModel, gstrTaskName, gstrReportID, strTableName)
        End If
        Cursor.Current = Cursors.Default

    End Sub
    ''' <summary>
    ''' Sets the title and layout for gCurrentAction and resets the state that Activated depends on.
    ''' The permissions option is hidden unless shared folders are shown.
    ''' </summary>
    Private Sub frmReportHosts_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Measured before any resize so the chrome height can be added back in each height
        ' calculation.
        gintScreenHight = Me.Height - Me.ClientRectangle.Height
        chkHideIdenticalPermissions.CheckState = CheckState.Unchecked
        ' With the checkbox hidden, the button moves up to its place and the form shrinks to the
        ' button's bottom plus chrome plus 60.
        cmdClose.Top = chkHideIdenticalPermissions.Top
        Me.Height = cmdClose.Top + cmdClose.Height + gintScreenHight + 60
        chkHideIdenticalPermissions.Visible = False
        lblHideIdenticalPerm.Visible = False
        ' Enabled is not set back to True anywhere in this form, so the box only displays the
        ' stored option.
        chkHideIdenticalPermissions.Enabled = False
        If gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionDefaultHostSelection Then
            Me.Text = "Selected Servers/Domains"
        ElseIf gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExoprtActionSharedFolderSelection Then
            Me.Text = "Selected shared folders"
            ' The permission object type picks the label wording; other types keep the designer
            ' text.
            mobjtype = DomainTreeBuilder.GetPermReportObjectTypeForID(gstrReportID)
            If mobjtype = AppConstants.PermissionObjectType.ObjectTypeFolders Then
                lblHideIdenticalPerm.Text = "&Do not display folders that have the same permissions as the parent folder"
            ElseIf mobjtype = AppConstants.PermissionObjectType.ObjectTypeFiles Then
                lblHideIdenticalPerm.Text = "&Do not display files that have the same permissions as the parent folder"
            End If
            chkHideIdenticalPermissions.Visible = True
            lblHideIdenticalPerm.Visible = True
            ' The button goes 200 units below the now visible checkbox, and the form height is
            ' recalculated the same way as above.
            cmdClose.Top = chkHideIdenticalPermissions.Top + chkHideIdenticalPermissions.Height + 200
            Me.Height = cmdClose.Top + cmdClose.Height + gintScreenHight + 60
        ElseIf gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionUserAndGroupSelection Then
            Me.Text = "Selected user/group accounts"
        End If
        ' Clearing the flag lets the next Activated event perform the load.
        gblnAtFormLoad = False
        IsOnlyDomainReport = False
        txtReporName.Text = gstrReportTitle
        ' Empties the grid; each loader sets its own columns through InitDataGrid.
        flxHosts.ColumnCount = 0
        lngAppliedFolderLevelColIndex = -1
    End Sub

    ''' <summary>
    ''' Always sets the column count: growing adds columns and shrinking removes them from the end.
    ''' Only when ResetColumns is True are wrap mode and headers set. Header i goes to column i, so
    ''' ColumnNames must not hold more names than NumerOfColumnsOptional, and columns beyond the
    ''' list keep their old headers.
    ''' </summary>
    Private Sub InitDataGrid(ByRef ResetColumns As Boolean, Optional ByRef ColumnNames As String = servnames, Optional ByRef NumerOfColumnsOptional As Short = NUMBER_OF_COLUM_COLUMNS)
        'InitDataGrid initializes the Grid flxHosts properties
        Dim varListofColumnHeaders() As String = Nothing
        Dim ColNo As Short

        With Me.flxHosts
            .ColumnCount = NumerOfColumnsOptional
            If ResetColumns Then
                .DefaultCellStyle.WrapMode = DataGridViewTriState.True

                varListofColumnHeaders = ColumnNames.Split(vbTab)

                For ColNo = 0 To varListofColumnHeaders.GetLength(0) - 1
                    .Columns(ColNo).HeaderText = varListofColumnHeaders(ColNo)
                Next

                varListofColumnHeaders = Nothing
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills a one-column grid with [Account Name] values from tblAccountsList for report Rid, one
    ''' row per record.
    ''' </summary>
    Private Sub LoadSourceAccountsName(ByRef DBname As String, ByRef taskname As String, ByRef Rid As String, ByVal UsedModel As String)
        Dim rs1 As Object = Nothing
        Dim SqlSel As String
        Dim Cn1 As Object = Nothing
        Dim bServerFlag As Boolean, RecFlag1 As Boolean

        bServerFlag = False
        RecFlag1 = False
        InitDataGrid(True, "Account Name", 1)
        Dim hWnd As System.IntPtr = Me.Handle

        Call DomainTreeBuilder.LockWindowUpdate(hWnd.ToInt32)

        ' A blank or all-space task name filters by ReportID alone.
        If Len(Trim(taskname)) <> 0 Then
            SqlSel = "Select [Account Name] from [" & ADConnectionManager.GetSQLTablesName() & UsedModel & "tblAccountsList] where [TaskName] = " & mGlob.Quotes(taskname) & " And [ReportID] = " & mGlob.Quotes(Rid)
        Else
            SqlSel = "Select [Account Name] from [" & ADConnectionManager.GetSQLTablesName() & UsedModel & "tblAccountsList] where [ReportID] = " & mGlob.Quotes(Rid)
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Cn1 = CreateObject("ADODB.Connection")
            bServerFlag = mGlob.OpenConnection(Cn1, DBname)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            bServerFlag = mGlob.OpenDBConnectionEx(Cn1, DBname)
        End If

        If bServerFlag Then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                rs1 = CreateObject("ADODB.Recordset")
                RecFlag1 = mGlob.OpenRecordSet(rs1, SqlSel, Cn1, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                RecFlag1 = mGlob.OpenRecordsetEx(Cn1, rs1, SqlSel)
            End If
            If RecFlag1 Then
                Do While rs1.EOF = False
                    flxHosts.RowCount = flxHosts.RowCount + 1
                    flxHosts.Rows(flxHosts.RowCount - 1).Cells(0).Value = rs1("Account Name").Value
                    rs1.MoveNext()
                Loop
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(rs1, True)
                Else
                    mGlob.CloseRecordsetEx(rs1)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(Cn1)
            Else
                mGlob.CloseDBConnectionEx(Cn1)
            End If
        End If
        DomainTreeBuilder.LockWindowUpdate(0&)
    End Sub

    ''' <summary>
    ''' Fills a three-column grid (path, include-subfolders flag, level text) from
    ''' tblSharedFoldersList for report Rid, filtered by task name when one is given.
    ''' </summary>
    Private Sub LoadSharedFolderName(ByRef DBname As String, ByRef taskname As String, ByRef Rid As String, ByVal UsedModel As String)
        Dim rs1 As Object = Nothing
        Dim SqlSel As String
        Dim Cn1 As Object = Nothing
        Dim bServerFlag As Boolean, RecFlag1 As Boolean

        bServerFlag = False
        RecFlag1 = False
        InitDataGrid(True, "Folder Path" & vbTab & "Include sub-folders" & vbTab & "Folder level", 3)
        Dim hWnd As System.IntPtr = Me.Handle
        Call DomainTreeBuilder.LockWindowUpdate(hWnd.ToInt32)


        If Len(Trim(taskname)) <> 0 Then
            SqlSel = "Select [Folder Path],[Folder Level], [Include subFolders] from [" & ADConnectionManager.GetSQLTablesName() & UsedModel & "tblSharedFoldersList] where [TaskName] = " & mGlob.Quotes(taskname) & " And [ReportID] = " & mGlob.Quotes(Rid)
        Else
            SqlSel = "Select [Folder Path],[Folder Level], [Include subFolders] from [" & ADConnectionManager.GetSQLTablesName() & UsedModel & "tblSharedFoldersList] where [ReportID] = " & mGlob.Quotes(Rid)
        End If
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Cn1 = CreateObject("ADODB.Connection")
            bServerFlag = mGlob.OpenConnection(Cn1, DBname)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            bServerFlag = mGlob.OpenDBConnectionEx(Cn1, DBname)
        End If

        If bServerFlag Then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                rs1 = CreateObject("ADODB.Recordset")
                RecFlag1 = mGlob.OpenRecordSet(rs1, SqlSel, Cn1, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                RecFlag1 = mGlob.OpenRecordsetEx(Cn1, rs1, SqlSel)
            End If
            If RecFlag1 Then
                Do While rs1.EOF = False
                    flxHosts.RowCount = flxHosts.RowCount + 1
                    ' lblCaption receives each path in turn, sized to the first column's width, so
                    ' after the loop it holds the last path.
                    lblCaption.Height = 15
                    lblCaption.Width = flxHosts.Columns(0).Width

                    lblCaption.Text = rs1("Folder Path").Value
                    flxHosts.Rows(flxHosts.RowCount - 1).Cells(0).Value = rs1("Folder Path").Value
                    flxHosts.Rows(flxHosts.RowCount - 1).Cells(1).Value = rs1("Include subfolders").Value
                    ' Level text: subfolders included with level 3 gives "3", with level 0 gives
                    ' "All", and without subfolders gives "Not Applicable".
                    If rs1("Include Subfolders").Value = True Then
                        If rs1("Folder Level").Value <> 0 Then
                            flxHosts.Rows(flxHosts.RowCount - 1).Cells(2).Value = rs1("Folder Level").Value
                        Else
                            flxHosts.Rows(flxHosts.RowCount - 1).Cells(2).Value = "All"
                        End If
                    Else
                        flxHosts.Rows(flxHosts.RowCount - 1).Cells(2).Value = "Not Applicable"
                    End If

                    rs1.MoveNext()
                Loop
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(rs1, True)
                Else
                    mGlob.CloseRecordsetEx(rs1)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(Cn1)
            Else
                mGlob.CloseDBConnectionEx(Cn1)
            End If
        End If
        DomainTreeBuilder.LockWindowUpdate(0&)
    End Sub
    ''' <summary>
    ''' Wired to CellMouseMove, so it runs as the pointer moves. It resets the cursor, then shows a
    ''' hand over data cells in the link column, and errors are ignored.
    ''' </summary>
    Private Sub flxHosts_CellMouseclick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles flxHosts.CellMouseMove
        On Error Resume Next
        Dim graphicsObject As Graphics = flxHosts.CreateGraphics()
        graphicsObject.Dispose()
        flxHosts.Cursor = Cursors.Default
        With flxHosts

            ' Header cells report RowIndex -1 and keep the default cursor.
            If e.RowIndex > -1 Then
                If e.ColumnIndex = lngAppliedFolderLevelColIndex Then
                    flxHosts.Cursor = Cursors.Hand
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' A click on link-column content previews the scan profile named in column 0 of the grid's
    ''' current row; errors are ignored.
    ''' </summary>
    Private Sub flxHosts_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles flxHosts.CellContentClick
        On Error Resume Next
        Dim strSourceName As String

        ' Clicks on the column header row do nothing.
        If e.RowIndex = -1 Then
            Exit Sub
        End If
        If e.RowIndex > -1 Then
            If e.ColumnIndex = lngAppliedFolderLevelColIndex Then
                strSourceName = Trim(flxHosts.CurrentRow.Cells(0).Value)
                DomainTreeBuilder.PreviewScanProfile(strSourceName)
            End If
        End If
    End Sub
End Class
End Namespace
