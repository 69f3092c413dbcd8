' Builds the task-creation form's plain-text schedule description and fills the summary grid shown
' before a report task is saved. The key-press filter keeps the task name to letters, digits,
' underscore and space, and that trimmed name feeds both the summary label and each row's export
' file path. UpdateScheduleLabel reads the shared _scheduleSettings together with the schedule
' controls, and FillSummary copies its label text into txtSchedule, so the label must be refreshed
' first. FillSummary then adds one grid row per node of each active report tree through
' PopulateReportRows.
Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

	'-- Declare internal variables

    Private Sub ValidateTaskNameKey(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtTaskName.KeyPress
        ' ASCII code of the underscore, the only punctuation accepted besides space.
        Const UnderscoreCode As Short = 95 '_ Char
        Dim keyText As String
        Dim keyCode As Short
        ' Backspace (8) and space (32) pass through untouched; every other key is tested on its
        ' upper-cased text, so lowercase letters are accepted while the original character is
        ' kept.
        keyCode = Asc(e.KeyChar)
        keyText = UCase(Chr(keyCode))
        Select Case keyCode
            Case 8
            Case 32
            Case Else
                If (keyText >= "A" And keyText <= "Z") Then
                ElseIf (keyText >= "0" And keyText <= "9") Then
                ElseIf keyText = ChrW(UnderscoreCode) Then
                Else
                    ' A rejected key becomes code 0, which is written back as Chr(0) and marked
                    ' handled so the TextBox ignores it.
                    keyCode = 0
                End If
        End Select
        e.KeyChar = Chr(keyCode)
        If keyCode = 0 Then e.Handled = True
    End Sub

	''' <summary>
	''' Rebuilds lblSelected from scratch on each call, so it can run after any schedule control
	''' changes.
	''' </summary>
	Private Sub UpdateScheduleLabel()
		'-- Purpose - Builds sample text about the resulting schedule
        If Not _isInitialized Then
            ' Returns early until the form has finished initializing, so control events raised
            ' during setup do not read a half-filled _scheduleSettings.
            Exit Sub
        End If
        Dim monthIndex As Short
        Dim monthNames() As String
        Dim partText As String
        '-- Assign local variables
        With _scheduleSettings
            lblSelected.Text = ""
            '-- Begin construction
            If Me.cboScheduleTask.SelectedIndex < 4 Then
                If .m_blnRepeat Then
                    lblSelected.Text = "Every "
                    ' Counts divisible by 60 are shown in hours: 120 gives "2 hour(s)", while 90
                    ' gives "90 minute(s)".
                    If .m_varRepeatCnt Mod 60 = 0 Then
                        lblSelected.Text = lblSelected.Text & .m_varRepeatCnt / 60 & " hour(s)"
                    Else
                        lblSelected.Text = lblSelected.Text & .m_varRepeatCnt & " minute(s)"
                    End If
                    lblSelected.Text = lblSelected.Text & " from "
                    lblSelected.Text = lblSelected.Text & FormatTime(dtpStartTime.Value) & " for "
                    If .m_varRepeatDur Mod 60 = 0 Then
                        lblSelected.Text = lblSelected.Text & .m_varRepeatDur / 60 & " hour(s)"
                    Else
                        lblSelected.Text = lblSelected.Text & .m_varRepeatDur & " minute(s)"
                    End If
                Else
                    lblSelected.Text = "At "
                    lblSelected.Text = lblSelected.Text & FormatTime(dtpStartTime.Value)
                End If
            End If
            Select Case cboScheduleTask.Text
                Case "Daily"
                    lblSelected.Text = lblSelected.Text & " every "
                    ' One day reads "every day"; 3 reads "every 3 days".
                    If UDDay.Value = 1 Then
                        lblSelected.Text = lblSelected.Text & "day"
                    Else
                        lblSelected.Text = lblSelected.Text & UDDay.Value & " days"
                    End If
                Case "Weekly"
                    partText = ""
                    ' Each checked day adds its first three letters plus ", ", so Monday and
                    ' Friday build "Mon, Fri, " before the trailing separator is cut.
                    If chkday0.CheckState = CheckState.Checked Then
                        partText = partText & Strings.Left(chkday0.Text, 3) & ", "
                    End If
                    If chkday1.CheckState = CheckState.Checked Then
                        partText = partText & Strings.Left(chkday1.Text, 3) & ", "
                    End If
                    If chkday2.CheckState = CheckState.Checked Then
                        partText = partText & Strings.Left(chkday2.Text, 3) & ", "
                    End If
                    If chkday3.CheckState = CheckState.Checked Then
                        partText = partText & Strings.Left(chkday3.Text, 3) & ", "
                    End If
                    If chkday4.CheckState = CheckState.Checked Then
                        partText = partText & Strings.Left(chkday4.Text, 3) & ", "
                    End If
                    If chkday5.CheckState = CheckState.Checked Then
                        partText = partText & Strings.Left(chkday5.Text, 3) & ", "
                    End If
                    If chkday6.CheckState = CheckState.Checked Then
                        partText = partText & Strings.Left(chkday6.Text, 3) & ", "
                    End If
                    ' With no day checked, nothing is appended for the weekly part.
                    If partText <> "" Then
                        partText = Strings.Left(partText, Len(partText) - 2)
                        lblSelected.Text = lblSelected.Text & " every " & partText & " of every "
                        If WeekIntervalUpDown.Value = 1 Then
                            lblSelected.Text = lblSelected.Text & "week"
                        Else
                            lblSelected.Text = lblSelected.Text & WeekIntervalUpDown.Value & " weeks"
                        End If
                    End If
                Case "Monthly"
                    lblSelected.Text = lblSelected.Text & " on "
                    If OptDay.Checked Then
                        lblSelected.Text = lblSelected.Text & "day " & UDMonthDay.Value
                    ElseIf OptThe.Checked Then
                        lblSelected.Text = lblSelected.Text & "the " & LCase(WeekOrdinalCombo.Text) & " " & Strings.Left(cboday.Text, 3)
                    End If
                    partText = "every month"
                    ' The selected months are stored as one "|"-separated string; exactly twelve
                    ' entries (UBound 11) is shown as "every month".
                    monthNames = Split(.m_varMonthsSel, "|")
                    If UBound(monthNames) <> 11 Then
                        partText = ""
                        For monthIndex = 0 To UBound(monthNames)
                            monthNames(monthIndex) = Trim(monthNames(monthIndex))
                            ' Each month is shortened to a capitalized three-letter form, so "
                            ' january" becomes "Jan".
                            partText = partText & UCase(Strings.Left(monthNames(monthIndex), 1)) & LCase(Mid(monthNames(monthIndex), 2, 2)) & ", "
                        Next
                        ' Strips the final ", " whenever anything was added.
                        If Len(partText) Then partText = Strings.Left(partText, Len(partText) - 2)
                    End If
                    lblSelected.Text = lblSelected.Text & " of " & partText
                Case "Once"
                    lblSelected.Text = lblSelected.Text & " on " & DtpOnce.Value.Date
                    ' Once and the event-triggered types exit here, so they never get the
                    ' start/end date suffix below.
                    Exit Sub
                Case "At System startup"
                    lblSelected.Text = "Run at system startup"
                    Exit Sub
                Case "At Logon"
                    lblSelected.Text = "Run at user logon"
                    Exit Sub
                Case "When idle"
                    lblSelected.Text = "Run When idle"
                    Exit Sub
            End Select
            ' The start date is appended whenever one is set, while the end date also needs the
            ' m_blnEndDate flag.
            If Not IsNothing(.m_strStartDate) Then
                lblSelected.Text = lblSelected.Text & ", starting " & FormatDateTime(.m_strStartDate)
            End If
            If (.m_blnEndDate = True AndAlso Not IsNothing(.m_strEndDate)) Then
                lblSelected.Text = lblSelected.Text & " and ending " & FormatDateTime(.m_strEndDate)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Converts a time to 12-hour text, e.g. 13:05 becomes hours 1 with the PM suffix, printed as
    ''' "01:05".
    ''' </summary>
    Private Function FormatTime(ByVal value As Date) As String
        Dim hours As Short
        Dim suffix As String
        Dim result As String
        Dim minutes As Short
        hours = Hour(value)
        minutes = Minute(value)
        ' Hours 0 to 11 are AM, 12 to 23 PM; hour 12 keeps its value below, giving 12 PM.
        suffix = IIf(hours <= 11, " AM", " PM")
        If hours > 12 Then hours = hours - 12
        ' "0#" pads to two digits, so 9 minutes prints as "09".
        result = Format(hours, "0#") & ":" & Format(minutes, "0#") & " " & suffix
        Return result
    End Function

	Private Sub FillSummary()
		'-- Purpose 		- Specifies the options of the task to be created or modified
		'-- Assigns 		- None
		'-- Receives 	- None
		'-- Returns 		- None
	    InitializeReportGrid()
		'-- Intialize the variables that will be placed in a label to indicate that a certain option is selected
	    lblTaskName.Text = Trim(TxtTaskName.Text)
	    ' The summary labels take trimmed copies, so leading or trailing spaces typed into the
	    ' text boxes are not shown.
	    lblRunAs.Text = Trim(txtRunas.Text)
        lblReportType.Text = IIf(IsDeliveryOnly, "Inventory Report", "Built-in Report")
		' Uses whatever text UpdateScheduleLabel last produced.
		txtSchedule.Text = lblSelected.Text
        ' Domain and server modes are checked separately, so when both are on, rows from both
        ' trees are appended to the same grid.
        If IsDomainMode Then
            PopulateReportRows(grdSummary, tvwDomainReports, IsDeliveryOnly)
        End If
        If IsServerMode Then
            PopulateReportRows(grdSummary, tvwServerReports, IsDeliveryOnly)
        End If
        If RequiresAccounts Then
            ' Accounts add only the single selected node, not a whole tree.
            AddSummaryRow(grdSummary, tvwReports.SelectedNode)
        End If
    End Sub

    ''' <summary>
    ''' reportTree is typed Object, so Nodes and its members are resolved by late binding at run
    ''' time.
    ''' </summary>
    Private Sub PopulateReportRows(ByRef grid As DataGridView, ByRef reportTree As Object, ByRef deliveryOnly As Boolean)
        Dim nodeIndex As Short
        Dim rowHeight As Single
        Dim exportFile As String
        ' Inserts a backslash only when the export path lacks one, so "C:\Out" and "C:\Out\" both
        ' yield "C:\Out\" plus the task name.
        If Strings.Right(_exportOptions.ExportPath, 1) <> "\" Then
            exportFile = _exportOptions.ExportPath & "\" & Trim(TxtTaskName.Text)
        Else
            exportFile = _exportOptions.ExportPath & Trim(TxtTaskName.Text)
        End If
        Dim startIndex As Integer
        Dim tabName As String
        Dim emailList As List(Of String)
        Dim recipients As String
        Dim address As String
        startIndex = 0
        ' Each tree node appends exactly one new row, filled through the last row index.
        For nodeIndex = startIndex To reportTree.Nodes.Count - 1
            rowHeight = 0
            grid.RowCount = grid.RowCount + 1
            lblCaption.Height = 15
            lblCaption.Width = grid.Columns.Item(0).Width
            lblCaption.Text = reportTree.Nodes(nodeIndex).Text
            tabName = reportTree.Nodes(nodeIndex).Text
            ' Node text is an internal tab name, mapped to its display name for column 0.
            tabName = DomainTreeBuilder.GetDisplayTabNameFromInternalTabName(tabName)
            grid.Rows.Item(grid.RowCount - 1).Cells.Item(0).Value = tabName
            grid.Rows.Item(grid.RowCount - 1).Cells.Item(1).Value = "Click here to view"
            ' Column 1 is styled blue and underlined to look like a link.
            grid.Rows.Item(grid.RowCount - 1).Cells.Item(1).Style.ForeColor = Color.Blue
            grid.Rows.Item(grid.RowCount - 1).Cells.Item(1).Style.Font = New Font(DefaultFont, FontStyle.Underline)
            If _exportOptions.ExportReport Then
                lblCaption.Height = 15
                lblCaption.Width = grid.Columns.Item(3).Width
                lblCaption.Text = exportFile
                ' Column 3 holds the export file and column 2 its format; every row gets the same
                ' file name built above.
                grid.Rows.Item(grid.RowCount - 1).Cells.Item(3).Value = exportFile
                grid.Rows.Item(grid.RowCount - 1).Cells.Item(2).Value = _exportOptions.ExportFormat
            End If
            If _exportOptions.PrintReport Then
                lblCaption.Height = 15
                lblCaption.Width = grid.Columns.Item(4).Width
                lblCaption.Text = _exportOptions.PrinterName
                ' Column 4 carries the printer name when printing is enabled.
                grid.Rows.Item(grid.RowCount - 1).Cells.Item(4).Value = _exportOptions.PrinterName
            End If

            If _exportOptions.EmailReport Then
                lblCaption.Height = 15
                lblCaption.Width = grid.Columns.Item(4).Width
                recipients = String.Empty
                emailList = New List(Of String)
                ' The configured address text is parsed into a list of separate addresses.
                emailList = GetEmailAddress(_exportOptions.SentAddress)
                If emailList.Count > 0 Then
                    For Each address In emailList
                        ' Each address is prefixed with ";", so ["a","b"] builds ";a;b"; the
                        ' leading separator is then removed to give "a;b".
                        recipients = recipients + ";" + address
                    Next
                    If recipients.EndsWith(";") Then
                        recipients = recipients.Remove(recipients.Length - 1, 1)
                    End If
                    If recipients.StartsWith(";") Then
                        recipients = recipients.Remove(0, 1)
                    End If
                Else
                    ' When parsing yields no addresses, the raw SentAddress text is shown instead.
                    recipients = _exportOptions.SentAddress
                End If
                grid.Rows.Item(grid.RowCount - 1).Cells.Item(5).Value = recipients
            End If
            If deliveryOnly = False Then
                ' Outside delivery-only mode, the row's Tag stores the node name with every
                ' "Report" removed, linking the row back to its report.
                grid.Rows.Item(grid.RowCount - 1).Tag = Replace(reportTree.Nodes(nodeIndex).Name, "Report", "")
            End If
        Next
    End Sub
End Class
End Namespace
