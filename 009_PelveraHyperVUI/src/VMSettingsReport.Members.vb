Imports System.Windows.Controls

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
    ''' <summary>The hosts the add-host window configures, host name to its details.</summary>
    Private lstConfiguredHost As New Dictionary(Of String, String)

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

End Class
