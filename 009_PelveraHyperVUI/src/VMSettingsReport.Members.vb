Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

' The domain sign-in values the connect and validate handlers copy from the controls, and the
' steps that run the host look-ups off the UI thread.
Partial Public Class VMSettingsReport

    Private strTempDomain As String = ""
    Private strDomainUserName As String = ""
    Private strDomainPassword As String = ""
    Private blnDefault As Boolean
    Private blnRemember As Boolean
    ''' <summary>Set while the sign-in popup of a domain is being answered again.</summary>
    Private IsRefreshingAuthDomain As Boolean
    ''' <summary>The hosts the add-host window configures, host name to its details: DictAllHostNames (set in New).</summary>
    Private lstConfiguredHost As Dictionary(Of String, String)

    ' The popups' one domain name, password and user name boxes, under the other names the code
    ' reads them by.
    Private ReadOnly Property txtDomain As TextBox
        Get
            Return txtAddDomainName
        End Get
    End Property
    Private ReadOnly Property txtDomainAdminPassword As PasswordBox
        Get
            Return txtdomainPassword
        End Get
    End Property
    Private ReadOnly Property txtDomainUserName As TextBox
        Get
            Return txtUserName
        End Get
    End Property
    ' The popups' one connect-as box, remember box and error label, under the other names the
    ' code reads them by.
    Private ReadOnly Property chkDefaultUser As CheckBox
        Get
            Return chkDomainConnectas
        End Get
    End Property
    Private ReadOnly Property chkRememberUserName As CheckBox
        Get
            Return chkdomainStoreApplet
        End Get
    End Property
    Private ReadOnly Property tvlidationErrormessage As Label
        Get
            Return lblError
        End Get
    End Property
    ' The Select Hosts tab's one domain tree (root ParentHost), under the other name the code reads it by.
    Private ReadOnly Property tvDomains As TreeView
        Get
            Return tvwEnterprise
        End Get
    End Property
    ' The Add Host tab's one host name, password, connect-as and store boxes, under the other
    ' names the code reads them by.
    Private ReadOnly Property txtHost As TextBox
        Get
            Return txtHostName
        End Get
    End Property
    Private ReadOnly Property passPassword As PasswordBox
        Get
            Return txtPassword
        End Get
    End Property
    Private ReadOnly Property chkRunWithDiffCredentials As CheckBox
        Get
            Return chkConnectas
        End Get
    End Property
    Private ReadOnly Property chkbtnCopyProfile As CheckBox
        Get
            Return chkStoreApplet
        End Get
    End Property

    Private Sub StartHostEnumerationInBrowserService()
        HostEnumerationInBrowserService(_SelectedTreeViewItem, SelectedDomain)
    End Sub

    Private Sub StartHostEnumerationInActiveDirectory()
        HostEnumerationInActiveDirectory(_SelectedTreeViewItem, SelectedDomain)
    End Sub

    ''' <summary>The computers of the signed-in domain, read from Active Directory into the server table.</summary>
    Private Sub EnumerateComputerHosts()
        Dim dictComputers As New Dictionary(Of String, Boolean)
        mGlob.GetDomainsAD(dictComputers, "computers", False)
    End Sub

    ''' <summary>After a look-up the host node shows its "No Host Found" row when nothing was added.</summary>
    Private Sub UpdateTreeView(ByVal tskDone As Task)
        Dispatcher.Invoke(New Action(AddressOf MarkNoHost))
    End Sub

    Private Sub UpdateComputersTreeView(ByVal tskDone As Task)
        Dispatcher.Invoke(New Action(AddressOf MarkNoHost))
    End Sub

    Private Sub ShowProgress(ByVal strText As String)
        progresstext.Text = strText
        progress.IsIndeterminate = True
        panelLoadin.Visibility = Visibility.Visible
        lblError.Content = ""
    End Sub

    Private Sub HideProgress()
        progress.IsIndeterminate = False
        panelLoadin.Visibility = Visibility.Collapsed
        Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub StartAddHost()
        ShowProgress("Adding host '" & strName & "'...")
    End Sub

    Private Sub StartEdiHost()
        ShowProgress("Updating host '" & strName & "'...")
    End Sub

    ''' <summary>The host was added: the panel closes and the host list is drawn again with it.</summary>
    Private Sub StopAddHost()
        HideProgress()
        FillTreeviewNodes(lstConfiguredHost)
    End Sub

    Private Sub NotHyperVHost()
        HideProgress()
        lblError.Content = "'" & strName & "' is not a Hyper-V host or cannot be reached with the given credentials."
    End Sub

    Private Sub StopEdiHost()
        HideProgress()
        lblError.Content = "'" & strName & "' is not a Hyper-V host; its details were not changed."
    End Sub

    Private Sub StartDomainConnect()
        ShowProgress("Connecting to '" & SelectedDomain & "' domain...")
    End Sub

    Private Sub StartDomainBind()
        ShowProgress("Collecting host list for '" & SelectedDomain & "' domain...")
    End Sub

    Private Sub StopDomainBind()
        HideProgress()
    End Sub

    Private Sub HostbrowsingStartBind()
        ShowProgress("Collecting VM list for '" & SelectedHost & "' host...")
    End Sub

    Private Sub HostbrowsingStopBind()
        HideProgress()
    End Sub

    ''' <summary>
    ''' Saves the confirmed host (its version, the credential profile when asked, the connection
    ''' row) and tells whether the connection table now holds it.
    ''' </summary>
    Private Function QueryForHostDetails(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal blnLocalCred As Boolean, ByVal blnProfileCred As Boolean) As Boolean
        AddHostIntoConnectionTable(strHostName, strUserName, strPassword, blnLocalCred, blnProfileCred)
        Return ADConnectionManager.ConnectionTable IsNot Nothing AndAlso ADConnectionManager.ConnectionTable.Select("[Domain Name]=" & Quotes(strHostName)).Length > 0
    End Function

End Class
