' Stores which hosts belong to a report and object type in the tblHostsListForObjectEnum table,
' and reads the computer and domain lists of a scan profile. Each save method picks an Access or
' SQL Server path from the configured back end. It deletes the existing rows for the report and
' object type, then adds one row per host through an empty recordset. Hosts come from a tree's
' nodes or from a string list, and reports come from a tree's nodes or from a single name. After
' the connection closes, two of the save methods record the report's host input option as
' DomainNetBios.
Imports SELLETOCommon.mVariables

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Supplies the database names and the SQL table-name prefix that all three save methods use to
    ''' reach tblHostsListForObjectEnum.
    ''' </summary>
    Private objDataHandler As WelraTor.DataHandler

#Region " Private methods "
    ''' <summary>
    ''' Gives every report node in objTreeIn the full host list in objTreeOut, so the rows are a
    ''' cross product. With reports A and B and hosts H1, H2 and H3, it runs two deletes and writes
    ''' six rows, three per report. It always writes to the TempScheduleInfo database.
    ''' </summary>
    Private Sub SaveHostsForReportNodes(ByRef objTreeIn As Object, ByRef objTreeOut As Object, ByRef strObjType As String)
        Dim intCtr1 As Short
        Dim intCtr2 As Short
        Dim blnConnOpen As Boolean
        Dim objConn As Object
        Dim objRS As Object
        Dim blnRSOpen As Boolean
        Dim strHostName As String
        Dim strReportName As String = String.Empty
        blnConnOpen = False
        blnRSOpen = False
        ' tableName stays empty on Access, so table names there carry only what GetSQLTablesName
        ' returns. On SQL Server it adds the resource prefix for TempScheduleInfo.
        Dim tableName As String = String.Empty

        ' Any other back-end value opens nothing, leaves blnConnOpen False, and the method writes
        ' no rows.
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
            objConn = CreateObject("ADODB.Connection")
            blnConnOpen = SELLETOCommon.mGlob.OpenConnection(objConn, objDataHandler.DbName("TempScheduleInfo"))
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.MS_SQL_DB Then
            blnConnOpen = SELLETOCommon.mGlob.OpenDBConnectionEx(objConn, objDataHandler.SingleSQLDbName("TempScheduleInfo"))
            tableName = objDataHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnConnOpen Then
            Dim intStart As Integer = 0

            ' The counters are Short, so Count - 1 is narrowed by CShort. An empty tree gives -1
            ' and the loop body never runs, and a count above 32768 makes CShort throw.
            For intCtr1 = intStart To CShort(objTreeIn.Nodes.Count - 1)
                strReportName = objTreeIn.Nodes(intCtr1).name
                ' Old rows for this report and object type are removed before inserting, so saving
                ' the same hosts twice replaces the earlier set instead of adding a second one.
                objConn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & tableName & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(strReportName) & " and [Enum Object Type] = " & Quotes(strObjType), , adExecuteNoRecords)
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                    objRS = CreateObject("ADODB.Recordset")
                    ' The where 1=2 filter matches no row, so the recordset opens empty with just
                    ' the table's columns, ready for AddNew. This Access branch uses the bare
                    ' table name.
                    blnRSOpen = SELLETOCommon.mGlob.OpenRecordSet(objRS, "Select * from tblHostsListForObjectEnum where 1=2", objConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly,
                                                                SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic,
                                                                SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.MS_SQL_DB Then
                    blnRSOpen = SELLETOCommon.mGlob.OpenRecordsetEx(objConn, objRS, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & tableName & "tblHostsListForObjectEnum] where 1=2")
                End If

                ' If the recordset fails to open, this report's old rows are already deleted and
                ' none are added, and the outer loop moves on to the next report.
                If blnRSOpen Then
                    Dim intInnerStart As Integer = 0

                    For intCtr2 = intInnerStart To CShort(objTreeOut.Nodes.Count - 1)
                        Dim hostName As String = Nothing
                        strHostName = objTreeOut.Nodes(intCtr2).Name

                        ' InStr returns 0 when the name has no backslash, so Mid starts at 1 and
                        ' keeps the whole name. For CORP\PC1 it gives PC1. The Host Name column is
                        ' given the full node name.
                        hostName = Mid(strHostName, InStr(strHostName, "\") + 1)

                        ' Each AddNew and Update pair writes one row, with the report name taken
                        ' from the outer loop and the same object type for every row.
                        objRS.AddNew()
                        objRS("Host Name") = strHostName
                        objRS("Report Name") = strReportName
                        objRS("Enum Object Type") = strObjType
                        objRS.Update()
                    Next intCtr2

                    ' A recordset opened with OpenRecordSet is closed with CloseRecordset, and one
                    ' opened with OpenRecordsetEx with CloseRecordsetEx. Closing it inside the
                    ' outer loop lets the next report open a fresh one.
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If
            Next intCtr1

            ' The connection is closed by the helper that matches the one that opened it for the
            ' current back end.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                SELLETOCommon.mGlob.CloseConnection(objConn)
            Else
                SELLETOCommon.mGlob.CloseDBConnectionEx(objConn)
            End If
            ' This runs only when the connection opened, and only after it is closed.
            ' The input option is saved once for each report node, and not at all when
            ' objTreeIn has no nodes.
            For intCtr1 = intStart To CShort(objTreeIn.Nodes.Count - 1)
                SaveReportHostInputOption(objTreeIn.Nodes(intCtr1).name, vbNullString, True, ReportHostInputOptionEnum.DomainNetBios, vbNullString, CInt(vbNullString))
            Next intCtr1

        End If

    End Sub

    ''' <summary>
    ''' Runs the same delete-then-insert pass as SaveHostsForReportNodes, but the hosts come from
    ''' the string list listBool. Each report node gets one row per string, in list order. An empty
    ''' list clears the report's rows and adds nothing. No host input option is saved afterwards.
    ''' </summary>
    Private Sub SaveHostListForReportNodes(ByRef objTreeIn As Object, ByRef strObjType As String, ByRef listBool As List(Of String))


        Dim objConn As Object
        Dim objRS As Object
        Dim intCtr As Short
        Dim blnConnOpen As Boolean
        Dim blnRSOpen As Boolean
        Dim strHostName As String

        objConn = Nothing
        objRS = Nothing
        blnConnOpen = False
        blnRSOpen = False
        Dim tableName As String = String.Empty
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
            objConn = CreateObject("ADODB.Connection")
            blnConnOpen = SELLETOCommon.mGlob.OpenConnection(objConn, objDataHandler.DbName("TempScheduleInfo"))
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.MS_SQL_DB Then
            blnConnOpen = SELLETOCommon.mGlob.OpenDBConnectionEx(objConn, objDataHandler.SingleSQLDbName("TempScheduleInfo"))
            tableName = objDataHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnConnOpen Then
            Dim intStart As Integer = 0
            For intCtr = intStart To CShort(objTreeIn.Nodes.Count - 1)
                Dim strReportName As String = objTreeIn.Nodes(intCtr).name
                objConn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & tableName & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(strReportName) & " and [Enum Object Type] = " & Quotes(strObjType), , adExecuteNoRecords)
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                    objRS = CreateObject("ADODB.Recordset")
                    blnRSOpen = SELLETOCommon.mGlob.OpenRecordSet(objRS, "Select * from tblHostsListForObjectEnum where 1=2", objConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly,
                                                                SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic,
                                                                SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.MS_SQL_DB Then
                    blnRSOpen = SELLETOCommon.mGlob.OpenRecordsetEx(objConn, objRS, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & tableName & "tblHostsListForObjectEnum] where 1=2")
                End If
                ' A failed recordset open leaves this report with its rows deleted and none added.
                If blnRSOpen Then
                    For Each comp As String In listBool
                        Dim hostName As String = Nothing
                        strHostName = comp
                        hostName = Mid(strHostName, InStr(strHostName, "\") + 1)
                        objRS.AddNew()
                        objRS("Host Name") = strHostName
                        objRS("Report Name") = strReportName
                        objRS("Enum Object Type") = strObjType
                        objRS.Update()
                    Next
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                        SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                    End If
                End If
            Next intCtr
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                SELLETOCommon.mGlob.CloseConnection(objConn)
            Else
                SELLETOCommon.mGlob.CloseDBConnectionEx(objConn)
            End If
        End If

    End Sub

#End Region

#Region " Public methods "
    ''' <summary>
    ''' Returns True only when the ScanProfile initializes from the application path and
    ''' GetProfileComputerList reports success. The list and its entry count come back through the
    ''' ByRef arguments.
    ''' </summary>
    Public Function GetComputerListForScanProfile(ByVal strProfileName As String, ByVal strDomainName As String, ByRef varComputerList As Object, ByRef varEntriesRead As Object) As Boolean
        ' Any runtime error jumps to L1 and is logged with this form's source and method name.
        ' Execution then resumes at L0, which returns whatever blnResult held, False if the error
        ' came before it was set.
        On Error GoTo L1

        Dim blnResult As Boolean
        Dim clsScanProfile As New ScanProfile
        If clsScanProfile.Initialize(SELLETOCommon.mGlob.CurrentPath(""), SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log")) Then
            blnResult = clsScanProfile.GetProfileComputerList(strProfileName, strDomainName, varComputerList, varEntriesRead)
        End If

' L0 is reached both normally and after logging, so the profile object is released on every path
' before the result is returned.
L0:     clsScanProfile = Nothing
        GetComputerListForScanProfile = blnResult
        Exit Function
L1:     SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "GetComputerListForScanProfile")
        Resume L0

    End Function

    ''' <summary>
    ''' Works like GetComputerListForScanProfile for the profile's domain list, with the same
    ''' logging and return rules.
    ''' </summary>
    Public Function GetDomainListForScanProfile(ByVal strProfileName As String, ByRef varDomainList As Object, ByRef varEntriesRead As Object) As Boolean
        On Error GoTo L1

        Dim blnResult As Boolean
        Dim clsScanProfile As New ScanProfile
        If clsScanProfile.Initialize(SELLETOCommon.mGlob.CurrentPath(""), SELLETOCommon.mGlob.CurrentPath("SELLETOErrorLog.Log")) Then
            blnResult = clsScanProfile.GetProfileDomainList(strProfileName, varDomainList, varEntriesRead)
        End If

L0:     clsScanProfile = Nothing
        GetDomainListForScanProfile = blnResult
        Exit Function
L1:     SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "GetDomainListForScanProfile")
        Resume L0

    End Function
#End Region

    ''' <summary>
    ''' Writes one row per node of objTreeModified for a single report. A normal report uses the
    ''' Reports database and clears rows by Report Name. A search report uses TempScheduleInfo,
    ''' clears rows by TaskName equal to TempReportName, and stamps that TaskName on each new row.
    ''' </summary>
    Private Sub SaveHostsForReport(ByRef objTreeModified As Object, ByRef strObjType As String, ByVal strReportName As String)
        Dim intCtr As Short
        Dim objConn As Object
        Dim objRS As Object
        Dim blnConnOpen As Boolean
        Dim blnRSOpen As Boolean
        Dim strHostName As String
        Dim strReport As String = String.Empty
        blnConnOpen = False
        blnRSOpen = False
        Dim tableName As String = String.Empty

        If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
            objConn = CreateObject("ADODB.Connection")

            ' IsSearchReport is read again for the delete, the TaskName stamp and the option save.
            ' These choices agree with the database picked here only while the flag keeps its
            ' value during the call.
            If Not gobjReportInfo.IsSearchReport Then
                blnConnOpen = SELLETOCommon.mGlob.OpenConnection(objConn, objDataHandler.DbName("Reports"))
            Else
                blnConnOpen = SELLETOCommon.mGlob.OpenConnection(objConn, objDataHandler.DbName("TempScheduleInfo"))

            End If
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.MS_SQL_DB Then
            If Not gobjReportInfo.IsSearchReport Then
                blnConnOpen = SELLETOCommon.mGlob.OpenDBConnectionEx(objConn, objDataHandler.SingleSQLDbName("Reports"))
                tableName = objDataHandler.GetTableResName("Reports")
            Else
                blnConnOpen = SELLETOCommon.mGlob.OpenDBConnectionEx(objConn, objDataHandler.SingleSQLDbName("TempScheduleInfo"))
                tableName = objDataHandler.GetTableResName("TempScheduleInfo")
            End If
        End If

        If blnConnOpen Then
            strReport = strReportName

            If Not gobjReportInfo.IsSearchReport Then
                objConn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & tableName & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(strReport) & " and [Enum Object Type] = " & Quotes(strObjType), , adExecuteNoRecords)
            Else
                ' For a search report the delete matches TaskName and object type, not Report
                ' Name, so rows of other tasks saved under the same report name are kept.
                objConn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & tableName & "tblHostsListForObjectEnum] where [TaskName] = " & Quotes(gobjReportInfo.TempReportName) & " and [Enum Object Type] = " & Quotes(strObjType), , adExecuteNoRecords)
            End If

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                objRS = CreateObject("ADODB.Recordset")
                ' The same empty-schema trick as above, using the where 1=2 filter. Here the
                ' Access branch also builds the name from GetSQLTablesName and tableName, which is
                ' empty on Access.
                blnRSOpen = SELLETOCommon.mGlob.OpenRecordSet(objRS, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & tableName & "tblHostsListForObjectEnum] where 1=2", objConn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly,
                                                             SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic,
                                                             SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
            ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.MS_SQL_DB Then
                blnRSOpen = SELLETOCommon.mGlob.OpenRecordsetEx(objConn, objRS, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & tableName & "tblHostsListForObjectEnum] where 1=2")
            End If
            If blnRSOpen Then
                Dim intStart As Integer = 0
                ' An empty tree gives a range of 0 to -1, so the report ends up with no host rows
                ' after the delete.
                For intCtr = intStart To CShort(objTreeModified.Nodes.Count - 1)
                    Dim hostName As String = Nothing
                    strHostName = objTreeModified.Nodes(intCtr).Name
                    hostName = Mid(strHostName, InStr(strHostName, "\") + 1)
                    objRS.AddNew()
                    If gobjReportInfo.IsSearchReport Then
                        ' Only search reports fill TaskName; normal-report rows leave it unset.
                        objRS("TaskName") = gobjReportInfo.TempReportName
                    End If
                    objRS("Host Name") = strHostName
                    objRS("Report Name") = strReport
                    objRS("Enum Object Type") = strObjType
                    objRS.Update()
                Next intCtr

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                    SELLETOCommon.mGlob.CloseRecordset(objRS, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(objRS)
                End If
            End If

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDBType.ACCESS_DB Then
                SELLETOCommon.mGlob.CloseConnection(objConn)
            Else
                SELLETOCommon.mGlob.CloseDBConnectionEx(objConn)
            End If
            ' Runs only if the connection opened, and only after it closes. It passes the report
            ' name, the search flag and the temporary report name, with DomainNetBios as the input
            ' option.
            SavePermissionReportHostInputOption(strReport, ReportHostInputOptionEnum.DomainNetBios, vbNullString, CInt(vbNullString), 0, gobjReportInfo.IsSearchReport, gobjReportInfo.TempReportName)
        End If
    End Sub


End Class
End Namespace
