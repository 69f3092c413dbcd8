''' <summary>
''' Modal confirmation dialog that records which of three choices the user made: copy the settings,
''' move them, or leave them as they are. Each button stores its choice, sets the dialog result and
''' closes the form, and the caller reads SettingsCopierConfirmationDialogResult after the dialog
''' returns.
''' </summary>
Public Class SettingsCopierConfirmationDialog

    ''' <summary>
    ''' Starts as LeaveAsIs, so a dialog closed without pressing any of the three buttons still
    ''' reports no change.
    ''' </summary>
    Private mSettingsCopierConfirmationType As SettingsCopierConfirmationType = SettingsCopierConfirmationType.LeaveAsIs

    Private Sub CopyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyButton.Click

        Me.mSettingsCopierConfirmationType = SettingsCopierConfirmationType.CopySettings
        ' Copy and move both return OK, so callers must read the property to tell the two apart.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub MoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveButton.Click

        Me.mSettingsCopierConfirmationType = SettingsCopierConfirmationType.MoveSettings
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click

        Me.mSettingsCopierConfirmationType = SettingsCopierConfirmationType.LeaveAsIs
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    Public ReadOnly Property SettingsCopierConfirmationDialogResult() As SettingsCopierConfirmationType

        Get
            Return Me.mSettingsCopierConfirmationType
        End Get

    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.QueryTypePictureBox.Image = New Icon(System.Drawing.SystemIcons.Question, 16, 16).ToBitmap()

    End Sub

End Class
