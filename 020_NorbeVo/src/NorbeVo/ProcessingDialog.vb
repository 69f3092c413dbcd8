Namespace NorbeVo
''' <summary>
''' Runs a long job of a profile dialog behind a small modal progress window: when the window
''' first shows, it calls Prepare on DataCollectorObject, which reports through
''' SetReportDescription / SetReportItemDescription and ends with CloseDialog.
''' </summary>
Public Class ProcessingDialog
    Private Const CALLBACK_PROCEDURE As String = "Prepare"
    Private mobjProgressDialog As frmProgressDialog

    Public Property DialogCaption As String = String.Empty
    Public Property DataCollectorObject As Object

    ''' <summary>The frmProgressDialog the job is shown in.</summary>
    Public Property ProgressDialog As Object
        Get
            Return mobjProgressDialog
        End Get
        Set(ByVal value As Object)
            mobjProgressDialog = value
        End Set
    End Property

    Public Sub ShowDialog()
        If mobjProgressDialog Is Nothing Then Exit Sub
        mobjProgressDialog.Text = DialogCaption
        mobjProgressDialog.gProcessingInfo = Me
        mobjProgressDialog.ShowDialog()
    End Sub

    Friend Sub RunJob()
        CallByName(DataCollectorObject, CALLBACK_PROCEDURE, CallType.Method)
    End Sub

    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If mobjProgressDialog IsNot Nothing Then mobjProgressDialog.cmdCancel.Visible = blnShow
    End Sub

    Public Sub SetReportDescription(ByVal strDescription As String)
        If mobjProgressDialog IsNot Nothing Then mobjProgressDialog.lblOverall.Text = strDescription : mobjProgressDialog.lblOverall.Refresh()
    End Sub

    Public Sub SetReportItemDescription(ByVal strDescription As String)
        If mobjProgressDialog IsNot Nothing Then mobjProgressDialog.lblCurrent.Text = strDescription : mobjProgressDialog.lblCurrent.Refresh()
    End Sub

    Public Sub CloseDialog()
        If mobjProgressDialog IsNot Nothing Then mobjProgressDialog.Close()
    End Sub
End Class

''' <summary>The progress window of ProcessingDialog; the job starts on its first activation.</summary>
Public Class frmProgressDialog
    Inherits System.Windows.Forms.Form
    Friend gProcessingInfo As ProcessingDialog
    Friend lblOverall As New Label With {.Left = 12, .Top = 12, .Width = 360, .Height = 36}
    Friend lblCurrent As New Label With {.Left = 12, .Top = 52, .Width = 360, .Height = 36}
    Friend WithEvents cmdCancel As New Button With {.Text = "&Cancel", .Left = 150, .Top = 96, .Width = 80}
    Private mblnStarted As Boolean

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(384, 130)
        ControlBox = False
        ShowInTaskbar = False
        Controls.AddRange(New Control() {lblOverall, lblCurrent, cmdCancel})
    End Sub

    Private Sub frmProgressDialog_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        If mblnStarted OrElse gProcessingInfo Is Nothing Then Exit Sub
        mblnStarted = True
        Refresh()
        gProcessingInfo.RunJob()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Close()
    End Sub
End Class
End Namespace
