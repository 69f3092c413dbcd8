' Edits a ScheduleSettings object in a dialog: the caller assigns TaskInfo, Load calls Restore to
' copy the settings into the controls, and OK validates the values and writes them back before
' closing. Cancel closes without writing, so the object keeps whatever it held. Repeat interval
' and duration are stored in minutes, and the form converts them to and from an interval unit
' combo (index 1 means hours) plus hour and minute spinners. ChkRepeatTask_CheckStateChanged is
' the single place that enables or disables the repeat controls, and Load, Activated and Restore
' all call it.
Option Explicit On
Namespace ReportSelection
Friend Class AdvancedScheduleForm
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Shared by Restore and cmdOK_Click, which read from and write to it directly, so it must be
	''' set before the form loads.
	''' </summary>
	Public m_AdvTaskInfo As ScheduleSettings

	Public WriteOnly Property TaskInfo() As ScheduleSettings
		Set(ByVal Value As ScheduleSettings)
			m_AdvTaskInfo = Value
		End Set
	End Property

	Private Sub ChkEndDate_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ChkEndDate.CheckStateChanged

		' The end date picker can be used only while its checkbox is checked.
		dtpEndDate.Enabled = (ChkEndDate.CheckState = System.Windows.Forms.CheckState.Checked)

	End Sub

	Private Sub ChkRepeatTask_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ChkRepeatTask.CheckStateChanged

		LblEvery.Enabled = (ChkRepeatTask.CheckState = System.Windows.Forms.CheckState.Checked)
		LblEvery.Refresh()
		UpDownEvery.Enabled = LblEvery.Enabled
		cboEvery.Enabled = LblEvery.Enabled
		cboEvery.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(LblEvery.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))

		' Turning repetition on with no unit chosen selects index 0, which the minute arithmetic
		' elsewhere treats as minutes.
		If LblEvery.Enabled And cboEvery.SelectedIndex = -1 Then cboEvery.SelectedIndex = 0

		LblUntil.Enabled = LblEvery.Enabled
		OptDuration.Enabled = LblEvery.Enabled
		UpDownHour.Enabled = LblEvery.Enabled
		LblHours.Enabled = LblEvery.Enabled
		UpDownMinute.Enabled = LblEvery.Enabled
		LblMinutes.Enabled = LblEvery.Enabled
		chkTask.Enabled = LblEvery.Enabled
		' The spinners and the combo take the window colour when enabled and the control colour
		' when disabled, so disabled fields look greyed.
		UpDownEvery.BackColor = IIf(UpDownEvery.Enabled, System.Drawing.SystemColors.Window, System.Drawing.SystemColors.Control)
		cboEvery.BackColor = UpDownEvery.BackColor
		UpDownHour.BackColor = UpDownEvery.BackColor

		UpDownMinute.BackColor = UpDownEvery.BackColor

	End Sub

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

		Me.Close()

	End Sub

	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click

		' Any failing step is skipped and the next one runs, so a bad value leaves that field
		' unchanged.
		On Error Resume Next

		' Both sides are in minutes, and the check runs only when Repeat task is checked. With
		' an interval of 2 Hours (120) and a duration of 2 h 0 min (120), the equal values are
		' rejected.
		If ChkRepeatTask.CheckState = System.Windows.Forms.CheckState.Checked AndAlso UpDownHour.Value * 60 + UpDownMinute.Value <= UpDownEvery.Value * IIf(cboEvery.SelectedIndex = 1, 60, 1) Then
			MsgBox("The duration must be greater than the repetition interval.", MsgBoxStyle.Exclamation, "ARKWE")
			Exit Sub
		End If

		' The form is disabled while the settings are copied and re-enabled just before closing.
		Me.Enabled = False
		With m_AdvTaskInfo
			' Only the date part of the start is kept, while the end date keeps the picker's full
			' value.
			.m_strStartDate = DtpStartDate.Value.Date
			If ChkEndDate.CheckState = System.Windows.Forms.CheckState.Checked Then
				.m_blnEndDate = True
				.m_strEndDate = dtpEndDate.Value
			Else
				.m_blnEndDate = False
			End If

			.m_blnRepeat = (ChkRepeatTask.CheckState = System.Windows.Forms.CheckState.Checked)

			' With repetition off, the stored interval and duration are left unchanged and only
			' m_blnRepeat records the change.
			If ChkRepeatTask.CheckState = System.Windows.Forms.CheckState.Checked Then
				.m_varRepeatCnt = UpDownEvery.Value * IIf(cboEvery.SelectedIndex = 1, 60, 1)
				' Hours and minutes come from the spinner text, so 2 and 30 become 150 minutes.
				.m_varRepeatDur = (UpDownHour.Text * 60) + UpDownMinute.Text
			End If
		End With

		Me.Enabled = True

		Me.Close()
	End Sub

	Private Sub AdvancedScheduleForm_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

		dtpEndDate.Enabled = (ChkEndDate.CheckState = System.Windows.Forms.CheckState.Checked)
		Call ChkRepeatTask_CheckStateChanged(ChkRepeatTask, New System.EventArgs())

	End Sub

	Private Sub AdvancedScheduleForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

		Call Restore()

	End Sub

	Private Sub UpDownEvery_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs)
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		' Only backspace (8) and the digits 0 to 9 pass through. Any other key becomes character 0
		' and is marked handled, so it is dropped.
		If KeyAscii = 8 Or (KeyAscii >= 48 And KeyAscii <= 57) Then

		Else
			KeyAscii = 0
		End If

		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub

	Private Sub UpDownEvery_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs)
		Dim Cancel As Boolean = eventArgs.Cancel
		' An interval of zero cancels validation, which keeps focus on the spinner until the user
		' enters a value.
		If UpDownEvery.Value = 0 Then
			MsgBox("Enter the time interval", MsgBoxStyle.Information, My.Application.Info.Title)
			Cancel = True
		End If
		eventArgs.Cancel = Cancel
	End Sub

	Private Sub UpDownHour_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs)
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		If KeyAscii = 8 Or (KeyAscii >= 48 And KeyAscii <= 57) Then

		Else
			KeyAscii = 0
		End If

		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub

	Private Sub UpDownMinute_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs)
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		If KeyAscii = 8 Or (KeyAscii >= 48 And KeyAscii <= 57) Then

		Else
			KeyAscii = 0
		End If

		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub

	Private Sub UpDownMinute_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		' Values above 59 are cut back to 59, because hours are entered in their own spinner.
		If UpDownMinute.Value > 59 Then UpDownMinute.Value = 59
	End Sub

	Public Sub Restore()
		On Error Resume Next
		Me.Enabled = False

		With m_AdvTaskInfo
			DtpStartDate.Value = .m_strStartDate
			' The end picker starts at the start date, so unchecking and rechecking the end date
			' offers a value that is not earlier than the start.
			dtpEndDate.Value = .m_strStartDate
			If .m_blnEndDate Then
				dtpEndDate.Value = .m_strEndDate
				ChkEndDate.CheckState = System.Windows.Forms.CheckState.Checked
			Else
				ChkEndDate.CheckState = System.Windows.Forms.CheckState.Unchecked
			End If

			ChkRepeatTask.CheckState = IIf(.m_blnRepeat, System.Windows.Forms.CheckState.Checked, System.Windows.Forms.CheckState.Unchecked)

			If ChkRepeatTask.CheckState = System.Windows.Forms.CheckState.Checked Then
				' Whole hours are shown in hours: 120 becomes 2 with index 1. Other values stay in
				' minutes: 90 becomes 90 with index 0.
				If (.m_varRepeatCnt Mod 60) = 0 Then
					UpDownEvery.Value = .m_varRepeatCnt / 60
					cboEvery.SelectedIndex = 1
				Else
					UpDownEvery.Value = .m_varRepeatCnt
					cboEvery.SelectedIndex = 0
				End If

				' Integer division splits the duration into hours and minutes, so 150 becomes 2 h
				' 30 min.
				UpDownHour.Value = .m_varRepeatDur \ 60
				UpDownMinute.Value = .m_varRepeatDur Mod 60
			Else
				' With repetition off, the controls get defaults of every 10 minutes for 1 h 0
				' min.
				UpDownEvery.Value = "10"
				cboEvery.SelectedIndex = 0
				UpDownHour.Value = "1"
				UpDownMinute.Value = "0"

			End If

			' The enabled states and colours are refreshed to match the checkbox that was just
			' set.
			Call ChkRepeatTask_CheckStateChanged(ChkRepeatTask, New System.EventArgs())
		End With

		Me.Enabled = True
	End Sub
End Class
End Namespace
