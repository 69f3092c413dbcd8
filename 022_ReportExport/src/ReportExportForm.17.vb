' Form routines that clear rows from a database table, read evaluation data from a local data
' file, record export details in an XML settings file, and run scheduled report exports to files,
' SQL or CSV. The evaluation readers fill a dictionary of up to three computer names with their
' domains. The two lookup functions refill the shared _computerList field through
' GetAppEvalComputerList before testing names against it. Settings are appended by first making
' sure the XML file exists, then reading, merging and rewriting it. ExportReportInSchedule picks
' the exporter from the report purpose and backend, and caps rows by a unit limit when not running
' the full version.
Imports System.Data.SqlClient
Imports System.IO
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager

Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the named database and deletes rows from the table, keeping only rows that fail the
    ''' condition when one is given, for example table "T" and condition "X=1" run "Delete from T
    ''' Where X=1". Returns True only when the connection opened and the delete ran; errors are
    ''' logged and give False.
    ''' </summary>
    Public Function ZapSQLTable(ByVal Astr_TableName As String, ByVal Astr_DbName As String, _
                                Optional ByVal astrCondition As String = "") As Boolean
        Dim objSourceDB As Object
        Dim astrError As String
        Dim bOK As Boolean

        objSourceDB = Nothing
        astrError = String.Empty

        Try
            bOK = OpenDBConnectionEx(objSourceDB, Astr_DbName)
            If bOK Then
                ' An empty condition adds no Where clause, so every row in the table is deleted.
                objSourceDB.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, _
                                                                          " Where " & astrCondition, _
                                                                          ""), , 128S)
                ZapSQLTable = True
            End If
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "ZapSQLTable", "")
        Finally
            ' Runs on success and on failure, so the connection opened above is always handed back
            ' for closing.
            CloseDBConnectionEx(objSourceDB)
        End Try

    End Function


    Private Sub HandleFormEvent(sender As Object, e As EventArgs) Handles Me.FontChanged

    End Sub

#Region "Function for checking Whether the Toolkit is Licensed "

    ''' <summary>
    ''' Returns True when the evaluation table could be opened, and passes back the domain name from
    ''' its first row through the ByRef argument.
    ''' </summary>
    Public Function GetAppEvalDomain(ByRef varEvaluationDomain As String) As Boolean
        On Error GoTo L2
        Dim AppEvalConn As Object = Nothing
        Dim AppEvaldom_sqlrst As Object = Nothing
        Dim TempConVariant As Boolean = False
        Dim iRecCnt As Short
        Dim TempRecVariant As Boolean = False
        Dim AppEvalCheck As Boolean = False

        ' Clears the caller's value first, so a missing table or an empty table leaves an empty
        ' domain rather than a stale one.
        If varEvaluationDomain <> "" Then
            varEvaluationDomain = ""
        End If

        AppEvalConn = CreateObject("ADODB.Connection")
        TempConVariant = OpenConnection(AppEvalConn, CurrentPathNew("ARKevn.dat", True))

        If TempConVariant Then
            AppEvaldom_sqlrst = CreateObject("ADODB.Recordset")
            AppEvaldom_sqlrst.CursorLocation = 3
            TempRecVariant = OpenRecordSet(AppEvaldom_sqlrst, "SELECT * FROM [tblEvalInfo]", AppEvalConn, CursorType.adOpenForwardOnly, LockType.adLockReadOnly, CursorLocation.adUseServer)
            If TempRecVariant Then
                iRecCnt = 0
                ' Reads the first row only; the Exit Do stops after one pass, so an empty table
                ' still returns True with an empty domain.
                Do While Not AppEvaldom_sqlrst.EOF
                    varEvaluationDomain = Nvl(AppEvaldom_sqlrst("Domain Name").Value, vbNullString)
                    iRecCnt = iRecCnt + 1
                    Exit Do
                Loop
                AppEvalCheck = True
            End If
        End If
L1:
        CloseRecordset(AppEvaldom_sqlrst, True)
        CloseConnection(AppEvalConn)
        GetAppEvalDomain = AppEvalCheck
        Exit Function
' Any runtime error is logged, the result is forced to False and control resumes at the cleanup
' label so the recordset and connection are still closed.
L2:
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "GetAppEvalDomain", "Checking Evaluation Domain")
        AppEvalCheck = False
        Resume L1
    End Function

    ''' <summary>
    ''' Counts rows in the evaluation computer table, stopping at three, and passes the count back
    ''' through the ByRef argument. A table of five rows gives 3, an empty table gives 0, and both
    ''' return True.
    ''' </summary>
    Public Function GetAppEvalComputerListCount(ByRef giAppEvaluationcount As Short) As Boolean
        On Error GoTo L1
        Dim AppEvalConn As Object = Nothing
        Dim AppEvalcom_sqlrst As Object = Nothing
        Dim TempConVariant As Boolean = False
        Dim iRecCnt As Short
        Dim TempRecVariant As Boolean = False
        Dim AppEvalCheck As Boolean = False

        AppEvalConn = CreateObject("ADODB.Connection")
        TempConVariant = OpenConnection(AppEvalConn, CurrentPathNew("ARkevn.dat", True))
        If TempConVariant Then
            AppEvalcom_sqlrst = CreateObject("ADODB.Recordset")
            AppEvalcom_sqlrst.CursorLocation = 3
            TempRecVariant = OpenRecordSet(AppEvalcom_sqlrst, "SELECT * FROM [tblEvalComputerInfo]", AppEvalConn, CursorType.adOpenForwardOnly, LockType.adLockReadOnly, CursorLocation.adUseServer)
            If TempRecVariant Then
                iRecCnt = 0
                Do While Not AppEvalcom_sqlrst.EOF And iRecCnt < 3
                    iRecCnt = iRecCnt + 1
                    AppEvalcom_sqlrst.MoveNext()
                Loop
                AppEvalCheck = True
                ' The count is only written when the recordset opened, so on failure the caller's
                ' value is left unchanged.
                giAppEvaluationcount = iRecCnt
            End If
        End If
L0:
        ' Recordset and connection are closed here only when the backend is Access.
        If BackEndDatabase = AccessType.Access Then CloseRecordset(AppEvalcom_sqlrst, True)
        If BackEndDatabase = AccessType.Access Then CloseConnection(AppEvalConn)
        GetAppEvalComputerListCount = AppEvalCheck
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "Schedule", "GetAppEvalComputerListCount")
        AppEvalCheck = False
        Resume L0
    End Function


    ''' <summary>
    ''' Adds up to three new server names, each with its domain, to the caller's dictionary. Names
    ''' already present, whether from this table or an earlier call, are skipped and not counted,
    ''' but the cursor still advances past them.
    ''' </summary>
    Public Function GetAppEvalComputerList(ByRef EvaluationComputerList As Dictionary(Of String, String)) As Boolean
        On Error GoTo L1
        Dim AppEvalConn As Object = Nothing
        Dim AppEvalcom_sqlrst As Object = Nothing
        Dim TempConVariant As Boolean = False
        Dim iRecCnt As Short
        Dim TempRecVariant As Boolean = False
        Dim AppEvalCheck As Boolean = False

        AppEvalConn = CreateObject("ADODB.Connection")
        TempConVariant = OpenConnection(AppEvalConn, CurrentPathNew("ARkevn.dat", True))

        If TempConVariant Then
            AppEvalcom_sqlrst = CreateObject("ADODB.Recordset")
            AppEvalcom_sqlrst.CursorLocation = 3
            TempRecVariant = OpenRecordSet(AppEvalcom_sqlrst, "SELECT * FROM [tblEvalComputerInfo]", AppEvalConn, CursorType.adOpenForwardOnly, LockType.adLockReadOnly, CursorLocation.adUseServer)
            If TempRecVariant Then
                iRecCnt = 0
                ' The loop ends at end of file or after three new entries, whichever comes first.
                Do While Not AppEvalcom_sqlrst.EOF And iRecCnt < 3
                    If Not EvaluationComputerList.ContainsKey(AppEvalcom_sqlrst("Server Name").Value) Then
                        EvaluationComputerList.Add(AppEvalcom_sqlrst("Server Name").Value, AppEvalcom_sqlrst("Domain Name").Value)
                        iRecCnt = iRecCnt + 1
                    End If
                    AppEvalcom_sqlrst.MoveNext()
                Loop
                AppEvalCheck = True
            End If
        End If
L0:
        If BackEndDatabase = AccessType.Access Then CloseRecordset(AppEvalcom_sqlrst, True)
        If BackEndDatabase = AccessType.Access Then CloseConnection(AppEvalConn)
        GetAppEvalComputerList = AppEvalCheck
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "Schedule", "GetAppEvalComputerList")
        AppEvalCheck = False
        Resume L0
    End Function

    ''' <summary>
    ''' Refreshes _computerList and returns True if any key matches the given computer name,
    ''' ignoring case with invariant culture rules. The result of the refresh is not checked, so a
    ''' failed read just tests against whatever the dictionary already holds.
    ''' </summary>
    Public Function LookupEvaluationComputerList(ByVal strComputerName As String) As Boolean

        On Error GoTo L1

        Dim blnComplist As Boolean = False
        GetAppEvalComputerList(_computerList)
        Dim toValue As String
        ' The loop keeps going after a match; one match anywhere is enough to return True.
        For Each toValue In _computerList.Keys
            If String.Equals(toValue, strComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                blnComplist = True
            End If
        Next
L0:
        LookupEvaluationComputerList = blnComplist
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "Schedule", "LookupEvaluationComputerList")
        Resume L0
    End Function

    ''' <summary>
    ''' Returns True only when every key of the given dictionary is also a key of the refreshed
    ''' _computerList. For selected names A and B with list {A, C}, A sets True, then B sets False
    ''' and ends the loop. An empty selection returns False.
    ''' </summary>
    Public Function LookupEvaluationListtoSelectedList(ByVal ComputerNames As Dictionary(Of String, String)) As Boolean
        On Error GoTo L1
        Dim EvalStatus As Boolean = False
        GetAppEvalComputerList(_computerList)
        Dim toValue As String
        For Each toValue In ComputerNames.Keys
            ' Matching uses _computerList's own key comparer, unlike the case-insensitive compare
            ' in LookupEvaluationComputerList.
            If _computerList.ContainsKey(toValue) Then
                EvalStatus = True
            Else
                EvalStatus = False
                Exit For
            End If
        Next
L0:
        LookupEvaluationListtoSelectedList = EvalStatus
        Exit Function
L1:
        ' On error the status reached so far is returned.
        WriteToLog(Err.Number, Err.Description, "Schedule", "LookupEvaluationListtoSelectedList")
        Resume L0
    End Function

#End Region

#Region "Settings File Path"


    ''' <summary>
    ''' Writes an empty XML document for the dataset only when no file exists at the path, so
    ''' existing settings are never overwritten.
    ''' </summary>
    Private Sub CreateSettingsFile(ByVal filepath As String)
        Dim DatatabletoExport As DataSet = New DataSet("ARKHIVEEXPORT")
        Try

            If Not File.Exists(filepath) Then
                DatatabletoExport.WriteXml(filepath)
            End If

        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "CheckandCreateSettings", "")
        Finally
            DatatabletoExport = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row of export details to the settings XML file. The row holds the archive name,
    ''' server report name, export path, a report name looked up from the archive name and a
    ''' category looked up from that report name.
    ''' </summary>
    Private Sub AppendExportSettings(ByVal ArchiveName As String, ByVal servereportname As String, ByVal exportpath As String, ByVal reportcategory As String, ByVal SelectedTable As String, ByVal GWSselected As String)
        Dim detailsdataset As New DataSet("ARKHIVEEXPORT")
        Dim dtdetails As New DataTable("exportdetails")
        Dim customfoldername As String
        Dim reportname As String = String.Empty
        customfoldername = String.Empty
        Try
            ' The file must exist before ReadXml below, which would otherwise fail.
            CreateSettingsFile(ApplicationPath("ARKWEEXPORTSETTINGS.XML"))
            ' The table is new, so these checks always add the columns, in the order the index
            ' writes below rely on (0 ArchiveName through 4 ReportCategory).
            If Not dtdetails.Columns.Contains("ArchiveName") Then
                dtdetails.Columns.Add("ArchiveName")
            End If
            If Not dtdetails.Columns.Contains("ServerReportName") Then
                dtdetails.Columns.Add("ServerReportName")
            End If
            If Not dtdetails.Columns.Contains("ExportPath") Then
                dtdetails.Columns.Add("ExportPath")
            End If
            If Not dtdetails.Columns.Contains("ReportName") Then
                dtdetails.Columns.Add("ReportName")
            End If
            If Not dtdetails.Columns.Contains("ReportCategory") Then
                dtdetails.Columns.Add("ReportCategory")
            End If

            Dim drDetails As DataRow
            drDetails = dtdetails.NewRow
            drDetails(0) = ArchiveName.ToString
            drDetails(1) = servereportname.ToString
            drDetails(2) = exportpath.ToString
            ' Fills reportname through its ByRef argument; the category lookup on the next steps
            ' needs this value.
            GetRootCategory_For_StandardReports(ArchiveName.ToString, reportname)
            drDetails(3) = reportname.ToString
            GetCategoryForReports(reportname.ToString, customfoldername)
            drDetails(4) = customfoldername.ToString
            dtdetails.Rows.Add(drDetails)
            drDetails = Nothing
            detailsdataset.ReadXml(ApplicationPath("ARKWEEXPORTSETTINGS.XML"))
            ' Marks rows loaded from the file as unchanged before the new table is added or merged
            ' in.
            detailsdataset.AcceptChanges()
            ' On the first save the table does not exist yet and is added whole; later saves merge
            ' the new row into the existing table.
            If Not detailsdataset.Tables.Contains(dtdetails.TableName) Then
                detailsdataset.Tables.Add(dtdetails)
            Else
                detailsdataset.Merge(dtdetails)
            End If
            detailsdataset.WriteXml(ApplicationPath("ARKWEEXPORTSETTINGS.XML"))
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "CreateXML File", "")
        Finally
            detailsdataset = Nothing
            dtdetails = Nothing
        End Try
    End Sub
#End Region

#Region "Export Report In Schedule"

    ''' <summary>
    ''' Exports a report for a schedule run and returns True on success; an empty export path
    ''' returns False without doing anything. The purpose "SQL" goes through the SQL export helper;
    ''' other purposes go through the schedule exporter, using its MDB routine for an Access backend
    ''' and its SQL routine otherwise.
    ''' </summary>
    Private Function ExportReportInSchedule(ByVal strArchiveName As String, ByVal exportpath As String, ByVal connstr As String, ByVal fileExtension As String, ByVal reportPurpose As String, ByVal databasename As String, Optional WaterMarkText As String = "") As Boolean
        Dim ScheduleObjec As Pelvera.ReportServices.ScheduleExporter = Nothing
        Dim CustomFilePath As Dictionary(Of String, String) = Nothing
        Dim CurrentExportFileObject As Object = Nothing
        Dim bReturn As Boolean = False
        Dim ssconn As SqlConnection = Nothing
        Dim ssda As SqlDataAdapter = Nothing
        Dim dssds As Data.DataSet = Nothing
        Dim Istrial As Boolean
        Try
            If Not ISEmpty(exportpath) Then
                Windows.Forms.Cursor.Current = Cursors.WaitCursor

                ' Replaces ':', '/' and '=' with '-', so "Daily:Report/A=1" becomes
                ' "Daily-Report-A-1" before it is used as a name.
                strArchiveName = strArchiveName.Replace(":", "-") : strArchiveName = strArchiveName.Replace("/", "-") : strArchiveName = strArchiveName.Replace("=", "-")

                CustomFilePath = New Dictionary(Of String, String)
                With CustomFilePath
                    If Not String.IsNullOrEmpty(strArchiveName) Then
                        .Add("Report Name", strArchiveName)
                    End If
                    If Not ISEmpty(databasename) Then
                        .Add("Source", databasename)
                    End If
                End With

                ' Trial mode is on whenever the full-version flag is off; it decides whether rows
                ' are capped below.
                If GB_FullVersion Then
                    Istrial = False
                Else
                    Istrial = True
                End If

                If reportPurpose = "SQL" Then

                Else
                    'get the total units
                    strTotalUnits = CommonProject.Valuestore.WindowsEvalLimit
                    ' Unit limit: "Unlimited" gives -1, any other non-empty value is converted to
                    ' a number, and an empty value gives 10.
                    If strTotalUnits = "Unlimited" Then
                        lngTotalUnits = -1
                    ElseIf Not ISEmpty(strTotalUnits) Then
                        lngTotalUnits = strTotalUnits
                    Else
                        lngTotalUnits = 10
                    End If

                    ScheduleObjec = New Pelvera.ReportServices.ScheduleExporter("Admin Report Kit for Windows Enterprise", _
                                                                               "ARKWE", _
                                                                               "9.0", _
                                                                               fileExtension, _
                                                                               CurrentPath("ARKWEErrorLog.Log", True), _
                                                                               Istrial, _
                                                                               strArchiveName, _
                                                                               DateAndTime.Now.ToString(), _
                                                                               reportPurpose, _
                                                                               CurrentExportFileObject, _
                                                                               CustomFilePath, _
                                                                               lngTotalUnits, _
                                                                               ResultGrid.ColumnCount, _
                                                                               gstrLicenseType)


                    ' The Access path finishes the export here and jumps past the second purpose
                    ' check, so the SQL-backend export below does not also run.
                    If BackEndDatabase = AccessType.Access Then
                        ScheduleObjec.ScheduleReportExportMDB(CurrentExportFileObject, _
                                                              connstr, _
                                                              exportpath, _
                                                              False, _
                                                              Nothing, _
                                                              "", _
                                                              Nothing, _
                                                              Nothing, _
                                                              Nothing, _
                                                              False, _
                                                              Nothing, _
                                                              "", _
                                                              False)
                        ScheduleObjec.EndCustomExportprocess(CurrentExportFileObject, "")
                        bReturn = True
                        GoTo ObjectDispose
                    End If

                End If

                If reportPurpose = "SQL" Then
                    ' The helper is created when needed and released after the export, so each SQL
                    ' export starts with a new instance.
                    If _sqlExportInfo Is Nothing Then : _sqlExportInfo = New SQLExportInfo : End If
                    _sqlExportInfo.UpdateSelectQueryWithCustomDetails(exportpath, SQLExportTimeStamp, _taskName)

                    'get the total units
                    strTotalUnits = CommonProject.Valuestore.WindowsEvalLimit
                    If strTotalUnits = "Unlimited" Then
                        lngTotalUnits = -1
                    ElseIf Not ISEmpty(strTotalUnits) Then
                        lngTotalUnits = strTotalUnits
                    Else
                        lngTotalUnits = 10
                    End If
                    _sqlExportInfo.lngTotalUnits = lngTotalUnits
                    _sqlExportInfo.strUnitDisplayName = strUnitDisplayName

                    ' The full version exports through the helper's schedule routine. In trial
                    ' mode, exportpath is run as query text and only the rows allowed by the unit
                    ' limit are loaded and exported.
                    If Not Istrial Then
                        _sqlExportInfo.ExportTOSQLInScheduleMode(_dataHandler.GStr_FileName, exportpath, SQLExportTimeStamp, "", Nothing)
                    Else
                        OpenSQLConnection(ssconn, connstr)
                        ssda = New SqlDataAdapter(exportpath, ssconn)
                        dssds = New Data.DataSet
                        ' With a limit of 10, Fill loads records 0 to 9 only; -1 loads all rows.
                        If lngTotalUnits <> -1 Then
                            ssda.Fill(dssds, 0, lngTotalUnits, "ResultTable")
                        Else
                            ssda.Fill(dssds, "ResultTable")
                        End If
                        _sqlExportInfo.ExportDataTableTOSQL(dssds.Tables("ResultTable"), _dataHandler.GStr_FileName, SQLExportTimeStamp, _taskName, Nothing)
                        ssconn.Close()
                    End If

                    _sqlExportInfo = Nothing
                Else
                    ScheduleObjec.ScheduleReportExportSQL(CurrentExportFileObject, _
                                                          exportpath, _
                                                          connstr, _
                                                          SQLServerName, _
                                                          IIf(CurrentAuthMode = ServerAuthenticationMode.SQLAuthentication, Pelvera.ReportServices.AuthenticationMode.SQLAuthentication, Pelvera.ReportServices.AuthenticationMode.WindowsAuthentication), _
                                                          SQLServerUserName, _
                                                          SQLServerUserPassword, _
                                                          False, _
                                                          Nothing, _
                                                          "", _
                                                          Nothing, _
                                                          Nothing, _
                                                          Nothing, _
                                                          False, _
                                                          Nothing, _
                                                          "", _
                                                          False)
                    ScheduleObjec.EndCustomExportprocess(CurrentExportFileObject, "")

                End If
                bReturn = True
            End If
ObjectDispose:
            CustomFilePath = Nothing
            ScheduleObjec = Nothing
        Catch
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "ExportReportInSchedule", "")
            bReturn = False
        Finally
            If ssconn IsNot Nothing Then ssconn.Dispose()
            If dssds IsNot Nothing Then dssds.Dispose()
            If ssda IsNot Nothing Then ssda.Dispose()
            ExportReportInSchedule = bReturn
            CustomFilePath = Nothing : ScheduleObjec = Nothing : CurrentExportFileObject = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the table to a CSV file named after the report title inside the given folder and
    ''' returns True on success; failures are logged and return False.
    ''' </summary>
    Public Function ExportasCSVUsingdatatable(ByVal reportitle As String, ByVal Filepath As String, ByVal objtable As DataTable) As Boolean
        Dim FilePathwithname As String = String.Empty
        Dim bytFilename As Long = 0
        Dim objstream As StreamWriter
        Dim exportfilename As String
        Dim bodywritelines As String
        Dim irowindex As Integer
        Dim Columnvalue As String
        Dim icellindex As Integer
        Try
            bytFilename = FreeFile()
            FilePathwithname = Filepath & "\" & reportitle & ".CSV"
            ' Dir returns an empty string when no file matches, even hidden, system or read-only
            ' ones, and in that case an empty file is created and closed first.
            If Len(Dir(FilePathwithname, FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.ReadOnly)) = 0 Then
                FileOpen(bytFilename, FilePathwithname, OpenMode.Output)
                Dim FilestreamtoClose() As Integer = {CInt(bytFilename)}
                FileClose(FilestreamtoClose)
            End If
            objstream = New StreamWriter(FilePathwithname)
            Using objstream
                With objstream
                    ' The first line holds the quoted title and the current time, separated by a
                    ' comma.
                    .WriteLine(DoubleQuotes("Admin Report Kit for Windows Enterprise v9.0") & Space(1) & "," & Space(1) & DoubleQuotes(DateTime.Now.ToString))
                    ' WriteLine adds its own line break after vbCrLf, so this leaves blank lines
                    ' between the title line and the column names.
                    objstream.WriteLine(vbCrLf)
                    exportfilename = String.Empty
                    For Each objcolumn As DataColumn In objtable.Columns
                        exportfilename += DoubleQuotes(objcolumn.ColumnName) & ","
                    Next
                    ' Drops the comma left after the last column name, so "A","B", becomes
                    ' "A","B".
                    If exportfilename.EndsWith(",") Then
                        exportfilename = exportfilename.Remove(exportfilename.Length - 1, 1)
                    End If
                    objstream.WriteLine(exportfilename)
                    For irowindex = 0 To objtable.Rows.Count - 1 Step 1
                        bodywritelines = String.Empty
                        For icellindex = 0 To objtable.Columns.Count - 1 Step 1
                            Columnvalue = String.Empty
                            Columnvalue = objtable.Rows(irowindex).Item(icellindex).ToString
                            ' Line breaks and commas inside a value become spaces, so the value
                            ' a,b is written as "a b" and cannot split a row.
                            If Columnvalue.Contains(vbCrLf) Then
                                Columnvalue = Columnvalue.Replace(vbCrLf, Space(1))
                            End If
                            If Columnvalue.Contains(",") Then
                                Columnvalue = Columnvalue.Replace(",", Space(1))
                            End If
                            bodywritelines += DoubleQuotes(Columnvalue) & ","
                        Next
                        objstream.WriteLine(bodywritelines)
                    Next
                    objstream.Close()
                End With
            End Using
            Dim Filestream() As Integer = {CInt(bytFilename)}
            FileClose(Filestream)
            ExportasCSVUsingdatatable = True
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "ExportasCSVUsingdatatable", "")
        End Try
    End Function

#End Region

End Class
