' A WPF user control for VM settings reports, pairing a host tree view with a tab control of
' report panels that carry refresh, email and export actions. The constructor stores the report
' name, which also serves as the resource category, and points several shared names at a single
' host dictionary. On the first Loaded event the control sets up its data handler for that
' category, checks the database or SQL tables, reads hosts into the dictionary and builds the tree
' from it. Selection state such as domain, host, date, query and database name lives in public
' properties, and the email and export handlers pass it on. ValidateToolBarControls enables those
' two buttons only when the current tab's list view has rows.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common

Partial Public Class VMSettingsReport
    Inherits System.Windows.Controls.UserControl

#Region " PRIVATE DECLARATION"
    Private Const cReportName As String = "VMSettingsReport"
    Private m_ReportName As String
    ''' <summary>
    ''' Guards the one-time setup in ReportCollection_Loaded, because WPF raises Loaded again each
    ''' time the control re-enters the visual tree.
    ''' </summary>
    Private bIsLoaded As Boolean = False
    ''' <summary>
    ''' Comes from the constructor's report name and is the category that SetDataHandler and the
    ''' database checks receive at load time.
    ''' </summary>
    Public ResourceCategoryName As String
    Public GDt_TreeLastRefresh As DateTime
    Private ArrReportStart As New List(Of String)
    Private ArrReportEnd As New List(Of String)
    Private WithEvents mBackgroundWorker As BackgroundWorker
    Private WithEvents objProcessingDlg As ProgressDialog
    Private dlg02 As mGlob.GetDomainsData = New mGlob.GetDomainsData
    Private DictDomainNamesAndStatus As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private WithEvents objStatusUpdater As New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
    Private mUserName As String
    Private mPassword As String
    Private mIsLocalCredential As Boolean

    Private cdtCollectedDate As DataTable

    Private bindDuplicateList As Boolean
    Public AlreadyExpandedList As New List(Of TreeViewItem)
    ''' <summary>
    ''' Cleared and refilled from the database on first load, then handed to FillTreeviewNodes to
    ''' build the host tree.
    ''' </summary>
    Private DictAllHostNames As New Dictionary(Of String, String)
    Private LastRefreshedVmCategoryHosts As New Dictionary(Of String, String())
    Private LastRefreshedDcCategoryHosts As New Dictionary(Of String, String())
    Private PrevSelectedItem As TreeViewItem
    Private SelectedDomainNname As String
    Private SelectedHostName As String
    Private SelectedVirtualMachineName As String
    Private IsLocalNamespace As Boolean
    Private UseCurrentCredential As Boolean
    Private IsValidCredential As Boolean = False
    Private ReportOperationId As String = ""

#End Region

#Region " CONTROLS"
#End Region

#Region " PUBLIC PROPERTIES"
    Private m_ScanProfileName As String
    Private mReportViewerSQLQuery As String
    Private mReportDBName As String
    Public Property Username() As String
        Get
            Return mUserName
        End Get
        Set(ByVal value As String)
            mUserName = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property
    ''' <summary>
    ''' Values pass through VB's implicit String/Boolean conversion, so the getter yields "True" or
    ''' "False" and the setter accepts only strings that convert to a Boolean.
    ''' </summary>
    Public Property IsLocalCredential() As String
        Get
            Return mIsLocalCredential
        End Get
        Set(ByVal value As String)
            mIsLocalCredential = value
        End Set
    End Property
    Public Property ReportName() As String
        Get
            Return m_ReportName
        End Get
        Set(ByVal value As String)
            m_ReportName = value
        End Set
    End Property
    Private mSelectedDomain As String
    Public Property SelectedDomain As String
        Get
            Return mSelectedDomain
        End Get
        Set(value As String)
            mSelectedDomain = value
        End Set
    End Property
    Private mSelectedHost As String
    Public Property SelectedHost As String
        Get
            Return mSelectedHost
        End Get
        Set(value As String)
            mSelectedHost = value
        End Set
    End Property
    Private mSelectedVM As String
    Public Property SelectedVM As String
        Get
            Return mSelectedVM
        End Get
        Set(value As String)
            mSelectedVM = value
        End Set
    End Property

    Private mReportStatus As String
    Public Property ReportStatus As String
        Get
            Return mReportStatus
        End Get
        Set(value As String)
            mReportStatus = value
        End Set
    End Property
    Private mReportDate As String
    Public Property ReportDate As String
        Get
            Return mReportDate
        End Get
        Set(value As String)
            mReportDate = value
        End Set
    End Property

#End Region

    Private mReportHeaderName As String
    Public Property ReportHeaderName As String
        Get
            Return mReportHeaderName
        End Get
        Set(value As String)
            mReportHeaderName = value
        End Set
    End Property

    ''' <summary>
    ''' strReportName becomes both ReportName and ResourceCategoryName; ResourceCategoryName is
    ''' public, so a caller can change it before the control loads and the load-time setup will use
    ''' the new value.
    ''' </summary>
    Public Sub New(ByVal strReportName As String)
        InitializeComponent()
        ' The window's one host dictionary, under the other names the code reads it by.
        cha = DictAllHostNames
        _DomainStore = DictAllHostNames
        lstConfiguredHost = DictAllHostNames
        Me.m_ReportName = strReportName
        ResourceCategoryName = strReportName
    End Sub

    Public Property ScanProfileName As String
        Get
            Return m_ScanProfileName
        End Get
        Set(value As String)
            m_ScanProfileName = value
        End Set
    End Property

    Public Property ReportViewerSQLQuery As String
        Get
            Return mReportViewerSQLQuery
        End Get
        Set(value As String)
            mReportViewerSQLQuery = value
        End Set
    End Property

    Public Property ReportDBName As String
        Get
            Return mReportDBName
        End Get
        Set(value As String)
            mReportDBName = value
        End Set
    End Property

#Region "Properties"

    Private Sub ReportCollection_Loaded(ByVal sender As Object, _
    ByVal e As System.Windows.RoutedEventArgs)
        ' Runs on every Loaded, not only the first, so the first report tab is shown whenever the
        ' control reappears.
        ReportTabControl.SelectedIndex = 0
        If bIsLoaded = False Then
            ' Setup order is data handler, database check, host load, tree build, then toolbar
            ' state.
            SetDataHandler(Me, ResourceCategoryName)
            ArrReportStart.Clear()
            ' A BackEndDatabase of 0 selects CheckDb; any other value selects the SQL table check.
            If ADConnectionManager.BackEndDatabase = 0 Then
                GObj_DataHandler.CheckDb(ResourceCategoryName)
            Else
                GObj_DataHandler.CheckSQLDBTables(ResourceCategoryName)
            End If
            ReportTreeView = tvwConfiguredHost
            ' Clearing first means the dictionary holds only what LoadHostFromDB reads on this
            ' pass.
            DictAllHostNames.Clear()
            LoadHostFromDB(DictAllHostNames, "VM Reports", False)
            FillTreeviewNodes(DictAllHostNames)
            ' Set only after the tree is built, so an exception above leaves the flag False and
            ' the next Loaded runs the setup again.
            bIsLoaded = True
            ValidateToolBarControls()
        End If
    End Sub

    ''' <summary>
    ''' sender is late-bound, so any element with a ContextMenu works; the menu is anchored to that
    ''' element and opened directly below it.
    ''' </summary>
    Private Sub lstCollection_ContextMenu(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        sender.ContextMenu.IsEnabled = True
        sender.ContextMenu.PlacementTarget = sender
        sender.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
        sender.ContextMenu.IsOpen = True
    End Sub
    Private Sub lstConifureDisplay_ContextMenu(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        chkStoreApplet.IsChecked = True
        cbodomainUserName.SelectedIndex = 0
        LoadExistingProfiles(cbodomainUserName)
        LoadProgressPanel.Visibility = System.Windows.Visibility.Visible
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RefreshData()
    End Sub

    Private Sub btnEmail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Emails the current report using the selection properties set on this control; the empty
        ' strings, flags and Nothing are fixed arguments.
        EmailReportViewerDataEXUpdatedForReports(ReportName, ReportViewerSQLQuery, ReportDBName, "", SelectedDomain, "", False, False, ReportDate, SelectedHost, True, Nothing)
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Export takes the same selection properties as email, plus the application path from
        ' mGlob.CurrentPath and the collected-date table.
        Dim objExportSettings As New ExportSettingsInfo
        objExportSettings.DomainName = SelectedDomain
        objExportSettings.HostName = SelectedHost
        objExportSettings.ReportGenerateDate = ReportDate
        objExportSettings.ApplicationDirectoryPath = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
        objExportSettings.ReportName = ReportName
        ExportReportUsingReportServicesForReports(objExportSettings, ReportDBName, ReportViewerSQLQuery, True, cdtCollectedDate)
    End Sub
    ''' <summary>
    ''' Finds the selected tab's ListView and toolbar by walking its children, then enables export
    ''' and email only when that ListView has items.
    ''' </summary>
    Public Sub ValidateToolBarControls()
        Dim bReportNotAvailable As Boolean = False
        Dim lstView As ListView = Nothing
        Dim objReportView As Object = Nothing
        ' If no ToolBar is found, the IsEnabled assignments at the end land on these unattached
        ' buttons rather than on Nothing.
        Dim btnExport As New System.Windows.Controls.Button
        Dim btnEmail As New System.Windows.Controls.Button
        ' A JobPanel tab holds its panel one level deeper, so its children are read from
        ' Content.Content; other tabs expose them from Content directly.
        If TypeOf ReportTabControl.SelectedItem.content Is JobPanel Then
            ReportTreeView = tvwConfiguredHost

            ReportTab = ReportTabControl

            For Each obj As Object In ReportTabControl.SelectedItem.Content.Content.Children
                ' Matching on the full type name accepts only an exact ListView, not a derived
                ' type, and the first match ends the search.
                If obj.GetType.ToString = "System.Windows.Controls.ListView" Then
                    lstView = obj
                    Exit For
                End If
            Next
        Else
            For Each obj As Object In ReportTabControl.SelectedItem.Content.Children
                If obj.GetType.ToString = "System.Windows.Controls.ListView" Then
                    lstView = obj
                    Exit For
                End If
            Next
        End If

        ' Example: a ListView with 3 rows gives True and enables both buttons; an empty ListView,
        ' or none at all, gives False.
        If Not lstView Is Nothing Then
            If lstView.HasItems Then
                bReportNotAvailable = True
            Else
                bReportNotAvailable = False
            End If
        Else
            bReportNotAvailable = False
        End If
        If TypeOf ReportTabControl.SelectedItem.Content Is JobPanel Then
            For Each obj As Object In ReportTabControl.SelectedItem.content.content.children
                If (obj).GetType.ToString = "System.Windows.Controls.StackPanel" Then
                    For Each objChild As Object In (obj).Children
                        If objChild.GetType.ToString = "System.Windows.Controls.ToolBar" Then
                            ' Buttons are looked up by name through the toolbar's FindName, which
                            ' searches its namescope.
                            btnExport = CType(objChild.FindName("btnExport"), System.Windows.Controls.Button)

                            btnEmail = CType(objChild.FindName("btnEmail"), System.Windows.Controls.Button)

                            ' Exit For leaves only the inner loop, so a later StackPanel holding a
                            ' ToolBar would replace these buttons.
                            Exit For
                        End If
                    Next
                End If

            Next
        Else
            ' Same search as the JobPanel branch, one Content level shallower.
            For Each obj As Object In ReportTabControl.SelectedItem.content.children
                If obj.GetType.ToString = "System.Windows.Controls.StackPanel" Then
                    For Each objChild As Object In obj.Children
                        If objChild.GetType.ToString = "System.Windows.Controls.ToolBar" Then
                            btnExport = CType(objChild.FindName("btnExport"), System.Windows.Controls.Button)

                            btnEmail = CType(objChild.FindName("btnEmail"), System.Windows.Controls.Button)

                            Exit For
                        End If
                    Next
                End If
            Next
        End If
        ' Both buttons always share one enabled state.
        btnExport.IsEnabled = bReportNotAvailable
        btnEmail.IsEnabled = bReportNotAvailable
    End Sub

    Private Sub txtSearchBox_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    Private Sub txtSearchBox_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    Private Sub ReportTabControl_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ReportTabControl.SelectionChanged
        ' SelectionChanged bubbles, so selections in list views or combo boxes inside a tab also
        ' arrive here; checking the original source's name keeps only tab switches.
        If String.Equals(e.OriginalSource.Name.ToString, "ReportTabControl", StringComparison.InvariantCultureIgnoreCase) = True Then
            ValidateToolBarControls()
        End If
    End Sub

#End Region

End Class
