' Puts a WPF ProgressUserControl inside this Windows Forms form through an ElementHost that is
' built when the form loads. Any exception raised during that setup is swallowed, so the form then
' opens without the progress control.
Option Strict On
Imports ARKWE.ARKWECONSOLE

Namespace ARKWE
Public Class progressingDialogwpf

    Private mobj_host2 As System.Windows.Forms.Integration.ElementHost
    Private mprogressbar_control As ProgressUserControl = Nothing

    Private Sub progressingDialogwpf_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            Me.mobj_host2 = New System.Windows.Forms.Integration.ElementHost()
            Me.Controls.Add(mobj_host2)

            ' The host is sized one pixel smaller than the form, docked to the top and anchored
            ' left, right and top, so it follows the form's width.
            mobj_host2.Width = Me.Width - 1
            mobj_host2.Height = Me.Height - 1
            mobj_host2.Anchor = Windows.Forms.AnchorStyles.Left Or Windows.Forms.AnchorStyles.Right Or Windows.Forms.AnchorStyles.Top
            mobj_host2.Dock = Windows.Forms.DockStyle.Top

            mprogressbar_control = New ProgressUserControl
            mprogressbar_control.InitializeComponent()
            mobj_host2.Child = mprogressbar_control

        Catch ex As Exception
        End Try
 

    End Sub

End Class
End Namespace
