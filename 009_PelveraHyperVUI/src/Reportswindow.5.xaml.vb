' Backs a report view. It toggles the toolbar buttons and a placeholder grid depending on whether
' the current list has rows, and it sorts that list by the clicked column header. It also fills
' domain and host trees and a host combo box from stored server tables. ValidateListView stores
' the active list in lstData, which ValidateToolBarControls and Sort then read. LoadServersInAD
' runs the directory enumeration and then queues AddNodesForAD on the dispatcher, which turns the
' stored rows for the domain into checkbox host nodes. SortListView keeps the last header and
' direction in fields, so repeated clicks on one column flip the order.
#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.ComponentModel
Imports System.Drawing
Imports System.Timers
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Management.Instrumentation
Imports System.IO
Imports System.IO.Path
Imports System.IO.File
Imports System.IO.Directory
Imports System.Security.Cryptography
Imports System.Windows.Input.KeyEventArgs
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports Pelvera.Hyper_V.UI.Utils
Imports Reportss = Pelvera.Hyper_V.Reporting
Imports System.Reflection.Assembly
Imports System.ComponentModel.AddingNewEventArgs
Imports System.DBNull
Imports System.Data.DataTable
Imports Microsoft.VisualBasic
Imports System.ComponentModel.CancelEventArgs
Imports VssLic
Imports Pelvera.UI.Windows.Application.TaskScheduler
Imports Pelvera.UI.Windows.Management
Imports System.Windows.Threading.DispatcherObject
Imports System.Management.Automation
Imports System.Windows.Media.VisualTreeHelper
Imports System.ComponentModel.PropertyChangedEventArgs
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Forms
Imports Pelvera.Hyper_V
Imports System.Data
Imports System.Data.SqlClient
Imports System.CodeDom.Compiler
Imports Hyper_V_Suite_Common

#End Region

#Region "Reportswindow"
Partial Public Class Reportswindow
    Inherits System.Windows.Controls.UserControl
    Implements IActions

#Region "Declarations"
    ''' <summary>
    ''' Domain names gathered by browser-service enumeration; RefreshDomain passes them on to
    ''' FillTreeViewNodes.
    ''' </summary>
    Private BrowserDomains As List(Of String)
    ''' <summary>
    ''' Header of the previous sort. A click on the same header flips the direction, and a click on
    ''' a different header has this header's arrow template removed.
    ''' </summary>
    Private LastHeaderClicked As GridViewColumnHeader
    ''' <summary>
    ''' Direction applied at the previous sort, read only when the same header is clicked again.
    ''' </summary>
    Private LastDirection As ListSortDirection
    ''' <summary>
    ''' Host dictionary that LoadServers returns as it stands at the moment of the call.
    ''' </summary>
    Private DomainHosts As Dictionary(Of String, String)
#End Region
#Region "Events"

#Region "ValidateToolBarControls"
    ''' <summary>
    ''' Gives Export, Email, Filter and Customize one shared enabled state, found by searching the
    ''' selected tree item's panel for a ToolBar inside a StackPanel.
    ''' </summary>
    Public Sub ValidateToolBarControls()
        Dim blnItemStatus As Boolean = False
        Dim btnNResExport As New System.Windows.Controls.Button
        Dim btnNResEmail As New System.Windows.Controls.Button
        Dim btnNResFilter As New System.Windows.Controls.Button
        Dim btnCustomize As New System.Windows.Controls.Button
        Dim objTVItem As Object
        Dim objLView As System.Windows.Controls.ListView = Nothing
        Dim objTVSelectedItem As Object = Nothing
        ' The state is True only when lstData exists and has at least one item; a missing list
        ' counts the same as an empty one.
        If Not lstData Is Nothing Then
            If lstData.HasItems Then
                blnItemStatus = True
            Else
                blnItemStatus = False
            End If
        Else
            blnItemStatus = False
        End If
        ' A JobPanel wraps the panel one level deeper, so its children are reached through
        ' content.content rather than content.
        If TypeOf tvResources.SelectedItem.Content Is JobPanel Then
            For Each objComp In tvResources.SelectedItem.content.content.children
                If objComp.GetType().ToString() = "System.Windows.Controls.StackPanel" Then
                    For Each objchild In objComp.Children

                        ' The exact runtime type name is compared, so a control derived from
                        ' ToolBar does not match.
                        If objchild.GetType().ToString() = "System.Windows.Controls.ToolBar" Then
                            btnNResExport = objchild.FindName("btnExport")
                            btnNResEmail = objchild.FindName("btnEmail")
                            btnCustomize = objchild.FindName("btnCustomize")
                            btnNResFilter = objchild.FindName("btnFilter")
                            ' Exit For leaves only the inner loop. The outer loop goes on, so a
                            ' later StackPanel holding a ToolBar replaces the buttons found
                            ' earlier.
                            Exit For
                        End If
                    Next
                End If
            Next
        Else
            For Each objComp In tvResources.SelectedItem.content.children
                If objComp.GetType().ToString() = "System.Windows.Controls.StackPanel" Then
                    For Each objchild In objComp.Children
                        If objchild.GetType().ToString() = "System.Windows.Controls.ToolBar" Then
                            btnNResExport = objchild.FindName("btnExport")
                            btnNResEmail = objchild.FindName("btnEmail")
                            btnCustomize = objchild.FindName("btnCustomize")
                            btnNResFilter = objchild.FindName("btnFilter")
                            Exit For
                        End If
                    Next
                End If
            Next
        End If

        ' For example, a list with 3 items enables all four buttons, while an empty list disables
        ' all four.
        btnNResExport.IsEnabled = blnItemStatus
        btnNResEmail.IsEnabled = blnItemStatus
        btnNResFilter.IsEnabled = blnItemStatus
        btnCustomize.IsEnabled = blnItemStatus

    End Sub
#End Region

#Region "ValidateListView"
    ''' <summary>
    ''' Shows either the list or the panel's Grid, never both: with 0 items the Grid is shown and
    ''' the list collapsed, with 3 items the reverse. A Nothing argument changes neither control and
    ''' keeps the previous lstData.
    ''' </summary>
    Public Sub ValidateListView(ByVal objListview As System.Windows.Controls.ListView)
        Dim objGrid As New System.Windows.Controls.Grid
        If TypeOf tvResources.SelectedItem.Content Is JobPanel Then
            ' The loop does not stop at the first match, so the last Grid among the children is
            ' the one toggled.
            For Each objComp In tvResources.SelectedItem.content.content.children
                If objComp.GetType().ToString() = "System.Windows.Controls.Grid" Then
                    objGrid = objComp
                End If
            Next
        Else
            For Each objComp In tvResources.SelectedItem.content.children
                If objComp.GetType().ToString() = "System.Windows.Controls.Grid" Then
                    objGrid = objComp
                End If
            Next
        End If

        If objListview IsNot Nothing Then
            ' Any list passed here becomes lstData, which Sort and ValidateToolBarControls
            ' then use.
            lstData = objListview
            If objListview.Items.Count > 0 Then
                objGrid.Visibility = System.Windows.Visibility.Collapsed
                objListview.Visibility = System.Windows.Visibility.Visible
            Else
                objGrid.Visibility = System.Windows.Visibility.Visible
                objListview.Visibility = System.Windows.Visibility.Collapsed
            End If
        End If

    End Sub
#End Region

#Region "LoadServers"
    ''' <summary>
    ''' To load servers in that domain
    ''' To be used for finding Servers
    ''' </summary>
    ''' <returns>Dictionary object containing Host names</returns>
    ''' <remarks></remarks>
    Public Function LoadServers() As Dictionary(Of String, String)
        ' Enumerates computers of SelectedDomain under ExpandedNode, using the stored enumeration
        ' credentials.
        Try
            GetComputerInDomainAD(ExpandedNode, SelectedDomain, "Computers", False)
            ' BeginInvoke only queues ProcessDictionary, so DomainHosts is returned before
            ' ProcessDictionary has run. If an exception is logged, the function returns Nothing.
            Me.Dispatcher.BeginInvoke(DirectCast(AddressOf ProcessDictionary, Action))
            Return DomainHosts
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try

    End Function
#End Region

#Region "LoadServersInAD"
    ''' <summary>
    ''' The credentials given here drive the enumeration. The tree nodes are then built through the
    ''' dispatcher, so AddNodesForAD touches ATTree on the control's thread after this call returns.
    ''' </summary>
    Public Sub LoadServersInAD(ByVal objNode As TreeViewItem, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal IsLocal As Boolean)
        Try
            dlg02.GetADComputersInDomain(strUserName, strPassword, IsLocal, Nothing, Nothing, False, False, strDomainName, True)
            Me.Dispatcher.BeginInvoke(New Action(Sub() AddNodesForAD(objNode, strDomainName, IsLocal)))

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try

    End Sub
#End Region

#Region "LoadVMs"
    ''' <summary>
    ''' To load VMs
    ''' To be used for finding VMs
    ''' </summary>
    ''' <param name="strHost">host name string</param>
    ''' <returns>List of type string</returns>
    ''' <remarks></remarks>
    Public Function LoadVMs(ByVal strHost As String) As List(Of String)
        'Load the vms in selected host
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim lstVMs As New List(Of String)()
        ' The binding check and the credentials are taken for SelectedHost, while the VM list is
        ' queried for strHost. When no binding options exist, an empty list is returned rather
        ' than Nothing.
        If ADConnectionManager.GetBindingOptionsForHost(SelectedHost, False, Nothing) Then

            ADConnectionManager.GetUserNamePasswordForDomain(SelectedHost, strUserName, strPassword)
            lstVMs = GetVMList(strHost, strUserName, strPassword, False)
        End If
        Return lstVMs
    End Function
#End Region

#Region "GetComputerInDomainAD"
    ''' <summary>
    ''' Passes the stored enumeration user, password and local-binding flag to
    ''' dlg02.GetADComputersInDomain, along with the tree item and a fresh WinForms TreeNode. Errors
    ''' are logged and not rethrown.
    ''' </summary>
    Private Function GetComputerInDomainAD(ByRef objTreeItem As TreeViewItem, ByRef strDomainName As String, Optional ByRef strObjectType As String = "computers", Optional ByRef blnFlag As Boolean = False) As Object
        Dim objNode As System.Windows.Forms.TreeNode
        Dim strDomain As String
        Dim strTablePrefix As String
        Try
            objNode = New System.Windows.Forms.TreeNode
            strDomain = String.Empty
            strDomain = strDomainName
            strTablePrefix = String.Empty
            If ADConnectionManager.BackEndDatabase = SoftwareSettings.SQLServer Then
                strTablePrefix = "MainDB"
            End If
            dlg02.GetADComputersInDomain(ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, objTreeItem, objNode, False, strObjectType, strDomainName, True)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetComputerinDomainAD")
        End Try
    End Function
#End Region

#Region "AddNodesForAD"
    ''' <summary>
    ''' Reads the stored server rows for one domain and appends one HOST item with a checkbox per
    ''' row under ATTree. The Access and SQL Server back ends each use their own open, query and
    ''' close helpers.
    ''' </summary>
    Public Function AddNodesForAD(ByRef ATTree As TreeViewItem, ByRef strDomainName As String, ByVal blnLocalCred As Boolean)
        Dim strConString As String = String.Empty
        Dim blnConStatus As Boolean = Nothing
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim objAparent As New TreeViewItem
        Dim objAChild As New TreeViewItem
        Dim objHeadercontrol As StackPanel
        Dim strTagValue As String()

        Dim blnRs As Boolean = False
        Try

            If ADConnectionManager.BackEndDatabase = SoftwareSettings.Access Then
                objConnection = CreateObject("ADODB.Connection")
                objRecordset = CreateObject("ADODB.Recordset")
                blnConStatus = mGloblive.OpenConnection(objConnection, CurrentPath("HyperVMain.lst", True))
            Else
                blnConStatus = OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName())
            End If

            If blnConStatus Then
                If ADConnectionManager.BackEndDatabase = SoftwareSettings.Access Then
                    ' Single quotes are doubled so the name stays inside the literal; for example,
                    ' a'b becomes a''b.
                    blnRs = OpenRecordSet(objRecordset, "Select distinct * from tblADServers where DomainName='" & Microsoft.VisualBasic.Replace(strDomainName, "'", "''") & "'", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else

                    ' On SQL Server the table name is the configured table prefix followed by
                    ' MainDBtblADServers, bracketed as one identifier.
                    blnRs = OpenRecordsetEx(objConnection, objRecordset, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Microsoft.VisualBasic.Replace(strDomainName, "'", "''") & "'")
                End If
                If blnRs Then
                    ' Rows are read in order until EOF, and each pass adds exactly one tree item.
                    Do While Not objRecordset.EOF
                        objHeadercontrol = New StackPanel
                        objHeadercontrol.Orientation = System.Windows.Controls.Orientation.Horizontal
                        Dim txtBlock As New System.Windows.Controls.TextBlock
                        objHeadercontrol = New StackPanel
                        objHeadercontrol.Orientation = System.Windows.Controls.Orientation.Horizontal
                        Dim txtBlockhost As New System.Windows.Controls.TextBlock
                        Dim chkSItem As New System.Windows.Controls.CheckBox
                        chkSItem = New System.Windows.Controls.CheckBox
                        chkSItem.Height = 15
                        ' Checking or unchecking a host is handled by the same tvDomains handlers
                        ' used for the domain tree.
                        AddHandler chkSItem.Checked, AddressOf tvDomains_Checked
                        AddHandler chkSItem.Unchecked, AddressOf tvDomains_UnChecked
                        chkSItem.Content = objRecordset("Host Name").value
                        chkSItem.Margin = New Thickness(5, 0, 0, 0)
                        ' The array is typed String, so blnLocalCred is stored as the text True or
                        ' False. Handlers reading the Tag get the domain, the user name, the
                        ' password and that flag in this order.
                        Dim strTagValue1() As String = {strDomainName, Username, Password, blnLocalCred}
                        chkSItem.Tag = strTagValue1
                        objHeadercontrol.Children.Add(chkSItem)
                        objAChild = New TreeViewItem
                        objAparent = New TreeViewItem
                        objAparent.Header = objHeadercontrol
                        ' The Tag string HOST marks the item kind for code reading the tree.
                        objAparent.Tag = "HOST"
                        objAparent.Margin = New Thickness(4)
                        ATTree.Items.Add(objAparent)
                        objHeadercontrol = Nothing
                        objRecordset.MoveNext()
                    Loop
                End If
                If ADConnectionManager.BackEndDatabase = SoftwareSettings.Access Then
                    CloseRecordset(objRecordset, True)
                Else
                    CloseRecordsetEx(objRecordset)
                End If
                If ADConnectionManager.BackEndDatabase = SoftwareSettings.Access Then
                    CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If
            End If
        Catch Ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
        Finally
            ' Runs on success and on failure alike. It removes the first child of ATTree, which
            ' was there before the host nodes appended above. When nothing is left, the node goes
            ' to Emptyhost.
            ATTree.Items.RemoveAt(0)
            ' For example, a domain with no stored rows leaves only the original first child,
            ' which is removed, so the count is 0 and Emptyhost is called.
            If ATTree.Items.Count = 0 Then
                Emptyhost(ATTree)
            End If
            If ADConnectionManager.BackEndDatabase = SoftwareSettings.Access Then
                CloseRecordset(objRecordset, True)
            Else
                CloseRecordsetEx(objRecordset)
            End If

            If ADConnectionManager.BackEndDatabase = SoftwareSettings.Access Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Function
#End Region

#Region "SortListView"

    ''' <summary>
    ''' Handles header clicks. The first click on a column sorts it ascending, a second click on the
    ''' same column sorts it descending, and a third sorts it ascending again. Moving to another
    ''' column starts it at ascending and clears the old column's arrow.
    ''' </summary>
    Private Sub SortListView(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
        Dim direction As ListSortDirection
        If headerClicked IsNot Nothing Then
            ' Padding headers fill the space right of the last column and have no column, so
            ' clicks on them are ignored.
            If headerClicked.Role <> GridViewColumnHeaderRole.Padding Then
                If headerClicked IsNot LastHeaderClicked Then
                    direction = ListSortDirection.Ascending
                Else
                    If LastDirection = ListSortDirection.Ascending Then
                        direction = ListSortDirection.Descending
                    Else
                        direction = ListSortDirection.Ascending
                    End If
                End If
                ' The header text is used as the sort property name. A header that is not a plain
                ' string yields Nothing.
                Dim header As String = TryCast(headerClicked.Column.Header, String)
                Sort(header, direction)
                If direction = ListSortDirection.Ascending Then
                    headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
                Else
                    headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
                End If

                If LastHeaderClicked IsNot Nothing AndAlso LastHeaderClicked IsNot headerClicked Then
                    LastHeaderClicked.Column.HeaderTemplate = Nothing
                End If
                LastHeaderClicked = headerClicked
                LastDirection = direction
            End If
        End If
    End Sub
#End Region

#Region "Sort"
    ''' <summary>
    ''' Replaces any earlier sort with one key on the default view of lstData.ItemsSource. sortBy
    ''' must name a property of the bound items.
    ''' </summary>
    Private Sub Sort(ByVal sortBy As String, ByVal direction As ListSortDirection)
        Dim dataView As ICollectionView = CollectionViewSource.GetDefaultView(lstData.ItemsSource)

        dataView.SortDescriptions.Clear()
        Dim sd As New SortDescription(sortBy, direction)
        dataView.SortDescriptions.Add(sd)
        dataView.Refresh()
    End Sub
#End Region

#Region "Refresh Report"
    ''' <summary>
    ''' TabClicked fills Path by reference. ReportDate changes only when a non-empty value comes
    ''' back; otherwise it keeps its prior value.
    ''' </summary>
    Public Sub RefreshData()
        Try
            Dim Path As String = String.Empty
            TabClicked(True, Path, True, True)
            If Not String.IsNullOrEmpty(Path) Then
                ReportDate = Path
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, NameOf(Reportswindow), NameOf(RefreshData))
        End Try
    End Sub
#End Region

#Region "Refresh Domain"
    Public Sub RefreshDomain()
        Dim LocalComputerName As String = Nothing
        ' BrowserDomains is emptied before refilling. Only the NT4 mode fills it; Active mode fills
        ' objDomains. In any other mode both stay empty.
        BrowserDomains.Clear()
        Dim objDomains As New Dictionary(Of String, Boolean)
        ' The enumeration mode decides which collection is filled before both are handed to
        ' FillTreeViewNodes.
        If ADConnectionManager.EnumerationMode = EnumerationMode.UnderNT4Domain Then
            GetDomainsForBrowserService(BrowserDomains, "computers", False)
        ElseIf ADConnectionManager.EnumerationMode = EnumerationMode.Active Then
            GetDomainsAD(objDomains, "computers", False)
        End If

        FillTreeViewNodes(BrowserDomains, objDomains)
        AlreadyExpandedList.Clear()
    End Sub
#End Region

#Region "LoadHost"
    ''' <summary>
    ''' Fills cboHost with the distinct, non-blank Host Name values returned by ReportViewerSQLQuery
    ''' and selects the first. Failures are logged, leaving the box cleared or partly filled.
    ''' </summary>
    Private Sub LoadHost()
        Dim objConnection As Object
        Dim objRecordset As Object
        Dim blnStaus As Boolean
        Dim blnRSStatus As Boolean = False
        Dim strDataSource As String = String.Empty
        Dim strConsString As String = String.Empty
        Dim dt As New DataTable()
        Try
            cboHost.Items.Clear()
            ' IIf is a function, so both DbName and SingleSQLDbName are called whatever the back
            ' end is.
            strConsString = IIf(ADConnectionManager.BackEndDatabase = SoftwareSettings.Access, GObj_DataHandler.DbName(ResourceCategoryName), GObj_DataHandler.SingleSQLDbName(ResourceCategoryName))
            Dim _sqlquery As String = ReportViewerSQLQuery
            If ADConnectionManager.BackEndDatabase = SoftwareSettings.Access Then
                Dim connString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strConsString
                Dim da As New OleDb.OleDbDataAdapter(_sqlquery, connString)
                Dim builder As New OleDb.OleDbCommandBuilder(da)
                dt = New DataTable()
                da.Fill(dt)
            ElseIf ADConnectionManager.BackEndDatabase = SoftwareSettings.SQLServer Then
                ' On SQL Server the connection is opened against Master, so the query text has to
                ' reach its tables from there.
                OpenSQLConnection(objConnection, "Master")
                Dim cmd As New SqlCommand(_sqlquery, objConnection)
                Dim da As New SqlDataAdapter(cmd)
                dt = New DataTable()
                da.Fill(dt)
            End If

            ' Field(Of String) gives Nothing for a null cell, which the blank check below then
            ' skips.
            Dim x = From row As DataRow In dt
                    Select New With {.HostName = row.Field(Of String)("Host Name")}

            For Each details In x
                ' Contains uses ordinary string equality, so hostA appearing twice is added once,
                ' but hostA and HOSTA are both added.
                If String.IsNullOrWhiteSpace(details.HostName) = False And cboHost.Items.Contains(details.HostName) = False Then
                    cboHost.Items.Add(details.HostName)
                End If
            Next
            If cboHost.Items.Count <> 0 Then
                cboHost.SelectedItem = cboHost.Items(0)
            End If
        Catch Ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmVMInfo", "LoadHost")
        Finally
            ' Only the SQL Server branch assigns objConnection, so on Access this check finds
            ' nothing to dispose.
            If TypeOf objConnection Is IDisposable Then
                DirectCast(objConnection, IDisposable).Dispose()
            End If
            objConnection = Nothing
            objRecordset = Nothing
            blnStaus = False
            blnRSStatus = False
            strDataSource = Nothing
            strConsString = Nothing
            dt = Nothing
        End Try
    End Sub
#End Region

#End Region

End Class
#End Region
