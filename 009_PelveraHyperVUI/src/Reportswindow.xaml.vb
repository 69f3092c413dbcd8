' Provides a WPF report view with a tab control. Its Chart tab draws one field for one host, and
' its other tabs show data for the domain, host and VM selected in a host tree. On the first
' Loaded event it arranges the tabs, sets the data handler for the report category, checks the
' Access or SQL tables, loads the hosts into dictHosts and builds the tree. Each later Loaded
' event only sets the handler again. Changing tabs either refills the field and host lists and
' charts the first host, or reselects the stored nodes and reloads the tab. Tree work is queued on
' the dispatcher, and the chart can be saved as a PNG-encoded image.
Imports System.Data.OleDb

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls.DataVisualization.Charting

Imports System.ComponentModel
Imports Pelvera.Hyper_V.Controls.Reporting

Imports Microsoft.Win32
Imports System.IO
Imports Pelvera.Hyper_V.Controls
Imports Pelvera.Windows.Application.UI
Imports Hyper_V_Suite_Common

Imports Pelvera.Hyper_V.Controls.Monitoring.AttributeTypeEditor


''' <summary>
''' Interaction logic for Reportswindow.xaml
''' </summary>
Partial Public Class Reportswindow


    Inherits System.Windows.Controls.UserControl
    Implements IActions

#Region "Global Variables"

    Private Const mstr_ModuleName As String = "Reportswindow"

    Private mstr_ReportName As String
    ''' <summary>
    ''' Guards the one-time setup in UserControl_Loaded, because WPF can raise Loaded again whenever
    ''' the control is re-attached to a visual tree.
    ''' </summary>
    Private b_Flag_Loaded As Boolean = False
    Public ResourceCategoryName As String
    ''' <summary>
    ''' Set once, when the tree is first built in UserControl_Loaded.
    ''' </summary>
    Public GDt_TreeLastRefresh As DateTime
    Dim AlreadyDisplayedList As New List(Of String)
    Dim SelectDominList As New List(Of String)

    Private MstrSelectedDomain As String
    Private MstrSelectedHost As String
    Private MstrSelectedVM As String
    Private mobjLastHeaderClicked As System.Windows.Controls.GridViewColumnHeader = Nothing
    Private menmLastDirection As System.ComponentModel.ListSortDirection = System.ComponentModel.ListSortDirection.Ascending

    Private msStrReportStatus As String
    Private msStrReportDate As String
    Dim msStrReportInfo As String
    Dim msStrReportViewerSQLQuery As String
    Dim msStrReportDBName As String
    Dim msStrScanProfileName As String

    Private MblnDateFlag As Boolean
    Private mblnSelectAll As Boolean 'For Select or UnSelect All
    Private dlg02 As New GetDomainsData

    Dim HostCollection As New Dictionary(Of String, String)

    Public Property Username As String
    Public Property Password As String

    Private mblnIsLocalCredential As Boolean
    ''' <summary>
    ''' Holds the trimmed header of the last tab handled. It starts as Nothing, so the first tab
    ''' selected is always handled, and reselecting the same tab is skipped.
    ''' </summary>
    Dim CurrentTabSelected As String

    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)


    Public AlreadyExpandedList As New List(Of TreeViewItem)

    ''' <summary>
    ''' The String property wraps a Boolean field. The getter returns "True" or "False", and the
    ''' setter accepts only text that VB can convert to Boolean, such as "True" or "0". Other text
    ''' throws InvalidCastException.
    ''' </summary>
    Public Property IsLocalCredential As String
        Get
            Return mblnIsLocalCredential
        End Get
        Set(ByVal value As String)
            mblnIsLocalCredential = value
        End Set
    End Property

#End Region

#Region "Controls"


#End Region

#Region "Public constructors"

    ''' <summary>
    ''' Field initializers run before this body, so dictHosts already exists but is still empty
    ''' here. UserControl_Loaded clears and fills it later. A null or empty name leaves ReportName
    ''' and ResourceCategoryName as Nothing.
    ''' </summary>
    Public Sub New(ByVal strReportName As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ConfiguredHosts = dictHosts
        lstHostConfig = dictHosts
        If String.IsNullOrEmpty(strReportName) = False Then
            mstr_ReportName = strReportName
            Me.ResourceCategoryName = strReportName
        End If

    End Sub

#End Region

#Region "Public Properties"

    Public Property ReportName() As String
        Get
            Return mstr_ReportName
        End Get
        Set(ByVal Value As String)
            mstr_ReportName = Value
        End Set
    End Property


    Public Property SelectedDomain() As String
        Get
            Return MstrSelectedDomain
        End Get
        Set(ByVal Value As String)
            MstrSelectedDomain = Value
        End Set
    End Property

    Public Property SelectedHost() As String
        Get
            Return MstrSelectedHost
        End Get
        Set(ByVal Value As String)
            MstrSelectedHost = Value
        End Set
    End Property



    Public Property SelectedVM() As String
        Get
            Return MstrSelectedVM
        End Get
        Set(ByVal Value As String)
            MstrSelectedVM = Value
        End Set
    End Property

    Public Property ReportStatus() As String
        Get
            Return msStrReportStatus
        End Get
        Set(ByVal Value As String)
            msStrReportStatus = Value
        End Set
    End Property

    Public Property ReportDate() As String
        Get
            Return msStrReportDate
        End Get
        Set(ByVal Value As String)
            msStrReportDate = Value
        End Set
    End Property


    Public Property ReportViewerSQLQuery() As String
        Get
            Return msStrReportViewerSQLQuery
        End Get
        Set(ByVal value As String)
            msStrReportViewerSQLQuery = value
        End Set
    End Property

    Public Property ReportDBName() As String
        Get
            Return msStrReportDBName
        End Get
        Set(ByVal value As String)
            msStrReportDBName = value
        End Set
    End Property

    Public Property ScanProfileName() As String
        Get
            Return msStrScanProfileName
        End Get
        Set(ByVal value As String)
            msStrScanProfileName = value
        End Set
    End Property

#End Region

#Region " Events"

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Every load, including a repeat one, starts on the first tab.
        ReportTabControl.SelectedIndex = 0

        If b_Flag_Loaded = False Then

            ArrangeReportTabs()
            GDt_TreeLastRefresh = System.DateTime.Now

            ' The handler is set again on every load, because other report views may have pointed
            ' the data handler elsewhere in the meantime.
            SetDataHandler(Me, Me.ResourceCategoryName)
            ' The table check matches the configured back end: Access databases use CheckDb, and
            ' anything else uses CheckSQLDBTables.
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                GObj_DataHandler.CheckDb(ResourceCategoryName)
            Else
                GObj_DataHandler.CheckSQLDBTables(ResourceCategoryName)
            End If

            ' Clearing first means hosts read from the database replace any earlier entries
            ' instead of adding duplicates.
            dictHosts.Clear()
            LoadHostFromDB(dictHosts, "VM Reports", False)
            FillTreeViewNodes(dictHosts)

            b_Flag_Loaded = True
            ' Runs only after the loaded flag is set, so the toolbar state reflects a fully built
            ' tree.
            ValidateToolBarControls()

        Else
            SetDataHandler(Me, Me.ResourceCategoryName)
        End If

    End Sub

    Private Sub btnGenerate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' With no field selected, SelectedItem is Nothing and this line throws before
            ' FillChart. The empty Catch means nothing is charted and no error is shown.
            FillChart(cboFields.SelectedItem.ToString, cboHost.Text)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The chart is fetched before the dialog opens, so its size at that moment sets the image
        ' size.
        Dim objChart As Chart = GetReportChart()
        Dim objfiledialog As SaveFileDialog


        Try

            objfiledialog = New SaveFileDialog
            With objfiledialog
                .CheckFileExists = False
                ' The filter lists seven entries, and FilterIndex is 1-based, so index 2
                ' preselects the Bitmap entry.
                .Filter = "Image Files (*.BMP;*.JPG;*.GIF)|*.BMP;*.JPG;*.GIF|Bitmap Image Files (*.BMP)|*.BMP|JPEG Image Files (*.JPG)|*.JPG|GIF Image Files (*.GIF)|*.GIF|TIFF Image Files (*.TIF;*.TIFF)|*.TIF;*.TIFF|PNG Image Files (*.PNG)|*.PNG|" & "All Files (*.*)|*.*"
                .FileName = Me.ResourceCategoryName
                'filters name and extension
                .FilterIndex = 2
                .FileName.ToString()
                .OverwritePrompt = True
                .InitialDirectory = CurrentPath("", True)
                Dim res As Nullable(Of Boolean) = objfiledialog.ShowDialog()
                ' A cancelled or closed dialog returns False or Nothing, and both skip the save.
                If res.GetValueOrDefault(Nothing) = True Then
                    ' The bitmap's pixel size is the chart's ActualWidth and ActualHeight rounded
                    ' by CInt. For example, a width of 640.5 becomes 640 under banker's rounding.
                    Dim bmp As RenderTargetBitmap = New RenderTargetBitmap(CInt(objChart.ActualWidth), CInt(objChart.ActualHeight), 80, 80, System.Windows.Media.PixelFormats.Pbgra32)
                    bmp.Render(objChart)

                    ' FileMode.Create replaces an existing file. The dialog has already asked
                    ' before overwriting.
                    Using fstream As FileStream = New FileStream(objfiledialog.FileName, FileMode.Create)
                        ' The frames are always encoded with PngBitmapEncoder, whatever filter or
                        ' extension is chosen.
                        Dim bitmapEncoder As PngBitmapEncoder = New PngBitmapEncoder()
                        bitmapEncoder.Frames.Add(BitmapFrame.Create(bmp))
                        bitmapEncoder.Save(fstream)
                    End Using
                End If
            End With

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "frmVMInfo", "btnSave_Click")
        Finally
            objChart = Nothing
            objfiledialog = Nothing
        End Try

    End Sub

    Private Sub btnDomainRefresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A domain refresh only makes sense when computers are enumerated through Active Directory
        ' Services. In every other mode the user gets an information message instead.
        If ADConnectionManager.EnumerationMode = GroupEnumerationModes.ADS Then
            Dim Agrs As Boolean
            ADConnectionManager.GetBindingOptions("", Agrs, Nothing)
            RefreshDomain()
        Else
            System.Windows.MessageBox.Show("This option is applicable for enumerating computers in a domain using Active Directory Services.", PRODUCT_NAME, MessageBoxButton.OK, MessageBoxImage.Information)
        End If

    End Sub

    Private Sub ReportTabControl_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ReportTabControl.SelectionChanged
        Try

            ' SelectionChanged bubbles up from combo boxes and lists inside the tabs. Matching the
            ' original source's name limits this handler to changes of the tab control itself.
            If String.Equals(e.OriginalSource.Name.ToString(), "ReportTabControl", StringComparison.InvariantCultureIgnoreCase) Then
                ValidateToolBarControls()
                ' The add-host tab and the tab already current are both ignored, so the data is
                ' only reloaded when a different content tab is picked.
                If ReportTabControl.Items.Count >= 1 And ReportTabControl.SelectedItem IsNot Me.AddHostTabItem And ReportTabControl.SelectedItem IsNot Nothing And Not CurrentTabSelected = ReportTabControl.SelectedItem.Header.trim Then
                    CurrentTabSelected = ReportTabControl.SelectedItem.Header.trim
                    ' Exposes this tab control through the Selected_Tab variable for code that
                    ' works on the current tab.
                    Selected_Tab = ReportTabControl
                    If ReportTabControl.SelectedItem.Header.trim = "Chart" Then
                        ' The field list and host list are filled before the first host is
                        ' selected and the chart is drawn, because FillChart reads the
                        ' current combo box selections.
                        FillReportView()
                        LoadHost()
                        If Me.cboHost.Items.Count >= 1 Then
                            Me.cboHost.SelectedItem = Me.cboHost.Items.Item(0)
                        End If

                        If Not IsNothing(Me.cboFields.SelectedItem.ToString) Then
                            FillChart(Me.cboFields.SelectedItem.ToString, Me.cboHost.Text)
                        End If
                        SetStatus()
                    Else

                        ' Non-chart tabs reuse the stored domain, host and VM selection, so
                        ' switching tabs keeps the same tree nodes selected before the tab
                        ' reloads.
                        SetNodeSel(SelectedDomain, SelectedHost, SelectedVM, Me)
                        TabClicked(False, ReportDate, ReportStatus, True)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any error while switching tabs, such as an empty field list, is logged under this
            ' module's name, and the tab stays selected.
            WriteToLog(Err.Number, ex.Message, mstr_ModuleName, "ReportTabControl_SelectionChanged")
        End Try
    End Sub


#End Region


#Region "code for levelwise tree building"

    ''' <summary>
    ''' ReportDate and ReportStatus are read inside the lambda, so NodeClicked gets their values at
    ''' the time the dispatcher runs it, not at the time it is queued.
    ''' </summary>
    Private Sub TaskRun(ByVal lTree As TreeView)
        Try
            ' BeginInvoke only queues the work on the dispatcher and returns at once. This
            ' Catch covers the queuing, not exceptions thrown later inside NodeClicked.
            Dispatcher.BeginInvoke(New Action(Sub() NodeClicked(True, ReportDate, ReportStatus, True, lTree)), New Object() {})
        Catch es As Exception
            WriteToLog(Err.Number, es.Message, "Reportswindow", "TaskRun")
        End Try

    End Sub


    ''' <summary>
    ''' Queues the loading of the selected tree node's resources, so the selection event finishes
    ''' before that work starts.
    ''' </summary>
    Private Sub TaskNodeSelected(ByVal lTree As TreeView)
        Try
            ' As in TaskRun, exceptions raised inside LoadSelectedResourceNode happen after
            ' this method has returned and are not caught here.
            Dispatcher.BeginInvoke(New Action(Sub() LoadSelectedResourceNode(lTree)), New Object() {})
        Catch es As Exception
            WriteToLog(Err.Number, es.Message, "Reportswindow", "TaskNodeSelected")
        End Try

    End Sub


#End Region

#Region "Hosts controls"

    Dim bIsHostConfigured As Boolean = False
    ''' <summary>
    ''' Filled from the database on the first load under the "VM Reports" category and then used to
    ''' build the tree nodes.
    ''' </summary>
    Dim dictHosts As New Dictionary(Of String, String)
    Dim dictDomain As New Dictionary(Of String, String())
    Dim dictLocalHostDomain As New Dictionary(Of String, String())

    Dim DomainView As Window
    Dim ___CustomFields As String

    ''' <summary>
    ''' Returns and stores the text unchanged. Nothing here checks its format.
    ''' </summary>
    Public Property CustomFields() As String
        Get
            Return ___CustomFields
        End Get
        Set(ByVal value As String)
            ___CustomFields = value
        End Set
    End Property

    Dim dpReportParent As TreeViewItem

    Dim GstrUserName As String
    Private GstrEnterprise As String
    Private GstrEnterpriseUsername As String
    Dim DomainAdditionRequested As Boolean
    Private blnDomainAlreadyExpanded As Boolean

    'Indicates whether the treeview value changed
    Dim blnTreeValueChanged As Boolean = False

    Dim ReportPath As String = ""


#End Region



End Class
