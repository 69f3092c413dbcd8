' Code-behind for the live window's host-selection panel. It fills tree nodes with Hyper-V hosts,
' either from the tblADServers table in the Access or SQL back end or by handing AD enumeration to
' dlg02. It rebuilds the domain list by enumeration mode, and shows or hides popups, hover buttons
' and credential fields. Two kinds of shared state steer the branches: ADConnectionManager's
' BackEndDatabase and EnumerationMode, and window fields such as AlreadyExpandedList, m_TreeNode
' and SelectedDomain.
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Windows.Threading
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Windows.Media.Effects
Imports Pelvera.Hyper_V.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel.Composition
Imports Pelvera.Hyper_V.TaskManager
Imports Microsoft.Win32
Imports System.Xml.XPath
Imports Pelvera.Hyper_V.License
Imports System.Windows.Media.Animation
Imports System.Security

Imports Pelvera.Common.PageSwitcherControl
Partial Public Class LiveWindow
    Inherits System.Windows.Window

#Region "AD Browse tree node"

#Region "AD Browse"

    ''' <summary>
    ''' Appends one checkbox node per stored host of strDomainName under ATTree, then drops ATTree's
    ''' first child. Each checkbox carries the credentials it was built with, so Host_Checked and
    ''' Host_UnChecked can read them from its Tag.
    ''' </summary>
    Function AddNodesForAD(ByRef ATTree As System.Windows.Controls.TreeViewItem, ByRef strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal blnLocalCred As Boolean)

        Dim bResult As Boolean
        Dim objRecordSet = Nothing
        Dim objConnection = Nothing
        Dim CurNode As System.Windows.Controls.TreeViewItem
        Dim bOpenRecordSet As Boolean
        Dim sServerName As String = String.Empty
        Try
            Dim msDomainName As String = strDomainName
            bResult = False
            bOpenRecordSet = False
            CurNode = New System.Windows.Controls.TreeViewItem
            ' Every database step branches on the same BackEndDatabase value: ADODB objects and
            ' the HyperVMain.lst path for Access, and the Ex helpers with the SQL database name
            ' otherwise.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                objConnection = CreateObject("ADODB.Connection")
                objRecordSet = CreateObject("ADODB.Recordset")

                bResult = mGloblive.OpenConnection(objConnection, CurrentPath("HyperVMain.lst", True))
            Else
                bResult = OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName())
            End If
            If bResult = True Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                    ' Single quotes are doubled before the domain goes into the SQL text. A domain
                    ' such as O'Brien becomes O''Brien, so the literal stays closed.
                    bOpenRecordSet = OpenRecordSet(objRecordSet, "Select distinct * from tblADServers where DomainName='" & Replace(msDomainName, "'", "''") & "'", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    ' The SQL back end prefixes the table with GetSQLTablesName() plus MainDB,
                    ' wrapped in brackets.
                    bOpenRecordSet = OpenRecordsetEx(objConnection, objRecordSet, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(msDomainName, "'", "''") & "'")
                End If
                If bOpenRecordSet Then
                    While Not objRecordSet.EOF

                        Dim sp As New System.Windows.Controls.StackPanel
                        Dim cb As New System.Windows.Controls.CheckBox
                        sp = New System.Windows.Controls.StackPanel
                        sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                        Dim lblText As New System.Windows.Controls.TextBlock

                        sp = New System.Windows.Controls.StackPanel
                        sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                        lblText = New System.Windows.Controls.TextBlock
                        cb = New System.Windows.Controls.CheckBox

                        cb.Height = 15
                        AddHandler cb.Checked, AddressOf Host_Checked
                        AddHandler cb.Unchecked, AddressOf Host_UnChecked
                        ' The checkbox label is the row's Host Name column.
                        cb.Content = objRecordSet("Host Name").value
                        cb.Margin = New System.Windows.Thickness(5, 0, 0, 0)
                        ' Tag layout is index 0 domain, 1 user, 2 password, 3 the local-credential
                        ' flag. The flag is stored as text, so it becomes "True" or "False".
                        Dim strTagWithDetails(3) As String
                        strTagWithDetails(0) = strDomainName
                        strTagWithDetails(1) = strUserName
                        strTagWithDetails(2) = strPassword
                        strTagWithDetails(3) = blnLocalCred
                        cb.Tag = strTagWithDetails
                        sp.Children.Add(cb)

                        CurNode = New System.Windows.Controls.TreeViewItem
                        Dim grid As New System.Windows.Controls.TreeViewItem
                        CurNode.Header = sp

                        ' The "HOST" tag marks these items as host nodes.
                        CurNode.Tag = "HOST"
                        CurNode.Margin = New System.Windows.Thickness(4)
                        ATTree.Items.Add(CurNode)
                        sp = Nothing
                        objRecordSet.MoveNext()
                    End While
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                    CloseRecordset(objRecordSet, True)
                Else
                    CloseRecordsetEx(objRecordSet)
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                    CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
        Finally
            ' This runs even after an error. The first child of ATTree, which sits ahead of the
            ' appended hosts, is removed. If nothing is left, a no-host item is added so the
            ' branch is never shown empty.
            ATTree.Items.RemoveAt(0)
            If ATTree.Items.Count = 0 Then
                AddNoHostItemIntoTreeview(ATTree)
            End If
            ' The recordset and connection are closed again here, so they are released on the
            ' error path as well.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                CloseRecordset(objRecordSet, True)
            Else
                CloseRecordsetEx(objRecordSet)
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Access Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End Try

    End Function
    ''' <summary>
    ''' Returns mConnectionDetails whether or not enumeration succeeded. Failures are only logged.
    ''' </summary>
    Public Function LoadServers() As Dictionary(Of String, String)
        Try
            GetComputerinDomainAD(m_TreeNode, SelectedDomain, "Computers", False)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
        Return mConnectionDetails
    End Function
#End Region

    ''' <summary>
    ''' blnInFrame is not used. The call below always passes False in that position and True as the
    ''' last argument.
    ''' </summary>
    Private Function GetComputerinDomainAD(ByRef atretree As System.Windows.Controls.TreeViewItem, ByRef astrdomName As String, Optional ByRef strserverenum As String = "computers", Optional ByRef blnInFrame As Boolean = False)
        Try
            ' This WinForms TreeNode is only a holder for the dlg02 call; the WPF node atretree is
            ' what gets filled.
            Dim Dom_node As New System.Windows.Forms.TreeNode
            Dim strdomainName As String = String.Empty
            strdomainName = astrdomName
            Dim strdblocal As String = String.Empty
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQL) Then
                strdblocal = "MainDB"
            End If
            ' The credentials and binding mode come from ADConnectionManager's server-enumeration
            ' settings, not from the caller.
            dlg02.GetADComputersInDomain(Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword, Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding, atretree, Dom_node, False, strserverenum, astrdomName, True)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetComputerinDomainAD")
        End Try
    End Function

    ''' <summary>
    ''' One handler serves both Checked and Unchecked. Checking disables the user name, password and
    ''' store controls; unchecking enables them.
    ''' </summary>
    Private Sub chkDomainConnectas_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkDomainConnectas.Unchecked, chkDomainConnectas.Checked
        Dim blnEnable As Boolean
        Try
            ' IsChecked is nullable. When it is Nothing, neither test passes and blnEnable keeps
            ' its default False, so the indeterminate state also disables the fields.
            If chkDomainConnectas.IsChecked Then
                blnEnable = False
            Else
                If chkDomainConnectas.IsChecked = False Then
                    blnEnable = True
                End If
            End If
            cbodomainUserName.IsEnabled = blnEnable
            txtdomainPassword.IsEnabled = blnEnable
            chkdomainStoreApplet.IsEnabled = blnEnable
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "chkDomainConnectas_Checked")
        End Try
    End Sub

    ''' <summary>
    ''' Setting StaysOpen to False as well means that, once reopened, the popup closes when focus
    ''' moves outside it.
    ''' </summary>
    Private Sub CloseMenu(ByVal sender As Object, ByVal e As RoutedEventArgs)
        popConfiguredHost.IsOpen = False
        popConfiguredHost.StaysOpen = False
    End Sub

    ''' <summary>
    ''' The MouseEventArgs and RoutedEventArgs overloads do the same thing, so the handlers can be
    ''' wired to both mouse and routed events.
    ''' </summary>
    Private Sub OpenHostToolTip(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ADPopUp.IsOpen = True
    End Sub
    Private Sub closeHostToolTip(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ADPopUp.IsOpen = False
    End Sub
    Private Sub OpenADServerToolTip(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        backPopUp.IsOpen = True
    End Sub

    Private Sub closeADToolTip(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        backPopUp.IsOpen = False
    End Sub

    ''' <summary>
    ''' Routed-event version of the AD server popup opener.
    ''' </summary>
    Private Sub OpenADServerToolTip(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        backPopUp.IsOpen = True
    End Sub

    Private Sub OpenHostToolTip(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ADPopUp.IsOpen = True
    End Sub

    ''' <summary>
    ''' The sender must be a StackPanel whose second child is a Button. Any other layout makes the
    ''' cast throw, and this handler does not catch it.
    ''' </summary>
    Private Sub HostButtonMouseEnter(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(CType(sender, System.Windows.Controls.StackPanel).Children(1), System.Windows.Controls.Button).Visibility = System.Windows.Visibility.Visible
    End Sub
    ''' <summary>
    ''' Mirror of the enter handler. Collapsed also frees the button's layout space.
    ''' </summary>
    Private Sub HostButtonMouseExit(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(CType(sender, System.Windows.Controls.StackPanel).Children(1), System.Windows.Controls.Button).Visibility = System.Windows.Visibility.Collapsed
    End Sub
    Private Sub RefreshButtonMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RefreshDomain()
    End Sub

#End Region

#Region "Enumeration-specific Code (AD or Browser Service Connection)"

    ''' <summary>
    ''' Rebuilds the top-level domain nodes for the current enumeration mode.
    ''' </summary>
    Public Sub RefreshDomain()
        Dim listDomains As New List(Of String)()
        listDomains.Clear()
        Dim dictDomains As New Dictionary(Of String, Boolean)()
        ' Browser service fills the list and Active Directory fills the dictionary. Any other mode
        ' leaves both empty, and the tree is rebuilt from nothing.
        If ADConnectionManager.EnumerationMode = EnumerationType.BrowserService Then
            GetDomainsForBrowserService(listDomains, "computers", False)
        ElseIf ADConnectionManager.EnumerationMode = EnumerationType.ActiveDirectory Then
            GetDomainsAD(dictDomains, "computers", False)
        End If
        ' Both collections are passed in, and only the one filled above has entries.
        FillTreeViewNodes(listDomains, dictDomains)
        ' Cleared after the rebuild, so the expanded-node record starts empty for the new tree.
        Me.AlreadyExpandedList.Clear()
    End Sub

    ''' <summary>
    ''' PreviewKeyDown tunnels from the window first, so Escape closes the window even when a child
    ''' control would handle the key.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            If e.Key = Key.Escape Then
                Me.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Window_PreviewKeyDown")
        End Try
    End Sub

    ''' <summary>
    ''' Arrow keys move the combo's selection. After each one, the text is put back to the committed
    ''' SelectedHost or to the placeholder.
    ''' </summary>
    Private Sub cboConfiguredHost_keyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles cboConfiguredHost.KeyUp
        Try
            If e.Key = Key.Up Or e.Key = Key.Down Then
                If (Not IsNothing(Me.SelectedHost)) And (Not String.IsNullOrEmpty(Me.SelectedHost)) Then
                    cboConfiguredHost.Text = Me.SelectedHost
                Else
                    ' The leading spaces are part of the placeholder text shown when no host is
                    ' selected.
                    cboConfiguredHost.Text = "                   Select a Host"
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboConfiguredHost_keyUp")
        End Try
    End Sub

#End Region

End Class
