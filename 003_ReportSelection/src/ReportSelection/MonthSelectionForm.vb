' A dialog for choosing which of twelve months a scheduled task runs in, stored as text in the
' m_varMonthsSel member of a ScheduleSettings object. The settings object must be assigned through
' TaskInfo or m_TaskMonthsSel before the form loads. On load, each checkbox chkmonthsN is ticked
' when the Nth name from DomainTreeBuilder.GetMonthNames occurs in the stored text. When the
' stored text is empty, all twelve boxes are ticked. OK rebuilds the text from the ticked boxes in
' index order, and Cancel closes without touching it.
Namespace ReportSelection
Partial Friend Class MonthSelectionForm
    ''' <summary>
    ''' Settings object read on load and written on OK; it must be set before Load runs, since Load
    ''' dereferences it immediately.
    ''' </summary>
    Public m_TaskMonthsSel As ScheduleSettings
    ''' <summary>
    ''' Late-bound array of month names fetched on demand; element N pairs with checkbox chkmonthsN,
    ''' so index order defines both the stored text order and which box each name drives.
    ''' </summary>
    Dim MonthNames As Object
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Write-only way for the caller to hand in the settings object; it only stores the reference
    ''' or value in m_TaskMonthsSel.
    ''' </summary>
    Public WriteOnly Property TaskInfo() As ScheduleSettings
        Set(ByVal Value As ScheduleSettings)
            m_TaskMonthsSel = Value
        End Set
    End Property
    ''' <summary>
    ''' Joins the ticked month names with " | " and saves them; for example, boxes 0 and 2 ticked
    ''' give "MonthNames(0) | MonthNames(2) | ", trimmed below to "MonthNames(0) | MonthNames(2)".
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim strTempText As String = ""
        ' Load fills MonthNames only when stored text existed, so after the all-ticked path it is
        ' still Nothing here and must be fetched.
        If IsNothing(MonthNames) Then
            MonthNames = DomainTreeBuilder.GetMonthNames()
        End If
        If chkmonths0.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(0) & " | "
        End If
        If chkmonths1.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(1) & " | "
        End If
        If chkmonths2.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(2) & " | "
        End If
        If chkmonths3.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(3) & " | "
        End If
        If chkmonths4.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(4) & " | "
        End If
        If chkmonths5.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(5) & " | "
        End If
        If chkmonths6.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(6) & " | "
        End If
        If chkmonths7.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(7) & " | "
        End If
        If chkmonths8.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(8) & " | "
        End If
        If chkmonths9.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(9) & " | "
        End If
        If chkmonths10.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(10) & " | "
        End If
        If chkmonths11.CheckState = System.Windows.Forms.CheckState.Checked Then
            strTempText = strTempText & MonthNames(11) & " | "
        End If
        ' No box ticked leaves the text empty; the form warns and stays open with the settings
        ' unchanged.
        If Len(strTempText) = 0 Then
            MsgBox("Invalid monthly task. Ensure one or more months are selected.", MsgBoxStyle.Exclamation, "ARKWE")
            Exit Sub
        End If
        ' Drops the trailing three-character " | " left by the last appended name.
        m_TaskMonthsSel.m_varMonthsSel = Strings.Left(strTempText, Len(strTempText) - 3)
        ' Cleared so the names are fetched again if the form's handlers run later.
        If Not IsNothing(MonthNames) Then
            MonthNames = Nothing
        End If
        Me.Close()
    End Sub
    Private Sub frmMonths_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Any runtime error in loading jumps to EH, is logged, and the form still opens with
        ' whatever boxes were set before the failure.
        On Error GoTo EH
        ' When mGlob.ISEmpty reports the trimmed value empty, the Else branch ticks
        ' every month.
        If Not mGlob.ISEmpty(Trim(m_TaskMonthsSel.m_varMonthsSel)) Then
            MonthNames = DomainTreeBuilder.GetMonthNames()
            ' If no name list comes back, every box keeps its designer state.
            If Not IsNothing(MonthNames) Then
                Dim i As Int16
                Dim i16Pos As Int16
                ' Indexes past 11 match no branch below, so extra names are ignored; fewer than
                ' twelve leaves the higher boxes untouched.
                For i = 0 To UBound(MonthNames)
                    ' Substring search that ignores case, so a month counts as selected wherever
                    ' its name appears in the stored text, regardless of separators or position.
                    i16Pos = InStr(m_TaskMonthsSel.m_varMonthsSel, MonthNames(i), CompareMethod.Text)
                    If i16Pos > 0 Then
                        If i = 0 Then
                            chkmonths0.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 1 Then
                            chkmonths1.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 2 Then
                            chkmonths2.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 3 Then
                            chkmonths3.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 4 Then
                            chkmonths4.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 5 Then
                            chkmonths5.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 6 Then
                            chkmonths6.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 7 Then
                            chkmonths7.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 8 Then
                            chkmonths8.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 9 Then
                            chkmonths9.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 10 Then
                            chkmonths10.CheckState = System.Windows.Forms.CheckState.Checked
                        ElseIf i = 11 Then
                            chkmonths11.CheckState = System.Windows.Forms.CheckState.Checked
                        End If
                    Else
                        If i = 0 Then
                            chkmonths0.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 1 Then
                            chkmonths1.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 2 Then
                            chkmonths2.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 3 Then
                            chkmonths3.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 4 Then
                            chkmonths4.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 5 Then
                            chkmonths5.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 6 Then
                            chkmonths6.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 7 Then
                            chkmonths7.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 8 Then
                            chkmonths8.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 9 Then
                            chkmonths9.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 10 Then
                            chkmonths10.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf i = 11 Then
                            chkmonths11.CheckState = System.Windows.Forms.CheckState.Unchecked
                        End If
                    End If
                Next
            End If
        Else
            SetAllChecked()
        End If
SafeExit:
        Exit Sub
EH:
        ' Logs the error number and text tagged with the form and routine names before resuming at
        ' SafeExit.
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "frmMonths", "Form_Load")
        Resume SafeExit
    End Sub
    ''' <summary>
    ''' Default selection used when no months are stored: every month ticked, so pressing OK
    ''' unchanged saves all twelve names.
    ''' </summary>
    Private Sub SetAllChecked()
        chkmonths0.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths1.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths2.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths3.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths4.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths5.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths6.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths7.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths8.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths9.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths10.CheckState = System.Windows.Forms.CheckState.Checked
        chkmonths11.CheckState = System.Windows.Forms.CheckState.Checked
    End Sub
End Class
End Namespace
