' Supplies the helpers of a multi-step report-scheduling wizard: it parses schedule dates,
' switches the schedule controls on or off, reloads saved shared-folder settings, and fills the
' report category combo and report tree. LoadReportCategories fills the category combo, whose item
' data GetSelectedCategory reads back. LoadReportTree then builds category and report nodes from a
' reports object; for category 2 it also selects the first node and replays its click handler.
' LoadSharedFolders reads a report's folder rows from the TempScheduleInfo store, choosing MDB or
' SQL routines by BackEndDatabase. It keeps ListView items, keyed by the lower-cased path, in step
' with the folders Collection. The two label routines map the wizard step and the
' account-selection or folders mode to caption and hint text; in folders mode each page comes one
' step earlier.
Imports SELLETOCommon
Imports SELLETOCommon.ADConnectionManager
Imports SELLETOCommon.mGlob
Imports Microsoft.VisualBasic.Compatibility

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

#Region "Declarations"
#End Region

    ''' <summary>
    ''' Description text for step 2 when account selection is required.
    ''' </summary>
    Const ServerSelectionHint As String = "Select a server or a Scan Profile (Computers) or a Scan Profile (Users/Groups) to retrieve available users and groups from."

    'Permission Assignment Task Settings

    Const SharePathHint As String = "Enter the full path of a Share or Shared Folder. Click Add From to load the list of shares, Import to import a list of UNC folder paths from a text file. Select a folder in the list below and Click Edit Folder Options to modify the default properties for scanning each folder."

    ''' <summary>
    ''' Shown as the step 1 description whenever gTaskSettings.Mode is not "Create".
    ''' </summary>
    Const PermissionsEditWarning As String = "You cannot change the scheduled report for 'Permissions Reports' category during edit operation." & vbCrLf & "Click Next to proceed."

    ''' <summary>
    ''' Appended after a space to the step 1 description in Create mode.
    ''' </summary>
    Const SingleReportWarning As String = "Only one report can be selected in this category."

    ''' <summary>
    ''' Parses a month/day/year string separated by "/" or, failing that, by "-", and returns
    ''' day-MonthName-year. For example, "3/7/2024" gives month 3, day 7 and year 2024, and so
    ''' "7-March-2024". On Error Resume Next skips any failed step, so parts that cannot be read
    ''' stay 0.
    ''' </summary>
    Private Function FormatScheduleDate(ByVal dateText As String) As String
        On Error Resume Next
        Err.Clear()

        Dim dayPart As Short, monthPart As Short, yearPart As Short

        ' The month is the text before the first "/". With no "/", InStr gives 0, the Mid length
        ' becomes -1 and Mid raises, which sends control to the "-" branch.
        monthPart = CShort(Mid(dateText, 1, InStr(dateText, "/") - 1))

        If Err.Number = 0 Then
            ' Drops the month and its separator. The day is the text up to the next separator, and
            ' whatever remains is read as the year.
            dateText = Mid(dateText, InStr(dateText, "/") + 1)
            dayPart = CShort(Mid(dateText, 1, InStr(dateText, "/") - 1))

            dateText = Mid(dateText, InStr(dateText, "/") + 1)
            yearPart = CShort(dateText)
        Else
            ' The error from the "/" attempt must be cleared so the check after the "-" attempt
            ' reflects only that attempt.
            Err.Clear()
            monthPart = CShort(Mid(dateText, 1, InStr(dateText, "-") - 1))

            If Err.Number = 0 Then
                dateText = Mid(dateText, InStr(dateText, "-") + 1)
                dayPart = CShort(Mid(dateText, 1, InStr(dateText, "-") - 1))

                dateText = Mid(dateText, InStr(dateText, "-") + 1)
                yearPart = CShort(dateText)
            End If
        End If

        ' MonthName turns the numeric month into its full name. If both parses failed, the month
        ' is still 0.
        FormatScheduleDate = dayPart & "-" & MonthName(monthPart) & "-" & yearPart
    End Function

    ''' <summary>
    ''' Enables or disables the common schedule controls. It then changes only the controls of the
    ''' schedule type now shown in cboScheduleTask; controls of the other types keep their current
    ''' state.
    ''' </summary>
    Private Sub SetControlsEnabled(Optional ByVal enable As Boolean = True)
        Me.TxtTaskName.Enabled = enable
        ' Gives the text box the Window color when enabled and the Control color when disabled, so
        ' a disabled field looks greyed.
        Me.TxtTaskName.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(IIf(Me.TxtTaskName.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control))))
        Me.cboScheduleTask.Enabled = enable
        Me.cboScheduleTask.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(IIf(Me.cboScheduleTask.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control))))
        Me.cmdAdvanced.Enabled = enable
        Me.dtpStartTime.Enabled = enable
        Me.FrmScheduleInfo0.Enabled = enable
        Me.FrmScheduleInfo1.Enabled = enable
        Me.FrmScheduleInfo2.Enabled = enable
        Me.FrmScheduleInfo3.Enabled = enable
        Me.FrmScheduleInfo4.Enabled = enable
        Select Case Me.cboScheduleTask.Text
            Case "Daily"
                Me.UDDay.Enabled = enable
            Case "Weekly"
                Me.WeekIntervalUpDown.Enabled = enable
                Me.chkday0.Enabled = enable
                Me.chkday1.Enabled = enable
                Me.chkday2.Enabled = enable
                Me.chkday3.Enabled = enable
                Me.chkday4.Enabled = enable
                Me.chkday5.Enabled = enable
                Me.chkday6.Enabled = enable
            Case "When idle"
                Me.UDMin.Enabled = enable
            Case "Monthly"
                Me.OptDay.Enabled = enable
                Me.OptThe.Enabled = enable
                Me.UDMonthDay.Enabled = enable
                Me.WeekOrdinalCombo.Enabled = enable
                ' The Monthly combos copy the schedule combo's back color, which was just set from
                ' its own enabled state, so their color follows the same flag.
                Me.WeekOrdinalCombo.BackColor = Me.cboScheduleTask.BackColor
                Me.cboday.Enabled = enable
                Me.cboday.BackColor = Me.cboScheduleTask.BackColor
                Me.cmdMonths.Enabled = enable
            Case "Once"
                Me.DtpOnce.Enabled = enable
        End Select
    End Sub

    ''' <summary>
    ''' Reloads the saved folders for reportId into folderList and the folders Collection. An
    ''' existing entry only has its options refreshed; a new path gets a list item and a
    ''' SharedFolderInfo, and every loaded row ends up checked.
    ''' </summary>
    Private Sub LoadSharedFolders(ByRef folderList As ListView, ByRef reportId As String, ByRef folders As Collection)
        ' Errors in any statement are skipped. Err is checked only around the Collection lookup,
        ' where an error means the key is absent.
        On Error Resume Next
        'this procedure loads the Collection folders (using tempschedule database) with
        'details specific to Permission Assignment Task

        Dim folderLevel As Short, connected As Boolean, isEof As Boolean, includeSubFolders As Boolean

        Dim connection As Object, recordset As Object, item As ListViewItem
        Dim folderPath As String, sql As String, folderInfo As SharedFolderInfo
        Dim tablePrefix As String = String.Empty, recordsetOpened As Boolean
        Dim listHandle As IntPtr

        connection = Nothing
        recordset = Nothing
        connected = False
        recordsetOpened = False
        Cursor.Current = Cursors.WaitCursor

        ' LockWindowUpdate on the list's handle stops redraws while rows are added. The lock is
        ' released by the call with 0 at the end, which runs even when no connection opened.
        listHandle = folderList.Handle
        DomainTreeBuilder.LockWindowUpdate(listHandle.ToInt32)
        ' MDB uses a late-bound ADODB connection. SQL uses the Ex helpers plus a table prefix from
        ' GetTableResName. For any other backend, connected stays False and nothing is loaded.
        If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            connection = CreateObject("ADODB.Connection")
            connected = OpenConnection(connection, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            connected = mGlob.OpenDBConnectionEx(connection, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            tablePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        ' The table name is GetSQLTablesName plus the prefix, which stays empty for MDB. The
        ' report id is wrapped by mGlob.Quotes before it is placed in the query.
        sql = "Select * from [" & GetSQLTablesName() & tablePrefix & "tblSharedFoldersList] where [ReportID] = " & mGlob.Quotes(reportId)
        If connected Then
            If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                recordset = CreateObject("ADODB.Recordset")
                recordsetOpened = OpenRecordSet(recordset, sql, connection)
            ElseIf BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                recordsetOpened = OpenRecordsetEx(connection, recordset, sql)
            End If
            If recordsetOpened Then
                isEof = recordset.EOF

                Do While Not recordset.EOF
                    folderPath = CStr(recordset("Folder Path").Value)
                    Err.Clear()

                    ' Err is cleared just before, so a non-zero Err.Number here means that no
                    ' folder with this path is in the Collection yet.
                    folderInfo = folders(LCase(folderPath))
                    If Err.Number = 0 Then
                        folderInfo.IncludeSubFolders = CBool(recordset("Include subFolders").Value)
                        folderInfo.SubFolderLevel = CShort(recordset("Folder Level").Value)
                        ' Existing folder: the record's flag and level are copied into the stored
                        ' info, and ApplyFolderOptions updates the matching list item.
                        Call ApplyFolderOptions(folderList.Items(LCase(folderPath)), folderPath, recordset("Include subfolders").Value, recordset("Folder Level").Value, folders)
                    Else
                        folderInfo = New SharedFolderInfo

                        ' New folder: the item key is the lower-cased path, its text the path as
                        ' stored, and its Tag the row's domain name.
                        item = folderList.Items.Add(LCase(folderPath), folderPath, "")
                        item.Tag = recordset("DomainName").Value.ToString

                        includeSubFolders = CBool(recordset("Include subFolders").Value)
                        folderInfo.IncludeSubFolders = includeSubFolders
                        folderLevel = CShort(recordset("Folder Level").Value)
                        folderInfo.SharedFolderName = CStr(recordset("Folder Path").Value)

                        'Update the Listview's subitems
                        If item.SubItems.Count > 1 Then
                            ' Subitem 1 holds the include-subfolders flag as text, "True" or
                            ' "False".
                            item.SubItems(1).Text = CStr(includeSubFolders)
                        Else
                            item.SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, CStr(includeSubFolders)))
                        End If

                        ' Subitem 2 shows the level when it is above 0, "All" for 0 and "Not
                        ' Applicable" when subfolders are excluded. A negative level with
                        ' subfolders included sets neither subitem 2 nor SubFolderLevel.
                        If includeSubFolders Then
                            If folderLevel > 0 Then
                                If item.SubItems.Count > 2 Then
                                    item.SubItems(2).Text = CStr(folderLevel)
                                Else
                                    item.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, CStr(folderLevel)))
                                End If
                                folderInfo.SubFolderLevel = folderLevel
                            ElseIf folderLevel = 0 Then
                                If item.SubItems.Count > 2 Then
                                    item.SubItems(2).Text = "All"
                                Else
                                    item.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, "All"))
                                End If
                                folderInfo.SubFolderLevel = 0
                            End If
                        Else
                            If item.SubItems.Count > 2 Then
                                item.SubItems(2).Text = "Not Applicable"
                            Else
                                item.SubItems.Insert(2, New ListViewItem.ListViewSubItem(Nothing, "Not Applicable"))
                            End If
                        End If
                        ' The Collection key is the path as stored. VB Collection keys compare
                        ' without regard to case, so the later lookups by lower-cased path still
                        ' find it.
                        folders.Add(folderInfo, folderInfo.SharedFolderName, Nothing)
                    End If

                    Err.Clear()
                    ' Every row, new or existing, is left checked. The Err.Clear keeps a missing
                    ' item's error from lingering.
                    folderList.Items(LCase(folderPath)).Checked = True
                    recordset.MoveNext()
                Loop
                ' The recordset and connection are closed with the helpers that match the backend
                ' that opened them.
                If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseRecordset(recordset)
                Else
                    mGlob.CloseRecordsetEx(recordset)
                End If
            End If

            If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(connection)
            Else
                mGlob.CloseDBConnectionEx(connection)
            End If
        End If

        DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Rebuilds the category combo: a placeholder at index 0, then one item per category. The
    ''' default selectedIndex of 0 selects the placeholder, and the Count check always passes
    ''' because the placeholder is added first.
    ''' </summary>
    Private Sub LoadReportCategories(Optional ByVal selectedIndex As Short = 0)
        Dim categoryId As Short, index As Short
        Dim reportManager As Object
        Dim categoryName As String, categories() As String

        reportManager = New WelraTor.Reports
        reportManager.GObj_DataHandler = GObj_DataHandler
        Me.cboReportCategory.Items.Clear()
        Me.cboReportCategory.Items.Add("-- Select a report category --")

        categories = reportManager.GetDisplayNameOfReportCategories.clone()
        For index = 0 To UBound(categories)
            ' Each entry is "name;id", for example "Audit;5", which gives the name "Audit" and id
            ' 5.
            categoryName = Mid(categories(index), 1, InStr(categories(index), ";") - 1)
            categoryId = CShort(Mid(categories(index), InStr(categories(index), ";") + 1))
            ' VB6.ListBoxItem stores the id as item data, which GetSelectedCategory reads back
            ' through GetItemData.
            Me.cboReportCategory.Items.Add(New VB6.ListBoxItem(categoryName, categoryId))
        Next
        If Me.cboReportCategory.Items.Count > 0 Then
            Me.cboReportCategory.SelectedIndex = selectedIndex
        End If

        reportManager = Nothing
        categories = Nothing
    End Sub

    ''' <summary>
    ''' Clears and refills tvwReports. When showCategoryNodes is True, each category becomes a root
    ''' with its reports beneath it; otherwise the reports are roots. Tree line settings are changed
    ''' only in the True case.
    ''' </summary>
    Private Sub LoadReportTree(ByRef categoryId As Short, Optional ByVal showCategoryNodes As Boolean = True, Optional ByVal imageKey As String = "unchecked")
        Dim categoryIndex As Short, titleIndex As Short
        Dim reportManager As Object
        Dim categoryNode As TreeNode = Nothing, reportNode As TreeNode = Nothing, categoryNames() As String = Nothing
        Dim reportKey As String, reportTitle As String, reportTitles() As String = Nothing

        Me.tvwReports.Nodes.Clear()

        If showCategoryNodes Then
            Me.tvwReports.ShowRootLines = True
            Me.tvwReports.ShowLines = True
            Me.tvwReports.ShowPlusMinus = True
            Me.tvwReports.Indent = 20
        End If

        reportManager = New WelraTor.Reports
        reportManager.GObj_DataHandler = GObj_DataHandler


        ' Category 2 takes its category list from the reports object and may hold several names.
        ' Other ids use a single name: _lastErrorMessage when it is not empty, otherwise
        ' GetSelectedReportCategory.
        If categoryId = 2 Then
            categoryNames = reportManager.GetReportCategoryNamesForID(categoryId)
        Else
            If Not mGlob.ISEmpty(Me._lastErrorMessage) Then
                ReDim categoryNames(0)
                categoryNames(0) = Me._lastErrorMessage
            Else
                ReDim categoryNames(0)
                categoryNames(0) = Me.GetSelectedReportCategory
            End If
        End If

        For categoryIndex = 0 To UBound(categoryNames)
            If showCategoryNodes Then
                categoryNode = Me.tvwReports.Nodes.Add(categoryNames(categoryIndex), categoryNames(categoryIndex), imageKey, imageKey)
            End If

            ' GStr_Tab is set for each category before GetReportTitles, which is called without a
            ' category argument. Keep these lines in this order.
            GObj_DataHandler.GStr_Tab = "Reports-" & categoryNames(categoryIndex)
            ' SelectedBuiltinReportName is always the first category name, whatever the loop
            ' index.
            SelectedBuiltinReportName = categoryNames(0)
            reportTitles = reportManager.GetReportTitles.clone()
            For titleIndex = 0 To UBound(reportTitles)
                ' Each title entry is "title;key", for example "Folder Access;R12", which gives
                ' the node text "Folder Access" and the node key "R12".
                reportTitle = Mid(reportTitles(titleIndex), 1, InStr(reportTitles(titleIndex), ";") - 1)
                reportKey = Mid(reportTitles(titleIndex), InStr(reportTitles(titleIndex), ";") + 1)

                If showCategoryNodes Then
                    If imageKey <> "unchecked" Then
                        reportNode = categoryNode.Nodes.Add(reportKey, reportTitle, imageKey, imageKey)
                    Else
                        reportNode = categoryNode.Nodes.Add(reportKey, reportTitle, imageKey, imageKey)
                    End If
                Else
                    reportNode = Me.tvwReports.Nodes.Add(reportKey, reportTitle, imageKey, imageKey)
                End If
                ' The node Tag holds the report description, looked up by the same key.
                reportNode.Tag = reportManager.GetReportDescription(reportKey)
            Next
            ' categoryNode stays Nothing when category nodes are off, so nothing is expanded then.
            If categoryNode IsNot Nothing Then
                categoryNode.Expand()
            End If
        Next

        If Me.tvwReports.Nodes.Count > 0 Then
            Me.tvwReports.Nodes.Item(0).EnsureVisible()
            Me.tvwReports.Refresh()
            ' For category 2 the first root is selected and the click handler is called directly
            ' with MouseButtons.None. This runs the selection's handling without a user click.
            If categoryId = 2 Then
                Me.tvwReports.SelectedNode = Me.tvwReports.Nodes(0)
                Call OnReportTreeNodeMouseClick(Me.tvwReports, New TreeNodeMouseClickEventArgs(Me.tvwReports.SelectedNode, Windows.Forms.MouseButtons.None, 0, 0, 0))
            End If
        End If
        reportManager = Nothing
        reportTitles = Nothing
        categoryNames = Nothing
    End Sub

    ''' <summary>
    ''' Returns the item data of the selected combo item. When nothing is selected, selected is
    ''' never assigned and the function returns the default value of ReportCategory.
    ''' </summary>
    Private Function GetSelectedCategory() As ReportCategory
        Dim result As ReportCategory, selected As ReportCategory
        If Me.cboReportCategory.Items.Count > 0 Then
            If Me.cboReportCategory.SelectedIndex >= 0 Then
                selected = Compatibility.VB6.GetItemData(Me.cboReportCategory, Me.cboReportCategory.SelectedIndex)
            End If
        End If
        result = selected
        Return result
    End Function

    ''' <summary>
    ''' Sets the step caption. With account selection the pages run User/Group, Shared Folder,
    ''' Delivery, Schedule and Summary over steps 2 to 6, and step 7 also shows Summary. In folders
    ''' mode each page comes one step earlier. If neither flag is set, the caption for steps 2 and
    ''' up is left as it was.
    ''' </summary>
    Private Sub UpdateActionLabel2()
        'Display the Current Action
        If _currentStep = 0 Then
            ' Step 0 clears both labels and shows ReportTypeHint in lblInfo.
            Me.lblAction.Text = Nothing
            Me.lblDescription.Text = Nothing
            Me.lblInfo.Text = ReportTypeHint
        ElseIf _currentStep = 1 Then
            Me.lblAction.Text = ReportSelectionSuffix
        ElseIf _currentStep = 2 Then

            If AccountSelectionRequired Then
                Me.lblAction.Text = ": User/Group Selection"
            ElseIf _foldersMode Then
                Me.lblAction.Text = ": Shared Folder Selection"
            End If
        ElseIf _currentStep = 3 Then
            If AccountSelectionRequired Then
                Me.lblAction.Text = ": Shared Folder Selection"
            ElseIf _foldersMode Then
                Me.lblAction.Text = ": Delivery Options"
            End If
        ElseIf _currentStep = 4 Then
            If AccountSelectionRequired Then
                Me.lblAction.Text = ": Delivery Options"
            ElseIf _foldersMode Then
                Me.lblAction.Text = ": Schedule Settings"
            End If
        ElseIf _currentStep = 5 Then
            If AccountSelectionRequired Then
                Me.lblAction.Text = ": Schedule Settings"
            ElseIf _foldersMode Then
                Me.lblAction.Text = ": Summary"
            End If
        ElseIf _currentStep = 6 Then
            If AccountSelectionRequired Then
                Me.lblAction.Text = ": Summary"
            End If
        ElseIf _currentStep = 7 Then
            If AccountSelectionRequired Then
                Me.lblAction.Text = ": Summary"
            End If
        End If
        ' Places the caption 10 pixels to the right of lblInfo so it reads on as part of that
        ' label's text.
        Me.lblAction.Left = Me.lblInfo.Left + Me.lblInfo.Width + 10
    End Sub

    ''' <summary>
    ''' Uses the same step mapping as UpdateActionLabel2 to set the description text. Step 0 is not
    ''' handled here, because UpdateActionLabel2 clears the description at that step.
    ''' </summary>
    Private Sub UpdateDescriptionLabel()
        'Display the Current Action Description

        If _currentStep = 1 Then
            ' Only Create mode invites a choice; any other mode shows the edit warning instead.
            If gTaskSettings.Mode = "Create" Then
                Me.lblDescription.Text = "Select the desired report to proceed." & Space(1) & SingleReportWarning
            Else
                Me.lblDescription.Text = PermissionsEditWarning
            End If
        ElseIf _currentStep = 2 Then
            If AccountSelectionRequired Then
                Me.lblDescription.Text = ServerSelectionHint
            ElseIf _foldersMode Then
                Me.lblDescription.Text = SharePathHint
            End If
        ElseIf _currentStep = 3 Then
            If AccountSelectionRequired Then
                Me.lblDescription.Text = SharePathHint
            ElseIf _foldersMode Then
                ' The same delivery text appears at step 4 when account selection is required.
                Me.lblDescription.Text = " Select the report delivery options. You can Export and E-mail the reports using the options below. In case of export option, for each task, a sub-folder with the task name will be created under the specified export path. All selected reports will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" under the task name folder."
            End If
        ElseIf _currentStep = 4 Then
            If AccountSelectionRequired Then
                Me.lblDescription.Text = " Select the report delivery options. You can Export and E-mail the reports using the options below. In case of export option, for each task, a sub-folder with the task name will be created under the specified export path. All selected reports will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" under the task name folder."
            ElseIf _foldersMode Then
                ' The schedule page comes at step 4 in folders mode and at step 5 with account
                ' selection.
                Me.lblDescription.Text = "Enter a unique task name and specify its schedule settings. "
            End If
        ElseIf _currentStep = 5 Then
            If AccountSelectionRequired Then
                Me.lblDescription.Text = "Enter a unique task name and specify its schedule settings. "
            ElseIf _foldersMode Then
                ' The summary page text, FinishHint, appears at step 5 in folders mode and at
                ' steps 6 and 7 with account selection.
                Me.lblDescription.Text = FinishHint
            End If
        ElseIf _currentStep = 6 Then
            If AccountSelectionRequired Then
                Me.lblDescription.Text = FinishHint
            End If
        ElseIf _currentStep = 7 Then
            If AccountSelectionRequired Then
                Me.lblDescription.Text = FinishHint
            End If
        End If
    End Sub

End Class
End Namespace
