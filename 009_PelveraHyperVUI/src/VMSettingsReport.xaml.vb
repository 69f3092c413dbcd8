' Builds and reads a checkbox tree of domains and hosts, and registers hosts as connections.
' PopulateDomainList puts a "Scan Profiles" node under the root of tvwEnterprise, with one domain
' node per name, and gives each domain a placeholder child. AddNodesForAD later swaps that
' placeholder for checkbox host nodes read from the backend database. The database is an ADODB
' list file when ADConnectionManager.BackEndDatabase is 0 and a SQL database otherwise. Checking
' or unchecking a host adds it to or removes it from iFyOIZ. AddHostIntoConnectionTable saves a
' host to the connection table and records it in cha, and ValidateContextDetails checks the stored
' context credentials.
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Xml
Imports Hyper_V_Suite_Common
Imports System.Windows.Shapes
Imports Pelvera.Windows.Application.PropertyGrid

Partial Public Class VMSettingsReport
    Inherits UserControl

    ''' <summary>
    ''' Computer name to host name for every host AddHostIntoConnectionTable saved, with at most one
    ''' entry per name compared without regard to case.
    ''' </summary>
    Private cha As Dictionary(Of String, String)
    ''' <summary>
    ''' Host name (the checkbox text) to its tag array {domain, Username, Password, blnLocalCred as
    ''' text}, holding exactly the host checkboxes that are currently checked.
    ''' </summary>
    Private iFyOIZ As Dictionary(Of String, String())
    ''' <summary>
    ''' Context credentials checked by ValidateContextDetails; when blnContextLocalCredential is
    ''' True the user name and password are not checked at all.
    ''' </summary>
    Private strContextUserName As String
    Private strContextPassword As String
    Private blnContextLocalCredential As Boolean

    ''' <summary>
    ''' ATTree must hold a placeholder child at index 0, as PopulateDomainList adds, because the
    ''' Finally block always removes index 0. Host nodes are appended after it, so index 0 is still
    ''' the placeholder when it is removed.
    ''' </summary>
    Public Function AddNodesForAD(ByRef ATTree As TreeViewItem, ByRef strDomainName As String, ByVal blnLocalCred As Boolean) As Object

        Dim strEntry As String = String.Empty
        Dim connection
        Dim rs = Nothing
        Dim objNode As New TreeViewItem()
        Dim dsflag As Boolean = False
        Dim dbName As String

        Try

            Dim strServerName As String = strDomainName

            'open the D.B
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' File backend: late-bound ADODB objects, with the list file located through
                ' CurrentPath.
                connection = CreateObject("ADODB.Connection")
                rs = CreateObject("ADODB.Recordset")
                dbName = "HyperVMain.lst"
                dsflag = mGloblive.OpenConnection(connection, Hyper_V_Suite_Common.mGlob.CurrentPath(dbName, True))
            Else

                ' SQL backend: rs stays Nothing here and is filled by OpenRecordsetEx.
                dsflag = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connection, ADConnectionManager.GetSQLDBName())

            End If

            ' If the connection fails, no hosts are added, but the Finally block still removes the
            ' placeholder and can mark the domain as having no hosts.
            If dsflag = True Then 'successfully opened
                Dim dflag As Boolean = False

                If ADConnectionManager.BackEndDatabase = 0 Then

                    ' Single quotes in the domain name are doubled so the SQL literal stays
                    ' closed, e.g. O'Neil becomes 'O''Neil'.
                    dflag = OpenRecordSet(rs, "Select distinct * from tblADServers where DomainName='" & Replace(strServerName, "'", "''") & "'", connection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)

                Else

                    ' The SQL table name is the prefix from GetSQLTablesName followed by
                    ' MainDBtblADServers, in brackets.
                    dflag = OpenRecordsetEx(connection, rs, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(strServerName, "'", "''") & "'")

                End If

                If dflag = True Then

                    ' Each row becomes one host node under ATTree, in the order the recordset
                    ' returns them.
                    While Not rs.EOF

                        Dim host_Item As CheckBox = New CheckBox
                        Dim host_StackPanel As System.Windows.Controls.StackPanel
                        host_StackPanel = New StackPanel
                        host_StackPanel.Orientation = Orientation.Horizontal
                        Dim host_TextBlock As New TextBlock

                        host_StackPanel = New StackPanel
                        host_StackPanel.Orientation = Orientation.Horizontal
                        host_TextBlock = New TextBlock
                        host_Item = New CheckBox
                        host_Item.Height = 15

                        ' These handlers keep iFyOIZ matching the checkbox state.
                        AddHandler host_Item.Checked, AddressOf Host_Checked
                        AddHandler host_Item.Unchecked, AddressOf Host_Unchecked
                        host_Item.Content = rs("Host Name").value
                        host_Item.Margin = New Thickness(5, 0, 0, 0)
                        ' This is a String array, so blnLocalCred is stored as "True" or "False"
                        ' text; Host_Checked copies this array into iFyOIZ.
                        Dim s As String() = {strServerName, Username, Password, blnLocalCred}
                        host_Item.Tag = s
                        host_StackPanel.Children.Add(host_Item)
                        objNode = New TreeViewItem

                        Dim firstTreeChild As TreeViewItem
                        firstTreeChild = New TreeViewItem

                        objNode.Header = host_StackPanel
                        ' "HOST" marks host nodes; domain nodes from PopulateDomainList carry
                        ' "Domain".
                        objNode.Tag = "HOST"
                        objNode.Margin = New Thickness(4)
                        ATTree.Items.Add(objNode)

                        host_StackPanel = Nothing

                        rs.MoveNext()

                    End While

                End If

                If ADConnectionManager.BackEndDatabase = 0 Then

                    CloseRecordset(rs, True)

                Else

                    CloseRecordsetEx(rs)

                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(connection)
                Else

                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connection)

                End If

            End If

        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller sees Nothing either way, and the
            ' cleanup in Finally still runs.
            WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
        Finally
            ATTree.Items.RemoveAt(0)
            ' MarkNoHost runs only when the node holds no children once the placeholder is gone,
            ' which means no hosts were added for this domain.
            If ATTree.Items.Count = 0 Then
                MarkNoHost(ATTree)
            End If

            ' The Finally block closes the recordset and connection again whichever path was
            ' taken, including after an exception.
            If ADConnectionManager.BackEndDatabase = 0 Then

                CloseRecordset(rs, True)

            Else

                CloseRecordsetEx(rs)

            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(connection)
            Else

                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connection)

            End If

        End Try

    End Function

    ''' <summary>
    ''' Hands the domain lookup to GetADComputersInDomain using ADConnectionManager's
    ''' server-enumeration credentials and binding rather than blnLocalCred. The function has no
    ''' Return, so it yields Nothing.
    ''' </summary>
    Private Function GetComputerinDomainAD(ByRef ATTree As TreeViewItem, ByRef strDomainName As String, Optional ByRef vstype As String = "computers", Optional ByRef blnLocalCred As Boolean = False) As Object
        Try
            Dim objNode As New System.Windows.Forms.TreeNode()
            Dim strServerName As String = String.Empty
            strServerName = strDomainName
            Dim strdbname As String = String.Empty
            If ADConnectionManager.BackEndDatabase = 1 Then
                strdbname = "MainDB"
            End If

            dlg02.GetADComputersInDomain(ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTree, objNode, False, vstype, strDomainName, True)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetComputerinDomainAD")
        End Try
    End Function

    Private Sub PopulateDomainList(ByVal domainslist As List(Of String))

        Dim rootTree As TreeViewItem = Nothing
        Dim firstTreeChild As TreeViewItem = Nothing
        Dim tree_node As TreeViewItem = Nothing
        Dim innernode_Properties As TreeViewItem = Nothing
        Dim ScanProfileheaderNode As TreeViewItem = Nothing


        ' tvwEnterprise must already hold a root TreeViewItem at index 0. An empty domain list returns
        ' before the root is cleared, so the previous tree stays as it was.
        rootTree = CType(tvwEnterprise.Items(0), TreeViewItem) '("Root")
        innernode_Properties = Nothing
        Dim innernode_Properties1 As TreeViewItem = Nothing

        If domainslist.Count = 0 Then

            Exit Sub

        Else

            ' The handler is attached at the tree level, so Expanded events that bubble up from
            ' any TreeViewItem in it reach ParentNode_Expanded.
            Me.tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))

            ' The old Scan Profiles subtree is cleared only once there are domains to replace it.
            rootTree.Items.Clear()

            ''setting the treeviewimage as node image

            Dim treeviewImages As System.Windows.Controls.StackPanel
            treeviewImages = New StackPanel With {.Orientation = Orientation.Horizontal, .Height = 15, .Width = 150}
            Dim TextBlock As TextBlock = New TextBlock
            Dim bi3 As New BitmapImage()
            ' BitmapImage.UriSource must be in a BeginInit/EndInit block
            bi3.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

            Dim InputImage1 As Image = New Image()
            InputImage1.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
            InputImage1.Height = 15

            treeviewImages.Children.Add(InputImage1)

            ' The header shows the current ScanProfileName, e.g. "Scan Profiles (Default)".
            TextBlock.Text = "Scan Profiles (" & ScanProfileName & ")"

            treeviewImages.Children.Add(TextBlock)
            ScanProfileheaderNode = New TreeViewItem()
            ScanProfileheaderNode.Header = treeviewImages
            ScanProfileheaderNode.Visibility = Visibility.Visible
            ScanProfileheaderNode.Tag = "ScanProfiles"
            ScanProfileheaderNode.Margin = New Thickness(4)
            ' Expanded at once so the domain nodes are visible without a click.
            ScanProfileheaderNode.IsExpanded = True
            treeviewImages = Nothing
            rootTree.Items.Add(ScanProfileheaderNode)

            For Each domainname As String In domainslist

                ''setting the treeviewimage as node image
                Dim treeviewImages1 As System.Windows.Controls.StackPanel
                treeviewImages1 = New StackPanel With {.Orientation = Orientation.Horizontal, .Height = 15, .Width = 150}
                Dim TextBlock1 As TextBlock = New TextBlock
                Dim bi31 As New BitmapImage()
                ' BitmapImage.UriSource must be in a BeginInit/EndInit block
                bi31.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

                Dim InputImage As Image = New Image()
                InputImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                InputImage.Height = 15
                Dim ProgressBar1 As ProgressBar
                ProgressBar1 = New ProgressBar

                ProgressBar1.Visibility = Visibility.Collapsed
                ProgressBar1.Orientation = Orientation.Vertical
                ProgressBar1.Width = 50
                treeviewImages1.Children.Add(InputImage)

                TextBlock1.Text = domainname
                treeviewImages1.Children.Add(TextBlock1)

                ' Each domain node gets an empty child so it shows an expander before its hosts
                ' are loaded; AddNodesForAD removes that child at index 0.
                tree_node = New TreeViewItem()
                firstTreeChild = New TreeViewItem
                innernode_Properties = New TreeViewItem

                tree_node.Header = treeviewImages1
                tree_node.Visibility = Visibility.Visible
                tree_node.Tag = "Domain"
                tree_node.Margin = New Thickness(4)
                tree_node.Items.Add(firstTreeChild)
                ScanProfileheaderNode.Items.Add(tree_node)

                treeviewImages1 = Nothing

            Next
        End If
    End Sub


    Private Sub Host_Checked(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim chkbox As New CheckBox
        Dim hostname As String = String.Empty
        Dim hostAtt As String()

        ' The CheckBox is taken from e.OriginalSource; its Content is the host name and its Tag is
        ' the array set in AddNodesForAD.
        chkbox = CType(e.OriginalSource, CheckBox)
        hostname = chkbox.Content
        hostAtt = chkbox.Tag

        Try
            ' A host name already present is not added again, so if the same name is checked under
            ' a second domain, the first entry and its tag stay.
            If (chkbox.IsChecked.GetValueOrDefault AndAlso (Not iFyOIZ.ContainsKey(hostname))) Then
                iFyOIZ.Add(hostname, hostAtt)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "WDomainSelection", "Host_Checked")
        End Try

    End Sub

    ''' <summary>
    ''' Removes the host from iFyOIZ once its box is no longer checked; a name that was never added
    ''' is ignored.
    ''' </summary>
    Private Sub Host_Unchecked(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        Dim chkbox As New CheckBox
        Dim hostname As String = String.Empty
        Dim hostAtt As String()
        chkbox = CType(e.OriginalSource, CheckBox)
        hostname = chkbox.Content

        hostAtt = chkbox.Tag

        If (chkbox.IsChecked = False) Then
            If (iFyOIZ.ContainsKey(hostname)) Then
                iFyOIZ.Remove(hostname)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The steps run in this order: update the profile if needed, get host details, make sure the
    ''' settings file exists, save the connection table, then record the host in cha. Any exception
    ''' is logged and ends the method.
    ''' </summary>
    Private Sub AddHostIntoConnectionTable(ByVal ComputerName As String, ByVal strdomainname As String, ByVal vConnectionname As String, ByVal blnLocalCred As Boolean, ByVal blnProfileCred As Boolean)

        Dim hostname As String = ""
        Dim hostdomainname As String = ""
        Dim status As String

        Try

            status = "Connected"
            hostdomainname = vConnectionname

            ' A profile is added when profile credentials are requested or the domain already has
            ' a profile, and only with a non-empty connection name; both paths then drop the
            ' computer from the temporary table.
            If (blnProfileCred = True And Not String.IsNullOrEmpty(vConnectionname)) Then
                ProfileManagment.AddProfile(strdomainname, vConnectionname)
                ADConnectionManager.RemoveEntryFromTempTable(ComputerName)
            ElseIf (Not String.IsNullOrEmpty(vConnectionname) AndAlso ProfileManagment.IsProfileExists(strdomainname) = True) Then
                ProfileManagment.AddProfile(strdomainname, vConnectionname)
                ADConnectionManager.RemoveEntryFromTempTable(ComputerName)
            End If
            ' hostname starts empty and is passed to GetHostMachineInfo; whatever it holds
            ' afterwards is what the connection table and cha receive.
            Utilities.GetHostMachineInfo(ComputerName, strdomainname, hostdomainname, hostname)

            ' CheckandCreateConnectionSettings only makes sure ConnectionDetails.xml exists in the
            ' Settings folder, so this condition is False only when creating that file fails.
            If (CheckandCreateConnectionSettings(IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), ComputerName, 0, blnLocalCred, strdomainname, blnProfileCred, status) = True) Then

                If (ADConnectionManager.SaveInConnectionTable(Nothing, ComputerName, hostname, 0, blnLocalCred, strdomainname, blnProfileCred, status, vConnectionname, True, True)) Then


                    ' The updated table is written to the database and then assigned back to
                    ' ADConnectionManager.
                    Dim connectiontable As DataTable = ADConnectionManager.ConnectionTable
                    mGlob.SaveConnectionIntoDB(connectiontable)
                    ADConnectionManager.ConnectionTable = connectiontable


                    Dim blnHostnameExists As Boolean = False
                    Dim strHostKey As String

                    ' The Dictionary compares keys with case, so this loop checks without it, e.g.
                    ' with "HV01" stored, "hv01" is not added.
                    For Each strHostKey In cha.Keys
                        If String.Equals(strHostKey, ComputerName, StringComparison.InvariantCultureIgnoreCase) Then

                            blnHostnameExists = True
                            Exit For
                        End If
                    Next

                    If (cha.ContainsKey(ComputerName)) = False AndAlso blnHostnameExists = False Then

                        cha.Add(ComputerName, hostname)
                    End If


                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "AddHostIntoConnectionTable")
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the file already exists or an empty CONNECTIONPROFILE DataSet is written
    ''' to it. Returns False only if writing throws. Only strFilePath is read; the other parameters
    ''' do not affect the result.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal strFilePath As String, ByVal HostName As String, ByVal Protocol As Integer, ByVal LocalCred As Boolean, ByVal strdomainName As String, ByVal blnProfileCred As Boolean, ByVal status As String) As Boolean
        Dim dsProfile As New DataSet("CONNECTIONPROFILE")

        Dim rtnValue As Boolean = False

        Try

            If IO.File.Exists(strFilePath) = False Then

                dsProfile.WriteXml(strFilePath)
                rtnValue = True

                Exit Try

            Else

                rtnValue = True

                Exit Try
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "CheckandCreateConnectionSettings")
        Finally
            dsProfile = Nothing
        End Try

        Return rtnValue

    End Function


    ''' <summary>
    ''' Returns True only when local credentials are in use, or when the user name passes
    ''' IsValidAccountName and the password is not blank. Each failure shows a message box before
    ''' returning False.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean

        Dim blnReturnVal As Boolean = False
        Try
            ' When blnContextLocalCredential is True, the credential fields are not checked and the method returns
            ' True.
            If blnContextLocalCredential = False Then
                ' A user name that is only spaces counts as empty.
                If String.IsNullOrEmpty(strContextUserName.Trim().ToString()) Then
                    MessageBox.Show("Enter a valid user name in domain\username format.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Error)
                    blnReturnVal = False
                    Exit Try
                ElseIf IsValidAccountName(strContextUserName.Trim().ToString()) Then
                    blnReturnVal = True
                    If blnContextLocalCredential = False Then

                        ' As with the user name, a password of only spaces counts as empty.
                        If String.IsNullOrEmpty(strContextPassword.Trim().ToString()) Then
                            MessageBox.Show("Password field cannot be empty.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Error)
                            blnReturnVal = False
                            Exit Try
                        Else
                            blnReturnVal = True
                        End If
                    End If
                Else
                    blnReturnVal = False
                    MessageBox.Show("Enter a valid user name in domain\username format.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Try
                End If
            Else
                blnReturnVal = True

            End If
        Catch ex As Exception
            ' If either credential field is Nothing, Trim throws, the error is logged here, and
            ' the method returns False without showing a message.
            WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "ValidateContextDetails")
        End Try

        Return blnReturnVal
    End Function

End Class
