Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' The members of the host/domain selection page that its other pieces call and that stand
''' nowhere else: the context fields the domain validation reads, the host and domain listings the
''' worker tasks fill, and the status steps they hand back to the page.
''' </summary>
Partial Public Class pgDomainSelection
    Inherits System.Windows.Controls.Page

    ' Domain and credentials copied from the controls before the validation task starts.
    Private StrDomain As String = String.Empty
    Private strContextUser As String = String.Empty
    Private strContextPassword As String = String.Empty
    Private UseCurrentContext As Boolean
    Private UseNewContext As Boolean
    Private blnContextPasswordEmpty As Boolean
    Private ExistingUserName As Boolean
    Private blnCboDomainUserNameOpen As Boolean
    ' Set once the VMs of a host were read (LoadVMs).
    Private ConnAreaStatus As Boolean
    ' Connected domains/hosts (name to display name) and what their enumeration found; an added
    ' host goes into the page's host list NetBrowserHost (the constructor points it there).
    Private dictConnectedDomain As New Dictionary(Of String, String)
    Private lstConnectedDomain As New List(Of String)
    Private dictConnectedHyperVHost As New Dictionary(Of String, Boolean)
    Private lstConnectedHyperVHost As New List(Of String)
    ' Whether a listing replaces the nodes already shown.
    Private dummy As Boolean

#Region "Host and domain listing"
    ''' <summary>
    ''' Lists the domains of the browser service into lstDomains (worker thread).
    ''' </summary>
    Private Sub GetHostFromDomains(ByVal dictDomains As IDictionary, ByVal lstDomains As List(Of String), ByVal dictHosts As Dictionary(Of String, Boolean), ByVal lstHosts As List(Of String), ByVal blnRefresh As Boolean)
        Try
            If blnRefresh Then lstDomains.Clear()
            mGlob.GetDomainsForBrowserService(lstDomains, "computers", False)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostFromDomains")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the domains and hosts Active Directory gave into dictHosts (True marks a host), and
    ''' the host names into lstHosts (worker thread).
    ''' </summary>
    Private Sub GetHostFromADs(ByVal dictDomains As IDictionary, ByVal lstDomains As List(Of String), ByVal dictHosts As Dictionary(Of String, Boolean), ByVal lstHosts As List(Of String), ByVal blnRefresh As Boolean)
        Try
            If blnRefresh Then dictHosts.Clear()
            mGlob.GetDomainsAD(dictHosts, "computers", False)
            For Each kvp As KeyValuePair(Of String, Boolean) In dictHosts
                If kvp.Value AndAlso Not lstHosts.Contains(kvp.Key) Then lstHosts.Add(kvp.Key)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostFromADs")
        End Try
    End Sub

    ''' <summary>
    ''' Continuation of a listing task: shows the domains (browser service) or the domains and hosts
    ''' (Active Directory) in the host tree and drops the loading control.
    ''' </summary>
    Private Sub GetHostFromDomainsContinue(ByVal blnRefresh As Boolean, ByVal lstDomains As List(Of String), ByVal dictNodes As IDictionary)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                 Dim dictTree As New Dictionary(Of String, Boolean)
                                                 For Each key As Object In dictNodes.Keys
                                                     Dim value As Object = dictNodes(key)
                                                     dictTree(CStr(key)) = If(TypeOf value Is Boolean, CBool(value), True)
                                                 Next
                                                 FillTreeViewNodes(lstDomains, dictTree)
                                                 treeviewCol.Children.Clear()
                                                 treeviewCol.Visibility = Visibility.Collapsed
                                                 hostlists.Visibility = Visibility.Visible
                                             End Sub))
    End Sub

    ''' <summary>End of the server listing of a domain: its hosts go under the expanded node.</summary>
    Private Sub LoadServersCompleted()
        AddNodesForAD(ParentNode, SelectedDomain, ADConnectionManager.IsLocalBinding)
        Mouse.OverrideCursor = Nothing
    End Sub
#End Region

#Region "Status steps"
    ''' <summary>Result of the domain validation task, on the page's thread.</summary>
    Private Sub UpdateValidateStatus(ByVal blnValidated As Boolean, ByVal strError As String)
        pnlCaption.Visibility = Visibility.Collapsed
        dlgDomainSelection.IsEnabled = True
        If blnValidated Then
            tbError.Visibility = Visibility.Collapsed
            subOverlayedGrid.Visibility = Visibility.Collapsed
            RefreshDomain()
        Else
            tbError.Content = strError
            tbError.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub AddHostEnableStatusBar()
        lblError.Visibility = Visibility.Collapsed
        LoadingPanel.Visibility = Visibility.Visible
        btnSav.IsEnabled = False
    End Sub

    Private Sub AddHostDisableStatusBar()
        LoadingPanel.Visibility = Visibility.Collapsed
        btnSav.IsEnabled = True
        FillTreeviewNodes(NetBrowserHost)
    End Sub

    Private Sub AddHostShowErrMsg()
        LoadingPanel.Visibility = Visibility.Collapsed
        btnSav.IsEnabled = True
        lblError.Content = "'" & HostName & "' is not a Hyper-V host or cannot be reached."
        lblError.Visibility = Visibility.Visible
    End Sub

    Private Sub EditHostEnableStatusBar()
        AddHostEnableStatusBar()
    End Sub

    Private Sub EditHostShowErrMsg()
        AddHostShowErrMsg()
    End Sub

    Private Sub ConnectDomainEnableStatusBar()
        progressDomaintext.Text = "Contacting '" & SelectedDomain & "' Domain..."
        panelConnectLoading.Visibility = Visibility.Visible
    End Sub
#End Region

End Class
