' A WPF page that lists host connections held in ADConnectionManager.ConnectionTable and lets the
' user add, edit, delete and connect to them. Each action first changes the shared table through
' the manager or a dialog, then calls LoadConnection to rebuild the list from that table, so the
' list reflects the table rather than keeping its own state. Adding a host also writes new host
' rows to a back-end database, which is either a local file opened through ADODB (BackEndDatabase
' 0) or a SQL database (1). Clicking a column header sorts the bound view, and two fields remember
' the last sorted header and direction. Selection changes enable or disable the edit, delete and
' connect buttons.
Imports System
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Interop
Imports Hyper_V_Suite_Common
Imports System.Windows.Forms
Partial Public Class pgConMGR
    Inherits Page

    ''' <summary>
    ''' Header of the last sort, Nothing until the first header click; it lets a repeat click toggle
    ''' direction and lets another header's click remove this header's arrow.
    ''' </summary>
    Private _previousSortedColumn As GridViewColumnHeader = Nothing
    ''' <summary>
    ''' Direction used by the last sort; it is only read when the same header is clicked again.
    ''' </summary>
    Private _previousSortDirection As ListSortDirection = ListSortDirection.Ascending

    ''' <summary>
    ''' Shows the enumeration dialog in mode 0; only an OK result reloads the list and saves, so
    ''' Cancel changes neither. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub MakeNewConnection(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim frm As frmEnumeration
        Try
            frm = New frmEnumeration
            frm.Text = "Add host"
            frm.OperationMode = 0
            If frm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                ' The list is reloaded before saving, so it shows the updated table even if the
                ' save then fails and only logs.
                LoadConnection(ADConnectionManager.ConnectionTable)

                SaveConnectionIntoDB(ADConnectionManager.ConnectionTable)

            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "MakeNewConnection")
        End Try
    End Sub

    ''' <summary>
    ''' Makes a WPF window owned by a WinForms form by handing the form's native handle to
    ''' WindowInteropHelper, so the window stays above that form.
    ''' </summary>
    Public Sub setOwner(ByVal ownerForm As System.Windows.Forms.Form, ByVal window As Window)
        Dim windowHelper As WindowInteropHelper = New WindowInteropHelper(window)
        windowHelper.Owner = ownerForm.Handle
    End Sub


    ''' <summary>
    ''' Inserts rows that have a non-empty Domain Name and an IsHost value of True into the hosts
    ''' table, skipping hosts that HasData already finds under the upper-cased name. The table is
    ''' only read, even though it is passed ByRef.
    ''' </summary>
    Private Sub SaveConnectionIntoDB(ByRef ConnectionTable As DataTable)
        Dim isSaved As Boolean = False
        Dim conn, rs As Object
        Dim objData As Boolean = False
        Dim strDblookin As String = String.Empty
        Dim stat As Boolean
        Dim domainTable As DataRow()
        Dim row As DataRow
        Dim domainName As String, ForestName As String

        Try

            conn = Nothing
            rs = Nothing
            ' Only the file back end creates late-bound ADODB objects here; for back end 1, conn
            ' and rs start as Nothing and are set up by the EX helpers.
            If ADConnectionManager.BackEndDatabase = 0 Then

                conn = CreateObject("ADODB.Connection")
                rs = CreateObject("ADODB.Recordset")
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                ' isSaved means "connection opened", not "data saved"; when it is False, nothing
                ' is inserted and only the connection close runs.
                isSaved = OpenConnection(conn, CurrentPath("HyperVMain.lst", True))
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                isSaved = OpenDBConnectionEX(conn, ADConnectionManager.GetSQLDBName)
            End If

            If isSaved = True Then

                ' Check for record already exists or not
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' The condition 1=2 matches no rows, so the recordset opens empty and serves
                    ' only as the target for AddNew. The existence check is done separately by
                    ' HasData.
                    objData = OpenRecordSet(rs, "select * from [tblHosts] where 1=2", conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    objData = OpenRecordsetEX(conn, rs, "select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblHosts] where 1=2")

                End If
                If objData = True Then
                    ' Rows with an empty Domain Name are dropped here, the same filter
                    ' LoadConnection uses.
                    domainTable = ConnectionTable.Select("[Domain Name] <>''")

                    For Each row In domainTable
                        ' Boolean.Parse accepts only "True" or "False" (any case). Any other
                        ' IsHost text throws into the Catch and stops the loop, and rows already
                        ' inserted stay inserted.
                        stat = Boolean.Parse(row("IsHost").ToString)
                        If stat Then
                            domainName = row("Domain Name")
                            ForestName = row("Forest Name")
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                strDblookin = "Select * from [tblHosts] where [Host Name]=" & Quotes(domainName.ToUpper)
                            Else
                                strDblookin = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblHosts] where [Host Name]=" & Quotes(domainName.ToUpper)
                            End If
                            ' HasData receives the database path or name rather than conn, so the
                            ' lookup runs independently of the open recordset. Example: an
                            ' existing row "HV01" makes HasData true for domain "hv01", and that
                            ' row is skipped.
                            If Not HasData(strDblookin, IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)) = True AndAlso domainName <> "" Then
                                rs.Addnew()
                                rs("Host Name") = domainName
                                ' The row's Forest Name is stored in the table's DomainName field.
                                rs("DomainName") = ForestName
                                rs.Update()
                            End If
                        End If
                    Next
                End If
                ' Main part completed close the connetion.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEX(rs)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(conn)
            Else
                CloseDBConnectionEX(conn)
            End If

        Catch ex As Exception
            ' Errors are logged under the "ToolSettings" label, not this page's name.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "ToolSettings", "SaveConnectionIntoDB")
        Finally
            ' Runs on success and on failure. Here rs and conn can still be Nothing if creation or
            ' opening failed before they were set.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEX(rs)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(conn)
            Else
                CloseDBConnectionEX(conn)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Fills the shared table with the domains of the forest and redraws the list. Unlike
    ''' MakeNewConnection, nothing is written to the database here.
    ''' </summary>
    Private Sub AddForest(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tsbAddForest.Click
        Try
            ADConnectionManager.EnumerateDomainsInForest()
            LoadConnection(ADConnectionManager.ConnectionTable)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "EnumerateDomainsInForest")
        End Try
    End Sub

    ''' <summary>
    ''' Acts on the first selected item only; Domain is read late-bound from the item object. A
    ''' fresh DataGridView is passed because the manager's method requires one.
    ''' </summary>
    Private Sub EditSelectedConnection(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim SelectedDomain As String

        If lstConnections.Items.Count > 0 AndAlso lstConnections.SelectedItems.Count > 0 Then
            SelectedDomain = lstConnections.SelectedItems(0).Domain
            ADConnectionManager.EditExistingConnection(SelectedDomain, New System.Windows.Forms.DataGridView())
            LoadConnection(ADConnectionManager.ConnectionTable)
        End If
    End Sub

    ''' <summary>
    ''' Despite its name, this runs on Grid1's Loaded event, so the buttons start disabled before
    ''' anything is selected.
    ''' </summary>
    Private Sub dvDirectory_ItemSelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Grid1.Loaded
        InvalidateEditItems()
    End Sub

    Public Sub InvalidateEditItems()
        Try
            ' The buttons are enabled only when the list has items and at least one is selected;
            ' any other state disables all three.
            If lstConnections.Items.Count > 0 And lstConnections.SelectedItems.Count > 0 Then
                editconnection.IsEnabled = True
                deleteconnection.IsEnabled = True
                Connect.IsEnabled = True
            Else
                editconnection.IsEnabled = False
                deleteconnection.IsEnabled = False
                Connect.IsEnabled = False
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "InvalidateEditItems")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the list, then binds a new collection with one MyItem for each row that has a
    ''' non-empty domain and an IsHost value of True. An empty table leaves the list unbound. Each
    ''' call binds a new collection, and Sort works on the default view of whichever collection was
    ''' bound when it ran.
    ''' </summary>
    Public Sub LoadConnection(ByRef ConnectionTable As DataTable)
        Dim rows As DataRow()
        Dim obs As ObservableCollection(Of MyItem) = New ObservableCollection(Of MyItem)()
        Dim count As Integer

        Try
            Dim itm As MyItem
            Dim stat As Boolean
            Dim row As DataRow
            Dim password As String
            Try
                If ConnectionTable.Rows.Count <= 0 Then
                    Me.lstConnections.ItemsSource = Nothing
                    Exit Sub
                End If
                ' ItemsSource is cleared before the loop and set only at the end. If any row
                ' throws, for example on an IsHost value of "yes", the inner Catch logs it and the
                ' list stays empty.
                lstConnections.ItemsSource = Nothing

                rows = ConnectionTable.Select("[Domain Name] <>" & Quotes(""))
                count = 0
                ' Retrieve the connection information
                For Each row In rows
                    password = String.Empty

                    ' password is reset for every row and handed to SetPassWordChar with the row's
                    ' user and domain; whatever it holds afterwards becomes the item's Password.
                    ' This runs even for rows that are later skipped as non-hosts.
                    ADConnectionManager.SetPassWordChar(row("User Name").ToString, password, row("Domain Name").ToString)

                    stat = Boolean.Parse(row("IsHost").ToString)
                    If stat = True Then
                        itm = New MyItem
                        itm.Domain = row("Domain Name").ToString
                        itm.Forest = row("Forest Name").ToString
                        itm.User = row("User Name").ToString
                        itm.Password = password
                        itm.Status = row("Connection Status").ToString
                        obs.Add(itm)
                        count = count + 1
                    End If
                Next
                lstConnections.ItemsSource = obs
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "LoadExistingConnection")
            End Try
        Finally
            rows = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first selected domain through the manager and then rebuilds the list from the
    ''' updated shared table.
    ''' </summary>
    Private Sub delete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles deleteconnection.Click
        Dim SelectedDomain As String

        Try
            If lstConnections.Items.Count > 0 AndAlso lstConnections.SelectedItems.Count > 0 Then
                SelectedDomain = lstConnections.SelectedItems(0).Domain
                ADConnectionManager.DeleteConnectionEntry(SelectedDomain, New System.Windows.Forms.DataGridView())
                LoadConnection(ADConnectionManager.ConnectionTable)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "delete_Click")
        End Try
    End Sub

    Private Sub Connect_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Connect.Click
        Dim status As Boolean
        Try
            If lstConnections.SelectedItems.Count > 0 Then
                ' Runs the LDAP connection process for the selected domain and user. The list is
                ' reloaded afterwards so the Connection Status column picks up any change the
                ' process made to the table.
                ShowProcessStatusForWPFUI("LDAPCONNECTIONFORWPFUI", lstConnections.SelectedItems(0).Domain, lstConnections.SelectedItems(0).User, status)
                LoadConnection(ADConnectionManager.ConnectionTable)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "Connect_Click")
        End Try

    End Sub

    ' Handles the Click event on the 
    ' GridViewColumnHeaders of our GridView
    Private Sub GridViewColumnHeaderClickedHandler(ByVal sender As System.Object, _
    ByVal e As System.Windows.RoutedEventArgs)

        ' The click can start on an element that is not a header; TryCast then yields Nothing and
        ' the click is ignored.
        Dim header As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)

        ' Make sure that a GridViewColumnHeader was clicked
        ' and not the white-space in the GridViewColumnHeader
        ' or the absence of a column inside the GridView
        If header IsNot Nothing Then
            ' The Padding role is the filler header to the right of the last column, which has no
            ' column to sort.
            If header.Role <> GridViewColumnHeaderRole.Padding Then

                Dim sortDirection As ListSortDirection

                ' Check if we clicked on a previously sorted
                ' GridViewColumnHeader and if so, toggle through
                ' the sort directions
                If header IsNot _previousSortedColumn Then
                    sortDirection = ListSortDirection.Ascending
                Else
                    If _previousSortDirection = ListSortDirection.Ascending Then
                        sortDirection = ListSortDirection.Descending
                    Else
                        sortDirection = ListSortDirection.Ascending
                    End If
                End If

                ' Use the column header text as the sort param.
                Dim sortBy As String = TryCast(header.Column.Header, String)

                Sort(sortBy, sortDirection)

                ' Change the template according to the sort direction
                If sortDirection = System.ComponentModel.ListSortDirection.Ascending Then
                    header.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
                Else
                    header.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
                End If

                ' Clears the previous header's arrow so that only the current sort column shows
                ' one.
                If _previousSortedColumn IsNot Nothing AndAlso _previousSortedColumn IsNot header Then
                    _previousSortedColumn.Column.HeaderTemplate = Nothing
                End If

                _previousSortedColumn = header
                _previousSortDirection = sortDirection
            End If
        End If
    End Sub


    ''' <summary>
    ''' Replaces any existing sort with a single sort description on the default view that the
    ''' ListView displays. It does nothing while the list has no ItemsSource.
    ''' </summary>
    Private Sub Sort(ByVal sortBy As String, ByVal _
         direction As System.ComponentModel.ListSortDirection)

        ' This sort assumes that our grid's ItemsSource is set
        ' to an ObservableCollection
        If Me.lstConnections.ItemsSource IsNot Nothing Then
            Dim dataView As ICollectionView = CollectionViewSource.GetDefaultView(Me.lstConnections.ItemsSource)

            dataView.SortDescriptions.Clear()
            Dim sortDescription As New SortDescription(sortBy, direction)
            dataView.SortDescriptions.Add(sortDescription)
            ' Refresh reapplies the view so the new order shows at once.
            dataView.Refresh()

        End If
    End Sub

    Private Sub pgConMGR_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Turns on visual styles for the WinForms dialogs opened from this page, such as the
        ' enumeration form.
        System.Windows.Forms.Application.EnableVisualStyles()

    End Sub

    Private Sub lstConnections_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstConnections.SelectionChanged
        ' Keeps the edit, delete and connect buttons in step with the current selection.
        InvalidateEditItems()
    End Sub

End Class

''' <summary>
''' Row model bound to the connection list. Its properties raise no change notifications, which is
''' why LoadConnection rebuilds the whole collection instead of editing items in place.
''' </summary>
Public Class MyItem
    Private _Forest As String
    Private _Domain As String
    Private _User As String
    Private _Password As String
    Private _Status As String

    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property

    Public Property Forest() As String
        Get
            Return _Forest
        End Get
        Set(ByVal value As String)
            _Forest = value
        End Set
    End Property

    Public Property User() As String
        Get
            Return _User
        End Get
        Set(ByVal value As String)
            _User = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property
End Class
