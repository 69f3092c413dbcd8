' Collects permissions for the shared folders or files listed in Filters and records a per-filter
' status for the report. On auto-refresh it first runs the Zap helpers over each of Tables and
' over this report's tblStatus rows. It then checks every non-blank filter's folder options and
' previous status, asking whether to refresh when that status is "C". Accepted filters go into
' four parallel arrays. These arrays and the first two entries of Tables are handed to an
' NTFSSecurityAuditorRPT.Resources COM object or an IxtaVik.BuiltinReports object, chosen by
' ObjectType and ReportID. A status is then written back for each filter, and any runtime error is
' logged before the arrays are released at CleanUp.
Partial Public Class Reports

    ''' <summary>
    ''' Every argument is ByRef, so CancelStatusText is written back to the caller whenever a status
    ''' text box exists. A ReportCollectionWndHandle above zero marks an interactive run that may
    ''' prompt the user.
    ''' </summary>
    Private Sub CollectSharedFilePermissions(ByRef ReportID As String, ByRef ReportCollectionWndHandle As Integer, ByRef AutoRefresh As Boolean, ByRef ObjectType As ObjectTypeEnum, Optional ByRef Filters As Object = Nothing, Optional ByRef CancelStatusText As String = Nothing)
        Dim IsBuiltinReport As Boolean
        Dim mIncludeSubFolders As Boolean
        Dim DialogType As DialogResult
        Dim mFolderDepth As Short
        ' From here on, any runtime error jumps to HandleError, which logs it and resumes at
        ' CleanUp, so the caller gets a normal return rather than a raised error.
        On Error GoTo HandleError
        Dim ReportStatus As String
        Dim mCount As Short
        Dim ColCounter As Short
        Dim SecondaryRecordCount As Short
        Dim mRecCount As Short
        Dim KCount As Short
        Dim ReportObject As Object
        Dim PermissionsConnection As Object
        Dim InheritanceConnection As Object = Nothing
        Dim SharePermissionsRS As Object
        Dim ShareInheritanceRS As Object
        Dim AllInheritancePermissionsCSV As String
        Dim ReportSecurityDBName As String
        Dim SRCstr As String
        Dim mTables() As String
        Dim ShareFolderPermissions() As Object
        ' Starting the arrays at Nothing lets the first ReDim Preserve below allocate each one
        ' from scratch.
        Dim mVarFilters() As Object = Nothing
        ShareFolderPermissions = Nothing
        Dim IsInheritenceEnabled() As Object
        Dim ShareInheritancePermissions() As Object = Nothing
        ReportStatus = String.Empty
        AllInheritancePermissionsCSV = String.Empty
        IsInheritenceEnabled = Nothing
        PermissionsConnection = Nothing
        SharePermissionsRS = Nothing
        ShareInheritanceRS = Nothing
        Dim ReportDate As Date
        Dim ReportTime As String
        Dim ReportCancelDate As Date
        Dim ReportCancelTime As String

        With _dataHandler
            .GGrid.ColumnCount = 0
            ReportSecurityDBName = .DbName("Enumerator")
            ' The Zap calls sit inside the filter loop, so they repeat once for every non-blank
            ' filter. With no filters, nothing is passed to the helpers even on auto-refresh.
            If AutoRefresh Then

                ' BackEndDatabase 0 selects the file database from DbName("."). Any other value
                ' takes the SQL branch, which names the status table in square brackets from
                ' GetSQLTablesName, the table timestamp and tblStatus.
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                    If Not IsNothing(Filters) And IsArray(Filters) Then
                        For mCount = 0 To UBound(Filters)
                            If Trim(Filters(mCount)) <> "" Then
                                For KCount = 0 To UBound(Tables)
                                    Utilities.DatabaseHelpers.Zap(Tables(KCount), .DbName("."), "")
                                    ' The condition limits the status call to rows whose
                                    ' ReportName equals the quoted ReportID. The table calls pass
                                    ' an empty condition.
                                    Utilities.DatabaseHelpers.Zap("tblStatus", .DbName("."), "ReportName = " & Utilities.DatabaseHelpers.Quotes(ReportID))
                                Next
                            End If
                        Next mCount
                    End If
                Else
                    If Not IsNothing(Filters) And IsArray(Filters) Then
                        For mCount = 0 To UBound(Filters)
                            If Trim(Filters(mCount)) <> "" Then
                                For KCount = 0 To UBound(Tables)
                                    Utilities.DatabaseHelpers.ZapSQLTable(Tables(KCount), SELLETOCommon.ADConnectionManager.GetSQLDBName(), "")
                                    Utilities.DatabaseHelpers.ZapSQLTable("[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblStatus" & "]", SELLETOCommon.ADConnectionManager.GetSQLDBName(), "ReportName = " & Utilities.DatabaseHelpers.Quotes(ReportID))
                                Next
                            End If
                        Next mCount
                    End If
                End If

            End If

            ' mRecCount counts the filters accepted for collection and also sets the size of the
            ' four parallel arrays.
            mRecCount = 0
            SecondaryRecordCount = 0
            If Not IsNothing(Filters) And IsArray(Filters) Then
                ' This runs once, before any filter is read. It uses the same database choice as
                ' every later call: DbName(".") on backend 0, otherwise SingleSQLDbName(".").
                Call LoadFolderPermissionOptions(IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), ReportID, IsBuiltinReport, False, IncludeMembership, IncludeSID, True)
                For mCount = 0 To UBound(Filters)
                    If Trim(Filters(mCount)) <> "" Then
                        ' The mIncludeSubFolders, mFolderDepth and AllInheritancePermissionsCSV
                        ' values present after this call are the ones copied into the arrays for
                        ' this filter.
                        Call GetFolderOptionsForSharedFolder(Filters(mCount), IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), ReportID, mIncludeSubFolders, mFolderDepth, AllInheritancePermissionsCSV)
                        ' The key joins the filter, the subfolder flag, the depth and the built-in
                        ' flag with pipes. For example, D:\Data with True, 3 and False gives
                        ' "D:\Data|True|3|False".
                        SRCstr = Filters(mCount) & "|" & mIncludeSubFolders & "|" & mFolderDepth & "|" & IsBuiltinReport
                        Utilities.DatabaseHelpers.GetBuiltinReportStatus(SRCstr, ReportID, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), ReportStatus, _dataHandler.Gstr_TableTimeStamp)
                        ' A stored status of "C" is the only case that prompts. Otherwise
                        ' DialogType keeps whatever value it already had.
                        If ReportStatus = "C" Then
                            DialogType = MessageBox.Show("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", "SELLETO", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        End If
                        ' Yes on an interactive run appends the filter. No on an interactive run
                        ' leaves the sub at once, so filters accepted earlier are never collected.
                        ' Every other case, including no prompt or a zero handle, appends the
                        ' filter as well.
                        If DialogType = Windows.Forms.DialogResult.Yes And ReportCollectionWndHandle > 0 Then
                            mRecCount = mRecCount + 1
                            ' ReDim Preserve to mRecCount leaves each array one slot longer than
                            ' the count. The first accepted filter gives indexes 0 to 1 and is
                            ' written at 0, so the trailing slot stays empty and the status loop
                            ' skips it by its blank test.
                            ReDim Preserve mVarFilters(mRecCount)
                            mVarFilters(mRecCount - 1) = Filters(mCount)
                            ReDim Preserve ShareFolderPermissions(mRecCount)
                            ShareFolderPermissions(mRecCount - 1) = mIncludeSubFolders
                            ReDim Preserve ShareInheritancePermissions(mRecCount)
                            ShareInheritancePermissions(mRecCount - 1) = mFolderDepth
                            ReDim Preserve IsInheritenceEnabled(mRecCount)
                            ' Slot by slot, ShareFolderPermissions holds the subfolder flag,
                            ' ShareInheritancePermissions holds the depth and IsInheritenceEnabled
                            ' holds the inheritance CSV text for the same filter.
                            IsInheritenceEnabled(mRecCount - 1) = AllInheritancePermissionsCSV
                        ElseIf DialogType = Windows.Forms.DialogResult.No And ReportCollectionWndHandle > 0 Then
                            Exit Sub
                        Else
                            mRecCount = mRecCount + 1
                            ReDim Preserve mVarFilters(mRecCount)
                            mVarFilters(mRecCount - 1) = Filters(mCount)
                            ReDim Preserve ShareFolderPermissions(mRecCount)
                            ShareFolderPermissions(mRecCount - 1) = mIncludeSubFolders
                            ReDim Preserve ShareInheritancePermissions(mRecCount)
                            ShareInheritancePermissions(mRecCount - 1) = mFolderDepth
                            ReDim Preserve IsInheritenceEnabled(mRecCount)
                            IsInheritenceEnabled(mRecCount - 1) = AllInheritancePermissionsCSV
                        End If
                    End If
                Next mCount
            End If
            ' When no filter was accepted, nothing is collected and no status is written.
            If mRecCount > 0 Then

                ' The COM object is created by ProgID and bound late. It is created even when a
                ' built-in report path does the collection.
                ReportObject = CreateObject("NTFSSecurityAuditorRPT.Resources")
                ReportObject.WndHandle = ReportCollectionWndHandle
                ReportObject.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                ReportObject.DBFileName = .DbName(".")
                ReportObject.ReportID = ReportID
                ReportObject.ReportStatusWndHandle = PermissionsReportStatusWindowHandle
                ReportObject.FolderNameWndHandle = PermissionsReportFolderNameWindowHandle
                ReportObject.ReportCancelStatus = PermissionsReportCancelWindowHandle
                ' mTables(0) and mTables(1) are the two target tables passed to every collector
                ' call below.
                mTables = Tables.Clone()

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                    ReportObject.IsMDB = False
                    ' Where 1=2 returns no rows, so the recordset carries the table's columns
                    ' without data for the report object to use. On failure the sub returns here
                    ' without reaching CleanUp.
                    If Not SELLETOCommon.mGlob.GetSQLRecordSet(PermissionsConnection, SharePermissionsRS, SELLETOCommon.ADConnectionManager.GetSQLDBName(), "Select * from " & mTables(0) & " Where 1=2") Then
                        Exit Sub
                    End If
                    ' GetSQLRecordSet opens a new connection each time, so the second recordset
                    ' gets its own connection variable.
                    If Not SELLETOCommon.mGlob.GetSQLRecordSet(InheritanceConnection, ShareInheritanceRS, SELLETOCommon.ADConnectionManager.GetSQLDBName(), "Select * from " & mTables(1) & " Where 1=2") Then
                        ' When the second open fails, the first recordset and both connections are
                        ' closed before returning.
                        SELLETOCommon.mGlob.CloseRecordsetEx(SharePermissionsRS)
                        SELLETOCommon.mGlob.CloseDBConnectionEx(PermissionsConnection)
                        SELLETOCommon.mGlob.CloseDBConnectionEx(InheritanceConnection)
                        Exit Sub
                    End If
                    ReportObject.rsShareProp = SharePermissionsRS
                    ReportObject.rsShareSecurity = ShareInheritanceRS
                ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                    ' The file backend hands the report object no recordsets; it gets only the
                    ' IsMDB flag and the DBFileName set above.
                    ReportObject.IsMDB = True
                End If

                ' This runs before either collector, with the accepted filters including the
                ' trailing empty slot.
                Call RemoveReportSecurityEntries(ReportID, mVarFilters, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")))

                Select Case ObjectType
                    Case ObjectTypeEnum.ObjectTypeFolders
                        ' The four listed folder reports use the built-in collector. Any other
                        ' ReportID goes to the COM object, which does not receive
                        ' IsInheritenceEnabled.
                        If ReportID <> "Report214" And ReportID <> "Report224" And ReportID <> "Report211" And ReportID <> "Report222" Then
                            ReportObject.GetFolderPermissions(mVarFilters, ShareFolderPermissions, ShareInheritancePermissions, mTables(0), mTables(1), IsBuiltinReport)
                        Else
                            If ReportID = "Report214" Or ReportID = "Report224" Or ReportID = "Report211" Or ReportID = "Report222" Then
                                'This code calls a DLL function

                                Dim mBuiltinReport As New IxtaVik.BuiltinReports
                                mBuiltinReport.AppPath = Utilities.DatabaseHelpers.GStr_AppPath
                                mBuiltinReport.ReportId = ReportID
                                mBuiltinReport.ConnectionMGRObject = _connectionManager
                                mBuiltinReport.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                                mBuiltinReport.MainWindowHandle = PermissionsReportFolderNameWindowHandle
                                mBuiltinReport.TimeStampName = _dataHandler.Gstr_TableTimeStamp
                                mBuiltinReport.IncludeMembership = IncludeMembership
                                mBuiltinReport.IncludeSID = IncludeSID
                                mBuiltinReport.ValidatorInfo = ValidatorInfo
                                ' A nonzero handle makes the run interactive ("Y") and passes the
                                ' normal progress and cancel controls. Zero makes it "N" and
                                ' passes only the PowerExport progress controls.
                                If ReportCollectionWndHandle <> 0 Then
                                    mBuiltinReport.IsInteractive = "Y"
                                    mBuiltinReport.PermissionReportFolderTexboxORG = PermissionReportFolderTexbox
                                    mBuiltinReport.PermissionReportFolderProcessingTexboxORG = PermissionReportFolderProcessingTexbox
                                    mBuiltinReport.PermissionReportCancel = PermissionReportCancel
                                Else
                                    mBuiltinReport.PermissionReportFolderProcessingTexboxORG_PowerExport = PermissionReportFolderProcessingTexbox_PowerExport
                                    mBuiltinReport.PermissionReportFolderTexboxORG_PowerExport = PermissionReportFolderTexbox_PowerExport
                                    mBuiltinReport.IsInteractive = "N"
                                End If


                                ' 214 and 224 are collected directly; 211 and 222 go through
                                ' CollectPermissions, which runs the walk its tab name chooses.
                                If ReportID = "Report214" Or ReportID = "Report224" Then
                                    mBuiltinReport.GetShareFolderPermissions(mVarFilters, ShareFolderPermissions, ShareInheritancePermissions, mTables(0), mTables(1), IsBuiltinReport, IsInheritenceEnabled)
                                ElseIf ReportID = "Report211" Or ReportID = "Report222" Then
                                    mBuiltinReport.mstrTabName = ReportID
                                    mBuiltinReport.CollectPermissions(mVarFilters, ShareFolderPermissions, ShareInheritancePermissions, mTables(0), mTables(1), IsBuiltinReport, IsInheritenceEnabled)
                                End If


                            End If
                        End If
                    Case ObjectTypeEnum.ObjectTypeFiles
                        ' The file side mirrors the folder side with its own four report IDs: 215
                        ' and 225 are collected directly, while 212 and 223 go through
                        ' CollectPermissions.
                        If ReportID <> "Report215" And ReportID <> "Report225" And ReportID <> "Report212" And ReportID <> "Report223" Then
                            ReportObject.GetFilePermissions(mVarFilters, ShareFolderPermissions, ShareInheritancePermissions, mTables(0), mTables(1), IsBuiltinReport)
                        Else
                            Dim mBuiltinReport As New IxtaVik.BuiltinReports
                            mBuiltinReport.AppPath = Utilities.DatabaseHelpers.GStr_AppPath
                            mBuiltinReport.ReportId = ReportID
                            mBuiltinReport.ConnectionMGRObject = _connectionManager
                            mBuiltinReport.ErrorLogFileName = _dataHandler.GStr_Path & "SELLETOErrorLog.Log"
                            mBuiltinReport.MainWindowHandle = PermissionsReportFolderNameWindowHandle
                            mBuiltinReport.TimeStampName = _dataHandler.Gstr_TableTimeStamp
                            mBuiltinReport.IncludeMembership = IncludeMembership
                            mBuiltinReport.IncludeSID = IncludeSID
                            mBuiltinReport.ValidatorInfo = ValidatorInfo
                            If ReportCollectionWndHandle <> 0 Then
                                mBuiltinReport.IsInteractive = "Y"
                                mBuiltinReport.PermissionReportFolderTexboxORG = PermissionReportFolderTexbox
                                mBuiltinReport.PermissionReportFolderProcessingTexboxORG = PermissionReportFolderProcessingTexbox
                                mBuiltinReport.PermissionReportCancel = PermissionReportCancel
                            Else
                                mBuiltinReport.IsInteractive = "N"
                                mBuiltinReport.PermissionReportFolderProcessingTexboxORG_PowerExport = PermissionReportFolderProcessingTexbox_PowerExport
                                mBuiltinReport.PermissionReportFolderTexboxORG_PowerExport = PermissionReportFolderTexbox_PowerExport
                            End If
                            'This code calls a DLL function
                            If ReportID = "Report215" Or ReportID = "Report225" Then
                                mBuiltinReport.GetShareFilePermissions(mVarFilters, ShareFolderPermissions, ShareInheritancePermissions, mTables(0), mTables(1), IsBuiltinReport, IsInheritenceEnabled)

                            ElseIf ReportID = "Report212" Or ReportID = "Report223" Then
                                ' These go through CollectPermissions, which sets up the processing
                                ' dialog the file walk reads and runs it for its tab name.
                                mBuiltinReport.mstrTabName = ReportID
                                mBuiltinReport.CollectPermissions(mVarFilters, ShareFolderPermissions, ShareInheritancePermissions, mTables(0), mTables(1), IsBuiltinReport, IsInheritenceEnabled)

                            End If

                        End If


                End Select

                ' On backend 0 no recordsets or connections were opened, so there is nothing to
                ' close.
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                    ' Recordsets and the connection are closed only on the SQL backend.
                    SELLETOCommon.mGlob.CloseRecordsetEx(SharePermissionsRS)
                    SELLETOCommon.mGlob.CloseRecordsetEx(ShareInheritanceRS)
                    SELLETOCommon.mGlob.CloseDBConnectionEx(PermissionsConnection)
                    SELLETOCommon.mGlob.CloseDBConnectionEx(InheritanceConnection)
                End If


                ' Each non-blank slot rebuilds the same pipe-joined key used for the status
                ' lookup, now read from the arrays, so the status row matches the filter it came
                ' from.
                For ColCounter = 0 To UBound(mVarFilters)
                    If Trim(CStr(mVarFilters(ColCounter))) <> "" Then
                        SRCstr = mVarFilters(ColCounter) & "|" & ShareFolderPermissions(ColCounter) & "|" & ShareInheritancePermissions(ColCounter) & "|" & IsBuiltinReport
                        If Not _statusTextBox Is Nothing Then
                            ' CancelStatusText follows the text box on every pass, so the caller
                            ' sees its last value.
                            CancelStatusText = _statusTextBox.Text
                        End If
                        If Not _statusTextBox Is Nothing Then
                            ' Non-empty status text is written as that filter's status, and the
                            ' loop then stops, so later filters get no status row on this run.
                            If _statusTextBox.Text <> "" Then
                                ReportDate = Date.Now()
                                ' The format gives a two-digit day, abbreviated month, comma,
                                ' four-digit year and 12-hour time with an AM/PM marker.
                                ReportTime = ReportDate.ToString("dd MMM, yyyy hh:mm:ss tt")
                                Call SetFolderPermissionReportStatus(SRCstr, ReportID, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), _statusTextBox.Text, CurrentWindowHandle, ReportTime)
                                Exit For
                            End If

                        End If
                        ReportCancelDate = Date.Now()
                        ReportCancelTime = ReportCancelDate.ToString("dd MMM, yyyy hh:mm:ss tt")
                        ' When there is no status text, each filter is marked "D" with the current
                        ' time.
                        Call SetFolderPermissionReportStatus(SRCstr, ReportID, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), "D", CurrentWindowHandle, ReportCancelTime)
                    End If
                Next ColCounter
            End If
        End With
' CleanUp is reached both on normal completion and through Resume after an error. It releases only
' the arrays, not the recordsets or connections.
CleanUp:
        mVarFilters = Nothing
        ShareInheritancePermissions = Nothing
        ShareFolderPermissions = Nothing
        mTables = Nothing
        Exit Sub
HandleError:
        ' The log context depends on ObjectType, with a separate label for Report213 folders. An
        ' error for any other object type is not logged.
        If ObjectType = ObjectTypeEnum.ObjectTypeFolders Then
            If ReportID = "Report213" Then
                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - Folders-GetFolderPermissions(Builtin Report)")
            Else
                SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - Folder")
            End If
        ElseIf ObjectType = ObjectTypeEnum.ObjectTypeFiles Then
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Reports", "CollectSharedFolderPermissions - File")
        End If
        ' Resume clears the error state and carries on at CleanUp, so the sub still returns
        ' normally.
        Resume CleanUp
    End Sub

End Class
