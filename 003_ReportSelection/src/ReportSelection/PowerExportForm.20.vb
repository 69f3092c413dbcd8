#Region " Imports "
Imports ARKWECommon
Imports Pelvera.DirectoryServices
Imports VB = Microsoft.VisualBasic
#End Region

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

#Region " Variables "

    Private _importFilePath As String

#End Region


#Region " Populate the treeview with Domains "

    Private Sub RefreshDomainTree(ByRef blnIsDomainReport As Boolean)
        ' Populate the treeview with Domains

        ' Arguments ---
        ' blnIsDomainReport :
        '       True -> The selected report is a Domain report.
        '       False -> The selected report is not a Domain report.

        ' Local Variables ---
        Dim objSearchRoot As TreeNode = Nothing

#Region " Clear the treeview. "

        ' The tree is rebuilt from scratch on every call, so earlier nodes and the earlier
        ' selection are lost.
        Me.tvwDomainReports.Nodes.Clear()

#End Region

        ' Get the tree node - 'Domains' to start the search from
        If blnIsDomainReport Then
            ' For a domain report, the walk starts at the first child of "Domains", and each
            ' sibling's first child is added.
            objSearchRoot = Me.tvwReports.Nodes("Domains").FirstNode
        Else
            If _lastErrorMessage = "Domains" Then
                objSearchRoot = Me.tvwReports.Nodes("Domains")
            End If
        End If

#Region " Pass the root node - 'Domains' "

        If blnIsDomainReport Then

            Do While Not objSearchRoot Is Nothing

                Call AddCheckedReportNodes(Me.tvwDomainReports, objSearchRoot.FirstNode, blnIsDomainReport)
                objSearchRoot = objSearchRoot.NextNode

            Loop
        Else

            ' For other reports, the walk starts at the "Domains" node itself and stops at the
            ' first sibling not named "Domains".
            Do While Not objSearchRoot Is Nothing AndAlso objSearchRoot.Name = "Domains"
                ' Get the 'Domain' node
                Call AddCheckedReportNodes(Me.tvwDomainReports, objSearchRoot.FirstNode, blnIsDomainReport)

                ' Get the next sibling
                objSearchRoot = objSearchRoot.NextNode

                If objSearchRoot Is Nothing Then
                    Exit Do
                End If
            Loop

        End If

#End Region

        Call EnableTreeviewTooltips(Me.tvwDomainReports)

        ' The first node is selected and the click handler is called directly, so report data
        ' shows without a user click. MouseButtons.None and zero clicks mark it as not coming from
        ' the mouse.
        If Me.tvwDomainReports.Nodes.Count > 0 Then
            ' Set the first node as active
            Me.tvwDomainReports.SelectedNode = Me.tvwDomainReports.Nodes(0)
            ' Call the Treeview's click event to fill the report data
            Call OnDomainNodeMouseClick(Me.tvwDomainReports, New TreeNodeMouseClickEventArgs(Me.tvwDomainReports.SelectedNode, MouseButtons.None, 0, 0, 0))
        End If

    End Sub

#End Region

    Private Sub OnImportFromFileClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdImportFolderUNCPathFromFile.Click
        ' Invokes the dialog box for importing the folder UNC path list from the specified file.

        ' Arguments ---
        ' eventSender :
        '           Identifies which particular control that raised the click event.
        ' eventArgs :
        '           Contains the event data.

        On Error GoTo ErrorHandler

        ' The import runs only once a file path has been set. The dialog object is created before
        ' ShowDialog, so Prepare and the import can report through mobjProcessingDialog.
        If Not IsNothing(_importFilePath) Then

            ' Invoke the progress dialog and display the message.
            mobjProcessingDialog = New ProgressDialogController()
            mobjProcessingDialog.DialogCaption = "Importing..."
            mobjProcessingDialog.DataCollectorObject = Me
            mobjProcessingDialog.ProgressDialog = ProgressDialog
            mobjProcessingDialog.ShowDialog()

        End If

        Exit Sub

ErrorHandler:

        WriteToLog(Err.Number, Err.Description, "frmPowerExport", "cmdImportFolderUNCPathFromFile_Click")

    End Sub

    Public Sub Prepare()
        ' Start processing the contents of the file specified.

        ' Local Variables ---
        Dim blnSuccess As Boolean

        ' The cancel button is hidden because the import loop never checks for cancellation. With
        ' no dialog, blnSuccess stays False and the failure message is shown.
        If Not mobjProcessingDialog Is Nothing Then
            mobjProcessingDialog.ShowCancelButton(False)
            mobjProcessingDialog.SetReportDescription("Processing """ & _importFilePath & """. Please wait...")
            blnSuccess = ImportUNCFolderPathListFromFile(_importFilePath)
        End If

        ' Close the already open dialog
        mobjProcessingDialog.CloseDialog()

        ' The folder controls are refreshed before the message box, so they already reflect what
        ' was imported.
        Call UpdateFolderControlsState()

        If blnSuccess Then
            MsgBox("Imported successfully.", MsgBoxStyle.Information, "ARKWE")
        Else
            MsgBox("Unable to import list of UNC paths to folders. The file is either invalid or does not contain valid entries.", MsgBoxStyle.Exclamation, "ARKWE")
        End If

    End Sub

    Public Function ImportUNCFolderPathListFromFile(ByVal strFilePathName As String) As Boolean
        ' Imports the folder UNC path list from the specified file.

        ' Arguments ---
        ' strFilePathName :
        '       Fully qualified path name from which the folder list item is to be retrieved.

        ' Return value ---
        ' True  :
        '           If successfully imported folder UNC paths from the file.
        ' False :
        '           If there are errors during import.

        ' Local Variables ---
        Dim shFile As Short ' the file handle
        Dim strFolderPath As String = ""    ' folder UNC path

        On Error GoTo ErrorHandler

        ' An empty path returns False without opening a file. The result becomes True as soon as
        ' one line is a valid UNC path, even if other lines are rejected.
        If Not ISEmpty(strFilePathName) Then

            ' Set the cursor to hourglass
            Cursor.Current = Cursors.WaitCursor

            ' Obtain an available file handle to work with.
            shFile = FreeFile()
            ' Open the file for input operations.
            FileOpen(shFile, strFilePathName, OpenMode.Input)

            ' Read the file till the end of file.
            Do While Not EOF(shFile)

                ' Read the items line by line.
                Input(shFile, strFolderPath)
                ' Trim runs first so that a backslash followed by spaces is still seen as
                ' trailing.
                strFolderPath = Trim(strFolderPath)

                ' Only one trailing backslash is removed, so "\\srv\share\" becomes "\\srv\share"
                ' before validation and lookup.
                If VB.Right(strFolderPath, 1) = "\" Then
                    strFolderPath = VB.Mid(strFolderPath, 1, Len(strFolderPath) - 1)
                End If

                ' Validate the UNC path
                If IsValidUNCPath(strFolderPath) Then

                    ' Progress is shown only for valid paths. The dialog may be Nothing when this
                    ' function is called without the import dialog.
                    If Not mobjProcessingDialog Is Nothing Then mobjProcessingDialog.SetReportItemDescription(strFolderPath)

                    Dim strComputerName As String = String.Empty
                    Dim strDomainFQDN As String = String.Empty
                    Dim strNETBIOSDomainName As String = String.Empty
                    Dim objGCClient As Object = Nothing

                    Call GetComputerNameFromUncPath(strFolderPath, strComputerName)
                    Call GetComputerDomainName(strComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, strDomainFQDN, strNETBIOSDomainName, objGCClient)

                    ' The domain is recorded only when both the FQDN and the NetBIOS name were
                    ' resolved. Otherwise the folder is still added, with an empty domain.
                    If Not ISEmpty(strDomainFQDN) And Not ISEmpty(strNETBIOSDomainName) Then
                        'ADD_LIST_ITEM - Identify domain folder
                        Call AddSharedFolderItem(Me.lvwFolders, strFolderPath, _collectedFolders, strDomainFQDN)
                    Else
                        'ADD_LIST_ITEM - Identify domain folder
                        'Domain name is empty, hence an empty value is passed
                        Call AddSharedFolderItem(Me.lvwFolders, strFolderPath, _collectedFolders, "")

                    End If

                    ' Check the list item just added.
                    Me.lvwFolders.Items.Item(LCase(strFolderPath)).Checked = True

                    ' Set the flag that successfully imported UNC paths from file.
                    ImportUNCFolderPathListFromFile = True

                End If

            Loop

        End If

CleanUp:

        ' FreeFile returns a handle of 1 or more, so a handle of 0 means no file was opened, as
        ' when the path is empty.
        If Not shFile = Nothing Then
            ' Close the file opened.
            FileClose(shFile)
        End If

        ' Reset the cursor to default
        Cursor.Current = Cursors.Default

        Exit Function

' On error the result is False even if earlier lines were already imported, and those items stay
' in lvwFolders. Resume CleanUp still closes the file and resets the cursor.
ErrorHandler:

        WriteToLog(Err.Number, Err.Description, "frmPowerExport", "ImportUNCFolderPathListFromFile")
        ImportUNCFolderPathListFromFile = False

        ' Now that the error is logged, close the file and reset the cursor
        Resume CleanUp

    End Function

    Private Sub UncheckAllDays()
        ' Clears the 7 weekday check buttons by setting their check state to unchecked.

        ' Arguments ---
        ' The function does not take any arguments.

        chkday0.CheckState = System.Windows.Forms.CheckState.Unchecked
        chkday1.CheckState = System.Windows.Forms.CheckState.Unchecked
        chkday2.CheckState = System.Windows.Forms.CheckState.Unchecked
        chkday3.CheckState = System.Windows.Forms.CheckState.Unchecked
        chkday4.CheckState = System.Windows.Forms.CheckState.Unchecked
        chkday5.CheckState = System.Windows.Forms.CheckState.Unchecked
        chkday6.CheckState = System.Windows.Forms.CheckState.Unchecked

    End Sub

    Private Sub OnSummaryCellClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdSummary.CellContentClick
        ' Validates the click on a hyperlinked cell, and displays the schedule settings form.

        ' Arguments ---
        ' eventSender : 
        '           Identifies which particular control that raised the click event.
        ' eventArgs : 
        '           Contains the event data.

        ' Local Variables ---
        Dim strReportTabCaption As String

        ' The hand cursor doubles as the flag that the clicked cell is a link. UpdateSummaryCursor
        ' sets it, and clicks on any other cell do nothing, so both methods must agree on which
        ' cells are links.
        If Me.grdSummary.Cursor = Cursors.Hand Then

            ' Get the tab name based on the report type
            If Not Me.IsDeliveryOnly Then
                ' For built-in reports the tab name is "Report" plus the row Tag, so a Tag of 16
                ' gives "Report16". Delivery-only rows map their display name to the internal tab
                ' name instead.
                strReportTabCaption = "Report" & Me.grdSummary.CurrentRow.Tag
            Else
                strReportTabCaption = Me.grdSummary.CurrentRow.Cells(0).Value
                strReportTabCaption = GetInternalTabNameFromDisplayTabName(strReportTabCaption)
            End If

            ' Set the reportID here
            ReportHostsForm.gstrReportID = strReportTabCaption

            ' Set the variable so that the nextform can be shown
            ReportHostsForm.gblnIsForSchdule = True

            ' Set report type
            ReportHostsForm.gTaskType = CInt(IIf(Me.IsDeliveryOnly, TaskType.TaskTypeStandard, TaskType.TaskTypeBuiltin))
            ' Set report caption for all reports including custom reports (if report is opened from tab selection, caption is set in tab selection event)            
            ReportHostsForm.gstrReportTitle = Me.grdSummary.CurrentRow.Cells(0).Value
            ReportHostsForm.gstrTaskName = Trim(TxtTaskName.Text)

            ' Without accounts, the host selection made earlier is used.
            If Not RequiresAccounts Then
                ' for new schedule refer host selection selected earlier
                ReportHostsForm.gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionDefaultHostSelection

            Else
                If AccountSelectionRequired Then
                    ' Column 1 opens user selection and column 2 opens share selection. Any other
                    ' column leaves gCurrentAction as it was.
                    If eventArgs.ColumnIndex = 1 Then ' user selection clicked
                        ReportHostsForm.gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExportActionUserAndGroupSelection
                    ElseIf eventArgs.ColumnIndex = 2 Then ' Share Selection is clicked from share option
                        ReportHostsForm.gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExoprtActionSharedFolderSelection
                    End If

                ElseIf _foldersMode Then
                    ReportHostsForm.gCurrentAction = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExoprtActionSharedFolderSelection
                End If
            End If

            ReportHostsForm.ShowDialog()
            ReportHostsForm = Nothing

        End If

    End Sub

    Private Sub UpdateSummaryCursor(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdSummary.CellMouseMove
        'write the mouse move event for grid
        'This is to change the mouse cursor when the mouse is moved over
        'a hyperlinked cell of the grid

        ' Arguments ---
        ' eventSender :
        '           Which control has raised the event.
        ' eventArgs :
        '           Event parameters, such as mouse button pressed or keys.

        On Error Resume Next

        ' Local Variables ---
        Dim grfCurrentGraphic As Graphics = Me.grdSummary.CreateGraphics()
        Dim myGrid As DataGridView = Me.grdSummary

        ' Column 1 is always a link. Column 2 is a link only when both RequiresAccounts and
        ' AccountSelectionRequired are set. RowIndex -1 is the header row, which never gets the
        ' hand.
        If (eventArgs.ColumnIndex = 1 And eventArgs.RowIndex <> -1) Then
            'Mouse over host column
            myGrid.Cursor = Cursors.Hand
        ElseIf (eventArgs.ColumnIndex = 2 And eventArgs.RowIndex <> -1) Then
            'Mouse over task column
            myGrid.Cursor = Cursors.Default
            If RequiresAccounts Then
                If AccountSelectionRequired Then
                    myGrid.Cursor = Cursors.Hand
                End If
            End If
        Else
            myGrid.Cursor = Cursors.Default
        End If

        myGrid = Nothing
        grfCurrentGraphic.Dispose()

    End Sub

    Private Function GetSelectedReportCategory() As String

        ' Local Variables ---
        Dim objConnectionObject As Object = Nothing
        Dim objMainRecordset As Object = Nothing
        Dim blnConnectionOpened As Boolean
        Dim blnRecordSetOpened As Boolean
        Dim strReportName As String = String.Empty
        Dim strDatabaseTableName As String = String.Empty

        On Error Resume Next

        'Create the connection object and open the schedules database
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objConnectionObject = CreateObject("ADODB.Connection")
            blnConnectionOpened = OpenConnection(objConnectionObject, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            blnConnectionOpened = OpenDBConnectionEx(objConnectionObject, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            ' Only SQL Server uses a table resource name, which is put together with the prefix
            ' from GetSQLTablesName when the query is built.
            strDatabaseTableName = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnConnectionOpened Then

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                'Open the schedule recordset
                objMainRecordset = CreateObject("ADODB.Recordset")
                blnRecordSetOpened = _
                    OpenRecordSet(objMainRecordset, _
                                  "Select * from [tblScheduledReports]", objConnectionObject, CursorTypeEnum.adOpenForwardOnly, _
                                  LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                blnRecordSetOpened = OpenRecordsetEx(objConnectionObject, objMainRecordset, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strDatabaseTableName & "tblScheduledReports]")
            End If

            If blnRecordSetOpened Then

                ' Only the first record is examined, because every Case, including Case Else, ends
                ' with Exit Do. An empty table, an unlisted report name or a failure under On
                ' Error Resume Next all return "".
                Do Until objMainRecordset.EOF
                    'Map the report name of the first scheduled report to its category
                    Select Case objMainRecordset("Report Name").Value

                        ' Permissions
                        Case "Report222", "Report211", "Report223", "Report212", _
                            "Report213", "Report214", "Report215", "Report224", "Report225"
                            strReportName = "Permissions"
                            Exit Do

                            ' Shares and Resources
                        Case "Report16", "Report17", "Report302", _
                                "Report303", "Report304", "Report305"
                            strReportName = "Shares and Resources"
                            Exit Do

                            ' Users and Groups
                        Case "Report8", "Report9", "Report10", _
                         "Report11", "Report12", "Report13", "Report114", "Report15", "Report301", "Report308", "Report318", "Report18"
                            strReportName = "Users and Groups"
                            Exit Do

                        Case "Report1", "Report2", "Report3", "Report4", "Report5", "Report6", "Report7"
                            strReportName = "Domains"
                            Exit Do

                        Case Else
                            strReportName = ""
                            Exit Do
                    End Select
                Loop

                'Close the recordset
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' The recordset and connection are closed with the helpers that match the
                    ' backend that opened them.
                    Call CloseRecordset(objMainRecordset, True)
                Else
                    CloseRecordsetEx(objMainRecordset)
                End If
            End If

            'Close the schedules connection object
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                Call CloseConnection(objConnectionObject)
            Else
                CloseDBConnectionEx(objConnectionObject)
            End If

        End If

        Return strReportName

    End Function

    ''' <summary>
    ''' All schedule controls funnel into UpdateScheduleLabel, so the label is rebuilt from every
    ''' control each time one changes.
    ''' </summary>
    Private Sub OnDayCheckChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles dtpStartTime.ValueChanged
        Call UpdateScheduleLabel()
    End Sub

    Private Sub OnReportTreeChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles WeekIntervalUpDown.ValueChanged
        Call UpdateScheduleLabel()
    End Sub

    Private Sub OnFolderListChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles UDMonthDay.ValueChanged
        Call UpdateScheduleLabel()
    End Sub

    Private Sub OnOptionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles UDDay.ValueChanged
        Call UpdateScheduleLabel()
    End Sub

    Private Sub OnMinutesChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles UDMin.ValueChanged
        ' Minutes must be greater than zero
        If UDMin.Value <= 0 Then
            ' A zero or negative value is reset to 10 and the handler exits. Setting Value raises
            ' ValueChanged again with 10, so the schedule label is still updated on that second
            ' pass.
            UDMin.Value = 10
            Exit Sub
        End If

        Call UpdateScheduleLabel()
    End Sub

    Private Sub OnSummaryPaint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles fraScheduleSettings.Paint
    End Sub

    Private Sub tvwDomainReports_AfterSelect(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwDomainReports.AfterSelect
    End Sub

    Public Function GetEmailAddress(ByVal displayname As String) As System.Collections.Generic.List(Of String)
        ' TO get email address for the users and groups option selected

        ' Local Variables ---
        Dim adObject As ActiveDirectory
        Dim subID As String
        Dim UsrArr() As String
        Dim uid As String
        Dim mailadr As String

        Dim SubscribedUserEmailDetails As New List(Of String)

        subID = ";"

        Try
            ' Intialize active directory object
            adObject = New ActiveDirectory("Admin Report Kit for Windows Enterprise", String.Empty, CurrentPath("ARKWEErrorLog.Log", True))
            'get the list of names separated by semicolon

            UsrArr = displayname.Split(subID)
            For Each uid In UsrArr
                If Not String.IsNullOrEmpty(uid) Then
                    mailadr = String.Empty
                    'get the email id for each user from active directory
                    adObject.GetEMailAddressForADObjects(uid, mailadr)
                    ' Names with no e-mail address are dropped without notice. Repeated addresses
                    ' are kept once, compared case-sensitively by List.Contains.
                    If Not String.IsNullOrEmpty(mailadr) AndAlso (Not SubscribedUserEmailDetails.Contains(mailadr)) Then
                        SubscribedUserEmailDetails.Add(mailadr)
                    End If

                End If
            Next
        Catch ex As Exception
            ' If an exception occurs, the addresses found before it are still returned.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "GetEmailAddress")
        End Try


        Return SubscribedUserEmailDetails
    End Function

    Private Sub OnAdditionalSettingsClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles BrowseButton.Click
        ' To display the Additional settings form and assign values to variables after the 
        ' schedule
        Dim DlgResult As DialogResult
        Try

            ' When editing, the stored values are always pushed into the dialog. When creating,
            ' previous settings are read only if the server or sender is empty.
            If gTaskSettings.Mode <> "Create" Then

                _additionalMailSettings.SmtpServerBox.Text = strmailserver
                _additionalMailSettings.FromAddressBox.Text = strfromaddress
                _additionalMailSettings.MailSubjectBox.Text = strmailsubject
                _additionalMailSettings.MailBodyBox.Text = strmailbody
                _additionalMailSettings.ToAddressBox.Text = DescriptionBox.Text.Trim

                DlgResult = _additionalMailSettings.ShowDialog()

                ' Cancel leaves the stored mail values and DescriptionBox unchanged. On OK the
                ' recipients go back to DescriptionBox trimmed, just as they were sent in.
                If DlgResult = Windows.Forms.DialogResult.OK Then
                    strmailbody = _additionalMailSettings.MailBodyBox.Text
                    strmailsubject = _additionalMailSettings.MailSubjectBox.Text
                    strfromaddress = _additionalMailSettings.FromAddressBox.Text
                    strmailserver = _additionalMailSettings.SmtpServerBox.Text
                    DescriptionBox.Text = _additionalMailSettings.ToAddressBox.Text.Trim
                End If

            Else
                If _additionalMailSettings.SmtpServerBox.Text = "" Or _additionalMailSettings.FromAddressBox.Text = "" Then
                    Call GetPreviousSettings(_additionalMailSettings.SmtpServerBox.Text, _additionalMailSettings.FromAddressBox.Text)
                End If

                ' If either value is still empty after reading the previous settings, all four
                ' dialog fields are overwritten from the stored mail variables.
                If _additionalMailSettings.SmtpServerBox.Text = "" Or _additionalMailSettings.FromAddressBox.Text = "" Then

                    _additionalMailSettings.MailBodyBox.Text = strmailbody
                    _additionalMailSettings.MailSubjectBox.Text = strmailsubject
                    _additionalMailSettings.FromAddressBox.Text = strfromaddress
                    _additionalMailSettings.SmtpServerBox.Text = strmailserver
                End If

                _additionalMailSettings.ToAddressBox.Text = DescriptionBox.Text.Trim

                DlgResult = _additionalMailSettings.ShowDialog()

                If DlgResult = Windows.Forms.DialogResult.OK Then
                    strmailbody = _additionalMailSettings.MailBodyBox.Text
                    strmailsubject = _additionalMailSettings.MailSubjectBox.Text
                    strfromaddress = _additionalMailSettings.FromAddressBox.Text
                    strmailserver = _additionalMailSettings.SmtpServerBox.Text
                    DescriptionBox.Text = _additionalMailSettings.ToAddressBox.Text.Trim
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "cmdAdditionalSettings_Click")
        End Try
    End Sub
    Private Sub OnEmailCheckChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ActiveCheckBox.CheckStateChanged

        Try

            'If the email check box is checked then enable the controls otherwise disbale
            'the controls

            Dim blnState As Boolean

            If ActiveCheckBox.Checked = True Then
                blnState = True
            Else
                blnState = False
            End If
            ServerReportLabel.Enabled = blnState
            DescriptionBox.Enabled = blnState
            BrowseButton.Enabled = blnState
            RemoveButton.Enabled = blnState
            EnableCheckBox.Enabled = blnState

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "chkemail_CheckStateChanged")
        End Try
    End Sub

    Public Sub EmailControls(ByVal blnenable As Boolean)
        Try

            'Enable or disable the email controls
            ServerReportLabel.Enabled = blnenable
            DescriptionBox.Enabled = blnenable
            ' IntervalComboBox and HintLabel are enabled whatever the argument is.
            IntervalComboBox.Enabled = True
            HintLabel.Enabled = True
            BrowseButton.Enabled = blnenable
            RemoveButton.Enabled = blnenable
            EnableCheckBox.Enabled = blnenable
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "EmailControls")
        End Try
    End Sub

    Public Sub SetInitialEmailSettings()
        'SetInitial email server and from address details

        Try
            'Get the previously used email server and from address details
            Call GetPreviousSettings(strmailserver, strfromaddress)
            ' The subject is reset to this default on every call, replacing any earlier subject.
            strmailsubject = "Reports generated by Admin Report Kit for Windows Enterprise v9.0"

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SetInitialEmailSettings")

        End Try

    End Sub

    Private Sub OnEmailFieldLeave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles DescriptionBox.GotFocus
        ' Hides a validation tip that may still be showing when the field gets focus again.
        If ToolTip1.Active = True Then
            ToolTip1.Hide(DescriptionBox)
        End If
    End Sub

    Private Function ValidateFromAddress(ByVal ctrlEmailAddress As TextBox, ByRef strEmailFromAddress As String) As Boolean
        Dim adObject As ActiveDirectory
        Dim adResult As Boolean

        adResult = False

        Try
            ' Blank input leaves strEmailFromAddress unchanged and returns False. True is returned
            ' only with a non-empty, valid sender address in strEmailFromAddress.
            If Not String.IsNullOrEmpty(ctrlEmailAddress.Text.Trim) Then
                'If User enters value with semicollom (;) then it is not valid for From address
                'Return false value and show validation message
                If ctrlEmailAddress.Text.Contains(";") Then
                    strEmailFromAddress = String.Empty
                    'If From address entered is in smtp format then return the email address entered by the user
                ElseIf ctrlEmailAddress.Text.Contains("@") Then
                    strEmailFromAddress = ctrlEmailAddress.Text.Trim()
                Else
                    'Entered value is name of AD object. 
                    'Fetch the email address of the AD object specified from active directory.
                    'Assign the value returned.

                    ' Intialize active directory object
                    adObject = New ActiveDirectory("Admin Report Kit for Windows Enterprise", String.Empty, CurrentPath("ARKWEErrorLog.Log", True))
                    adObject.GetEMailAddressForADObjects(ctrlEmailAddress.Text.Trim(), strEmailFromAddress)
                End If

                ' Every source, whether typed or looked up, must pass IsValidMailAddress. A failed
                ' check clears the output so the empty test below reports it.
                If Not IsValidMailAddress(strEmailFromAddress) Then
                    strEmailFromAddress = String.Empty
                End If
                'Check for the From address and return True if valid else show user validation message
                'and return False so that email is not send for the report.
                adResult = True

                If String.IsNullOrEmpty(strEmailFromAddress) Then
                    Call ShowTip(ToolTip1, "Enter a valid From address in someone@example.com format.", ctrlEmailAddress, "E-mail", ToolTipIcon.Info)
                    Call ShowTip(ToolTip1, "Enter a valid From address in someone@example.com format.", ctrlEmailAddress, "E-mail", ToolTipIcon.Info)
                    adResult = False
                End If
            Else
                Call ShowTip(ToolTip1, "Enter a value for From address.", ctrlEmailAddress, "E-mail", ToolTipIcon.Info)
                Call ShowTip(ToolTip1, "Enter a value for From address.", ctrlEmailAddress, "E-mail", ToolTipIcon.Info)
                adResult = False
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "GetFromAddress")
            adResult = False
        End Try

        Return adResult
    End Function
End Class
End Namespace
