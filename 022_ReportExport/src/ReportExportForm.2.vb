' Runs one scheduled report from start to finish. It first checks the configured printer, then
' opens the reports database through a file or SQL back end. It clears and rebuilds this task's
' tblReportConfig rows from the schedule's source names, then has a Reports object collect data,
' either once or once per Criteria2 row. After that it fills the grid from the object's query and,
' depending on flags, exports, prints and emails the result. The form fields _hasDetailedOption
' and _hasSummaryOption are shared between these steps. They count the detailed and summary
' targets that shape the arrays passed to CollectReports.
Imports WelraTor

Partial Class ReportExportForm
    Inherits Form


    ''' <summary>
    ''' sendMail and attachReport act only when equal to "Y". The five mail arguments reach
    ''' SendPowerMail in the order 1, 2, 5, 3, 4, not in declaration order.
    ''' </summary>
    Private Sub RunReport(ByVal sendMail As String, ByVal reportArg As String, ByVal mailArg1 As String, ByVal mailArg2 As String, ByVal mailArg3 As String, ByVal mailArg4 As String, ByVal mailArg5 As String, ByVal attachReport As String)
        ' A failed open, query or insert ends the report before the export and the email, and the
        ' error goes to ExportReports.
        On Error GoTo 0
        Dim criteriaRequired As Boolean
        Dim IntSeq As Short
        Dim flg As Boolean

        Dim rsCriteria As Object
        Dim ADODBConn As Object
        Dim obj_Reports As Object
        Dim rsSchedule As Object
        Dim objPrinter As Object
        Dim strTemp As String
        Dim CurrentUser As String
        Dim sUser As String
        Dim list1 As List(Of Object)
        Dim list2 As List(Of Object)
        Dim Item As String
        Dim ConfigTab As String
        Dim selectedPrinter As String
        Dim SubItem As String
        Dim RptName As String
        Dim sqlStr As String
        Dim CriteriaPrefix As String
        ' arrUsers1 and arrServersWinNT1 start empty, so CollectReports gets empty arrays when no
        ' schedule row matches. arrSrc2Name is only filled inside the criteria loop.
        Dim arrUsers1() As Object
        Dim arrSrc2Name() As Object
        Dim arrServersWinNT1() As Object
        arrUsers1 = New Object() {}
        arrServersWinNT1 = New Object() {}

        sUser = ""
        rsSchedule = Nothing
        ADODBConn = Nothing
        rsCriteria = Nothing
        selectedPrinter = ""
        sqlStr = ""
        list1 = Nothing
        list2 = Nothing
        RptName = Nothing
        ConfigTab = Nothing

        ' list1 and list2 are filled only for Report18 and are consumed only by
        ' PrepareGroupReports.
        list1 = New List(Of Object)

        list2 = New List(Of Object)


        'Start Printer 
        If Not _printerName = String.Empty Then
            ' flg records whether _printerName matches an installed printer name exactly. When
            ' _printerName is empty, selectedPrinter stays "" and printing is skipped later.
            flg = False
            For Each objPrinter In Printing.PrinterSettings.InstalledPrinters
                If objPrinter = _printerName Then
                    selectedPrinter = objPrinter
                    flg = True
                    Exit For
                End If
            Next
            ' An unmatched printer name ends the method before any database work, so nothing is
            ' collected, exported or emailed.
            If flg = False Then
                Exit Sub
            End If
        End If
        'end printer 

        With _dataHandler
            ' Clearing the grid columns keeps an earlier run's columns from surviving into
            ' FillDGrid below.
            .ParentForm.ResultGrid.ColumnCount = 0
            .GStr_Resource = "Reports"
            ' A BackEndDatabase of 0 opens the "Reports" file database with its own ADODB
            ' connection. Any other value checks the schedule tables and opens the SQL database.
            If BackEndDatabase = 0 Then
                .CheckDb(".")
                ADODBConn = CreateObject("ADODB.Connection")
                ADODBConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))
            Else
                .CheckScheduleSQLDB(".", _dataHandler.Gstr_TableTimeStamp)

                OpenDBConnectionEx(ADODBConn, _dataHandler.SingleSQLDbName("Reports"))

            End If

            ' Removes this task's earlier config rows, so the inserts below describe only this
            ' run.
            ADODBConn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] where TaskName = " & Quotes(_taskName))

            ' The criteria configs are saved after the old rows are cleared and before the
            ' schedule rows are read.
            SaveCriteria1Config(ConfigTab)
            SaveCriteria2Config()


            If BackEndDatabase = 0 Then

                rsSchedule = CreateObject("ADODB.RecordSet")
                rsSchedule.CursorLocation = 3 'ADODB.adUseClient
                ' CursorLocation 3 is a client-side cursor, and the 2, 3 arguments are a dynamic
                ' cursor with optimistic locking. The task name is compared in lower case, so
                ' differences in letter case still match.
                rsSchedule.Open("Select * from tblSchedules Where lcase(TaskName)=" & Quotes(LCase(_taskName)) & " And  [STab]=" & Quotes(_recordset("Report Name").value), _connection, 2, 3)
            Else
                OpenRecordsetEx_WithLocation(_connection, rsSchedule, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "InfotblSchedules] Where LOWER(TaskName)=" & Quotes(LCase(_taskName)) & " And  [STab]=" & Quotes(_recordset("Report Name").value), CursorLocation.adUseClient)
            End If

            ' The shared ADConnectionManager settings are copied from this form before any
            ' collection, so the Reports object works against the same back end.
            obj_Reports = New Reports
            obj_Reports.gobj_DataHandler = _dataHandler

            SELLETOCommon.ADConnectionManager.BackEndDatabase = BackEndDatabase
            SELLETOCommon.ADConnectionManager.SQLServerName = SQLServerName
            SELLETOCommon.ADConnectionManager.SQLServerUserName = SQLServerUserName
            SELLETOCommon.ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
            SELLETOCommon.ADConnectionManager.CurrentAuthMode = CurrentAuthMode

            If Not rsSchedule.EOF Then
                LblStatus.Text = "Collecting report settings..."
                Refresh()
                .GStr_Tab = "Reports-" & _recordset("Report Name").value
                RptName = _recordset("Report Name").value
                _hasDetailedOption = 0
                _hasSummaryOption = 0

                'Now loop for more than 1 criteria for same report with OR
                Do While Not rsSchedule.EOF
                    ' A source name containing a backslash counts as a detailed (server) target.
                    ' Anything else counts as a summary target.
                    If InStr(Nvl(rsSchedule("Src Name").value, ""), "\") <> 0 Then
                        _hasDetailedOption = _hasDetailedOption + 1
                        ReDim Preserve arrServersWinNT1(_hasDetailedOption - 1)

                        If RptName = "Report18" Then
                            Dim strSrcName As String
                            Dim strDomainName As String
                            Dim strServerName As String

                            strSrcName = Nothing
                            strDomainName = Nothing
                            strServerName = Nothing


                            strSrcName = rsSchedule("Src Name").value
                            strSrcName = strSrcName.Trim()
                            ' The domain part drops the first character. For example, "xDOM\HOST"
                            ' has its backslash at index 4, and Substring(1, 3) gives "DOM".
                            strDomainName = strSrcName.Substring(1, strSrcName.IndexOf("\") - 1)
                            strServerName = strSrcName.Substring(strSrcName.IndexOf("\") + 1)
                            list2.Add(New With {.DomainName = strDomainName, .ServerName = strServerName, .UserName = "", .Password = ""})
                        End If


                        ' Takes the text after the first backslash. For example, "DOM\HOST"
                        ' becomes "HOST", stored as "\\HOST" and inserted as "HOST".
                        strTemp = Mid(rsSchedule("Src Name").value, InStr(rsSchedule("Src Name").value, "\") + 1)
                        arrServersWinNT1(_hasDetailedOption - 1) = "\\" & strTemp


                        ADODBConn.Execute("Insert into " & IIf(BackEndDatabase = 1, "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig]", "tblReportConfig") & " (TaskName,ReportID,Detail1) " & _
                        "values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(strTemp) & ")")

                    Else
                        ' Each summary row grows arrUsers1 by one. sUser keeps only the last
                        ' source name read, and that value later names the export and mail item.
                        _hasSummaryOption = _hasSummaryOption + 1
                        ReDim Preserve arrUsers1(_hasSummaryOption - 1)
                        arrUsers1(_hasSummaryOption - 1) = rsSchedule("Src Name").value

                        sUser = rsSchedule("Src Name").value
                        If RptName = "Report18" Then list1.Add(New With {.DomainName = sUser, .ServerName = "", .UserName = "", .Password = ""})
                        ADODBConn.Execute("Insert into " & IIf(BackEndDatabase = 1, "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig]", "tblReportConfig") & " (TaskName,ReportID,Detail1) " & _
                        "values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(sUser) & ")")

                    End If
                    rsSchedule.MoveNext()

                Loop

            End If

            ' Set again here so GStr_Tab is defined even when no schedule row matched.
            .GStr_Tab = "Reports-" & _recordset("Report Name").value

            LblStatus.Text = "Collecting report..."
            Refresh()
            ' The result picks between collecting once per Criteria2 row and collecting a single
            ' time.
            criteriaRequired = obj_Reports.IsCriteriaRequiredToCollect(_recordset("Report Name").value)
            If criteriaRequired Then

                IntSeq = 0
                If BackEndDatabase = 0 Then
                    rsCriteria = CreateObject("ADODB.Recordset")
                    rsCriteria.Open("Select Criteria2 from [tblCriteria2] where TaskName =" & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value), _connection, 2, 3)
                Else
                    OpenRecordsetEx_WithLocation(_connection, rsCriteria, "Select Criteria2 from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "InfotblCriteria2] where TaskName =" & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value), CursorLocation.adUseClient)
                End If

                Do While Not rsCriteria.EOF
                    ' Each criteria row gets a fresh one-element source array.
                    ReDim arrSrc2Name(0)
                    ' A ".." row is kept whole. Otherwise the first two characters are kept and
                    ' joined to the text after the first backslash. For example, "S|HOST\X" gives
                    ' Item "S|X".
                    CriteriaPrefix = Strings.Left(rsCriteria("Criteria2").value, 2)
                    If CriteriaPrefix = ".." Then
                        Item = rsCriteria("Criteria2").value
                    Else
                        Item = CriteriaPrefix & Mid(rsCriteria("Criteria2").value, InStr(rsCriteria("Criteria2").value, "\") + 1)
                    End If
                    arrSrc2Name(0) = Item
                    ' The string "1" converts to a length of 1, so only the first character is
                    ' tested. For "D", the text between the prefix and the backslash is resolved
                    ' with GetDomainHostName.
                    If Strings.Left(CriteriaPrefix, "1") = "D" Then
                        _hasSummaryOption = 0
                        _hasDetailedOption = 0

                        sUser = Mid(rsCriteria("Criteria2").value, 3, InStr(rsCriteria("Criteria2").value, "\") - 3)
                        sUser = GetDomainHostName(sUser)
                        ' A non-blank resolved name is a non-zero length, which counts as True. In
                        ' that case the row runs as a single detailed target. A blank name falls
                        ' back to a single summary target that uses the unresolved text.
                        If Len(Trim(sUser)) Then
                            _hasDetailedOption = 1
                            _hasSummaryOption = 0
                            ReDim arrServersWinNT1(0)
                            arrServersWinNT1(0) = "\\" & sUser
                            ADODBConn.Execute("Insert into " & IIf(BackEndDatabase = 1, "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig]", "tblReportConfig") & " (TaskName,ReportID,Detail1) " & _
                            "values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(sUser) & ")")

                        Else
                            _hasSummaryOption = 1
                            _hasDetailedOption = 0
                            ReDim arrUsers1(_hasSummaryOption - 1)
                            arrUsers1(0) = Mid(rsCriteria("Criteria2").value, 3, InStr(rsCriteria("Criteria2").value, "\") - 3)
                            ADODBConn.Execute("Insert into " & IIf(BackEndDatabase = 1, "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig]", "tblReportConfig") & " (TaskName,ReportID,Detail1) " & _
                            "values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(arrUsers1(0)) & ")")
                        End If
                    ElseIf Strings.Left(CriteriaPrefix, "1") = "S" Then

                        ' An "S" row takes the server name directly from the text between the
                        ' prefix and the backslash. For example, "S|HOST\X" gives "\\HOST", and
                        ' "HOST" is inserted.
                        _hasSummaryOption = 0
                        _hasDetailedOption = 1
                        ReDim arrServersWinNT1(0)
                        arrServersWinNT1(0) = "\\" & Mid(rsCriteria("Criteria2").value, 3, InStr(rsCriteria("Criteria2").value, "\") - 3)

                        sUser = Mid(arrServersWinNT1(0), 3)
                        ADODBConn.Execute("Insert into " & IIf(BackEndDatabase = 1, "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig]", "tblReportConfig") & " (TaskName,ReportID,Detail1) " & _
                        "values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(sUser) & ")")

                    End If

                    ' Called for every criteria row. Rows with any other prefix reuse the arrays
                    ' and counts left by the previous row or by the schedule loop.
                    CollectReports(obj_Reports, True, arrUsers1, arrServersWinNT1, arrSrc2Name)

                    rsCriteria.MoveNext()

                Loop
                rsCriteria.Close()
                rsCriteria = Nothing

            Else
                ' Without criteria, Report18 is built from the list1 and list2 entries gathered in
                ' the schedule loop. Other reports collect once with the accumulated arrays and no
                ' source names.
                If RptName = "Report18" Then

                    Call PrepareGroupReports(obj_Reports, ConfigTab, list1, list2)

                Else
                    Call CollectReports(obj_Reports, False, arrUsers1, arrServersWinNT1, Nothing)
                End If

            End If
            ' The config connection is closed once collection ends, before export.
            ADODBConn.Close()
            ADODBConn = Nothing
            ' The progress control advances twice per run, once here and once after export and
            ' email.
            _progressControl.Increment()

            LblStatus.Text = "Exporting report..."
            Refresh()
            ' The query and grid header are read only after collection. The header is kept in
            ' _exportFolder and handed to SendPowerMail.
            sqlStr = obj_Reports.Query
            _exportFolder = obj_Reports.GetGridHeader


            ' The grid is filled from the same file or SQL back end chosen earlier.
            Call FillDGrid(.GGrid, sqlStr, IIf(BackEndDatabase = 0, .DbName("."), .SingleSQLDbName(".")), obj_Reports.GetGridHeader, False, True)

            ' From here on, GStr_Tab holds the report name used by export, print and mail.
            .GStr_Tab = obj_Reports.GetReportName(_recordset("Report Name").value)


            If _recordset("Export").value = "Y" Then

                ' Keeps the text after the first backslash in sUser. For example, "DOM\USER" gives
                ' "USER". sUser stays "" when no rows set it.
                If InStr(sUser, "\") = 0 Then
                    SubItem = sUser
                Else
                    SubItem = Mid(sUser, InStr(sUser, "\") + 1)
                End If
                Dim ProviderName As String
                ProviderName = String.Empty
                If BackEndDatabase = 0 Then
                    ProviderName = .DbName(".")
                Else
                    ProviderName = .SingleSQLDbName(".")
                End If
                Call ExportReportInSchedule(.GStr_Tab, sqlStr, ProviderName, .Gstr_ExportPath, .Gstr_ExportFormat, SubItem, "")
            End If
            ' Printing happens only when the printer check at the start matched a name.
            If selectedPrinter <> "" Then PrintReport(.GStr_Tab, .GGrid)
            ' This status is shown even when no mail is sent.
            LblStatus.Text = "Emailing report..."
            If sendMail = "Y" Then
                Dim blnAttachReport As Boolean
                If InStr(sUser, "\") = 0 Then
                    SubItem = sUser
                Else
                    SubItem = Mid(sUser, InStr(sUser, "\") + 1)
                End If
                If attachReport = "Y" Then
                    blnAttachReport = True
                Else
                    blnAttachReport = False
                End If
                Dim ProviderName As String
                ProviderName = String.Empty
                If BackEndDatabase = 0 Then
                    ProviderName = .DbName(".")
                Else
                    ProviderName = .SingleSQLDbName(".")
                End If


                Call SendPowerMail(.Gstr_ExportPath, mailArg1, mailArg2, mailArg5, mailArg3, mailArg4, .Gstr_ExportFormat, blnAttachReport, SubItem, .GStr_Tab, sqlStr, ProviderName, True, _exportFolder, False, Nothing)
            End If
            _progressControl.Increment()

            Refresh()

            CurrentUser = ""
            obj_Reports = Nothing
            ' The schedule recordset stays open through export and email and is closed only here,
            ' at the end.
            rsSchedule.Close()
            rsSchedule = Nothing


        End With
    End Sub

End Class
