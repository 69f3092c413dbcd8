' Runs saved schedule tasks: for each schedule row matching a task name and tab, it points the
' shared data handler at that row's domain or host, creates a collector for the chosen resource
' and runs it. After collecting, each row can be loaded into the result grid, exported, printed
' and mailed, all from the same shared handler state. The schedule query, the database checks and
' the clearing of host lists each branch on whether the back end is an MDB file or SQL Server.
' PrintReport sends a grid to a COM print-preview component.
Imports WelraTor
Imports ARKWECommon


Imports System.ComponentModel


Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

#Region " Collection Templates "
    ''***************** Inventory Collection ****************

    'Progress bar control


    Private Sub ExportScheduleData(ByRef strTaskName As String, ByRef strTab As String, ByRef strExport As String, ByRef strExportType As String, ByRef strClearInfos As String,
        ByRef strPrinterName As String, ByRef strResource As String, ByRef strOption As String, ByRef strReportName As String,
        ByVal strEmail As String, ByVal strEmailOption As String, ByVal strMailTo As String, ByVal strMailCc As String, ByVal strMailBcc As String, ByVal strMailSubject As String, ByVal strMailFrom As String, ByVal strHtmlFormat As String)

        ' Any failing statement is skipped and the next one runs, so an error in one row's
        ' collect, export or mail step does not stop the later rows.
        On Error Resume Next

        Dim Bln_ISCSVFormat As Boolean, Sht_CollType As Short
        Dim Rec_Infos As Object, obj_Collector As Object
        Dim Str_SourceName As String = String.Empty, Str_FileName As String = String.Empty, Str_EmailBodyText As String = String.Empty,
            Str_PCName As String = ""
        Dim Var_SrcName As String = String.Empty
        Dim Str_ExportFileName As String = String.Empty
        Dim Rec_Schedules As Object = Nothing
        Dim Str_OrderName As String = String.Empty
        Dim Bln_Isstandard As Boolean
        Dim scanPrinter As Object


        'Check whether the printer value valied 
        If strPrinterName <> "" Then
            Bln_Isstandard = False
            ' The given printer name is compared with every installed printer. If a name was given
            ' and none matches, the sub returns before any collection; Bln_Isstandard stays True
            ' only on a match and later decides whether each row is printed.
            For Each scanPrinter In Printing.PrinterSettings.InstalledPrinters
                If scanPrinter = strPrinterName Then
                    Bln_Isstandard = True
                    Exit For
                End If
            Next
            If Bln_Isstandard = False Then
                Exit Sub
            End If
        End If


        Dim gob_ADSIHandler As DataHandler = _dataHandler
        ' Clearing the grid's columns before the loop keeps columns from an earlier run out of
        ' this task's grid.
        gob_ADSIHandler.ParentForm.ResultGrid.ColumnCount = 0


        If ScheduleModule.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            Rec_Schedules = CreateObject("ADODB.RecordSet")
            ' In ADO, 3 is adUseClient. The Open arguments 0 and 1 are a forward-only, read-only
            ' cursor, which is enough for a single pass with MoveNext.
            Rec_Schedules.CursorLocation = 3
            Rec_Schedules.Open("Select * from tblSchedules Where lcase(TaskName)=" & ScheduleModule.Quotes(LCase(strTaskName)) & " And  [STab]=" & ScheduleModule.Quotes(strTab), _connection, 0, 1)
        Else
            ' On SQL Server the schedules table name carries the prefix from GetSQLTablesName, and
            ' LOWER replaces the MDB lcase so the task name still matches without regard to case.
            ScheduleModule.OpenRecordsetEx_WithLocation(_connection, Rec_Schedules, "Select * from [" & ADConnectionManager.GetSQLTablesName & "InfotblSchedules] Where LOWER(TaskName)=" & ScheduleModule.Quotes(LCase(strTaskName)) & " And  [STab]=" & ScheduleModule.Quotes(strTab), ScheduleModule.CursorLocation.adUseClient)
        End If

        ' If no row matches, or the schedule query failed to open, nothing is collected, exported
        ' or mailed.
        If Rec_Schedules Is Nothing OrElse Rec_Schedules.State <> 1 Then Exit Sub
        ' Each schedule row names one source, which is collected, then optionally exported,
        ' printed and mailed, before moving to the next row.
        Do While Not Rec_Schedules.EOF
            LblStatus.Text = "Collecting..."
            'To get the Collection Parameters


            gob_ADSIHandler.GStr_Resource = strResource
            Var_SrcName = Rec_Schedules("Src Name").Value
            ' A source name with no backslash is treated as a domain, and the host and prefix are
            ' cleared.
            If InStr(Var_SrcName, "\") = 0 Then
                gob_ADSIHandler.GStr_Domain = Var_SrcName
                gob_ADSIHandler.GStr_Host = ""
                _hostPrefix = ""
            Else
                gob_ADSIHandler.GStr_Host = Mid(Var_SrcName, InStr(Var_SrcName, "\") + 1)
                ' The prefix is built from the characters between the second character and the
                ' character just before the first backslash; only for Users does it also become
                ' the domain.
                _hostPrefix = Var_SrcName.Substring(1).Substring(0, Var_SrcName.IndexOf("\") - 1)
                If strResource = "Users" Then
                    gob_ADSIHandler.GStr_Domain = _hostPrefix
                    gob_ADSIHandler.GstrCustomDomainName = _hostPrefix
                Else
                    gob_ADSIHandler.GStr_Domain = ""
                End If

            End If

            'Check DB and table exist
            If ScheduleModule.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                ' Before collecting, the target database and tables are checked for the chosen
                ' back end.
                gob_ADSIHandler.CheckDb(".")
            Else
                gob_ADSIHandler.CheckScheduleSQLDB(".", gob_ADSIHandler.Gstr_TableTimeStamp)
            End If
            Select Case strResource
                Case "Users"
                    obj_Collector = CreateObjectForWelraTor("User")
                Case "Shares and Resources"
                    obj_Collector = CreateObjectForWelraTor("Resource")
                Case Else
                    ' Other resource names lose their last character to form the collector type,
                    ' for example "Computers" becomes "Computer".
                    obj_Collector = CreateObjectForWelraTor(Strings.Left(strResource, Len(strResource) - 1))
            End Select
            obj_Collector.gobj_DataHandler = _dataHandler
            ' The collector reads connection settings through ADConnectionManager, so the
            ' schedule's back end, server and credentials are copied there before Collect is
            ' called.
            ADConnectionManager.BackEndDatabase = ScheduleModule.BackEndDatabase
            ADConnectionManager.SQLServerName = ScheduleModule.SQLServerName
            ADConnectionManager.SQLServerUserName = ScheduleModule.SQLServerUserName
            ADConnectionManager.SQLServerUserPassword = ScheduleModule.SQLServerUserPassword
            ADConnectionManager.CurrentAuthMode = ScheduleModule.CurrentAuthMode

            ' Each resource family calls Collect with a different argument list. The Boolean it
            ' returns decides later whether the grid is filled.
            If gob_ADSIHandler.GStr_Resource = "Events" Then
                Bln_ISCSVFormat = obj_Collector.Collect(Str_FileName, False, "")
            ElseIf gob_ADSIHandler.GStr_Resource = "Domains" Then
                Sht_CollType = 0
                ' Scan option 0 turns on domain controllers, servers and computers together.
                ' Option 1 first deletes this domain's rows from the hosts list table and then
                ' saves the hosts again.
                Sht_CollType = GetScanOption(gob_ADSIHandler.GStr_Domain, gob_ADSIHandler.GStr_Tab, _taskName)
                If Sht_CollType = 0 Then
                    obj_Collector.DC = True
                    obj_Collector.Servers = True
                    obj_Collector.Computers = True
                End If

                If ScheduleModule.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    If Sht_CollType = 1 Then
                        Zap("tblDomainSummaryHostsList", gob_ADSIHandler.DbName(gob_ADSIHandler.GStr_Resource), "lcase(DomainName) = " & ScheduleModule.Quotes(LCase(gob_ADSIHandler.GStr_Domain)))
                        SaveDomainSummaryHosts(gob_ADSIHandler.GStr_Domain, gob_ADSIHandler.GStr_Resource)
                    End If
                Else
                    If Sht_CollType = 1 Then
                        ZapSQLTable(ARKWECommon.mGlob.GetSQLTablesPrefixName(gob_ADSIHandler.GStr_Resource, gob_ADSIHandler.Gstr_TableTimeStamp) & "tblDomainSummaryHostsList", gob_ADSIHandler.SingleSQLDbName(gob_ADSIHandler.GStr_Resource), "LOWER(DomainName) = " & ScheduleModule.Quotes(LCase(gob_ADSIHandler.GStr_Domain)))
                        SaveDomainSummaryHosts(gob_ADSIHandler.GStr_Domain, gob_ADSIHandler.GStr_Resource)
                    End If
                End If

                obj_Collector.EnumMode = _enumMode
                Bln_ISCSVFormat = obj_Collector.Collect("", "", Str_FileName, False, Sht_CollType)
            ElseIf gob_ADSIHandler.GStr_Resource = ("NetworkConfigurations") Or gob_ADSIHandler.GStr_Resource = ("OSInfos") Or gob_ADSIHandler.GStr_Resource = ("PrinterInfos") Or gob_ADSIHandler.GStr_Resource = ("HardwareInfos") Or gob_ADSIHandler.GStr_Resource = ("IEConfigurations") Or gob_ADSIHandler.GStr_Resource = ("DisplayConfigurations") Or gob_ADSIHandler.GStr_Resource = ("ComputerStatusInfos") Or gob_ADSIHandler.GStr_Resource = ("EnvironmentInfos") Or gob_ADSIHandler.GStr_Resource = ("Inventory Summary") Then
                Sht_CollType = 0
                Sht_CollType = GetScanOption(gob_ADSIHandler.GStr_Domain, gob_ADSIHandler.GStr_Tab, _taskName)
                If Sht_CollType = 0 Then
                    obj_Collector.DC = True
                    obj_Collector.Servers = True
                    obj_Collector.Computers = True
                End If
                If Sht_CollType = 1 Then
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        Zap("tblDomainSummaryHostsList", gob_ADSIHandler.DbName(gob_ADSIHandler.GStr_Resource), "lcase(DomainName) = " & ScheduleModule.Quotes(LCase(gob_ADSIHandler.GStr_Domain)))
                    Else
                        ZapSQLTable(ARKWECommon.mGlob.GetSQLTablesPrefixName(gob_ADSIHandler.GStr_Resource, gob_ADSIHandler.Gstr_TableTimeStamp) & "tblDomainSummaryHostsList", gob_ADSIHandler.SingleSQLDbName(gob_ADSIHandler.GStr_Resource), "LOWER(DomainName) = " & ScheduleModule.Quotes(LCase(gob_ADSIHandler.GStr_Domain)))
                    End If
                    SaveDomainSummaryHosts(gob_ADSIHandler.GStr_Domain, gob_ADSIHandler.GStr_Resource)
                End If
                ' The connection manager and connect-as credentials are set to Nothing before
                ' these inventory collectors run.
                obj_Collector.ConnectionMGRObject = Nothing
                obj_Collector.ConnectAsUserName = Nothing
                obj_Collector.ConnectAsUserPassword = Nothing
                obj_Collector.EnumMode = _enumMode
                Bln_ISCSVFormat = obj_Collector.Collect(Str_FileName, False, 0, Sht_CollType)
            Else
                Bln_ISCSVFormat = obj_Collector.Collect(Str_FileName, False)
            End If

            ' The progress bar moves twice per row: once after collecting and once after export,
            ' print and mail.
            _progressControl.Increment()
            LblStatus.Text = "Exporting..."

            If Bln_ISCSVFormat Then
                ' The grid is only filled from the collector's default query when Collect returned
                ' True.
                FillDGrid(gob_ADSIHandler.GGrid, obj_Collector.DefaultQuery, strReportName, "", False, True)
            End If
            If strExport = "Y" Then

                If strResource <> "Users" Then
                    ' For non-user resources the domain is used when present, otherwise the host.
                    ' For Users the host is always used.
                    Str_PCName = IIf(Len(gob_ADSIHandler.GStr_Domain) <> 0, gob_ADSIHandler.GStr_Domain, gob_ADSIHandler.GStr_Host)
                Else
                    Str_PCName = gob_ADSIHandler.GStr_Host
                End If

                Str_EmailBodyText = "" : Str_SourceName = ""
                If Not ISEmpty(_hostPrefix) Then
                    Str_SourceName = _hostPrefix
                    ' For example, with PC name "PC01", prefix "CORP" and file name "Report", the
                    ' text is "PC01 (CORP)-Report". Without a prefix it would be "PC01-Report".
                    Str_EmailBodyText = Str_PCName & " (" & _hostPrefix & ")-" & _dataHandler.GStr_FileName
                Else
                    Str_EmailBodyText = Str_PCName & "-" & _dataHandler.GStr_FileName
                    Str_SourceName = Str_PCName
                End If

                ' The export goes to the handler's export path in the requested format, named from
                ' the text built above.
                ExportReportInSchedule(Str_EmailBodyText, obj_Collector.DefaultQuery, strReportName, gob_ADSIHandler.Gstr_ExportPath, strExportType, Str_PCName, "")

            End If
            ' Printing happens only when a printer name was given and matched an installed
            ' printer.
            If Bln_Isstandard Then PrintReport(gob_ADSIHandler.GStr_FileName, gob_ADSIHandler.GGrid)
            If strEmail = "Y" Then

                If strResource <> "Users" Then
                    ' The name and body text are rebuilt here, so mailing works even when export
                    ' was off for this row.
                    Str_PCName = IIf(Len(gob_ADSIHandler.GStr_Domain) <> 0, gob_ADSIHandler.GStr_Domain, gob_ADSIHandler.GStr_Host)
                Else
                    Str_PCName = gob_ADSIHandler.GStr_Host
                End If

                Str_EmailBodyText = "" : Str_SourceName = ""
                If Not ISEmpty(_hostPrefix) Then
                    Str_SourceName = _hostPrefix
                    Str_EmailBodyText = Str_PCName & " (" & _hostPrefix & ")-" & _dataHandler.GStr_FileName
                Else
                    Str_EmailBodyText = Str_PCName & "-" & _dataHandler.GStr_FileName
                    Str_SourceName = Str_PCName
                End If
                LblStatus.Text = "Emailing " & Space(1) & Str_EmailBodyText
                Dim Bln_IshtmlFormat As Boolean
                ' Only the exact value "Y" turns on an HTML mail body.
                If strHtmlFormat = "Y" Then
                    Bln_IshtmlFormat = True
                Else
                    Bln_IshtmlFormat = False
                End If
                ' The mail uses the handler's export path and format, so it relies on the export
                ' settings of the same row.
                SendPowerMail(gob_ADSIHandler.Gstr_ExportPath, strMailTo, strMailCc, strMailFrom, strMailBcc, strMailSubject, gob_ADSIHandler.Gstr_ExportFormat, Bln_IshtmlFormat, Str_PCName, Str_EmailBodyText, obj_Collector.DefaultQuery, strReportName, True, "", False, Nothing)

            End If

            ' The file name is reset before the next row so no value from this row carries into
            ' the next Collect call.
            Str_FileName = ""
            _progressControl.Increment()
            obj_Collector = Nothing

            ' Without MoveNext the loop would never reach EOF.
            Rec_Schedules.MoveNext()
        Loop
        If strClearInfos = "Y" Then
            Rec_Infos = Nothing
        End If
        ' The schedules recordset is closed only after all rows have been handled.
        Rec_Schedules.Close()
        Rec_Schedules = Nothing
        gob_ADSIHandler = Nothing

    End Sub


    ''' <summary>
    ''' Sets up the print-preview COM object with product name, printer, evaluation message and
    ''' shading, adds the three title lines, and prints the given grid. Any error is written to
    ''' ARKWEErrorLog.Log under "Schedule"/"PrintReport", and control then jumps to the exit label,
    ''' which releases the object.
    ''' </summary>
    Public Sub PrintReport(ByRef strReportTitle As String, ByRef objGrid As Object)
        On Error GoTo Err_PrintReport
        Dim objPrintReport As Object

        objPrintReport = CreateObject("ARKPreview_MSH.IobjARKPrinter_MSH")


        objPrintReport.ProductName = "ARKWE"
        ' The printer comes from the form's _printerName field, not from a parameter.
        objPrintReport.PrinterName = _printerName
        objPrintReport.EvalMsg = _evalMessage
        objPrintReport.Evalversion = False
        objPrintReport.FixedColShade = True
        objPrintReport.FixedRowShade = True

        objPrintReport.Title1(Space(1) & "ARKWE" & Space(1), , , 14)
        ' The date line uses today's date in a 10-point font, below the 14-point product title.
        objPrintReport.Title3("Date :" & Today, 1, , 10)
        objPrintReport.TitleSeprator = True

        objPrintReport.SourceGrid = objGrid

        objPrintReport.Title2(strReportTitle, , , 10)
        ' Columns are sized to their contents before PrintReport is called, so the printed layout
        ' uses those widths.
        AutoSizeColumns(objGrid)
        objPrintReport.PrintReport()

Exit_PrintReport:
        objPrintReport = Nothing
        Exit Sub
Err_PrintReport:
        WriteToLogFile((ReportExportFolderPath("ARKWEErrorLog.Log")), Err.Number, Err.Description, "Schedule", "PrintReport", Nothing)
        ' Resuming at the exit label ensures the object is released on both the success path and
        ' the error path.
        Resume Exit_PrintReport
    End Sub


#End Region
End Class
