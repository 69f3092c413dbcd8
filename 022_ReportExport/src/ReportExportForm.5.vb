' Runs one scheduled report task from start to finish. It rebuilds the task's rows in
' tblReportConfig from its schedule, collects the report through the Reports object, and fills the
' data handler's grid from the resulting query. It then prints and mails the report if asked.
' Targets come from tblSchedules (all domains, selected sources or one computer), and when the
' report needs criteria they are replaced for each tblCriteria2 row, with one CollectReports call
' per row. Domain names and computer paths travel in two arrays whose counts live in the shared
' fields _hasSummaryOption and _hasDetailedOption.
Imports System.Runtime.InteropServices
Imports Pelvera.ReportServices
Imports Pelvera.DirectoryServices
Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The mail and recursion flags count as set only when equal to "Y". The five mail parameters
    ''' reach SendPowerMail in the order 1, 2, 5, 3, 4.
    ''' </summary>
    Private Sub CollectAndExportReport(ByVal sendMail As String, ByVal exportOption As String, ByVal mailParam1 As String, ByVal mailParam2 As String, ByVal mailParam3 As String, ByVal mailParam4 As String, ByVal mailParam5 As String, ByVal recursiveFlag As String)
        ' A failing statement is skipped and execution goes on, so a failed open or query leaves
        ' the later steps running on whatever state was there before it.
        On Error Resume Next
        Dim IsCriteriaRequired, IsOnlyDomain As Boolean
        Dim Short_Count As Short
        Dim ChkPrinter As Boolean
        Dim RsCriteria, RsDomains, Conn, ObjReports, RsSchedules, PrinterItem As Object
        Dim Str_SrcName, Str_Error, Str_Temp1, Str_Criteria, Str_Temp, Str_Target, Str_Rpt_to_collect, Str_Prefix As String
        Dim Str_SourceName() As Object = {}
        Dim Str_CriteriaList() As Object
        Dim Str_ComputerorDomain() As Object = {}
        Str_Temp1 = "" : Str_Temp = "" : Str_Rpt_to_collect = ""
        Dim MakeRecursive As Boolean
        ' An empty printer name skips this check. A name that matches no installed printer ends
        ' the whole run before any database work. On a match, Str_Temp keeps the name and later
        ' serves as the signal to print.
        If _printerName <> "" Then
            ChkPrinter = False
            For Each PrinterItem In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                If (PrinterItem = _printerName) Then
                    Str_Temp = PrinterItem
                    ChkPrinter = True
                    Exit For
                End If
            Next
            If ChkPrinter = False Then Exit Sub
        End If
        With _dataHandler
            ' Clearing the grid columns first keeps a run that builds nothing from showing the
            ' previous report's layout.
            .ParentForm.ResultGrid.ColumnCount = 0
            .GStr_Resource = "Reports"
            .CheckDb(".")

            Conn = CreateObject("ADODB.Connection")
            Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))
            ' The task's config rows are deleted before new ones are inserted, so repeated runs do
            ' not pile up duplicate targets.
            Conn.Execute("Delete from tblReportConfig where TaskName = " & Quotes(_taskName))
            SaveCriteria1Config(Nothing)
            SaveCriteria2Config()
            RsSchedules = CreateObject("ADODB.RecordSet")
            RsSchedules.CursorLocation = 3
            ' Uses a client-side cursor (3), opened dynamic with optimistic locking (2, 3) per the
            ' ADO constants. The task name is lower-cased on both sides of the match.
            RsSchedules.Open("Select * from tblSchedules Where lcase(TaskName)=" & Quotes(LCase(_taskName)) & " And  [STab]=" & Quotes(_recordset("Report Name").value), _connection, 2, 3)
            ObjReports = New WelraTor.Reports
            ObjReports.gobj_DataHandler = _dataHandler

            ' With no schedule rows, both target arrays stay empty and collection runs with no
            ' targets.
            If Not RsSchedules.EOF Then
                LblStatus.Text = "Collecting report settings..."
                Me.Refresh()
                .GStr_Tab = "Reports-" & _recordset("Report Name").value
                ' Only the first schedule row's Option picks the mode.
                If RsSchedules("Option").value = "All" Then 'All
                    _hasDetailedOption = 0 : _hasSummaryOption = 0
                    IsOnlyDomain = ObjReports.IsOnlyDomainReport(_recordset("Report Name").value)
                    System.Windows.Forms.Application.DoEvents()
                    ResetDomainData(False)
                    System.Windows.Forms.Application.DoEvents()
                    RsDomains = CreateObject("ADODB.Recordset")
                    RsDomains.CursorLocation = 3
                    RsDomains.Open("Select * from tblDomains", Conn, 2, 3)
                    RsDomains.Requery()
                    Do While Not RsDomains.EOF
                        _hasSummaryOption = _hasSummaryOption + 1
                        ' The array grows by one per domain, so its length stays equal to
                        ' _hasSummaryOption.
                        ReDim Preserve Str_SourceName(_hasSummaryOption - 1)
                        Str_SourceName(_hasSummaryOption - 1) = RsDomains("Domain Name").value
                        Conn.Execute("Insert into tblReportConfig (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(RsDomains("Domain Name").value) & ")")
                        RsDomains.MoveNext()
                    Loop
                    RsDomains.Close() : RsDomains = Nothing
                ElseIf RsSchedules("Option").value = "Selected" Then
                    _hasDetailedOption = 0 : _hasSummaryOption = 0
                    Do While Not RsSchedules.EOF
                        ' A source that contains a backslash is treated as a computer. For
                        ' "DOM\PC1", the text after the first backslash, "PC1", is stored as
                        ' "\\PC1" and written to the config as "PC1".
                        If InStr(Nvl(RsSchedules("Src Name").value, ""), "\") Then
                            _hasDetailedOption = _hasDetailedOption + 1
                            ReDim Preserve Str_ComputerorDomain(_hasDetailedOption - 1)
                            Str_SrcName = Mid(RsSchedules("Src Name").value, InStr(RsSchedules("Src Name").value, "\") + 1)
                            Str_ComputerorDomain(_hasDetailedOption - 1) = "\\" & Str_SrcName
                            Conn.Execute("Insert into tblReportConfig (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(Str_SrcName) & ")")
                        Else
                            _hasSummaryOption = _hasSummaryOption + 1
                            ReDim Preserve Str_SourceName(_hasSummaryOption - 1)
                            Str_SourceName(_hasSummaryOption - 1) = RsSchedules("Src Name").value
                            ' Str_Temp1 keeps the last plain source name, which later becomes the
                            ' mail target.
                            Str_Temp1 = RsSchedules("Src Name").value
                            Conn.Execute("Insert into tblReportConfig (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(Str_Temp1) & ")")
                        End If
                        RsSchedules.MoveNext()
                    Loop
                Else
                    ' Any other option means one computer taken from the first schedule row. The
                    ' source array gets one empty slot while its count stays zero.
                    _hasDetailedOption = 1 : _hasSummaryOption = 0
                    ReDim Str_ComputerorDomain(_hasDetailedOption - 1)
                    ReDim Str_SourceName(_hasSummaryOption)
                    Str_ComputerorDomain(_hasDetailedOption - 1) = "\\" & RsSchedules("Src Name").value
                    Conn.Execute("Insert into tblReportConfig (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(RsSchedules("Src Name").value) & ")")
                End If
            End If

            .GStr_Tab = "Reports-" & _recordset("Report Name").value
            LblStatus.Text = "Collecting report..."
            Me.Refresh()

            IsCriteriaRequired = ObjReports.IsCriteriaRequiredToCollect(_recordset("Report Name").value)
            If IsCriteriaRequired Then
                Short_Count = 0
                RsCriteria = CreateObject("ADODB.Recordset")
                RsCriteria.Open("Select Criteria2 from tblCriteria2 where TaskName =" & Quotes(_taskName) & " and ReportID = " & Quotes(_recordset("Report Name").value), _connection, 2, 3)
                ' A criteria query that failed to open (State 0) collects no criteria row.
                Do While RsCriteria.State = 1 AndAlso Not RsCriteria.EOF
                    ' Each criteria row gets a fresh one-element list, so each CollectReports call
                    ' sees only that row's criterion.
                    ReDim Str_CriteriaList(0)
                    ' The first two characters form a prefix. A ".." prefix keeps the value whole.
                    ' Any other prefix drops the text up to the first backslash, so "SxHOST\Item"
                    ' becomes "SxItem".
                    Str_Prefix = Strings.Left(RsCriteria("Criteria2").value, 2)
                    If Str_Prefix = ".." Then
                        Str_Criteria = RsCriteria("Criteria2").value
                    Else
                        Str_Criteria = Str_Prefix & Mid(RsCriteria("Criteria2").value, InStr(RsCriteria("Criteria2").value, "\") + 1)
                    End If
                    Str_CriteriaList(0) = Str_Criteria
                    ' The first character of the prefix picks the target kind. The host is the
                    ' text between the prefix and the first backslash: for "DxCORP\Item" the
                    ' backslash is at 7, so Mid takes 4 characters from position 3, giving "CORP".
                    If Strings.Left(Str_Prefix, "1") = "D" Then
                        _hasSummaryOption = 0
                        _hasDetailedOption = 0
                        Str_Temp1 = Mid(RsCriteria("Criteria2").value, 3, InStr(RsCriteria("Criteria2").value, "\") - 3)
                        Str_Temp1 = GetDomainHostName(Str_Temp1)
                        ' If the domain resolves to a host name, it is collected as a single
                        ' computer. A blank result falls back to collecting the domain itself.
                        If Len(Trim(Str_Temp1)) Then
                            _hasDetailedOption = 1
                            _hasSummaryOption = 0
                            ReDim Str_ComputerorDomain(0)
                            Str_ComputerorDomain(0) = "\\" & Str_Temp1
                            Conn.Execute("Insert into tblReportConfig (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(Str_Temp1) & ")")
                        Else
                            _hasSummaryOption = 1
                            _hasDetailedOption = 0
                            ReDim Str_SourceName(_hasSummaryOption - 1)
                            Str_SourceName(0) = Mid(RsCriteria("Criteria2").value, 3, InStr(RsCriteria("Criteria2").value, "\") - 3)
                            Conn.Execute("Insert into tblReportConfig (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(Str_SourceName(0)) & ")")
                        End If
                    ElseIf Strings.Left(Str_Prefix, "1") = "S" Then
                        _hasSummaryOption = 0
                        _hasDetailedOption = 1
                        ReDim Str_ComputerorDomain(0)
                        Str_ComputerorDomain(0) = "\\" & Mid(RsCriteria("Criteria2").value, 3, InStr(RsCriteria("Criteria2").value, "\") - 3)
                        ' Str_Temp1 drops the leading "\\" to give the bare computer name for the
                        ' config row and the mail target.
                        Str_Temp1 = Mid(Str_ComputerorDomain(0), 3)
                        Conn.Execute("Insert into tblReportConfig (TaskName,ReportID,Detail1) values(" & Quotes(_taskName) & "," & Quotes(_recordset("Report Name").value) & "," & Quotes(Str_Temp1) & ")")
                    End If
                    ' Rows whose prefix starts with neither D nor S reuse the target arrays and
                    ' counts left by the previous row or by the schedule.
                    Call CollectReports(ObjReports, True, Str_SourceName, Str_ComputerorDomain, Str_CriteriaList)
                    RsCriteria.MoveNext()
                Loop
                RsCriteria.Close() : RsCriteria = Nothing

            Else
                ' Without criteria, the report is collected once for every target gathered from
                ' the schedule.
                Call CollectReports(ObjReports, False, Str_SourceName, Str_ComputerorDomain, Nothing)
            End If

            Conn.Close() : Conn = Nothing
            _progressControl.Increment()

            LblStatus.Text = "Exporting report..."
            Me.Refresh()
            ' The query and header are read only after all collection calls. _exportFolder is set
            ' from the grid header and is passed on to the mail call.
            Str_Rpt_to_collect = ObjReports.Query : _exportFolder = ObjReports.GetGridHeader
            FillDGrid(.GGrid, Str_Rpt_to_collect, .DbName("."), ObjReports.GetGridHeader, False, True)

            .GStr_Tab = ObjReports.GetReportName(_recordset("Report Name").value)

            ' The target is the text after the first backslash of Str_Temp1, or all of it when
            ' there is no backslash.
            If _recordset("Export").value = "Y" Then
                If InStr(Str_Temp1, "\") = 0 Then
                    Str_Target = Str_Temp1
                Else
                    Str_Target = Mid(Str_Temp1, InStr(Str_Temp1, "\") + 1)
                End If
            End If
            ' Printing happens only when the printer check above found a match.
            If Str_Temp <> "" Then PrintReport(.GStr_Tab, .GGrid)

            LblStatus.Text = "Emailing report..."
            If sendMail = "Y" Then
                ' The target is worked out again here because the mail step is the only one that
                ' uses Str_Target, whatever the Export setting.
                If InStr(Str_Temp1, "\") = 0 Then
                    Str_Target = Str_Temp1
                Else
                    Str_Target = Mid(Str_Temp1, InStr(Str_Temp1, "\") + 1)
                End If
                If recursiveFlag = "Y" Then
                    MakeRecursive = True
                Else
                    MakeRecursive = False
                End If
                ' The mail reuses the data handler's export path and format, the report title set
                ' above, and the collected query against the local database.
                SendPowerMail(.Gstr_ExportPath, mailParam1, mailParam2, mailParam5, mailParam3, mailParam4, .Gstr_ExportFormat, MakeRecursive, Str_Target, .GStr_Tab, Str_Rpt_to_collect, .DbName("."), True, _exportFolder, False, Nothing)
            End If

            _progressControl.Increment()
            Me.Refresh()
            Str_Error = ""
            ObjReports = Nothing
            ' RsSchedules was opened on _connection rather than Conn, so it is closed here on its
            ' own, after Conn has already been closed.
            RsSchedules.Close() : RsSchedules = Nothing
        End With
    End Sub
End Class
