''' <summary>
''' Advanced settings of a collector schedule: start date, optional end date, and a repeat
''' interval with its duration, written into the task's ScheduleInfo on OK.
''' </summary>
Public Class frmADTaskSetting
    Inherits System.Windows.Forms.Form

    Public m_AdvTaskInfo As ScheduleInfo

    Private WithEvents DtpStartDate As New DateTimePicker With {.Left = 120, .Top = 12, .Width = 150}
    Private WithEvents ChkEndDate As New CheckBox With {.Text = "End date:", .Left = 12, .Top = 44, .Width = 100}
    Private WithEvents dtpEndDate As New DateTimePicker With {.Left = 120, .Top = 42, .Width = 150}
    Private WithEvents ChkRepeatTask As New CheckBox With {.Text = "Repeat task every", .Left = 12, .Top = 76, .Width = 120}
    Private WithEvents UpDownEvery As New NumericUpDown With {.Left = 135, .Top = 74, .Width = 50, .Minimum = 1, .Maximum = 9999}
    Private WithEvents cboEvery As New ComboBox With {.Left = 190, .Top = 74, .Width = 80, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents UpDownHour As New NumericUpDown With {.Left = 135, .Top = 104, .Width = 50, .Maximum = 9999}
    Private WithEvents UpDownMinute As New NumericUpDown With {.Left = 220, .Top = 104, .Width = 50, .Maximum = 59}
    Private WithEvents cmdOk As New Button With {.Text = "OK", .Left = 110, .Top = 140, .Width = 75}
    Private WithEvents cmdCancel As New Button With {.Text = "Cancel", .Left = 195, .Top = 140, .Width = 75}

    Public Sub New()
        Me.Text = "Advanced Schedule Options"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New System.Drawing.Size(290, 176)
        cboEvery.Items.AddRange(New Object() {"Minutes", "Hours"})
        Me.Controls.AddRange(New Control() {New Label With {.Text = "Start date:", .Left = 12, .Top = 15, .Width = 100}, DtpStartDate, ChkEndDate, dtpEndDate,
                             ChkRepeatTask, UpDownEvery, cboEvery, New Label With {.Text = "for (hours, minutes):", .Left = 12, .Top = 106, .Width = 120},
                             UpDownHour, UpDownMinute, cmdOk, cmdCancel})
        Me.AcceptButton = cmdOk
        Me.CancelButton = cmdCancel
    End Sub

    Private Sub frmADTaskSetting_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        With m_AdvTaskInfo
            If .m_strStartDate <> DateTime.MinValue Then DtpStartDate.Value = .m_strStartDate
            dtpEndDate.Value = DtpStartDate.Value
            If .m_blnEndDate Then dtpEndDate.Value = .m_strEndDate
            ChkEndDate.Checked = .m_blnEndDate
            ChkRepeatTask.Checked = .m_blnRepeat
            If .m_blnRepeat Then
                ' A whole number of hours reopens in hours: 120 shows as 2 Hours.
                If (CInt(.m_varRepeatCnt) Mod 60) = 0 Then
                    UpDownEvery.Value = CInt(.m_varRepeatCnt) \ 60
                    cboEvery.SelectedIndex = 1
                Else
                    UpDownEvery.Value = CInt(.m_varRepeatCnt)
                    cboEvery.SelectedIndex = 0
                End If
                UpDownHour.Value = CInt(.m_varRepeatDur) \ 60
                UpDownMinute.Value = CInt(.m_varRepeatDur) Mod 60
            Else
                UpDownEvery.Value = 10
                cboEvery.SelectedIndex = 0
                UpDownHour.Value = 1
                UpDownMinute.Value = 0
            End If
        End With
        EnableFields()
    End Sub

    Private Sub EnableFields() Handles ChkEndDate.CheckedChanged, ChkRepeatTask.CheckedChanged
        dtpEndDate.Enabled = ChkEndDate.Checked
        UpDownEvery.Enabled = ChkRepeatTask.Checked
        cboEvery.Enabled = ChkRepeatTask.Checked
        UpDownHour.Enabled = ChkRepeatTask.Checked
        UpDownMinute.Enabled = ChkRepeatTask.Checked
    End Sub

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOk.Click
        Dim intEvery As Integer = CInt(UpDownEvery.Value) * IIf(cboEvery.SelectedIndex = 1, 60, 1)
        If ChkRepeatTask.Checked AndAlso CInt(UpDownHour.Value) * 60 + CInt(UpDownMinute.Value) <= intEvery Then
            MsgBox("The duration must be greater than the repetition interval.", MsgBoxStyle.Exclamation, mVariables.GStr_MsgCap)
            Exit Sub
        End If
        With m_AdvTaskInfo
            .m_strStartDate = DtpStartDate.Value.Date
            .m_blnEndDate = ChkEndDate.Checked
            If ChkEndDate.Checked Then .m_strEndDate = dtpEndDate.Value
            .m_blnRepeat = ChkRepeatTask.Checked
            If ChkRepeatTask.Checked Then
                ' Both are kept in minutes.
                .m_varRepeatCnt = intEvery
                .m_varRepeatDur = CInt(UpDownHour.Value) * 60 + CInt(UpDownMinute.Value)
            End If
        End With
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
End Class
