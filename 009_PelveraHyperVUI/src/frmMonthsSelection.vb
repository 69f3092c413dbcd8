''' <summary>
''' Months of a monthly collector schedule. OK writes the ticked months, in calendar order and
''' joined with " | ", into the task's m_varMonthsSel.
''' </summary>
Public Class frmMonthsSelection
    Inherits System.Windows.Forms.Form

    Public m_TaskMonthsSel As ScheduleInfo

    Private chkMonths(11) As CheckBox
    Private WithEvents cmdOk As New Button With {.Text = "OK", .Width = 75}
    Private WithEvents cmdCancel As New Button With {.Text = "Cancel", .Width = 75}

    Public Sub New()
        Me.Text = "Select Months"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New System.Drawing.Size(260, 190)
        For i As Integer = 0 To 11
            chkMonths(i) = New CheckBox With {.Text = Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(i + 1),
                                              .Left = 12 + (i \ 6) * 120, .Top = 10 + (i Mod 6) * 24, .Width = 110}
            Me.Controls.Add(chkMonths(i))
        Next
        cmdOk.Location = New System.Drawing.Point(90, 156)
        cmdCancel.Location = New System.Drawing.Point(172, 156)
        Me.Controls.AddRange(New Control() {cmdOk, cmdCancel})
        Me.AcceptButton = cmdOk
        Me.CancelButton = cmdCancel
    End Sub

    Private Sub frmMonthsSelection_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim strMonths As String = If(m_TaskMonthsSel Is Nothing OrElse IsDBNull(m_TaskMonthsSel.m_varMonthsSel), "", CStr(m_TaskMonthsSel.m_varMonthsSel))
        For i As Integer = 0 To 11
            ' Nothing stored means every month.
            chkMonths(i).Checked = (Trim(strMonths) = "") OrElse InStr(strMonths, chkMonths(i).Text, CompareMethod.Text) > 0
        Next
    End Sub

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOk.Click
        Dim lstMonths As New List(Of String)
        For i As Integer = 0 To 11
            If chkMonths(i).Checked Then lstMonths.Add(chkMonths(i).Text)
        Next
        If lstMonths.Count = 0 Then
            MsgBox("Select at least one month.", MsgBoxStyle.Exclamation, mVariables.GStr_MsgCap)
            Exit Sub
        End If
        m_TaskMonthsSel.m_varMonthsSel = String.Join(" | ", lstMonths)
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
End Class
