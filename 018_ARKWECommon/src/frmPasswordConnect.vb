''' <summary>
''' Modal dialog that asks for a password for the domain or GC server and the user name shown in its
''' labels. The caller sets IsForestEnum before the form loads so that Load can choose the wording.
''' OK closes with DialogResult.OK only when the trimmed password is not empty; otherwise a tip is
''' shown and the form stays open. Cancel closes with DialogResult.Cancel. Focus is pushed to the
''' password box in the constructor, on Load and on every activation.
''' </summary>
Public Class frmPasswordConnect

#Region "Declarations"
    Public Const MODULE_NAME As String = "ARKWE-Main-frmPasswordConnect"
    Private m_blnIsForestEnum As Boolean = False
#End Region

#Region "Controls"
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            ' Trim makes a password of only spaces count as empty; the text in the box itself is
            ' not trimmed.
            If Not String.IsNullOrEmpty(txtPassword.Text.Trim) Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
                ' Exit Sub skips the tip below once the dialog has closed successfully.
                Exit Sub
            Else
                mGlob.ShowTip(PasswordTip, "Password cannot be empty.", txtPassword, "Set Password", ToolTipIcon.Info)
            End If

            mGlob.ShowTip(PasswordTip, "Password cannot be empty.", txtPassword, "Set Password", ToolTipIcon.Info)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OK_Button_Click")
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
#End Region


    ''' <summary>
    ''' Load reads this value once, so setting it after the form has loaded doesn't change the
    ''' labels.
    ''' </summary>
    Public Property IsForestEnum() As Boolean
        Get
            Return m_blnIsForestEnum
        End Get
        Set(ByVal value As Boolean)
            m_blnIsForestEnum = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Fills the labels from the arguments; the parameterless constructor leaves them at their
    ''' designer values.
    ''' </summary>
    Public Sub New(ByVal strDomianName As String, ByVal UserName As String)
        InitializeComponent()

        lblInputDomainName.Text = strDomianName
        lblInputUserName.Text = UserName

        ' Focus has no effect until the form is visible, which is why Activated and Load repeat
        ' this call.
        txtPassword.Focus()
    End Sub

    Private Sub frmPasswordConnect_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        txtPassword.Focus()
    End Sub

    Private Sub frmPasswordConnect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If m_blnIsForestEnum Then
                lblDomainName.Text = "GC Server Name:"
                lblHeader.Text = "Set password for the GC Server."
            Else
                lblDomainName.Text = "Domain Name:"
                lblHeader.Text = "Set password for the Directory Server."
            End If

            txtPassword.Focus()

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmPasswordConnect_Load")
        End Try
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged

    End Sub

    Private Sub lblUserName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblUserName.Click

    End Sub
End Class
