' Persists and restores the host lists that a report or search task targets, working against
' either an Access MDB file or SQL Server depending on ADConnectionManager.BackEndDatabase. The
' two save routines share one pattern: open the Reports or Power Search database (chosen by
' gobjReportInfo.IsSearchReport), delete the existing rows for the report and tab from
' tblHostsListForObjectEnum, then append one row per host through an empty recordset. The load
' routine reads those rows back by task name and replays them onto tvwEnterprise as check toggles
' and simulated clicks. The remaining handlers fill the tree with forest domains, clear a domain
' profile, or write a schedule row for each selected report.
#Region "Imports"

Imports ARKWECommon

#End Region

Namespace ReportSelection
Partial Friend Class EnterpriseForm
    Inherits Form


    ''' <summary>
    ''' Replaces the stored host list for strReportName and tab strSTab with the names of the nodes
    ''' in objNodes.Nodes, then records that the report takes its hosts from the network. Nothing is
    ''' written when the connection fails to open.
    ''' </summary>
    Private Sub SaveHostListForReport(ByRef objNodes As Object, ByRef strSTab As String, ByVal strReportName As String)
        Dim intHostCount As Short
        Dim lngEOrsReports As Object = Nothing
        Dim strHostName As String
        Dim objCnReports As Object = Nothing
        Dim blnReportsSuccess As Boolean
        Dim blnAddNew As Boolean
        Dim strParentHost As String
        Dim strTempReportName As String = String.Empty
        blnReportsSuccess = False
        blnAddNew = False
        Dim strTablePrefix As String = String.Empty

        ' Only the SQL branches set strTablePrefix, so for MDB the table name is GetSQLTablesName
        ' followed directly by tblHostsListForObjectEnum. If the backend is neither type,
        ' blnReportsSuccess stays False and the method does nothing.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objCnReports = CreateObject("ADODB.Connection")
            If gobjReportInfo.IsSearchReport = False Then
                blnReportsSuccess = mGlob.OpenConnection(objCnReports, MainModule.GObj_DataHandler.DbName("Reports"))
            Else
                blnReportsSuccess = mGlob.OpenConnection(objCnReports, MainModule.GObj_DataHandler.DbName("Power Search"))
            End If
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            If gobjReportInfo.IsSearchReport = False Then
                blnReportsSuccess = mGlob.OpenDBConnectionEx(objCnReports, MainModule.GObj_DataHandler.SingleSQLDbName("Reports"))
                strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("Reports")

            Else
                blnReportsSuccess = mGlob.OpenDBConnectionEx(objCnReports, MainModule.GObj_DataHandler.SingleSQLDbName("Power Search"))
                strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("Power Search")
            End If
        End If

        If blnReportsSuccess Then
            strTempReportName = strReportName
            ' Deleting first makes a save replace the earlier list instead of adding duplicates.
            ' Ordinary reports are matched by report name, search reports by
            ' gobjReportInfo.TempReportName in the TaskName column, and both are narrowed to the
            ' same tab.
            If gobjReportInfo.IsSearchReport = False Then
                objCnReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(strTempReportName) & " and [Enum Object Type] = " & mGlob.Quotes(strSTab), , adExecuteNoRecords)
            Else
                objCnReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblHostsListForObjectEnum] where [TaskName] = " & mGlob.Quotes(gobjReportInfo.TempReportName) & " and [Enum Object Type] = " & mGlob.Quotes(strSTab), , adExecuteNoRecords)
            End If

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                lngEOrsReports = CreateObject("ADODB.Recordset")
                ' The condition 1=2 matches no row, so the recordset opens empty but carries the
                ' table's columns, which is all AddNew needs.
                blnAddNew = mGlob.OpenRecordSet(lngEOrsReports, "Select * from [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblHostsListForObjectEnum] where 1=2", objCnReports, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                blnAddNew = mGlob.OpenRecordsetEx(objCnReports, lngEOrsReports, "Select * from [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblHostsListForObjectEnum] where 1=2")

            End If

            If blnAddNew Then
                ' Each node's Name becomes one row; search reports also fill TaskName, the column
                ' LoadReportHostsIntoTree later filters on.
                For intHostCount = 0 To objNodes.Nodes.Count - 1
                    strParentHost = Nothing
                    With objNodes.Nodes(intHostCount)
                        strHostName = .Name
                        strParentHost = Mid(strHostName, InStr(strHostName, "\") + 1)
                        lngEOrsReports.AddNew()

                        If gobjReportInfo.IsSearchReport Then
                            lngEOrsReports("TaskName") = gobjReportInfo.TempReportName
                        End If
                        lngEOrsReports("Host Name") = strHostName
                        lngEOrsReports("Report Name") = strTempReportName
                        lngEOrsReports("Enum Object Type") = strSTab
                        lngEOrsReports.Update()
                    End With
                Next
                ' MDB recordsets were opened through OpenRecordSet and SQL ones through
                ' OpenRecordsetEx, so each is closed by its matching helper.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(lngEOrsReports, True)
                Else
                    mGlob.CloseRecordsetEx(lngEOrsReports)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objCnReports)
            Else
                mGlob.CloseDBConnectionEx(objCnReports)
            End If

            ' Runs after the connection is closed and only when it had opened; it stores
            ' HostInputOptionFromNetwork for the report, passing both the report name and the
            ' temporary task name along with the search flag.
            DomainTreeBuilder.SavePermissionReportHostInputOption(strTempReportName, AppConstants.HostInputOption2.HostInputOptionFromNetwork, Nothing, CType(CInt(vbNullString), AppConstants.ScanProfileType2), 0, gobjReportInfo.IsSearchReport, gobjReportInfo.TempReportName)
        End If
    End Sub

    ''' <summary>
    ''' Same delete-then-append save as SaveHostListForReport, but the hosts come from a plain list
    ''' of strings and no host input option is recorded afterwards. For MDB the empty recordset is
    ''' opened on tblHostsListForObjectEnum by its bare name.
    ''' </summary>
    Private Sub SaveHostListEntries(ByRef strSTab As String, ByRef objNodes As List(Of String), ByVal strReportName As String)
        Dim blnReportsSuccess As Boolean
        Dim objCnReports As Object = Nothing
        Dim objEOrsReports As Object = Nothing
        blnReportsSuccess = False
        Dim blnAddNew As Boolean = False
        Dim strHostName As String
        Dim strTempReportName As String
        Dim strTablePrefix As String = String.Empty

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objCnReports = CreateObject("ADODB.Connection")
            If gobjReportInfo.IsSearchReport = False Then
                blnReportsSuccess = mGlob.OpenConnection(objCnReports, MainModule.GObj_DataHandler.DbName("Reports"))
            Else
                blnReportsSuccess = mGlob.OpenConnection(objCnReports, MainModule.GObj_DataHandler.DbName("Power Search"))
            End If
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            If gobjReportInfo.IsSearchReport = False Then
                blnReportsSuccess = mGlob.OpenDBConnectionEx(objCnReports, MainModule.GObj_DataHandler.SingleSQLDbName("Reports"))
                strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("Reports")

            Else
                blnReportsSuccess = mGlob.OpenDBConnectionEx(objCnReports, MainModule.GObj_DataHandler.SingleSQLDbName("Power Search"))
                strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("Power Search")
            End If
        End If

        Dim strParentHost As String
        Dim strEntry As String

        If blnReportsSuccess Then
            strTempReportName = strReportName
            If gobjReportInfo.IsSearchReport = False Then
                objCnReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblHostsListForObjectEnum] where [Report Name] = " & mGlob.Quotes(strTempReportName) & " and [Enum Object Type] = " & mGlob.Quotes(strSTab), , adExecuteNoRecords)
            Else
                objCnReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblHostsListForObjectEnum] where [TaskName] = " & mGlob.Quotes(gobjReportInfo.TempReportName) & " and [Enum Object Type] = " & mGlob.Quotes(strSTab), , adExecuteNoRecords)
            End If

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objEOrsReports = CreateObject("ADODB.Recordset")
                blnAddNew = mGlob.OpenRecordSet(objEOrsReports, "Select * from tblHostsListForObjectEnum where 1=2", objCnReports, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                blnAddNew = mGlob.OpenRecordsetEx(objCnReports, objEOrsReports, "Select * from [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblHostsListForObjectEnum] where 1=2")
            End If

            If blnAddNew Then
                ' One row per list entry; an empty list leaves the tab with no saved hosts,
                ' because the delete above has already run.
                For Each strEntry In objNodes
                    strParentHost = Nothing
                    strHostName = strEntry
                    strParentHost = Mid(strHostName, InStr(strHostName, "\") + 1)
                    objEOrsReports.AddNew()

                    If gobjReportInfo.IsSearchReport Then
                        objEOrsReports("TaskName") = gobjReportInfo.TempReportName
                    End If
                    objEOrsReports("Host Name") = strHostName
                    objEOrsReports("Report Name") = strTempReportName
                    objEOrsReports("Enum Object Type") = strSTab
                    objEOrsReports.Update()
                Next
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(objEOrsReports, True)
                Else
                    mGlob.CloseRecordsetEx(objEOrsReports)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objCnReports)
            Else
                mGlob.CloseDBConnectionEx(objCnReports)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a schedule row into the TempScheduleInfo SQL database for every report node in
    ''' objNodes, giving each the same host input option and source host name, and passes the scan
    ''' profile on to SetReportHostInputOption. It uses only the SQL connection helpers.
    ''' </summary>
    Private Sub ApplyScanProfileToSelectedReportsSQL(ByRef objNodes As Object, ByRef objEOrsHost As AppConstants.HostInputOption2, ByRef strHostName As String, ByRef lngPermScanOption As AppConstants.ScanProfileType2)
        On Error GoTo ErrorHandler
        Dim intNodeCount As Short
        Dim objCnReports As Object = Nothing
        Dim objEOrsReports As Object = Nothing
        Dim strReportName As String
        Dim strTablePrefix As String = String.Empty

        If mGlob.OpenDBConnectionEx(objCnReports, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")) Then

            strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
            Dim strTempRlevel As String


            ' For each report the old tblSchedules rows keyed by STab are removed before the new
            ' one is added, so a successful pass leaves one row per report from this routine.
            For intNodeCount = 0 To objNodes.Nodes.Count - 1
                With objNodes.Nodes(intNodeCount)
                    strReportName = .Name

                    '1. Delete the Existing record for Report Name
                    objCnReports.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblSchedules] where [STab] = " & mGlob.Quotes(strReportName), , adExecuteNoRecords)

                    '3. Save report setting for existing / newly created report
                    DomainTreeBuilder.SetReportHostInputOption(strReportName, Nothing, True, objEOrsHost, strHostName, lngPermScanOption)

                    'new implement records
                    If mGlob.OpenRecordsetEx(objCnReports, objEOrsReports, "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName & strTablePrefix & "tblSchedules] WHERE 1=2") Then
                        objEOrsReports.AddNew()
                        objEOrsReports("Src Name") = strHostName
                        ' RLevel is the text before the first hyphen: for a report named ABC-12,
                        ' InStr returns 4 and Mid takes 3 characters, giving ABC; a name without a
                        ' hyphen is used whole.
                        If strReportName.Contains("-") Then
                            strTempRlevel = Mid(strReportName, 1, InStr(strReportName, "-") - 1)
                        Else
                            strTempRlevel = strReportName
                        End If
                        objEOrsReports("RLevel") = strTempRlevel
                        objEOrsReports("STab") = strReportName
                        objEOrsReports("Host Input Option") = objEOrsHost
                        objEOrsReports.Update()
                        ' Closing here lets the same variable be reopened for the next report
                        ' node.
                        objEOrsReports.Close()

                    End If

                End With
            Next
        End If

' Reached both after the loop and, through Resume, after any error, so the recordset and
' connection are closed on either path.
CleanUp:
        mGlob.CloseDBConnectionEx(objEOrsReports)
        mGlob.CloseDBConnectionEx(objCnReports)
        Exit Sub

ErrorHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "ApplyScanProfileToSelectedReportsSQL")
        Resume CleanUp

    End Sub

    ''' <summary>
    ''' Restores the tree selection of a saved search task: reads every row of
    ''' tblHostsListForObjectEnum whose TaskName equals strReportName from the Power Search database
    ''' and, for each non-empty host name, selects its parent node, flips the matching node's check
    ''' state and replays a click on it.
    ''' </summary>
    Private Sub LoadReportHostsIntoTree(ByRef objNodes As Object, ByRef strReportName As String)
        ' Errors do not stop the method, so the redraw lock and wait cursor set below are still
        ' released at the end; a row whose host cannot be found in the tree just has its failing
        ' statements skipped.
        On Error Resume Next

        Dim blnReportCnSuccess As Boolean = False
        Dim objCnReports As Object = Nothing
        Dim objEOrsMasterList As Object = Nothing
        Dim blnShowReportsRecordsets As Boolean = False
        Dim objHostNode As TreeNode = Nothing

        Dim strQuery As String
        Dim strTablePrefix As String = String.Empty
        Cursor.Current = Cursors.WaitCursor
        ' Redraw is suspended while many nodes change, and released by LockWindowUpdate(0) near
        ' the end.
        LockWindowUpdate(Handle.ToInt32)

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objCnReports = CreateObject("ADODB.Connection")
            blnReportCnSuccess = mGlob.OpenConnection(objCnReports, MainModule.GObj_DataHandler.DbName("Power Search"))
        Else
            blnReportCnSuccess = mGlob.OpenDBConnectionEx(objCnReports, MainModule.GObj_DataHandler.SingleSQLDbName("Power Search"))
            strTablePrefix = MainModule.GObj_DataHandler.GetTableResName("Power Search")
        End If

        If blnReportCnSuccess Then
            strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTablePrefix & "tblHostsListForObjectEnum] where [TaskName] = " & mGlob.Quotes(strReportName)
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objEOrsMasterList = CreateObject("ADODB.Recordset")
                blnShowReportsRecordsets = mGlob.OpenRecordSet(objEOrsMasterList, strQuery, objCnReports, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnShowReportsRecordsets = mGlob.OpenRecordsetEx(objCnReports, objEOrsMasterList, strQuery)
            End If
            If blnShowReportsRecordsets Then
                _ignoreNodeSelection = False
                Dim strHost As String
                If Not objEOrsMasterList.EOF Then
                    Do While Not objEOrsMasterList.EOF
                        strHost = String.Empty
                        strHost = objEOrsMasterList("Host Name").value.ToString()
                        If Not IsDBNull(objEOrsMasterList("Host Name").value) And Not String.IsNullOrEmpty(strHost) Then
                            If objHostNode IsNot Nothing Then
                                objHostNode.ImageKey = "unchecked"
                                objHostNode.SelectedImageKey = "unchecked"
                            Else
                                ' Passes the text between the first character and the first
                                ' backslash: for a host xCORP\PC01, InStr gives 6 and Mid(value,
                                ' 2, 4) yields CORP.
                                SelectNodeByText(Mid(objEOrsMasterList("Host Name").value, 2, InStr(objEOrsMasterList("Host Name").value, "\") - 2), False)
                            End If
                            ' IIf inverts the node's current Checked value, so a host listed twice
                            ' would end up back in its original state.
                            tvwEnterprise.Nodes.Find(Trim(objEOrsMasterList("Host Name").value), True)(0).Checked = IIf(tvwEnterprise.Nodes.Find(Trim(objEOrsMasterList("Host Name").value), True)(0).Checked, False, True)
                            ' The synthetic click with no mouse button runs the same handler as a
                            ' user click, so whatever it does for the toggled node also happens
                            ' here.
                            OnEnterpriseNodeClick(tvwEnterprise, New TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(Trim(objEOrsMasterList("Host Name").value), True)(0), MouseButtons.None, 0, 0, 0))

                        End If
                        objEOrsMasterList.MoveNext()

                    Loop
                End If

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(objEOrsMasterList, True)
                Else
                    mGlob.CloseRecordsetEx(objEOrsMasterList)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objCnReports)
            Else
                mGlob.CloseDBConnectionEx(objCnReports)
            End If
        End If

        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Forwards the handle to DomainTreeBuilder.LockWindowUpdate; LoadReportHostsIntoTree calls it
    ''' with the form handle before changing the tree and with 0 afterwards.
    ''' </summary>
    Private Sub LockWindowUpdate(ByVal hwnd As Integer)
        DomainTreeBuilder.LockWindowUpdate(hwnd)
    End Sub

    Private Sub HandleFormEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    End Sub

    Private Sub HandleKeyDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    End Sub

    Private Sub HandleMouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

    End Sub

    ''' <summary>
    ''' Fills tvwEnterprise with the forest's domains only when
    ''' ADConnectionManager.EnumerateDomainsInForest returns True; any exception is logged and
    ''' otherwise ignored.
    ''' </summary>
    Private Sub AddForestDomains(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Try
            If (ADConnectionManager.EnumerateDomainsInForest()) Then
                ' When domains may be selected they start with the unchecked image and Enter
                ' triggers cmdOK; otherwise they are drawn with the computers image and
                ' AcceptButton is left unchanged.
                If gobjReportInfo.AllowDomainSelection Then
                    DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
                    Me.AcceptButton = cmdOK
                Else
                    DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
                End If
            End If
        Catch Excep As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "tsbmnuAddForest_Click")
        End Try
    End Sub

    Private Sub HandleUnusedEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim message As String = String.Empty

    End Sub

    Private Sub ClearDomainProfileHandler(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs)
        DomainTreeBuilder.ClearDomainProfile(False)
    End Sub

End Class
End Namespace
