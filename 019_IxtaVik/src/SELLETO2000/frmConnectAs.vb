' Collects an account name and password for the connection manager's selected domain, then tries
' an LDAP connection with them. The caller must set ConnectAsInfoObject before showing the form.
' Load, Activated, both buttons and FormClosing then read and write through that object's
' late-bound GetInfo and SetInfo, which Option Strict Off allows. OK validates the name, reads the
' host name and opens the connection; on success it stores the credentials and a connected status,
' then closes. Cancel, and closes with CloseReason None, mark the login as canceled.
Option Strict Off
Option Explicit On
Imports IxtaVik
Namespace Global.SELLETO2000
Namespace Dialogs
Friend Class frmConnectAs
    Inherits System.Windows.Forms.Form
    'INSTRUCTIONS: TO BE USED AS A PART OF THE CONNECTION MANAGER. SHOULD NOT BE USED INDEPENDANTLY.

 
    Const m_strBanner As String = "Specify an account name that has admin privileges to the selected domain. The specified credentials will be used to connect to all computers in the domain to retrieve report information."           'Banner message above UAC stuff.

    ''' <summary>
    ''' When this is Nothing, Activated reports an error and closes the form.
    ''' </summary>
    Private m_objConnectAsObj As Object = Nothing               'MANDITORY
    ''' <summary>
    ''' True only while cmdOK_Click is inside its connection attempt; FormClosing cancels any close
    ''' request while it is set.
    ''' </summary>
    Private m_blnOKBtnPressCaught As Boolean             'Protect erronious events
    ''' <summary>
    ''' Set on the first Activated event, so the setup there runs once rather than every time the
    ''' form regains focus.
    ''' </summary>
    Private m_blnUserNameEnterCaught As Boolean           'Allow only one display

#Region "Extern. Callable"
    ''' <summary>
    ''' The form never hands the object back, so the caller keeps its own reference to read the
    ''' results.
    ''' </summary>
    Public WriteOnly Property ConnectAsInfoObject() As Object
        Set(ByVal Value As Object)
            m_objConnectAsObj = Value
        End Set
    End Property
#End Region

#Region "Heuristics"
    Public Function IsValidInput(ByVal strInputToCheck As String) As Boolean
        'Has to be something other than spaces
        'Has exactly one back slash.
        'Must have two tokens.

        Dim intNdx As Short

        Dim blnRet As Boolean = False

        'LTrim RTrim and brute force
        strInputToCheck = Trim(strInputToCheck)

        If Len(strInputToCheck) = 0 Then Exit Function

        'Must have one instance of backslash and it cannot be the first or last character and there can be only one of those.
        intNdx = InStr(strInputToCheck, "\")
        ' InStr is 1-based and returns 0 when the backslash is absent, so 0 means there is none, 1
        ' means it leads and Len means it trails.
        If intNdx = 0 Or intNdx = 1 Or intNdx = Len(strInputToCheck) Then Exit Function

        ' Searching again from just past the first backslash finds any second one; for "A\B\C" the
        ' first is at 2 and a second is found at 4, so the text is rejected.
        If InStr(intNdx + 1, strInputToCheck, "\") > 0 Then Exit Function

        blnRet = True

        Return blnRet
    End Function

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        If Not (m_objConnectAsObj Is Nothing) Then

            ' Both the canceled flag and the Cancelled status are written before closing, so the
            ' caller can read either one.
            m_objConnectAsObj.SetInfo(ConMGRProperty.ConMGRPropertyLoginCanceled, True)
            m_objConnectAsObj.SetInfo(ConMGRProperty.ConMGRPropertyConnectionStatus, ConMGRConnectionStatus.ConMGRConnectionStatusCancelled)

        End If
        Me.Close()

    End Sub

    '
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        Dim objDomain As Object = Nothing
        Dim strPassword As String
        Dim strUserName As String
        Dim strDomainName As String
        Dim strHostName As String
        Dim objDomainInfo As Object = Nothing

        'Must have a valid user name.
        'Do not care aboutthe password, it can be empty.
        If Not IsValidInput(txtUserName.Text) Then
            MsgBox("Enter a valid user name.", MsgBoxStyle.Exclamation, "SELLETO")
            Exit Sub
        End If

        'Try to open a connection
        'Buuttttt, open to a name.
        '
        strDomainName = m_objConnectAsObj.GetInfo(ConMGRProperty.ConMGRPropertyDomainName)

        'Will return User Name Blankie
        strUserName = Trim(txtUserName.Text)
        strPassword = Trim(txtPassword.Text)

        strHostName = m_objConnectAsObj.GetInfo(ConMGRProperty.ConMGRPropertyHostName)
        ' Without a host name from the info object, the user is told and the dialog stays open for
        ' another try.
        If Not (ISEmpty(strHostName)) Then

            '
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            ' Raised before the connection call, so a close request that arrives during it is
            ' refused by FormClosing.
            m_blnOKBtnPressCaught = True

            ' The user name and password are stored only when the connection opens. A failed
            ' connection (already reported by OpenLDAPConnectionEx) keeps the dialog open and
            ' sets no status.
            If OpenLDAPConnectionEx(strHostName, strUserName, strPassword) Then
                m_objConnectAsObj.SetInfo(ConMGRProperty.ConMGRPropertyUserName, strUserName)
                m_objConnectAsObj.SetInfo(ConMGRProperty.ConMGRPropertyPassword, strPassword)
            Else
                ' Restores the cursor and clears the flag so the user can correct the input and
                ' retry, or close the form.
                Cursor.Current = System.Windows.Forms.Cursors.Default
                m_blnOKBtnPressCaught = False
                Exit Sub
            End If
        Else
            MsgBox("Host name cannot be empty.", MsgBoxStyle.Exclamation, "SELLETO")
            Exit Sub
        End If

        Cursor.Current = System.Windows.Forms.Cursors.Default

        m_blnOKBtnPressCaught = False

        objDomain = Nothing
        If Not IsNothing(objDomainInfo) Then objDomainInfo = Nothing

        ' Connected is written only after a successful open; Close then runs FormClosing with the
        ' flag already cleared, so the close goes ahead.
        m_objConnectAsObj.SetInfo(ConMGRProperty.ConMGRPropertyConnectionStatus, ConMGRConnectionStatus.ConMGRConnectionStatusConnected)
        Me.Close()

    End Sub

    '
    '
    Private Sub frmConnectAs_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        If m_blnUserNameEnterCaught Then Exit Sub

        m_blnUserNameEnterCaught = True

        ' Paints the form before the label is filled and focus moves.
        Me.Refresh()

        ' The domain label text comes from the info object.
        If Not (m_objConnectAsObj Is Nothing) Then
            lblDomainName.Text = m_objConnectAsObj.GetInfo(ConMGRProperty.ConMGRPropertyDomainName)
            If txtUserName.Enabled Then txtUserName.Focus()
        Else
            MsgBox("Invalid input.", MsgBoxStyle.Exclamation, "SELLETO")
            Me.Close()
        End If

    End Sub

    '
    '
    Private Sub frmConnectAs_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' Both flags are reset on each load, so a reused form starts with a fresh guard and runs
        ' its Activated setup again.
        m_blnOKBtnPressCaught = False
        m_blnUserNameEnterCaught = False

        lblBanner.Text = m_strBanner

        If Not (m_objConnectAsObj Is Nothing) Then
            Dim strDomain As String
            strDomain = m_objConnectAsObj.GetInfo(ConMGRProperty.ConMGRPropertyDomainName)
            Me.Text = "Connect to " & Quotes(strDomain)
        End If

        ' Prefills the current Windows domain and user, for example "CORP\admin". This already
        ' passes IsValidInput when both variables are set.
        txtUserName.Text = Environ("USERDOMAIN") & "\" & Environ("USERNAME")

    End Sub

    '
    Private Sub frmConnectAs_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

        ' Keeps any cancellation already requested, and adds one while OK is connecting.
        If m_blnOKBtnPressCaught Then Cancel = True
        If Not m_blnOKBtnPressCaught Then
            ' Only a close with CloseReason None records a canceled login here; other reasons
            ' leave the info object unchanged, which is why the Cancel button sets the flag
            ' itself.
            If UnloadMode = System.Windows.Forms.CloseReason.None Then
                If Not (m_objConnectAsObj Is Nothing) Then m_objConnectAsObj.SetInfo(ConMGRProperty.ConMGRPropertyLoginCanceled, True)
            End If
        End If

        eventArgs.Cancel = Cancel
    End Sub

    '
    Private Sub UIToggler(ByRef intState As Short)
        ' Any intState other than 1 disables the user and password fields and their labels.
        txtUserName.Enabled = CBool(intState = 1)
        txtPassword.Enabled = CBool(intState = 1)
        lblUserName.Enabled = CBool(intState = 1)
        lblPassword.Enabled = CBool(intState = 1)

        ' IIf picks the OLE value of the Window colour when enabled and the Control colour
        ' otherwise, and FromOle turns it back into a Color.
        txtUserName.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(intState = 1, _
            System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), _
            System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))

        txtPassword.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(intState = 1, _
            System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), _
            System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))
    End Sub

    '
    Private Sub UIToggler2(ByRef blnState As Boolean)
        ' Works like UIToggler but takes a Boolean, and also covers the domain label and the OK
        ' button, so no connection can be started while the fields are disabled.
        txtUserName.Enabled = blnState
        txtUserName.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(blnState, _
            System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), _
            System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))

        txtPassword.Enabled = blnState
        txtPassword.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(blnState, _
            System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), _
            System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))

        lblDomainName.Enabled = blnState
        lblUserName.Enabled = blnState
        lblPassword.Enabled = blnState

        cmdOK.Enabled = blnState
    End Sub

    '
    Private Sub txtPassword_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPassword.Enter
        ' Selecting the whole text on entry lets typing replace it outright.
        txtPassword.SelectionStart = 0
        txtPassword.SelectionLength = Len(txtPassword.Text)
    End Sub

    '
    Private Sub txtUserName_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtUserName.Enter
        txtUserName.SelectionStart = 0
        txtUserName.SelectionLength = Len(txtUserName.Text)
    End Sub
#End Region
End Class
End Namespace
End Namespace
