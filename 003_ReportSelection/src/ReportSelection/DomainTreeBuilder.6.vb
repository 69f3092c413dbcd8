' Builds the computer branch of a domain node in a WPF tree from a servers table, which is held
' either in an MDB file or in a SQL Server database. GetComputersInDomain first resolves the
' domain name. When the table has no rows for that domain, it asks a shared routine to gather
' them. It then reads the rows back through ADO and groups each host under one of three category
' nodes, chosen by its server type, with ContainsHost keeping each group free of repeated names.
' The backend setting in ADConnectionManager chooses the query text, the open helpers and the
' close helpers, so these must stay paired. The remaining helpers build paths under the startup
' folder, replace database nulls, and show or hide a form's tree pane.
Option Strict Off
Option Explicit On

Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder


#Region "Populate Computers / Domain Controller"

    'dc prefix is to represent domain controllers
    'wk prefix is to represent work stations
    'ms prefix is to represent member servers
    'sv. prefix is to represent servers which could be DCs/MSs

    Public Function GetComputersInDomain(ByRef ATree As System.Windows.Controls.TreeView, ByRef ANodeDomain As System.Windows.Controls.TreeViewItem, _
                                         ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", _
                                         Optional ByRef ABWithRoot As Boolean = True) As Boolean

        ' Any runtime error jumps to L3, which logs it and resumes at L2, so the recordset and
        ' connection are still closed. An error raised before the result is set keeps the default
        ' False. After that point the function returns True even if reading stops part way.
        On Error GoTo L3

        Dim lobjDictCurrentNode As Object
        Dim objDomConn As Object = Nothing
        Dim objDomRS As Object = Nothing
        Dim varAddado As Object
        Dim lNodeDC, lNodeMS, lNodeWK, lnodeAddo, lnodeRode, lNodeTx As System.Windows.Controls.TreeViewItem
        Dim lstrKey As String
        Dim lstrSQL As String = String.Empty
        Dim lstr_Domain As String
        Dim lstrDomainSql As String
        Dim lint_Servers As Short
        Dim lBol_dcKeyExists, lBol_msKeyExists, lBol_wkKeyExists, lShouldDelete As Boolean
        Dim lstctStackPanel As Windows.Controls.StackPanel
        Dim ltxbTextBlock As Windows.Controls.TextBlock
        Dim lblnIsRODC As Boolean

        lobjDictCurrentNode = Nothing
        varAddado = Nothing
        lShouldDelete = False
        lblnIsRODC = False
        lBol_dcKeyExists = False
        lBol_msKeyExists = False
        lBol_wkKeyExists = False

        ' The domain name is taken from the domain node when one is given with ABWithRoot,
        ' otherwise from AStr_DomainName. The node's header is expected to be a StackPanel holding
        ' an icon at index 0 and a TextBlock at index 1. For example, a header of [Image,
        ' TextBlock "corp.local"] yields "corp.local".
        If ABWithRoot = True And Not ANodeDomain Is Nothing Then
            lstctStackPanel = CType(ANodeDomain.Header, Windows.Controls.StackPanel)
            ltxbTextBlock = lstctStackPanel.Children(1)
            lstr_Domain = ltxbTextBlock.Text
        Else
            lstr_Domain = AStr_DomainName
        End If
        ' Single quotes are doubled so the name can sit inside a SQL string literal. For example,
        ' a'b becomes a''b, which keeps the WHERE clause below well formed.
        lstrDomainSql = Replace(lstr_Domain, "'", "''")

        GetComputersInDomain = True

        'Check if the data is available in db
        If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            lstrSQL = ARKWE_MDB_COMPUTER_QUERY
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            lstrSQL = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
        End If

        ' The same domain filter is added to both base queries, so the MDB constant must end where
        ' a WHERE clause can follow.
        lstrSQL += " where DomainName='" & lstrDomainSql & "'"

        ' HasData gets the query plus a target that depends on the backend: the MDB file path or
        ' the SQL database name. When it reports no data, the gather routine is called with the
        ' MDB path on either backend.
        If (HasData(lstrSQL, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, mGlob.CurrentPath("ARKMain.lst", True), ARKWECommon.ADConnectionManager.GetSQLDBName())) = (False)) Then
            Call ARKWECommon.Utilities.GetComputersInDomain(lstr_Domain, mGlob.CurrentPath("ARKMain.lst", True))
        End If

        'If both ads and sql contain data then populate the tree with db data
        If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            ' The MDB path uses late-bound ADO objects and a forward-only, read-only, client-side
            ' recordset. It queries tblServers by name rather than through the shared constant.
            objDomConn = CreateObject("ADODB.Connection")
            objDomRS = CreateObject("ADODB.Recordset")

            Call mGlob.OpenConnection(objDomConn, mGlob.CurrentPath("ARKMain.lst", True))
            Call mGlob.OpenRecordSet(objDomRS, "Select * from tblServers where DomainName='" & lstrDomainSql _
                            & "'", objDomConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)

        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            ' On the SQL backend, the recordset is opened only if OpenDBConnectionEx reports
            ' success.
            If Not OpenDBConnectionEx(objDomConn, ARKWECommon.ADConnectionManager.GetSQLDBName()) = False Then
                Call mGlob.OpenRecordsetEx(objDomConn, objDomRS, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & lstrDomainSql & "'")
            End If
        End If

        lint_Servers = 0

        ' Nodes are built only when a domain node is given with ABWithRoot set. Otherwise the rows
        ' are walked but nothing in the tree changes.
        If ABWithRoot = True And Not ANodeDomain Is Nothing Then
            ' With no rows, the whole header, icon and name, is replaced by a plain message
            ' string.
            If objDomRS.EOF Then
                ANodeDomain.Header = "No Servers/Workstations found"
            Else
                While Not objDomRS.EOF
                    ' The "Server Type" field picks the group: DC_KEY goes to the domain
                    ' controller group, and the literal "Server" goes to the servers group. Any
                    ' other value goes to the workstation group, including the empty string that a
                    ' database null gives through ToString.
                    lstrKey = objDomRS.Fields("Server Type").value.ToString

                    Select Case (lstrKey)

                        Case DC_KEY
                            If Not ANodeDomain Is Nothing Then
                                ' Each group node is created on the first row of its type, and its
                                ' flag keeps it to one node per call. Its header follows the same
                                ' icon-then-text layout that ContainsHost reads at index 1.
                                If lBol_dcKeyExists = False Then
                                    lNodeDC = New System.Windows.Controls.TreeViewItem
                                    lstctStackPanel = New Windows.Controls.StackPanel
                                    lstctStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                    lstctStackPanel.Height = 15
                                    lstctStackPanel.Width = 150
                                    ltxbTextBlock = New Windows.Controls.TextBlock
                                    Dim dclImage As New Windows.Controls.Image()
                                    dclImage.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                    dclImage.Height = 15
                                    lstctStackPanel.Children.Add(dclImage)
                                    ltxbTextBlock.Text = DC_TEXT
                                    lstctStackPanel.Children.Add(ltxbTextBlock)
                                    lNodeDC.Header = lstctStackPanel
                                    lNodeDC.Visibility = Windows.Visibility.Visible
                                    ' Group nodes carry their category key in Tag, which tells
                                    ' them apart from host nodes, whose Tag is left unset.
                                    lNodeDC.Tag = DC_KEY
                                    lNodeDC.Margin = New Windows.Thickness(3, 3, 3, 3)
                                    lBol_dcKeyExists = True
                                End If
                                ' Host names are compared as exact strings with the group's
                                ' current children. Two rows for HOST1 in the same group give one
                                ' child, while HOST1 and host1 both appear.
                                If ContainsHost(lNodeDC.Items, objDomRS.Fields("Host Name").value.ToString) = False Then    'To avoid duplicate entries
                                    If Not ANodeDomain Is Nothing Then
                                        lnodeAddo = New Windows.Controls.TreeViewItem
                                        lstctStackPanel = New Windows.Controls.StackPanel
                                        lstctStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                        lstctStackPanel.Height = 15
                                        lstctStackPanel.Width = 150
                                        ltxbTextBlock = New Windows.Controls.TextBlock
                                        Dim lBImage As New Windows.Media.Imaging.BitmapImage()
                                        lBImage.UriSource = New Uri("/Image/domain.png", UriKind.Relative)
                                        Dim lclImage As New Windows.Controls.Image()
                                        lclImage.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                        lclImage.Height = 15
                                        lstctStackPanel.Children.Add(lclImage)
                                        ' With Option Strict Off, the field value is converted to
                                        ' text by late binding.
                                        ltxbTextBlock.Text = objDomRS.Fields("Host Name").value
                                        lstctStackPanel.Children.Add(ltxbTextBlock)
                                        lnodeAddo.Header = lstctStackPanel
                                        lnodeAddo.Visibility = Windows.Visibility.Visible
                                        lnodeAddo.Margin = New Windows.Thickness(3, 3, 3, 3)
                                        lNodeDC.Items.Add(lnodeAddo)


                                    End If

                                End If

                            End If

                        ' The servers group uses the literal "Server" to match rows and "Servers"
                        ' for its label and Tag, not shared constants.
                        Case "Server"

                            If Not ANodeDomain Is Nothing Then
                                If lBol_msKeyExists = False Then
                                    lNodeMS = New Windows.Controls.TreeViewItem
                                    lstctStackPanel = New Windows.Controls.StackPanel
                                    lstctStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                    lstctStackPanel.Height = 15
                                    lstctStackPanel.Width = 150
                                    ltxbTextBlock = New Windows.Controls.TextBlock
                                    Dim lclImage As New Windows.Controls.Image()
                                    lclImage.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                    lclImage.Height = 15
                                    lstctStackPanel.Children.Add(lclImage)
                                    ltxbTextBlock.Text = "Servers"
                                    lstctStackPanel.Children.Add(ltxbTextBlock)
                                    lNodeMS.Header = lstctStackPanel
                                    lNodeMS.Visibility = Windows.Visibility.Visible
                                    lNodeMS.Tag = "Servers"
                                    lNodeMS.Margin = New Windows.Thickness(3, 3, 3, 3)
                                    lBol_msKeyExists = True
                                End If
                                If ContainsHost(lNodeMS.Items, objDomRS.Fields("Host Name").value.ToString) = False Then    'To avoid duplicate entries
                                    If Not ANodeDomain Is Nothing Then
                                        lnodeRode = New Windows.Controls.TreeViewItem
                                        lstctStackPanel = New Windows.Controls.StackPanel
                                        lstctStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                        lstctStackPanel.Height = 15
                                        lstctStackPanel.Width = 150
                                        ltxbTextBlock = New Windows.Controls.TextBlock
                                        Dim lBImage As New Windows.Media.Imaging.BitmapImage()
                                        lBImage.UriSource = New Uri("/Image/domain.png", UriKind.Relative)
                                        Dim lclImage As New Windows.Controls.Image()
                                        lclImage.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                        lclImage.Height = 15
                                        lstctStackPanel.Children.Add(lclImage)
                                        ltxbTextBlock.Text = objDomRS.Fields("Host Name").value
                                        lstctStackPanel.Children.Add(ltxbTextBlock)
                                        lnodeRode.Header = lstctStackPanel
                                        lnodeRode.Visibility = Windows.Visibility.Visible
                                        lnodeRode.Margin = New Windows.Thickness(3, 3, 3, 3)
                                        lNodeMS.Items.Add(lnodeRode)

                                    End If

                                End If

                            End If

                        ' Every type other than the two above lands here, so unknown or empty
                        ' types are shown as workstations.
                        Case Else

                            If Not ANodeDomain Is Nothing Then
                                If lBol_wkKeyExists = False Then
                                    lNodeWK = New Windows.Controls.TreeViewItem
                                    lstctStackPanel = New Windows.Controls.StackPanel
                                    lstctStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                    lstctStackPanel.Height = 15
                                    lstctStackPanel.Width = 150
                                    ltxbTextBlock = New Windows.Controls.TextBlock
                                    Dim lclImage As New Windows.Controls.Image()
                                    lclImage.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                    lclImage.Height = 15
                                    lstctStackPanel.Children.Add(lclImage)
                                    ltxbTextBlock.Text = WK_TEXT
                                    lstctStackPanel.Children.Add(ltxbTextBlock)
                                    lNodeWK.Header = lstctStackPanel
                                    lNodeWK.Visibility = Windows.Visibility.Visible
                                    lNodeWK.Tag = WK_KEY
                                    lNodeWK.Margin = New Windows.Thickness(3, 3, 3, 3)
                                    lBol_wkKeyExists = True
                                End If
                                If ContainsHost(lNodeWK.Items, objDomRS.Fields("Host Name").value.ToString) = False Then    'To avoid duplicate entries
                                    If Not ANodeDomain Is Nothing Then
                                        lNodeTx = New Windows.Controls.TreeViewItem
                                        lstctStackPanel = New Windows.Controls.StackPanel
                                        lstctStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                        lstctStackPanel.Height = 15
                                        lstctStackPanel.Width = 150
                                        ltxbTextBlock = New Windows.Controls.TextBlock
                                        Dim lBImage As New Windows.Media.Imaging.BitmapImage()
                                        lBImage.UriSource = New Uri("/Image/domain.png", UriKind.Relative)
                                        Dim lclImage As New Windows.Controls.Image()
                                        lclImage.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                        lclImage.Height = 15
                                        lstctStackPanel.Children.Add(lclImage)
                                        ltxbTextBlock.Text = objDomRS.Fields("Host Name").value
                                        lstctStackPanel.Children.Add(ltxbTextBlock)
                                        lNodeTx.Header = lstctStackPanel
                                        lNodeTx.Visibility = Windows.Visibility.Visible
                                        lNodeTx.Margin = New Windows.Thickness(3, 3, 3, 3)
                                        lNodeWK.Items.Add(lNodeTx)


                                    End If

                                End If
                            End If
                    End Select
                    ' MoveNext must run on every pass, whatever the branch, or the loop would
                    ' never reach EOF.
                    objDomRS.MoveNext()
                End While

                ' Groups are attached after the loop in a fixed order: domain controllers,
                ' servers, then workstations. A group exists only once a row of its type was read,
                ' and its first host is always added, so the count test passes whenever the node
                ' exists.
                If Not IsNothing(lNodeDC) AndAlso lNodeDC.Items.Count > 0 Then
                    ANodeDomain.Items.Add(lNodeDC)
                End If

                If Not IsNothing(lNodeMS) AndAlso lNodeMS.Items.Count > 0 Then
                    ANodeDomain.Items.Add(lNodeMS)
                End If

                If Not IsNothing(lNodeWK) AndAlso lNodeWK.Items.Count > 0 Then
                    ANodeDomain.Items.Add(lNodeWK)
                End If

                ' After a fill, the domain node's Tag is cleared to an empty string, replacing
                ' whatever it held before.
                ANodeDomain.Tag = ""

            End If
        Else

            If objDomRS.EOF Then
            Else

                While Not objDomRS.EOF
                    lstrKey = objDomRS.Fields("Server Type").value.ToString

                    Select Case (lstrKey)
                        Case DC_KEY

                            If Not ANodeDomain Is Nothing Then

                            End If


                        Case "Server"

                            If Not ANodeDomain Is Nothing Then

                            End If


                        Case Else

                            If Not ANodeDomain Is Nothing Then

                            End If

                    End Select

                    objDomRS.MoveNext()
                End While
            End If
        End If
' L2 is reached both after normal flow and after Resume from the handler. The close helpers match
' the backend, and the Else branch serves SQL and any other setting.
L2:
        If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Call mGlob.CloseRecordset(objDomRS, True)

            Call mGlob.CloseConnection(objDomConn)
        Else
            Call CloseRecordsetEx(objDomRS)
            Call CloseDBConnectionEx(objDomConn)
        End If

        Exit Function
L3:
        ' The log entry names "mGlob" as its module label. Resume L2 clears the error state before
        ' cleanup runs.
        Call mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomain")
        Resume L2

    End Function

#End Region

    ''' <summary>
    ''' Scans the items and looks only at TreeViewItems whose header is a StackPanel with at least
    ''' two children. It compares the TextBlock at index 1 with AHost and returns True on the first
    ''' match. An empty collection gives False.
    ''' </summary>
    Private Function ContainsHost(ByVal AItems As System.Windows.Controls.ItemCollection, ByVal AHost As String) As Boolean
        For Each lobjItem As Object In AItems
            Dim lnode As Windows.Controls.TreeViewItem = TryCast(lobjItem, Windows.Controls.TreeViewItem)
            If lnode IsNot Nothing Then
                Dim lpanel As Windows.Controls.StackPanel = TryCast(lnode.Header, Windows.Controls.StackPanel)
                If lpanel IsNot Nothing AndAlso lpanel.Children.Count > 1 Then
                    Dim ltxb As Windows.Controls.TextBlock = TryCast(lpanel.Children(1), Windows.Controls.TextBlock)
                    If ltxb IsNot Nothing AndAlso ltxb.Text = AHost Then Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' With IncludeBackSlash, a backslash is added only when the startup path lacks one. For
    ''' example, C:\App plus x.lst gives C:\App\x.lst, while C:\ gives C:\x.lst. Without it, the
    ''' parts are simply joined, giving C:\Appx.lst, so the caller must supply the separator.
    ''' </summary>
    Public Function ProgramFilePath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String

        If IncludeBackSlash Then
            ProgramFilePath = System.Windows.Forms.Application.StartupPath & IIf(Not Right(System.Windows.Forms.Application.StartupPath, 1) = "\", "\", "") & AStr_FileName
        Else
            ProgramFilePath = System.Windows.Forms.Application.StartupPath() + AStr_FileName
        End If

    End Function

    ''' <summary>
    ''' Only DBNull is replaced by the default, while Nothing and every other value are returned
    ''' unchanged. The result is an Object, so non-null values keep their own type.
    ''' </summary>
    Public Function Nvl(ByVal AData As Object, ByRef AStr_Default As String) As Object

        If IsDBNull(AData) Then
            Nvl = AStr_Default
        Else
            Nvl = AData
        End If

    End Function

    'procedure to set visibility of tree and resise the frmmain
    Public Sub SetTreeVisible(ByRef AFrm As Object, ByRef [Visibility] As Boolean)

        ' The form is late-bound and must expose tvwEnterprise, PannelRes and
        ' GSin_OldPannelPosition. Hiding the tree saves the panel's Left and moves the panel to 0,
        ' and showing it restores the saved value. SetWidth then gets the new Left in both cases.
        With AFrm
            .tvwEnterprise.Enabled = [Visibility]
            .tvwEnterprise.Visible = [Visibility]
            ' The saved position is overwritten on every hide. After two hides in a row it holds
            ' 0, so a later show leaves the panel at 0.
            If [Visibility] = False Then
                .GSin_OldPannelPosition = .PannelRes.Left
                .PannelRes.Left = 0

            Else
                .PannelRes.Left = .GSin_OldPannelPosition

            End If
            SetWidth(AFrm, .PannelRes.Left)

        End With

    End Sub

End Module
End Namespace
