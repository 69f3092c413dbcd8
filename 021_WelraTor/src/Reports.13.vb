' Supports the report queries and collection cleanup of the Reports class. Most members work from
' the current tab name in _dataHandler.GStr_Tab after its "Reports-" prefix is removed, so
' "Reports-Report5" selects the Report5 branch. The column lists, the account-name filter and the
' FROM/WHERE clauses read report settings stored in tblReportConfig. WriteReportStatus adds a row
' with status 'D' to the status table of the back end that ADConnectionManager reports. The delete
' routines act only on an SQL back end, removing collected rows and status rows for each server or
' domain passed in; they and WriteReportStatus log errors through mGlob.WriteToLog and don't pass
' them on.
Imports ARKWECommon
Imports Utilities

Partial Public Class Reports

#Region " Private variables "

    ''' <summary>
    ''' Fields start as empty strings, empty lists, False and 0, so a new instance holds no report
    ''' selection until they are set.
    ''' </summary>
    Private _connectionManager As New ConnectionManager
    Private _currentWindowHandle As String = String.Empty
    Private _selectedAceTypes As New List(Of String)
    Private _basicPermissions As New List(Of String)
    Private _advancedPermissions As New List(Of String)
    Private _commonPermissions As New List(Of String)
    Private _reportName As String = String.Empty
    Private _isCollecting As Boolean = False
    Private _includeFiles As Boolean = False
    Private _exactPermissions As Boolean = False
    Private _inheritanceMode As Integer = 0

#End Region


#Region " Properties and methods "

    ' Writes a status row for a report into tblstatus

    Private Sub WriteReportStatus(ByRef strReport As Object, ByRef strMessage As String, ByRef varPath As Object, Optional ByRef varTime As Object = Nothing, Optional ByVal strDate As String = Nothing)

        ' Inserts one status row: Src comes from strReport, ReportName from strMessage,
        ' ReportStatus is fixed to 'D' and ReportDate comes from strDate. Single quotes in each
        ' value are doubled, so a value such as it's becomes it''s inside the SQL literal.
        Dim adoConnection As Object = Nothing
        Dim adoConnection1 As Object = Nothing
        Dim strReportName As String = String.Empty
        Dim strSQL As String = String.Empty

        strSQL = String.Empty

        Try
            ' For Jet, varPath is the database file opened by a new ADODB connection. For SQL,
            ' varPath goes to mGlob.OpenDBConnectionEx and the table name is the SQL tables prefix
            ' plus Gstr_TableTimeStamp plus tblstatus. Any other back end writes nothing.
            If ADConnectionManager.BackEndDatabase = BackEndType.Jet Then   'JET 
                adoConnection = CreateObject("ADODB.Connection")
                adoConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & varPath)
                strReportName = Replace(strMessage, "'", "''")
                ' &H80 is ADO's adExecuteNoRecords option, so no recordset is built for the
                ' insert.
                adoConnection.Execute("insert into tblstatus ([Src], [ReportName], [ReportStatus],[ReportDate]) values('" & Replace(CStr(strReport), "'", "''") & "','" & strReportName & "','D','" & Replace(strDate, "'", "''") & "')", , CShort(&H80))
                adoConnection.Close()
                adoConnection = Nothing
                ' Finally still runs after this Return.
                Return
            ElseIf ADConnectionManager.BackEndDatabase = BackEndType.SQL Then   'SQL
                ' If the SQL connection doesn't open, nothing is written and nothing is logged
                ' here.
                If mGlob.OpenDBConnectionEx(adoConnection1, varPath) Then
                    strReportName = Replace(strMessage, "'", "''")
                    adoConnection1.Execute("insert into [" & ADConnectionManager.GetSQLTablesName() & Me._dataHandler.Gstr_TableTimeStamp & "tblstatus] ([Src], [ReportName], [ReportStatus],[ReportDate]) values('" & Replace(CStr(strReport), "'", "''") & "','" & strReportName & "','D','" & Replace(strDate, "'", "''") & "')", , CShort(&H80))
                    mGlob.CloseDBConnectionEx(adoConnection1)
                End If
            End If

        Catch ex As Exception
            ' A failure is logged and swallowed, so the caller can't tell that the row wasn't
            ' written.
            mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "SetStatus")
        Finally
            ' The close step runs per back end here as well, so a connection that was open when an
            ' exception was thrown is still handed to the close helper.
            If ADConnectionManager.BackEndDatabase = BackEndType.Jet Then  'JET 
                DatabaseHelpers.CloseConnection(adoConnection)
            ElseIf ADConnectionManager.BackEndDatabase = BackEndType.SQL Then
                mGlob.CloseDBConnectionEx(adoConnection1)
            End If
        End Try
    End Sub

    ' This function will substitute active links for their captions

    Private Function BuildColumnList(ByRef strData As String, Optional ByRef varRstData As Object = Nothing) As String
        ' Appends to strData one bracketed column for each criteria entry that has a matching
        ' tblReportConfig row. When varRstData is given, its entry at the same index is used as
        ' the caption instead, so it must line up position by position with the criteria array.
        ' Example: strData "Server", criteria {"Owner","Size"}, with only Size in the config and
        ' no varRstData, gives "Server, [Size]".
        Dim lngCtr As Short ' Loop counter
        Dim arrCriteria() As String = Nothing
        Dim strCriteria, strTemp As String
        Dim strTestReport As String = ""
        strTemp = ""
        strCriteria = ""
        strTemp = strData
        With _dataHandler
            strTestReport = Replace(.GStr_Tab, "Reports-", "")
            ' Only these four tab names pick a criteria list and the config column it is checked
            ' against: Name for Report1 and Report2, Detail for Report5 and Report6.
            Select Case strTestReport
                Case "Report1", "Report2"
                    arrCriteria = CType(GetCriteria1.Clone(), String())
                    strCriteria = "Name"
                Case "Report5", "Report6"
                    arrCriteria = CType(GetCriteria2.Clone(), String())
                    strCriteria = "Detail"
            End Select
            For lngCtr = 0 To UBound(arrCriteria)
                ' Each entry costs one query against the database named by DbName("."), with
                ' quotes in the value doubled before it goes into the literal.
                If DatabaseHelpers.HasData("Select " & strCriteria & " from tblReportConfig where " &
                   strCriteria & " = '" & Replace(arrCriteria(lngCtr), "'", "''") & "'", .DbName(".")) Then
                    If IsNothing(varRstData) Then
                        strTemp = strTemp & ", [" & arrCriteria(lngCtr) & "]"
                    Else
                        strTemp = strTemp & ", [" & varRstData(lngCtr) & "]"
                    End If
                End If
            Next
        End With
        arrCriteria = Nothing
        BuildColumnList = strTemp
    End Function

    ' Same as BuildColumnList, but separates the columns with tabs

    Private Function BuildTabDelimitedColumns(ByRef strData As String, Optional ByRef varRstData As Object = Nothing) As String
        ' Uses the same report selection and per-entry config check as BuildColumnList, but adds
        ' each kept name after a tab and without brackets, giving a tab-separated header. Example:
        ' "Server" with Size kept gives "Server" & vbTab & "Size".
        Dim lngCtr As Short ' Loop counter
        Dim arrCriteria() As String = Nothing
        Dim strCriteria As String = String.Empty
        Dim strTemp As String = String.Empty
        strTemp = strData
        Dim strTestReport As String
        With _dataHandler
            strTestReport = Replace(.GStr_Tab, "Reports-", "")
            Select Case strTestReport
                Case "Report1", "Report2"
                    arrCriteria = CType(GetCriteria1.Clone(), String())
                    strCriteria = "Name"
                Case "Report5", "Report6"
                    arrCriteria = CType(GetCriteria2.Clone(), String())
                    strCriteria = "Detail"
            End Select
            For lngCtr = 0 To UBound(arrCriteria)
                If DatabaseHelpers.HasData("Select " & strCriteria & " from tblReportConfig where " &
                   strCriteria & " = '" & Replace(arrCriteria(lngCtr), "'", "''") & "'", .DbName(".")) Then
                    If IsNothing(varRstData) Then
                        strTemp = strTemp & vbTab & arrCriteria(lngCtr)
                    Else
                        ' varRstData is indexed by criteria position, as in BuildColumnList.
                        strTemp = strTemp & vbTab & varRstData(lngCtr)
                    End If
                End If
            Next
            arrCriteria = Nothing
        End With
        BuildTabDelimitedColumns = strTemp
    End Function


    Private Function BuildAccountNameFilter() As String
        ' Builds a bracketed OR list with one AccountName LIKE test for each non-null detail in
        ' tblReportConfig, reading forward-only and read-only. Each pattern is % then a backslash
        ' then the detail, so Admins matches any account name ending in "\Admins", such as
        ' CORP\Admins. Details Admins and Users give " ((AccountName like ...Admins) or
        ' (AccountName like ...Users))"; with no rows the result is " ()".
        Dim cnnDatabase As Object
        Dim rstData As Object = CreateObject("ADODB.Recordset")
        cnnDatabase = CreateObject("ADODB.Connection")
        Dim strTemp As String
        ' This opens with the Jet provider whatever ADConnectionManager.BackEndDatabase says.
        cnnDatabase.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))
        rstData.Open("Select detail from tblReportConfig where detail <> null", _
             cnnDatabase, DatabaseHelpers.RecordsetCursorType.adOpenForwardOnly, DatabaseHelpers.RecordsetLockType.adLockReadOnly)
        strTemp = " ("
        Do While Not rstData.EOF
            ' The first term is recognised by strTemp still being " (", so only the terms after it
            ' get " or " in front.
            strTemp = strTemp & IIf(strTemp = " (", "", " or ") & "(AccountName like " & _
                DatabaseHelpers.Quotes("%\" & rstData("detail").Value) & ")"
            rstData.MoveNext()
        Loop
        strTemp = strTemp & ")"
        BuildAccountNameFilter = strTemp
        rstData.Close()
        cnnDatabase.Close()
        cnnDatabase = Nothing
        rstData = Nothing
    End Function

    Public Function IsCriteriaRequiredToCollect(ByVal strReportID As String) As Boolean
        ' Only the exact ID "Report114" needs criteria before collecting; every other ID returns
        ' False.
        Return strReportID = "Report114"
    End Function

    Public Function MergeColumn2() As Boolean
        With _dataHandler
            ' Returns True only for the four listed report IDs on the current tab and False for
            ' every other tab.
            Select Case Replace(.GStr_Tab, "Reports-", "")
                Case "Report318", "Report114", "Report16", "Report17"
                    MergeColumn2 = True
                Case Else
                    MergeColumn2 = False
            End Select
        End With
    End Function

    Private Sub ResetStepIndex()
        ' The constructor calls this, so each new Reports starts with a status window handle of 0.
        _statusWindowHandle = 0
    End Sub

    Public Sub New()
        ResetStepIndex()
    End Sub

    Public Sub GetADFromQuery(ByRef [From] As String)
        ' Replaces From with a FROM/WHERE clause for Report2, 3, 5, 6 or 7; for any other tab From
        ' keeps the value passed in. Servers are limited to the detail1 values in tblReportConfig,
        ' and the joined reports match tblDomainMaster on both DomainName and ServerName.
        If String.Equals(Replace(_dataHandler.GStr_Tab, "Reports-", ""), "Report2") Then
            [From] = ""
            [From] = " From tblOSDetails,tblDomainMaster Where tblOSDetails.[DomainName] = tblDomainMaster.[DomainName]  And tblOSDetails.[ServerName] = tblDomainMaster.[ServerName]  And tblOSDetails.[ServerName] in  (Select detail1 from tblReportConfig Where detail1 <> null)"
        ElseIf String.Equals(Replace(_dataHandler.GStr_Tab, "Reports-", ""), "Report3") Then
            [From] = ""
            ' OSType like 'Error%' keeps rows whose OS type begins with Error even when that type
            ' isn't among the configured names.
            [From] = " From tblDomainMaster Where [ServerName] in (Select detail1 from tblReportConfig where detail1 is not null) And ( OSType in (select name from tblReportConfig where name is not null) or OSType like 'Error%')"
        ElseIf String.Equals(Replace(_dataHandler.GStr_Tab, "Reports-", ""), "Report5") Then
            [From] = ""
            [From] = " From tblAppServers,tblDomainMaster Where tblAppServers.[DomainName] = tblDomainMaster.[DomainName]  And tblAppServers.[ServerName] = tblDomainMaster.[ServerName]  And ( OSType in (Select Name from tblReportConfig Where Name <> null) or OSType like 'Error%') And tblAppServers.[ServerName] in  (Select detail1 from tblReportConfig Where detail1 <> null)"
        ElseIf String.Equals(Replace(_dataHandler.GStr_Tab, "Reports-", ""), "Report6") Then
            [From] = ""
            [From] = " From tblService,tblDomainMaster Where tblService.[DomainName] = tblDomainMaster.[DomainName]  And tblService.[ServerName] = tblDomainMaster.[ServerName] And ( OSType in (Select Name from tblReportConfig Where Name <> null) or OSType like 'Error%') And tblService.[ServerName] in (Select detail1 from tblReportConfig Where detail1 <> null)"
        ElseIf String.Equals(Replace(_dataHandler.GStr_Tab, "Reports-", ""), "Report7") Then
            [From] = ""
            ' Report7 also filters on the configured detail values as audit statuses, again
            ' keeping rows whose AuditStatus or OSType begins with Error.
            [From] = " From tblAudit,tblDomainMaster Where tblAudit.[DomainName] = tblDomainMaster.[DomainName] And tblAudit.[ServerName] = tblDomainMaster.[ServerName] And tblAudit.[ServerName] in (Select detail1 from tblReportConfig Where detail1 <> null) And (Auditstatus in (Select detail from tblreportconfig where detail <> null) Or AuditStatus like 'Error%' or ostype like 'Error%') And (OSType in (Select name from tblreportconfig where name <> null) or ostype like 'Error%')"
        End If
    End Sub

#End Region

#Region "ShareUtilities"
    Public Sub DeleteShareCollection(ByVal varServers() As Object, strReportID As String)
        ' Acts only on an SQL back end; with Jet it does nothing. Each non-blank entry in
        ' varServers is a server. For each table in Tables, that server's rows for this report are
        ' removed, followed by its status rows in BRtblStatus. Entries that are blank or only
        ' whitespace are skipped, and a Nothing array does nothing.
        Dim loCtr As Long, lTbl As Long
        Dim strCrit As String

        Try
            If ADConnectionManager.BackEndDatabase = BackEndType.SQL Then
                If Not (IsNothing(varServers)) And IsArray(varServers) Then
                    For loCtr = 0 To UBound(varServers)

                        If Trim(CStr(varServers(loCtr))) <> "" Then
                            For lTbl = 0 To UBound(Tables)
                                ' DomainName ' ' (a single space) marks rows collected by server
                                ' rather than by domain. Backslashes are removed for this match,
                                ' so "\\SRV01" matches "SRV01". The status delete below uses the
                                ' raw value and the exact report name instead.
                                strCrit = "[DomainName] = ' ' And [Server Name] = " & _
                                 DatabaseHelpers.Quotes(Replace(varServers(loCtr), "\", "")) & _
                                  BuildReportIdFilter(strReportID)
                                DatabaseHelpers.ZapSQLTable(Tables(lTbl), ADConnectionManager.GetSQLDBName(), strCrit)
                                ' This status delete is inside the table loop, so it runs again
                                ' with the same criteria for each table.
                                DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "BRtblStatus]", ADConnectionManager.GetSQLDBName(), "Src=" & DatabaseHelpers.Quotes(varServers(loCtr)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                            Next
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' The Try wraps the whole loop, so an error on one server ends the pass and the
            ' servers after it are not cleared.
            mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "DeleteShareCollection")
        End Try
    End Sub

    Public Sub DeleteDomainShareCollection(ByVal varServers() As Object, strReportID As String)
        ' Works like DeleteShareCollection, but each entry is a domain. Rows match on DomainName
        ' alone, with backslashes removed, so server-collected rows whose DomainName is ' ' are
        ' left alone.
        Dim loCtr As Long, lTbl As Long
        Dim strCrit As String

        Try
            If ADConnectionManager.BackEndDatabase = BackEndType.SQL Then
                If Not (IsNothing(varServers)) And IsArray(varServers) Then
                    For loCtr = 0 To UBound(varServers)
                        If Trim(CStr(varServers(loCtr))) <> "" Then
                            For lTbl = 0 To UBound(Tables)
                                strCrit = "[DomainName] = " & _
                                  DatabaseHelpers.Quotes(Replace(varServers(loCtr), "\", "")) & BuildReportIdFilter(strReportID)
                                DatabaseHelpers.ZapSQLTable(Tables(lTbl), ADConnectionManager.GetSQLDBName(), strCrit)
                                ' The status row goes from where WriteReportStatus puts it.
                                DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & Me._dataHandler.Gstr_TableTimeStamp & "tblstatus]", Me._dataHandler.SingleSQLDbName("."), "Src=" & DatabaseHelpers.Quotes(varServers(loCtr)) & " And ReportName=" & DatabaseHelpers.Quotes(strReportID))
                            Next
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "DeleteDomainShareCollection")
        End Try
    End Sub

    Public Sub DeleteShareSecurityData(ByVal varServers() As Object, strReportID As String)
        ' Clears the timestamped tblShare for each non-blank server, using the same DomainName ' '
        ' marker as DeleteShareCollection but no report filter. Status rows are removed for every
        ' report name starting with Report16, so Report16 and Report160 both match.
        Dim loCtr As Long
        Dim strCrit As String

        Try
            If ADConnectionManager.BackEndDatabase = BackEndType.SQL Then
                If Not (IsNothing(varServers)) And IsArray(varServers) Then
                    For loCtr = 0 To UBound(varServers)
                        If Trim(CStr(varServers(loCtr))) <> "" Then
                            strCrit = "[DomainName] = ' ' And [Server Name] = " & _
                                 DatabaseHelpers.Quotes(Replace(varServers(loCtr), "\", ""))
                            DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & Me._dataHandler.Gstr_TableTimeStamp & "tblShare]", ADConnectionManager.GetSQLDBName(), strCrit)
                            ' Src is compared with the server exactly as given, with backslashes
                            ' kept, while the tblShare delete above strips them.
                            DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & Me._dataHandler.Gstr_TableTimeStamp & "tblStatus]", ADConnectionManager.GetSQLDBName(), "Src=" & DatabaseHelpers.Quotes(varServers(loCtr)) & " And ReportName Like " & DatabaseHelpers.Quotes("Report16%"))
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "DeleteShareSecurityData")
        End Try
    End Sub

    Public Sub DeleteDomainShareSecurityData(ByVal varServers() As Object, strReportID As String)
        ' Domain counterpart of DeleteShareSecurityData: tblShare rows match on DomainName equal
        ' to the entry without backslashes, and status rows use the same Report16 prefix match.
        Dim loCtr As Long
        Dim strCrit As String

        Try
            If ADConnectionManager.BackEndDatabase = BackEndType.SQL Then
                If Not (IsNothing(varServers)) And IsArray(varServers) Then
                    For loCtr = 0 To UBound(varServers)
                        If Trim(CStr(varServers(loCtr))) <> "" Then
                            strCrit = "[DomainName] = " & _
                                 DatabaseHelpers.Quotes(Replace(varServers(loCtr), "\", ""))
                            DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & Me._dataHandler.Gstr_TableTimeStamp & "tblShare]", ADConnectionManager.GetSQLDBName(), strCrit)
                            DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & Me._dataHandler.Gstr_TableTimeStamp & "tblStatus]", ADConnectionManager.GetSQLDBName(), "Src=" & DatabaseHelpers.Quotes(varServers(loCtr)) & " And ReportName Like " & DatabaseHelpers.Quotes("Report16%"))
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' As in the other delete routines, one failure ends the pass and is only logged.
            mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "DeleteDomainShareSecurityData")
        End Try
    End Sub
#End Region

End Class
