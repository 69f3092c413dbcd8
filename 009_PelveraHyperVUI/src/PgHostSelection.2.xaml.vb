' Manages the host picker on this page. LoadComboData fills HostComboBox with one row per saved
' host and a trailing "add host" link, and each row's buttons lead to LoadHostDetails (select) or
' btnClose_Click_1 (delete). LoadHostDetails resets the per-selection dictionaries, gets binding
' credentials for the chosen host from ADConnectionManager, records them in HostsCredentials and
' HostDomains, and then loads that host's VMs. btnAHost_Click opens the add-host popup, and the
' credentials check box controls which entry fields are enabled. GetHsotDomain and
' GetHostCredentials read scheduled-task rows from an Access or SQL Server backend and return the
' results through ByRef arguments.
Imports System.Management
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports Microsoft.VisualBasic.Compatibility
Imports Pelvera.Win32.ADMgd
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Xaml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Data
Imports System.Windows.Media
Imports Pelvera.Windows.Application.UI
Imports Pelvera.Win32.ADMgd.Win32.Methods
Imports System.Runtime.InteropServices
Imports System.Timers
Imports Pelvera.Win32
Imports Pelvera.Windows.Application
Imports System.Xml.Serialization
Imports Pelvera.Hyper_V_Suite_Common
Imports Pelvera.Hyper_V_Suite_Common.UI

Partial Public Class PgHostSelection
    Inherits Page



    ''' <summary>
    ''' LoadHostDetails empties this table's rows when the user switches to a different host, so
    ''' rows gathered for the previous host do not remain.
    ''' </summary>
    Public Property CounterTable As DataTable

    ''' <summary>
    ''' Keeps IsLocalCredential in step with chkConnectas: when the box is checked, the domain, user
    ''' name, password and second domain fields are disabled and the flag is True; otherwise all
    ''' four fields are enabled and the flag is False.
    ''' </summary>
    Private Sub ValidateCredentialsControls()
        Try
            ' IsChecked is a nullable Boolean, and an indeterminate (Nothing) value fails this
            ' test, so that state takes the Else branch and enables the fields.
            If chkConnectas.IsChecked Then
                IsLocalCredential = True
                txtbxDomainName.IsEnabled = False
                Usernametext.IsEnabled = False
                txtPassword.IsEnabled = False
                txttdomain.IsEnabled = False
            Else
                IsLocalCredential = False
                txtbxDomainName.IsEnabled = True
                Usernametext.IsEnabled = True
                txtPassword.IsEnabled = True
                txttdomain.IsEnabled = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HostWindow", "ValidateCredentialsControls")
        End Try
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked. The profile list, domain box and txtbxPassword are
    ''' enabled only when the box is explicitly unchecked. For an indeterminate state neither branch
    ''' runs, so IsValieUser keeps its default False and the controls are disabled, the same as when
    ''' checked.
    ''' </summary>
    Private Sub chkConnectas_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkConnectas.Unchecked, chkConnectas.Checked
        Try
            Dim IsValieUser As Boolean
            If (chkConnectas.IsChecked) Then
                IsValieUser = False
            ElseIf (chkConnectas.IsChecked = False) Then
                IsValieUser = True
            End If

            CmbBxProfiles.IsEnabled = IsValieUser
            txttdomain.IsEnabled = IsValieUser
            txtbxPassword.IsEnabled = IsValieUser

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "chkConnectas_Checked")
        End Try
    End Sub


    ''' <summary>
    ''' Each key is a host name and becomes the button text. Each value goes into the button's Tag,
    ''' which LoadHostDetails later stores as that host's domain. Rows are inserted at index 0, so
    ''' keys enumerated A, B, C appear as C, B, A. The add-host link is appended afterwards, so it
    ''' is always last. An empty dictionary yields only the link. Any exception is silently
    ''' discarded.
    ''' </summary>
    Private Sub LoadComboData(nData As Dictionary(Of String, String))
        Dim objitem As New StackPanel
        Dim btnDelete As Button


        Try
            'Clearing the HostComboBox
            HostComboBox.Items.Clear()
            If nData.Count > 0 Then
                For Each d In nData

                    Dim menuIte As New Button
                    Dim rectFront = New Shapes.Path()
                    ' With Uniform stretch and a width of 10, this path data is scaled down to a
                    ' small red glyph that becomes the delete button's content.
                    rectFront.Data = Geometry.Parse("F1M54.0573,47.8776L38.1771,31.9974 54.0547,16.1198C55.7604,14.4141 55.7604,11.6511 54.0573,9.94531 52.3516,8.23962 49.5859,8.23962 47.8802,9.94531L32.0026,25.8229 16.1224,9.94531C14.4167,8.23962 11.6511,8.23962 9.94794,9.94531 8.24219,11.6511 8.24219,14.4141 9.94794,16.1198L25.8255,32 9.94794,47.8776C8.24219,49.5834 8.24219,52.3477 9.94794,54.0534 11.6511,55.7572 14.4167,55.7585 16.1224,54.0534L32.0026,38.1745 47.8802,54.0534C49.5859,55.7585 52.3516,55.7572 54.0573,54.0534 55.7604,52.3477 55.763,49.5834 54.0573,47.8776z")
                    rectFront.Stretch = Stretch.Uniform
                    rectFront.Fill = Brushes.Red
                    rectFront.Width = 10


                    objitem = New StackPanel
                    objitem.Orientation = Orientation.Horizontal

                    btnDelete = New Button
                    btnDelete.Background = Brushes.Transparent
                    btnDelete.Cursor = Cursors.Hand
                    btnDelete.BorderBrush = Brushes.Transparent

                    menuIte.Background = Brushes.Transparent
                    menuIte.BorderBrush = Brushes.Transparent
                    menuIte.HorizontalContentAlignment = HorizontalAlignment.Left
                    menuIte.VerticalContentAlignment = VerticalAlignment.Stretch
                    menuIte.Style = FindResource("MetroWindowButtonStyle1")
                    menuIte.Width = 140
                    menuIte.Content = d.Key
                    ' The host button keeps the dictionary value, which LoadHostDetails reads back
                    ' as the domain. The delete button keeps the key, so btnClose_Click_1 can find
                    ' the row by host name.
                    menuIte.Tag = d.Value
                    btnDelete.Content = rectFront
                    btnDelete.Tag = d.Key
                    ' The delete glyph starts hidden. The row's MouseEnter and MouseLeave handlers
                    ' are attached just below.
                    btnDelete.Visibility = Visibility.Collapsed

                    AddHandler menuIte.Click, New RoutedEventHandler(AddressOf LoadHostDetails)
                    AddHandler btnDelete.Click, New RoutedEventHandler(AddressOf btnClose_Click_1)

                    objitem.Children.Add(menuIte)
                    objitem.Children.Add(btnDelete)
                    AddHandler objitem.MouseEnter, AddressOf stp_Mouse_Enter
                    AddHandler objitem.MouseLeave, AddressOf stp_Mouse_Leave

                    Dim itm As New ComboBoxItem
                    itm.Content = objitem


                    HostComboBox.Items.Insert(0, itm)
                Next
            End If

            ' The link row is added with Items.Add after the loop, which places it after every
            ' host row.
            objitem = New StackPanel
            objitem.Orientation = Orientation.Horizontal

            Dim objstatic As New ToggleButton
            objstatic.Background = Brushes.Transparent
            objstatic.Cursor = Cursors.Hand
            objstatic.BorderBrush = Brushes.Transparent
            objstatic.Style = FindResource("ToogleKeyResources")

            Dim objtextblck As New TextBlock
            objtextblck.Text = "Click here to Add Host..."
            objtextblck.TextDecorations = TextDecorations.Underline
            objtextblck.Foreground = Brushes.Blue

            objstatic.Content = objtextblck
            ' Clicking the link runs btnAHost_Click, which opens the add-host popup.
            AddHandler objstatic.Click, New RoutedEventHandler(AddressOf btnAHost_Click)
            objitem.Children.Add(objstatic)
            Dim itm1 As New ComboBoxItem
            itm1.Content = objitem
            HostComboBox.Items.Add(itm1)

        Catch ex As Exception

        End Try


    End Sub
    Private akt As Dictionary(Of String, String)


    ''' <summary>
    ''' Removes one host row after the user confirms. The sender's Tag holds the host name. It is
    ''' compared with the Content of the first child button in each row, case-sensitively. If the
    ''' user answers No, the loop exits with isToggle still False and nothing is changed.
    ''' </summary>
    Private Sub btnClose_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim strToHost_Name As String
        Dim isToggle As Boolean
        Dim HostIdentify As ComboBoxItem
        Dim IsStackPannel As StackPanel
        Dim IsLinkButton As Button
        Try


            ' sender is late-bound here. The Tag was set to the dictionary key in LoadComboData.
            strToHost_Name = sender.Tag
            For Each ho As ComboBoxItem In HostComboBox.Items
                IsStackPannel = CType(ho.Content, StackPanel)
                IsLinkButton = CType(IsStackPannel.Children(0), Button)
                If (String.Equals(strToHost_Name, IsLinkButton.Content, StringComparison.InvariantCulture)) Then
                    If MessageBox.Show("Do you want to delete '" & strToHost_Name & "' from the list?", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.YesNo, MessageBoxImage.Asterisk) <> MessageBoxResult.Yes Then
                        Exit For
                    End If
                    HostIdentify = ho
                    isToggle = True
                    Exit For
                End If
            Next
            ' Reached with isToggle True only after a Yes answer for a matching row.
            If (isToggle) Then
                If (Not IsNothing(HostIdentify)) Then
                    HostComboBox.Items.Remove(HostIdentify)
                    ' Resets the visible combo text to the placeholder, because the selected entry
                    ' may no longer exist.
                    HostComboBox.Text = "      Select a Host       "

                    ' The row is removed from the combo box and the stored entry is deleted
                    ' before akt, the page's configured hosts, is updated.
                    mGlob.DeleteHostEntry(strToHost_Name)

                    akt.Remove(strToHost_Name)

                    If cboHostVM.Items.Count > 0 Then
                        Dim hostItem As ComboBoxItem = CType(cboHostVM.Items(2), ComboBoxItem)
                        ' Item 2 of cboHostVM is compared with the deleted host, ignoring
                        ' case. The host/VM combo and VM1 are cleared only when that item names
                        ' this host.
                        If (String.Equals(strToHost_Name, hostItem.Content, StringComparison.InvariantCultureIgnoreCase)) Then
                            cboHostVM.Items.Clear()
                            VM1.Items.Clear()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnClose_Click_1")
        End Try


    End Sub

    ''' <summary>
    ''' Runs when a host row is clicked. The order matters: dictionaries and credentials are reset
    ''' first, then the host is chosen, credentials fetched, the VM load started, and the domain
    ''' recorded last. For example, host HV01 with user adm, password p and a non-local login is
    ''' stored as "adm|p|False".
    ''' </summary>
    Private Sub LoadHostDetails(ByVal sender As Object, ByVal e As RoutedEventArgs)


        Try
            Dim tempData As String
            ' Both dictionaries only ever hold the current host. They are emptied on every
            ' selection so the Add calls further down cannot hit a duplicate key, which
            ' Dictionary.Add would reject with an exception.
            If Not IsNothing(HostsCredentials) Then
                HostsCredentials.Clear()
            Else
                HostsCredentials = New Dictionary(Of String, String)
            End If
            If Not IsNothing(HostDomains) Then
                HostDomains.Clear()
            Else
                HostDomains = New Dictionary(Of String, String)
            End If

            ' A click on a host closes the add-host popup if it is still open.
            If myPopup.IsOpen Then
                myPopup.IsOpen = False
                myPopup.StaysOpen = False
            End If
            Username = ""
            Password = ""
            ' Wait cursor during credential lookup. It is reset after the lookup and again in
            ' Finally, so a failure cannot leave it showing.
            Mouse.OverrideCursor = Cursors.Wait
            cboHostVM.Items.Clear()

            ' The clicked button's Content is the host key from LoadComboData.
            tempData = CType(sender.Content, String)

            ' This test is true whenever SelectedHost is not Nothing, including an empty string.
            ' For example, "" compared with "HV01" counts as a change, so the tree and counters
            ' are cleared.
            If (Not IsNothing(SelectedHost) Or Not String.IsNullOrEmpty(SelectedHost)) Then
                ' The comparison is ordinal and case-sensitive, so "hv01" after "HV01" also clears
                ' the tree and counter rows.
                If (Not String.Equals(SelectedHost, tempData)) Then
                    MainTreeViewModule.ItemsSource = Nothing
                    If ((CounterTable IsNot Nothing) AndAlso CounterTable.Rows.Count > 0) Then
                        CounterTable.Rows.Clear()
                    End If
                End If
                SelectedHost = tempData
            Else
                SelectedHost = tempData
            End If

            SelectedHost = tempData

            ' The values stored on the following lines are whatever Username, Password and
            ' IsLocalCredential hold after these two calls.
            Call ADConnectionManager.GetBindingOptionsForHost(SelectedHost, False, Nothing)
            Call ADConnectionManager.GetBindingCredentials(SelectedHost, Username, Password, IsLocalCredential)
            Mouse.OverrideCursor = Nothing
            ' The credentials are stored as one pipe-joined string keyed by host name.
            HostsCredentials.Add(tempData, Username & "|" & Password & "|" & IsLocalCredential.ToString())
            ' The LoadVMs status process is started before LoadHost runs.
            objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)


            LoadHost(SelectedHost, "", hostVMlist)
            ' The Tag is the dictionary value from LoadComboData. A missing Tag makes ToString
            ' throw, and the exception is logged by the Catch.
            HostDomains.Add(SelectedHost, sender.Tag.ToString())
            ' Item 2 of cboHostVM is selected once LoadHost has filled the list.
            cboHostVM.SelectedIndex = 2
            HostComboBox.Text = tempData
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnHost_Click_1")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads the domain, host and VM names for one task from tblScheduleTaskDetails. If
    ''' GetSQLTablesName returns P, the table name becomes [PMonitorInfotblScheduleTaskDetails] on
    ''' SQL Server and [PtblScheduleTaskDetails] on Access. Results are added to the caller's
    ''' dictionaries, and entries already present are left untouched.
    ''' </summary>
    Public Sub GetHsotDomain(ByVal strDatabaseName As String, _
            ByVal strTaskName As String, ByRef DomainHost As Dictionary(Of String, String), ByRef HostVM As Dictionary(Of String, String))
        ' Any run-time error jumps to L1, which resumes at the cleanup block L0. Errors are
        ' therefore swallowed, and the dictionaries keep whatever was added before the failure.
        On Error GoTo L1

        Dim objrecSet As Object = Nothing
        Dim connobj As Object = Nothing
        Dim iSQLTables As String = String.Empty

        Dim bFileGot As Boolean
        Dim bDBConnGot As Boolean

        bDBConnGot = False
        bFileGot = False

        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.MSSQL) Then
            iSQLTables = "MonitorInfo"
        End If

        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName() & iSQLTables & "tblScheduleTaskDetails]"
        ' The task name is passed through Hyper_V_Suite_Common.mGlob.Quotes before it is joined into the WHERE
        ' clause.
        Dim strCondition As String = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)

        ' Access uses an ADODB connection created by CreateObject and opened by
        ' mGloblive.OpenConnection. Every other backend goes through OpenDBConnectionEx.
        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
            connobj = CType(CreateObject("ADODB.Connection"), Object)
            bDBConnGot = mGloblive.OpenConnection(connobj, strDatabaseName)
        Else
            bDBConnGot = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connobj, strDatabaseName)
        End If

        If (bDBConnGot) Then
            If ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access Then
                objrecSet = CType(CreateObject("ADODB.Recordset"), Object)
                bFileGot = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objrecSet, "SELECT [Domain Name], [Host Name] ,[VM Name] FROM " & strTableName & strCondition, connobj, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                bFileGot = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connobj, objrecSet, "SELECT [Domain Name], [Host Name] ,[VM Name] FROM " & strTableName & strCondition)
            End If

            If (bFileGot) Then
                While Not objrecSet.EOF
                    ' A row with an empty VM Name is a host-level row and goes into DomainHost.
                    ' Other rows map the VM to its host in HostVM. When keys repeat, the first row
                    ' read wins.
                    If String.IsNullOrEmpty(objrecSet("VM Name").Value) Then

                        If Not DomainHost.Keys.Contains(CStr(objrecSet("Host Name").Value)) Then
                            DomainHost.Add(objrecSet("Host Name").Value, objrecSet("Domain Name").Value)
                        End If
                    Else
                        If Not HostVM.Keys.Contains(CStr(objrecSet("VM Name").Value)) Then
                            HostVM.Add(objrecSet("VM Name").Value, objrecSet("Host Name").Value)
                        End If
                    End If
                    ' Every row also ensures its host has a domain entry. For example, rows
                    ' (D1,H1,"") and (D1,H2,VM7) give DomainHost {H1:D1, H2:D1} and HostVM
                    ' {VM7:H2}.
                    If Not DomainHost.Keys.Contains(CStr(objrecSet("Host Name").Value)) Then
                        DomainHost.Add(objrecSet("Host Name").Value, objrecSet("Domain Name").Value)
                    End If

                    objrecSet.MoveNext()
                End While

            End If

            ' The normal path falls through into L0, so the close calls there also run after
            ' these. After an error, Resume L0 reaches only that block.
            If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objrecSet, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objrecSet)
            End If
        End If

        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(connobj)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connobj)
        End If

L0:
        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(objrecSet, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objrecSet)
        End If
        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(connobj)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connobj)
        End If
        Exit Sub
L1:
        ' Resume clears the pending error and continues at the cleanup label.
        Resume L0
    End Sub

    ''' <summary>
    ''' Reads host name, user name, password and IsLocal for one task from tblHostsCredential. Each
    ''' row overwrites the ByRef outputs, so with several rows the last one read wins. With no rows,
    ''' or on an error (handled as in GetHsotDomain), the outputs keep the caller's values.
    ''' </summary>
    Public Sub GetHostCredentials(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef HostName As String, ByRef strUserName As String, ByRef strPassword As String, ByRef IsLocal As String)
        On Error GoTo L1

        Dim objrecSet As Object = Nothing
        Dim connobj As Object = Nothing
        Dim iSQLTables As String = String.Empty

        Dim bFileGot As Boolean
        Dim bDBConnGot As Boolean

        bDBConnGot = False
        bFileGot = False

        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.MSSQL) Then
            iSQLTables = "MonitorInfo"
        End If

        Dim strTableName As String = "[" & ADConnectionManager.GetSQLTablesName() & iSQLTables & "tblHostsCredential]"
        Dim strCondition As String = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)

        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
            connobj = CType(CreateObject("ADODB.Connection"), Object)
            bDBConnGot = mGloblive.OpenConnection(connobj, strDatabaseName)
        Else
            bDBConnGot = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connobj, strDatabaseName)
        End If

        If (bDBConnGot) Then
            If ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access Then
                objrecSet = CType(CreateObject("ADODB.Recordset"), Object)
                bFileGot = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objrecSet, "SELECT [Host Name],[User Name],[Password],[IsLocal] FROM " & strTableName & strCondition, connobj, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                bFileGot = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connobj, objrecSet, "SELECT [Host Name],[User Name],[Password],[IsLocal] FROM " & strTableName & strCondition)
            End If

            If (bFileGot) Then
                ' Each row replaces the values from the previous row. Nothing is accumulated.
                While Not objrecSet.EOF
                    HostName = objrecSet("Host Name").Value
                    strUserName = objrecSet("User Name").value
                    strPassword = objrecSet("Password").Value
                    IsLocal = objrecSet("IsLocal").value
                    objrecSet.MoveNext()
                End While

            End If

            If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objrecSet, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objrecSet)
            End If
        End If

        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(connobj)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connobj)
        End If

L0:
        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(objrecSet, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objrecSet)
        End If
        If (ADConnectionManager.BackEndDatabase = BackendDataBase_e.Access) Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(connobj)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connobj)
        End If
        Exit Sub
L1:
        Resume L0
    End Sub


    ''' <summary>
    ''' Prepares the add-host popup. It clears the host and domain boxes, hides the success message,
    ''' empties AlreadyExpandedList and reloads the profiles into CmbBxProfiles. StaysOpen keeps the
    ''' popup open when the user clicks outside it. Any exception is silently discarded.
    ''' </summary>
    Private Sub btnAHost_Click(sender As Object, e As RoutedEventArgs)
        Try
            myPopup.IsOpen = True

            txtbxHostName.Clear()
            txttdomain.Clear()
            txtbloginSuccessfulmsg.Visibility = Visibility.Collapsed
            If (Not IsNothing(AlreadyExpandedList) AndAlso AlreadyExpandedList.Count > 0) Then
                AlreadyExpandedList.Clear()
            End If
            LoadExistingProfiles(CmbBxProfiles)
            myPopup.StaysOpen = True
            HostComboBox.StaysOpenOnEdit = True
            ' Checking the box raises Checked only if it was not already checked. That event runs
            ' chkConnectas_Checked, which disables the profile, domain and password controls.
            chkConnectas.IsChecked = True
            txtbxHostName.Focus()
        Catch ex As Exception

        End Try

    End Sub
End Class
