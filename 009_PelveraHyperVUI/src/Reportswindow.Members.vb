Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

' The steps of the host and domain work that the status updater runs off the UI thread, shown
' through the loading panel of the host pane, and the row and node helpers the trees join.
Partial Public Class Reportswindow

    ''' <summary>The node a drag of the module browser starts from; selecting it loads nothing.</summary>
    Private _dragStartAdditionNode As TreeViewItem

    ' The window's one host tree and one report tab control, under the other names the code reads
    ' them by (a JobPanel may set tvwConfiguredHost and ReportTabControl to the shown report's).
    Private ReadOnly Property tvHost As TreeView
        Get
            Return tvwConfiguredHost
        End Get
    End Property
    Private ReadOnly Property ReportTabs As TabControl
        Get
            Return ReportTabControl
        End Get
    End Property
    Private ReadOnly Property tbcReports As TabControl
        Get
            Return ReportTabControl
        End Get
    End Property
    Private ReadOnly Property tvResources As TabControl
        Get
            Return ReportTabControl
        End Get
    End Property
    Private ReadOnly Property tvReports As TabControl
        Get
            Return ReportTabControl
        End Get
    End Property
    Private ReadOnly Property cboSearchSelection As TabControl
        Get
            Return ReportTabControl
        End Get
    End Property

    ' The Select Hosts tab's one domain tree (root ParentHost), under the other name the code reads it by.
    Private ReadOnly Property tvDomains As TreeView
        Get
            Return tvwEnterprise
        End Get
    End Property

    ' The Add Host tab's user box (the one its Save reads), under the name its SelectionChanged reads.
    Private ReadOnly Property cboUserName As ComboBox
        Get
            Return addAuthenticateComboBox
        End Get
    End Property

    Private Sub ShowProgress(ByVal strText As String)
        progresstext.Text = strText
        progress.IsIndeterminate = True
        panelLoadin.Visibility = Visibility.Visible
        lblError.Content = ""
    End Sub

    Private Sub ManageProgPnl()
        ShowProgress("Adding host '" & AddHostName & "'...")
    End Sub

    Private Sub EditProgPnl()
        ShowProgress("Updating host '" & AddHostName & "'...")
    End Sub

    Private Sub ConnectDomainCheck()
        ShowProgress("Connecting to '" & SelectedDomain & "' domain...")
    End Sub

    Private Sub GetHostsinDomainForBrowserProgPnl()
        ShowProgress("Collecting host list for '" & SelectedDomain & "' domain...")
    End Sub

    ''' <summary>The host was added: the panel closes and the host list is drawn again with it.</summary>
    Private Sub IconActioned()
        StopProgress()
        popup.Visibility = Visibility.Collapsed
        FillTreeViewNodes(ConfiguredHosts)
    End Sub

    Private Sub NotHyperVMachine()
        StopProgress()
        lblError.Content = "'" & AddHostName & "' is not a Hyper-V host or cannot be reached with the given credentials."
    End Sub

    Private Sub EditHostNotHyperVMachine()
        StopProgress()
        lblError.Content = "'" & AddHostName & "' is not a Hyper-V host; its details were not changed."
    End Sub

    Private Sub StopProgress()
        progress.IsIndeterminate = False
        panelLoadin.Visibility = Visibility.Collapsed
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>The domain's hosts were read into DomainHosts: the wait ends and a domain with none is marked.</summary>
    Private Sub ProcessDictionary()
        Mouse.OverrideCursor = Nothing
        If ExpandedNode IsNot Nothing Then Emptyhost(ExpandedNode)
    End Sub

    ''' <summary>
    ''' One host row under the domain node, checked to be added, with the domain and credentials it
    ''' was listed with in its Tag (as the rows that AddNodesForAD writes).
    ''' </summary>
    Private Sub AddTreeViewitemHost(ByVal strHost As String, ByVal trvParent As TreeViewItem, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal blnLocalCred As Boolean)
        Dim objHeader As New StackPanel With {.Orientation = Orientation.Horizontal}
        Dim chkHost As New CheckBox With {.Height = 15, .Content = strHost, .Margin = New Thickness(5, 0, 0, 0)}
        AddHandler chkHost.Checked, AddressOf tvDomains_Checked
        AddHandler chkHost.Unchecked, AddressOf tvDomains_UnChecked
        chkHost.Tag = New String() {strDomainName, strUserName, strPassword, CStr(blnLocalCred)}
        objHeader.Children.Add(chkHost)
        trvParent.Items.Add(New TreeViewItem With {.Header = objHeader, .Tag = "HOST", .Margin = New Thickness(4)})
    End Sub

    ''' <summary>
    ''' A host with no stored way to bind: its VMs are not listed, and the credentials popup asks
    ''' for an account to connect with.
    ''' </summary>
    Private Sub HandleHostBindingFailure(ByVal objHostNode As TreeViewItem, ByVal lstVMs As List(Of String))
        objHostNode.Items.Clear()
        If lstVMs IsNot Nothing Then lstVMs.Clear()
        txtUserName.Text = SelectedHost
        cboCredentialUserName.IsEnabled = False
        popCredential.IsOpen = True
        popCredential.StaysOpen = True
    End Sub

    Private Sub ShowAddRemoveButton(ByVal sender As Object, ByVal e As MouseEventArgs)
        CType(sender, StackPanel).Children(2).Visibility = Visibility.Visible
    End Sub

    Private Sub HideAddRemoveButton(ByVal sender As Object, ByVal e As MouseEventArgs)
        CType(sender, StackPanel).Children(2).Visibility = Visibility.Collapsed
    End Sub

    Private Sub StartHostEnumerationInBrowserService()
        HostEnumerationInBrowserService(mActiveDirNode, SelectedDomain)
    End Sub

    Private Sub StartHostEnumerationInActiveDirectory()
        HostEnumerationInActiveDirectory(mActiveDirNode, SelectedDomain)
    End Sub

    ' The domain sign-in the domain popups copy from their controls on the UI thread, for the
    ' connect and validate steps that run on worker tasks.
    Private enterdomain As String = ""
    Private DomainUserName As String = ""
    Private validationbit As Boolean
    Private SaveinToFile As Boolean
    ''' <summary>Set while a domain is being validated in the validate popup.</summary>
    Private bIsValidating As Boolean

    ''' <summary>The domains kept in the connection table (rows not marked as hosts), in the domain list.</summary>
    Private Sub bindcombo()
        cboDomain.Items.Clear()
        If ADConnectionManager.ConnectionTable Is Nothing Then Exit Sub
        For Each row As DataRow In ADConnectionManager.ConnectionTable.Rows
            Dim blnHost As Boolean = ADConnectionManager.ConnectionTable.Columns.Contains("IsHost") AndAlso Not IsDBNull(row("IsHost")) AndAlso CBool(row("IsHost"))
            If Not blnHost AndAlso Not cboDomain.Items.Contains(row("Domain Name").ToString()) Then cboDomain.Items.Add(row("Domain Name").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Validates and connects the domain entered in the validate popup (on a worker task); on
    ''' success the popup closes and the domain list is read again, otherwise the reason shows.
    ''' </summary>
    Private Sub ConnectToDomain()
        Dim strErrorMessage As String = ""
        Dim blnConnected As Boolean = CanConnectToDomain(strErrorMessage) AndAlso ConnectToServerWithUpdater(strErrorMessage)
        Dispatcher.Invoke(Sub()
                              Previousbutton.IsEnabled = True
                              If blnConnected Then
                                  Validatedomalert.Visibility = Visibility.Collapsed
                                  AddDomAdd.IsEnabled = True
                                  ValidateDomainPopup.IsOpen = False
                                  ValidateDomainPopup.StaysOpen = False
                                  bIsValidating = False
                                  RefreshDomain()
                              Else
                                  ValidatedomalertText.Text = strErrorMessage
                              End If
                          End Sub)
    End Sub

End Class
