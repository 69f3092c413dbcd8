' Produces scheduled standard reports for every domain of a scan profile, then exports them to
' files or emails them. PrepareStandardReportData asks for the profile's domain list, makes sure a
' computer list is stored for each domain, and passes each domain to one of two collectors.
' CollectAndExportResource collects once for the whole domain. CollectRecordsetReports collects
' once per host row in the stored computer list. Both collectors push state into the shared
' _dataHandler and ADConnectionManager before calling Collect, then fill ResultGrid and pass the
' object's DefaultQuery to ExportReportInSchedule and SendPowerMail.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports OleDb
Imports System.Environment
Imports ARKWECommon.mGlob
Imports System.ComponentModel
Imports System.IO.Path
Imports System.Data.SqlClient
Imports System.Drawing.Printing

Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

#Region "Variable Declaration"
#End Region

#Region "PDF Standard Report"
#Region "Collect data for Standard Report"
    ''' <summary>
    ''' Gets the domains of the named profile and reports on each one in order. The first error
    ''' jumps to ErrHandler and ends the loop, so any domains after the failing one are not
    ''' processed. The progress control is advanced once after the database check and once during
    ''' cleanup.
    ''' </summary>
    Private Sub PrepareStandardReportData(ByRef RecPath As String, _
                                          ByRef Gstr_TableTimeStamp As String, _
                                          ByRef ReportName As String, _
                                          ByRef CurrentComputer As String, _
                                          ByRef intThreadCount As Short, _
                                          ByRef ProfileName As String, _
                                          ByRef ProfileType As ScanProfileType, _
                                          ByRef ReportOption As String, _
                                          ByRef ExportEnabled As String, _
                                          ByRef ExportType As String, _
                                          ByRef ExportOption As String, _
                                          ByRef PrinterName As String, _
                                          ByVal EmailEnabled As String, _
                                          ByVal txtSubject As String, _
                                          ByVal txtFromEMailID As String, _
                                          ByVal txtPassword As String, _
                                          ByVal txtExchangeServerName As String, _
                                          ByVal txtPortNo As String, _
                                          ByVal txtToEMailID As String, _
                                          ByVal AttachEnabled As String)
        On Error GoTo ErrHandler
        Dim IsComputerListSaved, IsDomainResource As Boolean
        Dim Index As Integer
        Dim Str_TableName As String
        Dim cmd, DReader As Object
        Dim arr_DomainList As Object = Nothing
        Dim arr_DomainInfo As Object = Nothing
        cmd = Nothing
        DReader = Nothing
        Str_TableName = String.Empty

        ' BackEndDatabase 0 takes the CheckDb path and uses unprefixed table names. Any other
        ' value takes the SQL path, though only the value 1 gets the prefixed table name below.
        If BackEndDatabase = 0 Then
            _dataHandler.CheckDb(Gstr_TableTimeStamp)
        Else
            _dataHandler.CheckScheduleSQLDB(Gstr_TableTimeStamp, _dataHandler.Gstr_TableTimeStamp)
        End If
        ' If CheckDb fails, control jumps straight to Naturalend, so this increment is skipped and
        ' the progress bar advances only once for the call.
        _progressControl.Increment()

        ' The domain list is used only when the lookup returns True and actually filled
        ' arr_DomainList.
        If GetDomainListForScanProfile(ProfileName, arr_DomainList, arr_DomainInfo, CurrentComputer) Then
            If Not IsNothing(arr_DomainList) Then
                ' Worked out once, before the loop. It decides for every domain whether collection
                ' happens once per domain (CollectAndExportResource) or once per host in the
                ' stored computer list (CollectRecordsetReports).
                IsDomainResource = IsDomainResourceName(Gstr_TableTimeStamp)
                For Index = 0 To UBound(arr_DomainList)
                    ' Reset on each pass. It becomes False only when a save is attempted below and
                    ' reports failure, so a domain whose list already exists is always reported.
                    IsComputerListSaved = True
                    If BackEndDatabase = 1 Then
                        ' For the SQL back end the table name gets a resource-specific prefix and
                        ' is wrapped in brackets, because the prefixed name is built at run time.
                        Str_TableName = "[" & GetSQLTablesPrefixName(_dataHandler.GStr_Resource, _dataHandler.Gstr_TableTimeStamp) & "tblProfileComputerList]"
                    Else
                        Str_TableName = "tblProfileComputerList"
                    End If
                    ' A computer list is saved only when no row exists yet for this profile and
                    ' domain. An existing list is reused as is, not refreshed.
                    If Not QueryHasRows("SELECT [Profile Name] FROM " & Str_TableName & " WHERE [Profile Name] = " & Quotes(ProfileName) & _
                                        " AND DomainName = " & Quotes(arr_DomainList(Index)), RecPath) Then
                        IsComputerListSaved = SaveComputerListForScanProfile(RecPath, ProfileName, ProfileType, CStr(arr_DomainList(Index)), _dataHandler.Gstr_TableTimeStamp & _dataHandler.GetTableResName("."))
                    End If
                    If IsComputerListSaved Then
                        If IsDomainResource Then
                            ' The literal 2 is passed as the thread count for domain-level
                            ' collection. The intThreadCount parameter of this method is not
                            ' passed on.
                            Call CollectAndExportResource(RecPath, _taskName, Gstr_TableTimeStamp, ReportName, CStr(arr_DomainList(Index)), 2, ProfileName, ProfileType, ExportEnabled, ExportType, ExportOption, PrinterName, EmailEnabled, txtSubject, txtFromEMailID, txtPassword, txtExchangeServerName, txtPortNo, txtToEMailID, AttachEnabled)
                        Else
                            Call CollectRecordsetReports(RecPath, _taskName, Gstr_TableTimeStamp, ReportName, CStr(arr_DomainList(Index)), ProfileName, ProfileType, ExportEnabled, ExportType, ExportOption, PrinterName, EmailEnabled, txtSubject, txtFromEMailID, txtPassword, txtExchangeServerName, txtPortNo, txtToEMailID, AttachEnabled)
                        End If
                    Else
                        ' Reached only when saving the computer list failed. The domain is logged
                        ' and skipped, and the loop moves on to the next domain.
                        WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), 0, "No computers were found in the " & _
                                       Quotes(arr_DomainList(Index)) & " domain for " & _
                                       Quotes(ProfileName) & " profile.", "Schedule", "PrepareStandardReportData", _
                                       CurrentComputer)
                    End If
                Next

            End If
        End If
' Reached both after a normal finish and through Resume from ErrHandler, so the references are
' released and the final progress increment runs on both paths.
Naturalend:
        If Not IsNothing(arr_DomainList) Then arr_DomainList = Nothing
        If Not IsNothing(DReader) Then DReader = Nothing
        _progressControl.Increment()

        ' Stops normal flow from falling into ErrHandler and logging a false error.
        Exit Sub
ErrHandler:
        ' Err still holds the failing error here, because Resume has not run yet.
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "PrepareStandardReportData", Nothing)
        Resume Naturalend
    End Sub

#End Region

#Region "Collect Report Data and Create PDF"
    ''' <summary>
    ''' Runs one Collect for a domain or a single host, shows the result in ResultGrid, then
    ''' optionally exports and emails it. A printer name that is not installed ends the call before
    ''' anything is collected.
    ''' </summary>
    Private Sub CollectAndExportResource(ByRef RecPath As String, _
                                         ByRef TaskName As String, _
                                         ByRef Gstr_TableTimeStamp As String, _
                                         ByRef ReportName As String, _
                                         ByRef DomainPath As String, _
                                         ByRef intThreadCount As Short, _
                                         ByRef ProfileName As String, _
                                         ByRef ProfileType As ScanProfileType, _
                                         ByRef ExportEnabled As String, _
                                         ByRef ExportType As String, _
                                         ByRef ExportOption As String, _
                                         ByRef PrinterName As String, _
                                         ByVal EmailEnabled As String, _
                                         ByVal txtSubject As String, _
                                         ByVal txtFromEMailID As String, _
                                         ByVal txtPassword As String, _
                                         ByVal txtExchangeServerName As String, _
                                         ByVal txtPortNo As String, _
                                         ByVal txtToEMailID As String, _
                                         ByVal AttachEnabled As String)
        ' Any failing statement other than Collect is skipped, not reported. An error raised by
        ' Collect is logged and ends the call before export and email.
        On Error Resume Next
        Dim IsGridLoaded, IsPrinterFound As Boolean
        Dim objYieldData, objPrinter As Object
        Dim Selectedpath, ExportData, StrPath As String
        Dim tmpConnection As String = ""
        ExportData = String.Empty
        Dim EMailAttached As Boolean

        ' An empty PrinterName skips the check. A non-empty one must match an installed printer,
        ' or the method returns without collecting.
        If PrinterName <> "" Then
            IsPrinterFound = False
            For Each objPrinter In PrinterSettings.InstalledPrinters
                If objPrinter = PrinterName Then
                    PrinterName = objPrinter
                    IsPrinterFound = True
                    Exit For
                End If
            Next
            If Not IsPrinterFound Then
                Exit Sub
            End If
        End If

        ' Clears the grid's columns so that FillDGrid starts from an empty layout and no columns
        ' from a previous report remain.
        Me.ResultGrid.ColumnCount = 0

        LblStatus.Text = "Collecting..."
        ' The branch that picks the Collect call below depends on this value. It reads GStr_Tab,
        ' which is not set here.
        _dataHandler.GStr_Resource = Gstr_TableTimeStamp
        Selectedpath = DomainPath
        ' A value with no backslash is treated as a domain. For "CORP\PC01", the host becomes
        ' "PC01" (the text after the first backslash) and the domain is cleared.
        If InStr(Selectedpath, "\") = 0 Then
            _dataHandler.GStr_Domain = Selectedpath
            _dataHandler.GStr_Host = ""
        Else
            _dataHandler.GStr_Domain = ""
            _dataHandler.GStr_Host = Mid(Selectedpath, InStr(Selectedpath, "\") + 1)
        End If

        ' Drops the last character of the resource name before creating the collector. For
        ' example, "OSInfos" is passed as "OSInfo".
        objYieldData = CreateObjectForWelraTor(VB.Left(Gstr_TableTimeStamp, Len(Gstr_TableTimeStamp) - 1))

        objYieldData.gobj_DataHandler = _dataHandler
        ' These settings are copied into the shared ADConnectionManager before any Collect call
        ' runs, so it uses this form's back end and credentials.
        ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabase
        ARKWECommon.ADConnectionManager.SQLServerName = SQLServerName
        ARKWECommon.ADConnectionManager.SQLServerUserName = SQLServerUserName
        ARKWECommon.ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
        ARKWECommon.ADConnectionManager.CurrentAuthMode = CurrentAuthMode
        ' Clears any error left by statements that were skipped under Resume Next, so the check
        ' after Collect sees only errors raised by Collect itself.
        Err.Clear()
        ' The three Collect calls take different argument lists. Domain summary, shares and
        ' applications tabs pass two empty strings first. The listed inventory resources pass
        ' connection details, a zero, the thread count and the profile. All other resources pass
        ' only the connection string and False.
        If _dataHandler.GStr_Resource = "Domains" And (_dataHandler.GStr_Tab = "Domains-Summary" Or _dataHandler.GStr_Tab = "Domains-Shares" Or _dataHandler.GStr_Tab = "Domains-Applications") Then
            IsGridLoaded = objYieldData.Collect("", "", tmpConnection, False, intThreadCount, ProfileName)
        ElseIf _dataHandler.GStr_Resource = "NetworkConfigurations" Or _dataHandler.GStr_Resource = "OSInfos" Or _dataHandler.GStr_Resource = "PrinterInfos" Or _
        _dataHandler.GStr_Resource = "HardwareInfos" Or _dataHandler.GStr_Resource = "IEConfigurations" Or _dataHandler.GStr_Resource = "DisplayConfigurations" Or _
        _dataHandler.GStr_Resource = "ComputerStatusInfos" Or _dataHandler.GStr_Resource = "EnvironmentInfos" Or _dataHandler.GStr_Resource = "Inventory Summary" Then
            ' For the inventory resources, the connection manager and the connect-as credentials
            ' are cleared before Collect.
            objYieldData.ConnectionMGRObject = Nothing
            objYieldData.ConnectAsUserName = Nothing
            objYieldData.ConnectAsUserPassword = Nothing
            IsGridLoaded = objYieldData.Collect(tmpConnection, False, 0, intThreadCount, ProfileName)
        Else
            IsGridLoaded = objYieldData.Collect(tmpConnection, False)
        End If
        If Err.Number <> 0 Then
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "CollectAndExportResource", Nothing)
            Exit Sub
        End If

        LblStatus.Text = "Exporting..."
        ' The grid is filled only when Collect returned True. Export and email below still run
        ' either way, using DefaultQuery.
        If IsGridLoaded Then
            Call FillDGrid(ResultGrid, objYieldData.DefaultQuery(), RecPath, "", False, True)
        End If
        If ExportEnabled = "Y" Then
            If InStr(Selectedpath, "\") = 0 Then
                StrPath = Selectedpath
            Else
                StrPath = Mid(Selectedpath, InStr(Selectedpath, "\") + 1)
            End If
            ' The export name is the part after the backslash, followed by the report name. For
            ' example, "CORP\PC01" with report "Disk" gives "PC01-Disk", and "CORP" gives
            ' "CORP-Disk".
            ExportData = StrPath & "-" & ReportName
            ExportReportInSchedule(ExportData, objYieldData.DefaultQuery(), RecPath, _dataHandler.Gstr_ExportPath, ExportType, StrPath, "")
        End If

        If EmailEnabled = "Y" Then
            If InStr(Selectedpath, "\") = 0 Then
                StrPath = Selectedpath
            Else
                StrPath = Mid(Selectedpath, InStr(Selectedpath, "\") + 1)
            End If
            ExportData = StrPath & "-" & ReportName
            ' The email settings are "Y"/other strings, so only an exact "Y" turns on sending the
            ' report as an attachment.
            If AttachEnabled = "Y" Then
                EMailAttached = True
            Else
                EMailAttached = False
            End If
            SendPowerMail(_dataHandler.Gstr_ExportPath, txtFromEMailID, txtPassword, txtToEMailID, txtExchangeServerName, txtPortNo, _dataHandler.Gstr_ExportFormat, EMailAttached, StrPath, ExportData, objYieldData.DefaultQuery(), RecPath, False, "", False, Nothing)

        End If
        ' Releases the connection string and the collector object at the end of a successful pass.
        ' An error from Collect exits earlier, before this point.
        tmpConnection = Nothing
        objYieldData = Nothing
    End Sub

    ''' <summary>
    ''' Reads the stored computer list for a profile and domain and runs Collect, export and email
    ''' once per host row. Unlike CollectAndExportResource, an error from Collect for one host is
    ''' logged and the loop goes on to the next host.
    ''' </summary>
    Private Sub CollectRecordsetReports(ByRef RecPath As String, _
                                        ByRef TaskName As String, _
                                        ByRef Gstr_TableTimeStamp As String, _
                                        ByRef ReportName As String, _
                                        ByRef DomainName As String, _
                                        ByRef ProfileName As String, _
                                        ByRef ProfileType As ScanProfileType, _
                                        ByRef ExportEnabled As String, _
                                        ByRef ExportType As String, _
                                        ByRef ExportOption As String, _
                                        ByRef PrinterName As String, _
                                        ByVal EmailEnabled As String, _
                                        ByVal txtSubject As String, _
                                        ByVal txtFromEMailID As String, _
                                        ByVal txtPassword As String, _
                                        ByVal txtExchangeServerName As String, _
                                        ByVal txtPortNo As String, _
                                        ByVal txtToEMailID As String, _
                                        ByVal AttachEnabled As String)
        ' Failing statements are skipped. Errors from Collect are detected on purpose by clearing
        ' Err before the call and checking it after.
        On Error Resume Next
        Dim IsGridLoaded, IsPrinterFound, blnDBOpened As Boolean
        Dim oTmpRecordSet, objWelraTor, oTmpConn, objPrinter As Object
        Dim blnSQLDBRS As Boolean
        Dim Path, Str_TmpSQLQuery, Str_TestName As String
        Dim TmpData As String = String.Empty
        Dim rs As String = String.Empty

        oTmpConn = Nothing
        oTmpRecordSet = Nothing
        Str_TmpSQLQuery = String.Empty
        blnDBOpened = False
        blnSQLDBRS = False
        Dim EMailAttached As Boolean

        If PrinterName <> "" Then
            IsPrinterFound = False
            For Each objPrinter In PrinterSettings.InstalledPrinters
                If objPrinter = PrinterName Then
                    PrinterName = objPrinter
                    IsPrinterFound = True
                    Exit For
                End If
            Next
            If Not IsPrinterFound Then
                Exit Sub
            End If
        End If

        ' As in CollectAndExportResource, the grid columns are cleared and the collector is
        ' created from the resource name minus its last character.
        Me.ResultGrid.ColumnCount = 0
        objWelraTor = CreateObjectForWelraTor(VB.Left(Gstr_TableTimeStamp, Len(Gstr_TableTimeStamp) - 1))
        objWelraTor.gobj_DataHandler = _dataHandler
        ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabase
        ARKWECommon.ADConnectionManager.SQLServerName = SQLServerName
        ARKWECommon.ADConnectionManager.SQLServerUserName = SQLServerUserName
        ARKWECommon.ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
        ARKWECommon.ADConnectionManager.CurrentAuthMode = CurrentAuthMode

        ' BackEndDatabase 0 opens ADODB objects on the unprefixed table. Other values use the Ex
        ' helpers and a prefixed table name. Either way, both flags must be True before rows are
        ' read.
        If BackEndDatabase = 0 Then
            oTmpConn = CreateObject("ADODB.Connection")
            oTmpRecordSet = CreateObject("ADODB.Recordset")
            blnDBOpened = OpenConnection(oTmpConn, RecPath)
            If blnDBOpened Then
                ' The recordset is forward-only and read-only, so the host rows are read once, in
                ' order.
                blnSQLDBRS = OpenRecordSet(oTmpRecordSet, "SELECT * FROM [tblProfileComputerList] WHERE [Profile Name] = " & Quotes(ProfileName) & "AND DomainName = " & Quotes(DomainName), oTmpConn, CursorType.adOpenForwardOnly, LockType.adLockReadOnly, CursorLocation.adUseServer)
            End If
        Else
            blnDBOpened = OpenDBConnectionEx(oTmpConn, RecPath)
            If blnDBOpened Then
                blnSQLDBRS = OpenRecordsetEx(oTmpConn, oTmpRecordSet, "SELECT * FROM [" & GetSQLTablesPrefixName(_dataHandler.GStr_Resource, _dataHandler.Gstr_TableTimeStamp) & "tblProfileComputerList] WHERE [Profile Name] = " & Quotes(ProfileName) & "AND DomainName = " & Quotes(DomainName))
            End If
        End If

        If blnDBOpened Then
            If blnSQLDBRS Then
                While Not oTmpRecordSet.EOF

                    LblStatus.Text = "Collecting..."
                    ' Set again on each row, so the resource name stays correct for the
                    ' comparisons below no matter what the previous pass left behind.
                    _dataHandler.GStr_Resource = Gstr_TableTimeStamp
                    Path = oTmpRecordSet("Host Name").Value
                    ' Only the "Users" resource keeps the domain name. Every other resource
                    ' collects by host alone, with the domain cleared.
                    If _dataHandler.GStr_Resource <> "Users" Then
                        _dataHandler.GStr_Domain = ""
                        _dataHandler.GStr_Host = Path
                    Else
                        _dataHandler.GStr_Domain = DomainName
                        _dataHandler.GStr_Host = Path
                    End If

                    Err.Clear()
                    ' The "Events" resource takes a third empty-string argument to Collect. Every
                    ' other resource uses the two-argument form.
                    If _dataHandler.GStr_Resource = "Events" Then
                        IsGridLoaded = objWelraTor.Collect(TmpData, False, "")
                    Else
                        IsGridLoaded = objWelraTor.Collect(TmpData, False)
                    End If
                    ' The error is cleared after logging so that the next host starts clean, and
                    ' export and email are skipped for this host.
                    If Err.Number <> 0 Then
                        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "CollectRecordsetReports", Nothing)
                        Err.Clear()
                    Else
                        LblStatus.Text = "Exporting..."
                        If IsGridLoaded Then
                            Call FillDGrid(ResultGrid, objWelraTor.DefaultQuery(), RecPath, "", False, True)
                        End If
                        If ExportEnabled = "Y" Then
                            If InStr(Path, "\") = 0 Then
                                Str_TestName = Path
                            Else
                                ' The file name part is the text after the first backslash. For
                                ' example, "CORP\PC01" gives "PC01".
                                Str_TestName = Mid(Path, InStr(Path, "\") + 1)
                            End If
                            Str_TmpSQLQuery = ""
                            If _dataHandler.GStr_Domain <> "" Then
                                ' The domain is set only for "Users", so those reports are named
                                ' "PC01(CORP)-Report" and all others "PC01-Report".
                                Str_TmpSQLQuery = Path & "(" & DomainName & ")" & "-" & ReportName
                            Else
                                Str_TmpSQLQuery = Path & "-" & ReportName
                            End If
                            ExportReportInSchedule(Str_TmpSQLQuery, objWelraTor.DefaultQuery(), RecPath, _dataHandler.Gstr_ExportPath, ExportType, Str_TestName, "")
                        End If
                        If EmailEnabled = "Y" Then
                            LblStatus.Text = "Emailing.." & Space(1) & Str_TmpSQLQuery
                            If InStr(Path, "\") = 0 Then
                                Str_TestName = Path
                            Else
                                Str_TestName = Mid(Path, InStr(Path, "\") + 1)
                            End If
                            Str_TmpSQLQuery = ""
                            If _dataHandler.GStr_Domain <> "" Then
                                Str_TmpSQLQuery = Path & "(" & DomainName & ")" & "-" & ReportName
                            Else
                                Str_TmpSQLQuery = Path & "-" & ReportName
                            End If
                            If AttachEnabled = "Y" Then
                                EMailAttached = True
                            Else
                                EMailAttached = False
                            End If
                            ' Unlike the export step, the full host value from the row is passed
                            ' here, not the name with the backslash prefix removed.
                            SendPowerMail(_dataHandler.Gstr_ExportPath, txtFromEMailID, txtPassword, txtToEMailID, txtExchangeServerName, txtPortNo, _dataHandler.Gstr_ExportFormat, EMailAttached, Path, Str_TmpSQLQuery, objWelraTor.DefaultQuery(), RecPath, False, "", False, Nothing)
                        End If
                    End If
                    ' Reset before the next host so that the value returned by one Collect call is
                    ' not handed to the next.
                    TmpData = Nothing
                    ' Moves to the next host row. Without this the loop would never reach EOF.
                    oTmpRecordSet.MoveNext()
                End While
            End If
        End If
        ' Cleanup runs whether or not the connection and recordset were opened. Under Resume Next,
        ' any error from these calls is passed over.
        objWelraTor = Nothing
        CloseRecordset(oTmpRecordSet, True)
        CloseConnection(oTmpConn)
    End Sub
#End Region
#End Region

End Class
