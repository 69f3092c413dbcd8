Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

''' <summary>
''' The members of the collector's host selection page that its other pieces call and that stand
''' nowhere else: the VM counter categories, the host check the Next button starts, the domain
''' enumeration steps and the empty-node marker.
''' </summary>
Partial Public Class PgHostSelection
    Inherits Page

    ' Performance counter categories whose instances are the VMs of a host.
    Private Const KEY_DMAC_MEMORY As String = "Hyper-V Dynamic Memory VM"
    Private Const KEY_DMAC_PROCESSOR As String = "Hyper-V Hypervisor Virtual Processor"

    ' The page's one configured-host combo, under the other names the code reads it by.
    Private ReadOnly Property HostComboBox As ComboBox
        Get
            Return cboConfiguredHost
        End Get
    End Property
    Private ReadOnly Property cmbHostName As ComboBox
        Get
            Return cboConfiguredHost
        End Get
    End Property

    ' The Add Host tab's store-credentials and connect-as check boxes, error label and its text,
    ' and validating panel and its text, under the other names the code reads them by.
    Private ReadOnly Property lChkSav As CheckBox
        Get
            Return chkStoreApplet
        End Get
    End Property
    Private ReadOnly Property lrdoCurrentUser As CheckBox
        Get
            Return chkConnectas
        End Get
    End Property
    Private ReadOnly Property DockPanel8 As Label
        Get
            Return lblAddHostError
        End Get
    End Property
    Private ReadOnly Property lblError As AccessText
        Get
            Return lblAddHostText
        End Get
    End Property
    Private ReadOnly Property ProgStatus As StackPanel
        Get
            Return panelLoading
        End Get
    End Property
    Private ReadOnly Property txtDisplayStatusHost As TextBlock
        Get
            Return ProgressHostText
        End Get
    End Property

    ' The Select Hosts tab's one domain tree (its first item the root the domains go under), under
    ' the other name the code reads it by.
    Private ReadOnly Property tvHostSelection As TreeView
        Get
            Return tvwEnterprise
        End Get
    End Property

    ' The Add Domain dialog's (popupOOO) domain and password boxes, beside its OK, under the names
    ' its handlers (Add Domain, OK, the user combo's selection) read them by.
    Private ReadOnly Property txtDomain As TextBox
        Get
            Return txtAddDomainName
        End Get
    End Property
    Private ReadOnly Property txtPwd As PasswordBox
        Get
            Return txtdomainPassword
        End Get
    End Property

    ' The Add Domain dialog's (popupOOO) store-credentials check box, status text and OK, under
    ' the names its OK handler reads them by.
    Private ReadOnly Property ChkSav As CheckBox
        Get
            Return chkdomainStoreApplet
        End Get
    End Property
    Private ReadOnly Property txtDisplayStatus As TextBlock
        Get
            Return progresstext
        End Get
    End Property
    Private ReadOnly Property btnSavecred As Button
        Get
            Return btnDomainOk
        End Get
    End Property

#Region "Host check"
    ''' <summary>
    ''' Worker step of the Next button: the host and credentials it captured are checked and, for a
    ''' Hyper-V host, saved as a connection (CheckConnection).
    ''' </summary>
    Private Sub ValidateHost()
        _ServerName = m_strSelectedHost
        _DomainName = m_strUserName
        _GroupName = m_strPassword
        _IsNTLoginSelected = m_blnIsCurrentUser
        _IsLocalBinding = OptConnectToServer
        CheckConnection()
    End Sub

    Private Sub OnSuccessfulConnection()
        ProgStatus.Visibility = Visibility.Collapsed
        btnSav.IsEnabled = True
        txtHostName.Clear()
        txtCredPwd.Clear()
        SelectedHost = _ServerName
        ConfiguredHosts.Clear()
        mGlob.LoadHostFromDB(ConfiguredHosts, "VM Performance Analyzer", False)
        LoadComboData(ConfiguredHosts)
    End Sub

    Private Sub OnFailedCredentials()
        ProgStatus.Visibility = Visibility.Collapsed
        btnSav.IsEnabled = True
        DockPanel8.Visibility = Visibility.Visible
        lblError.Text = "'" & _ServerName & "' is not a Hyper-V host or cannot be reached."
    End Sub
#End Region

#Region "Domain enumeration"
    ''' <summary>Worker step: the domains of the browser service.</summary>
    Private Sub EnumDomainsByBrowserService(ByVal lstDomains As List(Of String), ByVal dictDomains As Dictionary(Of String, Boolean))
        mGlob.GetDomainsForBrowserService(lstDomains, "computers", False)
        Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = 0
    End Sub

    ''' <summary>Worker step: the domains and hosts Active Directory gives.</summary>
    Private Sub EnumDomainsByActiveDirectory(ByVal lstDomains As List(Of String), ByVal dictDomains As Dictionary(Of String, Boolean))
        mGlob.GetDomainsAD(dictDomains, "computers", False)
        Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = 1
    End Sub

    ''' <summary>Continuation of the enumeration: the tree replaces the loading control.</summary>
    Private Sub ShowEnumeratedDomains(ByVal lstDomains As List(Of String), ByVal dictDomains As Dictionary(Of String, Boolean))
        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                 FillTreeViewNodes(lstDomains, dictDomains)
                                                 spFinal.Children.Clear()
                                                 spFinal.Visibility = Visibility.Collapsed
                                                 tvMain.Visibility = Visibility.Visible
                                                 btnCancel.Visibility = Visibility.Visible
                                             End Sub))
    End Sub

    ''' <summary>End of the server listing of the expanded domain: its hosts go under it.</summary>
    Private Sub UpdateStatus()
        AddNodesForAD(Me.DomainItem, Me.SelectedDomain, Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding)
    End Sub

    Private Sub StatusPropertyClear()
        objStatusUpdater.OnProcessStatusUpdate(String.Empty)
    End Sub

    ''' <summary>A domain node that got no host shows "No Host Found".</summary>
    Private Sub UpdateEmptyNode(ByVal tvItem As TreeViewItem)
        Dim sp As New StackPanel
        sp.Orientation = Orientation.Horizontal
        Dim img As New Image
        img.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
        img.Height = 15
        sp.Children.Add(img)
        Dim tb As New TextBlock
        tb.Text = "No Host Found"
        sp.Children.Add(tb)
        Dim item As New TreeViewItem
        item.Header = sp
        item.Tag = "NoHost"
        item.Margin = New Thickness(4)
        tvItem.Items.Add(item)
        tvItem.IsExpanded = True
    End Sub
#End Region

End Class
