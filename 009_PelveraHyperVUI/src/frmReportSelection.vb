''' <summary>
''' Displays caller-set StartTime and EndTime as text in two labels when the form loads.
''' </summary>
Public Class frmReportSelection
    Public StartTime As DateTime
    Public EndTime As DateTime

    Private Sub frmReportSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblfirstdate.Text = StartTime.ToString()
        lbllastDate.Text = EndTime.ToString()
    End Sub

End Class
