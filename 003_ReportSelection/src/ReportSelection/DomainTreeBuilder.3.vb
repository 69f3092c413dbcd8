' Fills domain trees from the back-end database, which ADConnectionManager.BackEndDatabase selects
' as either an Access (MDB) file opened through late-bound ADODB objects or a SQL database.
' AddNodes reads the tblADServers rows for one domain and hangs them under a WPF TreeViewItem,
' grouped into domain controller, server and workstation branches. GetDomains reads the domain
' list into a Windows Forms TreeView, calling GetDomainList first when HasData reports the domain
' query empty, and gives each domain a placeholder child unless only domains are wanted. Both
' methods open a connection, open a recordset only if that succeeded, walk it forward to EOF, and
' close both through the helpers that match the backend.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder



    ''' <summary>
    ''' Builds the server groups for one domain under ANodeDomain. The domain name comes from the
    ''' node's header when ABWithRoot is True and a node is given, otherwise from AStr_DomainName.
    ''' </summary>
    Public Sub AddNodes(ByRef ATree As Windows.Controls.TreeView, ByRef ANodeDomain As Windows.Controls.TreeViewItem, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        Dim objServer As Object = Nothing
        Dim rs As Object = Nothing
        Dim Str_ServerType As String
        Dim loc_iChildren As Int16
        Dim loc_DC As Windows.Controls.TreeViewItem
        Dim loc_WK As Windows.Controls.TreeViewItem
        Dim loc_Srv As Windows.Controls.TreeViewItem
        Dim loc_TvNodeServer As Windows.Controls.TreeViewItem
        Dim loc_TvNodeDc As Windows.Controls.TreeViewItem
        Dim loc_TvNodeWk As Windows.Controls.TreeViewItem

        ' These flags make each of the three group nodes be built at most once per call, however
        ' many rows share a type.
        Dim lock_BlnIsDCExist As Boolean = False
        Dim lock_BlnIsWKExist As Boolean = False
        Dim lock_BlnIsSrvExist As Boolean = False
        Dim lock_bolSuccess As Boolean = False
        Dim lock_bolRetVal As Boolean = False
        Dim lock_strDomainName As String = String.Empty
        Try
            If ABWithRoot = True And Not ANodeDomain Is Nothing Then
                ' The header is expected to be a StackPanel with the icon at index 0 and the
                ' TextBlock at index 1, the same layout this method builds for its own nodes; any
                ' other header makes the cast fail and the Catch below ends the call.
                Dim sp As Windows.Controls.StackPanel = ANodeDomain.Header
                Dim tb As Windows.Controls.TextBlock = sp.Children(1)
                lock_strDomainName = tb.Text
            Else
                lock_strDomainName = AStr_DomainName

            End If

            ' MDB reads ARKMain.lst under the current path through ADODB objects created here; SQL
            ' passes objServer, still Nothing, to OpenDBConnectionEx with the database named by
            ' GetSQLDBName.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objServer = CreateObject("ADODB.Connection")
                rs = CreateObject("ADODB.Recordset")
                lock_bolSuccess = mGlob.OpenConnection(objServer, mGlob.CurrentPath("ARKMain.lst", True))
            Else
                lock_bolSuccess = OpenDBConnectionEx(objServer, ADConnectionManager.GetSQLDBName())
            End If

            If lock_bolSuccess = True Then

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' Single quotes in the domain name are doubled so the literal stays intact,
                    ' e.g. a'b becomes WHERE DomainName='a''b'. DISTINCT drops rows that are
                    ' identical in every column.
                    lock_bolRetVal = mGlob.OpenRecordSet(rs, "Select distinct * from tblADServers where DomainName='" & Replace(lock_strDomainName, "'", "''") & "'", objServer, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' The SQL table name is the GetSQLTablesName prefix joined to
                    ' MainDBtblADServers inside brackets; a prefix of X gives
                    ' [XMainDBtblADServers].
                    lock_bolRetVal = mGlob.OpenRecordsetEx(objServer, rs, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(lock_strDomainName, "'", "''") & "'")

                End If

                ' Rows are read only if the recordset opened; the recordset close at lblExit runs
                ' either way.
                If lock_bolRetVal = True Then
                    loc_iChildren = False
                    If ABWithRoot = True And Not ANodeDomain Is Nothing Then
                        ' With no rows the domain node's header is replaced by plain text,
                        ' dropping its icon and TextBlock, and the jump skips the grouping and
                        ' leaves Tag unchanged; the recordset and connection are still closed.
                        If rs.EOF Then
                            ANodeDomain.Header = "No Servers/Workstations found"
                            GoTo lblExit
                        End If
                        ' Each row is routed by its Server Type column: DC_KEY goes to the domain
                        ' controller group, the exact text Server to the Servers group, and any
                        ' other value to the workstation group.
                        While Not rs.EOF
                            Str_ServerType = rs("Server Type").value.ToString
                            If Str_ServerType = DC_KEY Then
                                If Not ANodeDomain Is Nothing Then
                                    ' The group node is built on the first row of its type and
                                    ' reused for later rows; it is not attached to the domain yet,
                                    ' so a group appears only after the loop and only if it
                                    ' received hosts.
                                    If lock_BlnIsDCExist = False Then
                                        loc_DC = New Windows.Controls.TreeViewItem

                                        Dim dcStackPanel As New Windows.Controls.StackPanel()
                                        dcStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                        dcStackPanel.Height = 15
                                        dcStackPanel.Width = 150
                                        Dim dcTextBlock As New Windows.Controls.TextBlock()
                                        Dim dcImage As New Windows.Controls.Image
                                        dcImage.Source = New BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                        dcImage.Height = 15
                                        dcStackPanel.Children.Add(dcImage)
                                        dcTextBlock.Text = DC_TEXT

                                        dcStackPanel.Children.Add(dcTextBlock)
                                        ' Group headers use the same icon-then-text StackPanel
                                        ' that is read back from a domain header, and Tag holds
                                        ' DC_KEY so the group can be told apart from host nodes,
                                        ' which get no Tag.
                                        loc_DC.Header = dcStackPanel
                                        loc_DC.Visibility = Windows.Visibility.Visible
                                        loc_DC.Tag = DC_KEY
                                        loc_DC.Margin = New Thickness(3)


                                        lock_BlnIsDCExist = True
                                    End If

                                    If Not ANodeDomain.Items.Contains(rs("Host Name").value) Then
                                        If Not ANodeDomain Is Nothing Then
                                            loc_TvNodeDc = New Windows.Controls.TreeViewItem

                                            Dim dcStackPanel As New Windows.Controls.StackPanel()
                                            dcStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                            dcStackPanel.Height = 15
                                            dcStackPanel.Width = 150
                                            Dim dcTextBlock As New Windows.Controls.TextBlock()

                                            Dim dcBitmap As New BitmapImage()
                                            dcBitmap.UriSource = New Uri("/Image/domain.png", UriKind.Relative)

                                            Dim dcImage As New Windows.Controls.Image
                                            dcImage.Source = New BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                            dcImage.Height = 15
                                            dcStackPanel.Children.Add(dcImage)
                                            ' The host node shows the Host Name field beside the
                                            ' same domain.png icon used by the groups; every node
                                            ' here loads that image from the relative path
                                            ' /Image/domain.png.
                                            dcTextBlock.Text = rs("Host Name").value


                                            dcStackPanel.Children.Add(dcTextBlock)
                                            loc_TvNodeDc.Header = dcStackPanel
                                            loc_TvNodeDc.Visibility = Windows.Visibility.Visible
                                            loc_TvNodeDc.Margin = New Thickness(3)
                                            loc_DC.Items.Add(loc_TvNodeDc)

                                        End If


                                    End If
                                End If

                            ElseIf Str_ServerType = "Server" Then
                                If Not ANodeDomain Is Nothing Then
                                    If lock_BlnIsSrvExist = False Then

                                        loc_Srv = New Windows.Controls.TreeViewItem

                                        Dim dcStackPanel As New Windows.Controls.StackPanel()
                                        dcStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                        dcStackPanel.Height = 15
                                        dcStackPanel.Width = 150
                                        Dim dcTextBlock As New Windows.Controls.TextBlock()
                                        Dim dcImage As New Windows.Controls.Image
                                        dcImage.Source = New BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                        dcImage.Height = 15
                                        dcStackPanel.Children.Add(dcImage)
                                        dcTextBlock.Text = "Servers"

                                        dcStackPanel.Children.Add(dcTextBlock)
                                        loc_Srv.Header = dcStackPanel
                                        loc_Srv.Visibility = Windows.Visibility.Visible
                                        ' Tag is the literal Servers, matching the header text,
                                        ' whereas the other two groups use the DC_KEY and WK_KEY
                                        ' constants.
                                        loc_Srv.Tag = "Servers"
                                        loc_Srv.Margin = New Thickness(3)

                                        lock_BlnIsSrvExist = True
                                    End If

                                    If Not ANodeDomain.Items.Contains(rs("Host Name").value) Then
                                        If Not ANodeDomain Is Nothing Then
                                            loc_TvNodeServer = New Windows.Controls.TreeViewItem
                                            Dim dcStackPanel As New Windows.Controls.StackPanel()
                                            dcStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                            dcStackPanel.Height = 15
                                            dcStackPanel.Width = 150
                                            Dim dcTextBlock As New Windows.Controls.TextBlock()

                                            Dim dcBitmap As New BitmapImage()
                                            dcBitmap.UriSource = New Uri("/Image/domain.png", UriKind.Relative)

                                            Dim dcImage As New Windows.Controls.Image
                                            dcImage.Source = New BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                            dcImage.Height = 15
                                            dcStackPanel.Children.Add(dcImage)
                                            dcTextBlock.Text = rs("Host Name").value


                                            dcStackPanel.Children.Add(dcTextBlock)
                                            loc_TvNodeServer.Header = dcStackPanel
                                            loc_TvNodeServer.Visibility = Windows.Visibility.Visible
                                            loc_TvNodeServer.Margin = New Thickness(3)
                                            loc_Srv.Items.Add(loc_TvNodeServer)

                                        End If

                                    End If
                                End If
                            Else
                                ' Catch-all branch: any Server Type other than DC_KEY and Server
                                ' lands in the workstation group, so an unexpected type value is
                                ' shown as a workstation rather than dropped.
                                If Not ANodeDomain Is Nothing Then
                                    If lock_BlnIsWKExist = False Then
                                        loc_WK = New Windows.Controls.TreeViewItem
                                        Dim dcStackPanel As New Windows.Controls.StackPanel()
                                        dcStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                        dcStackPanel.Height = 15
                                        dcStackPanel.Width = 150
                                        Dim dcTextBlock As New Windows.Controls.TextBlock()
                                        Dim dcImage As New Windows.Controls.Image
                                        dcImage.Source = New BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                        dcImage.Height = 15
                                        dcStackPanel.Children.Add(dcImage)
                                        dcTextBlock.Text = WK_TEXT

                                        dcStackPanel.Children.Add(dcTextBlock)
                                        loc_WK.Header = dcStackPanel
                                        loc_WK.Visibility = Windows.Visibility.Visible
                                        loc_WK.Tag = WK_KEY
                                        loc_WK.Margin = New Thickness(3)


                                        lock_BlnIsWKExist = True
                                    End If

                                    If Not ANodeDomain.Items.Contains(rs("Host Name").value) Then
                                        If Not ANodeDomain Is Nothing Then
                                            loc_TvNodeWk = New Windows.Controls.TreeViewItem

                                            Dim dcStackPanel As New Windows.Controls.StackPanel()
                                            dcStackPanel.Orientation = Windows.Controls.Orientation.Horizontal
                                            dcStackPanel.Height = 15
                                            dcStackPanel.Width = 150
                                            Dim dcTextBlock As New Windows.Controls.TextBlock()

                                            Dim dcBitmap As New BitmapImage()
                                            dcBitmap.UriSource = New Uri("/Image/domain.png", UriKind.Relative)

                                            Dim dcImage As New Windows.Controls.Image
                                            dcImage.Source = New BitmapImage(New Uri("/Image/domain.png", UriKind.Relative))
                                            dcImage.Height = 15
                                            dcStackPanel.Children.Add(dcImage)
                                            dcTextBlock.Text = rs("Host Name").value


                                            dcStackPanel.Children.Add(dcTextBlock)
                                            loc_TvNodeWk.Header = dcStackPanel
                                            loc_TvNodeWk.Visibility = Windows.Visibility.Visible
                                            loc_TvNodeWk.Margin = New Thickness(3)
                                            loc_WK.Items.Add(loc_TvNodeWk)

                                        End If
                                    End If
                                End If

                            End If

                            rs.MoveNext()
                        End While
                        'conditional code to insert node in sorted order.

                        If Not IsNothing(loc_DC) Then
                            ' Groups are attached after the loop in a fixed order, domain
                            ' controllers then servers then workstations, whatever order the rows
                            ' came in; a group that was created but got no hosts is not attached.
                            If loc_DC.Items.Count > 0 Then
                                ' Nothing here clears the domain node's existing Items, so a
                                ' second call on the same node adds a second set of groups; the
                                ' caller must clear the node first.
                                ANodeDomain.Items.Add(loc_DC)
                            End If


                        End If
                        If Not IsNothing(loc_Srv) Then
                            If loc_Srv.Items.Count > 0 Then
                                ANodeDomain.Items.Add(loc_Srv)
                            End If


                        End If

                        If Not IsNothing(loc_WK) Then
                            If loc_WK.Items.Count > 0 Then
                                ANodeDomain.Items.Add(loc_WK)
                            End If

                        End If

                        ' Tag is set to an empty string only on this path, after at least one row
                        ' was read; the no-rows path jumps past it.
                        ANodeDomain.Tag = ""


                    Else
                        If rs.EOF Then
                            GoTo lblExit
                        End If
                        While Not rs.EOF
                            Str_ServerType = rs("Server Type").value.ToString
                            If Str_ServerType = DC_KEY Then
                                If Not ANodeDomain Is Nothing Then

                                End If
                            ElseIf Str_ServerType = "Server" Then
                                If Not ANodeDomain Is Nothing Then

                                End If
                            Else
                                If Not ANodeDomain Is Nothing Then

                                End If

                            End If
                            rs.MoveNext()
                        End While


                    End If

                End If
lblExit:
                ' lblExit sits inside the connection-success block, so the recordset is closed
                ' whenever the connection opened, including when the query failed or the no-rows
                ' jump was taken.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)

                End If
            End If


            ' The connection is closed on every path that reaches here, including a failed open,
            ' using the helper that matches the backend.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objServer)
            Else
                CloseDBConnectionEx(objServer)
            End If


        Catch execp As Exception
            ' An exception raised before the close steps skips them; this handler only clears the
            ' local references and the Sub returns normally, so the caller gets no sign that the
            ' tree was not filled.
            If Not objServer Is Nothing Then
                objServer = Nothing
            End If
            If Not rs Is Nothing Then
                rs = Nothing
            End If
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Loads every domain into a Windows Forms tree, either under the first top-level node
    ''' (ABWithRoot) or as top-level nodes. AStr_SelPict is the ImageList key for both the normal
    ''' and the selected image, and ABOnlyDomains decides whether each domain gets a placeholder
    ''' child. Errors are logged through L1 and cleanup still runs.
    ''' </summary>
    Public Function GetDomains(ByRef ATree As Windows.Forms.TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1

        Dim objDomain As Object = Nothing
        Dim rsDomain As Object = Nothing
        Dim tvNodeDomain As New System.Windows.Forms.TreeNode
        Dim strDomainQuery As String = String.Empty
        ' Both flags start False, so a backend that is neither MDB nor SQL opens nothing and the
        ' loop is skipped; the same case leaves strDomainQuery empty for HasData.
        Dim blnRetVal As Boolean = Nothing
        Dim bol_RetVal As Boolean = Nothing
        ' The result is set True here and is not changed later, so it is True even after an error
        ' was logged.
        GetDomains = True

        ' Forced mode passes the domain and server tables to Zap (MDB) or ZapSQLTable (SQL) before
        ' anything is read; the query chosen afterwards is the same as in the unforced branch.
        If ABForced Then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                Zap("tblDomains", mGlob.CurrentPath("ARKMain.lst", True), "")
                Zap("tblServers", mGlob.CurrentPath("ARKMain.lst", True), "")

                strDomainQuery = ARKWE_MDB_DOMAIN_QUERY
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName(), "")
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName(), "")
                strDomainQuery = "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
            End If

        Else
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                strDomainQuery = ARKWE_MDB_DOMAIN_QUERY
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                strDomainQuery = "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
            End If
        End If

        ' IIf evaluates both arguments, so GetSQLDBName and CurrentPath are both called whatever
        ' the backend; only the selected one reaches HasData. When the query reports no data,
        ' GetDomainList is given the ARKMain.lst path even on SQL.
        If Not HasData(strDomainQuery, IIf((ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL), ADConnectionManager.GetSQLDBName(), mGlob.CurrentPath("ARKMain.lst", True))) Then
            ' The refresh time is recorded only when the picture key is greencomputer.
            If AStr_SelPict = "greencomputer" Then
                TreeLastRefreshed = Now
            End If
            ARKWECommon.Utilities.GetDomainList(mGlob.CurrentPath("ARKMain.lst", True))
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objDomain = CreateObject("ADODB.Connection")
            rsDomain = CreateObject("ADODB.Recordset")
            ' The read uses the database GObj_DataHandler names for DomainList, not the
            ' ARKMain.lst path checked above, and runs ARKWE_MDB_DOMAIN_QUERY regardless of
            ' strDomainQuery.
            bol_RetVal = mGlob.OpenConnection(objDomain, GObj_DataHandler.DbName("DomainList"))
            If bol_RetVal Then
                blnRetVal = mGlob.OpenRecordSet(rsDomain, ARKWE_MDB_DOMAIN_QUERY, objDomain, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            End If
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            bol_RetVal = OpenDBConnectionEx(objDomain, GObj_DataHandler.SingleSQLDbName("DomainList"))
            If bol_RetVal Then
                blnRetVal = mGlob.OpenRecordsetEx(objDomain, rsDomain, "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
            End If
        End If

        If bol_RetVal Then
            If blnRetVal Then
                ' Rows are read only when both the connection and the recordset opened.
                While Not rsDomain.EOF
                    Dim strKey As String = CStr(rsDomain("DomainName").Value)
                    ' AndAlso means FindForm is not called when ABOnlyDomains is True, so the D
                    ' prefix applies only when placeholders are added on frmChooseComputers.
                    If Not ABOnlyDomains AndAlso ATree.FindForm().Name = "frmChooseComputers" Then strKey = "D" & strKey
                    If ABWithRoot Then
                        ' With a root, domains go under the first top-level node, so the tree must
                        ' already have one. Otherwise the error is logged and cleanup runs. The
                        ' key is the domain name (with the "D" prefix on the chooser form), so a
                        ' domain already listed is reused instead of added again.
                        If Not ATree.Nodes(0).Nodes.ContainsKey(strKey) Then
                            ' New nodes are keyed by the bare domain name even when strKey has the
                            ' D prefix; the prefix reaches the node only when its Name is reset
                            ' below. For domain sales on frmChooseComputers, strKey is Dsales, Add
                            ' keys the node sales, Name then becomes Dsales, and a later call
                            ' finds Dsales and reuses the node.
                            tvNodeDomain = ATree.Nodes(0).Nodes.Add(rsDomain("DomainName").Value, rsDomain("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            tvNodeDomain = ATree.Nodes(0).Nodes(strKey)
                        End If
                    Else
                        If Not ATree.Nodes.ContainsKey(strKey) Then
                            ' Top-level nodes are added with an empty key and get their Name only
                            ' below, from the text, with or without the D prefix.
                            tvNodeDomain = ATree.Nodes.Add("", rsDomain("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            tvNodeDomain = ATree.Nodes(strKey)
                        End If
                    End If
                    If Not ABOnlyDomains Then
                        ' The placeholder is keyed by its own text, so a reused domain node never
                        ' gets a second one; the child also makes the node show as expandable
                        ' before any computers are listed.
                        If Not tvNodeDomain.Nodes.ContainsKey("Searching computers...") Then
                            tvNodeDomain.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If
                        ' FindForm returns Nothing when the tree is not on a form, which raises an
                        ' error here that is logged. On frmChooseComputers the key becomes "D"
                        ' plus the domain, e.g. corp.local becomes Dcorp.local.
                        If ATree.FindForm().Name = "frmChooseComputers" Then
                            tvNodeDomain.Name = "D" & tvNodeDomain.Text
                        End If

                    Else
                        ' In domains-only mode the Name is the plain domain text, matching the
                        ' unprefixed strKey used for the lookup.
                        tvNodeDomain.Name = tvNodeDomain.Text
                    End If

                    rsDomain.MoveNext()
                End While
            End If
        End If

lblExit:
        ' Reached both after the loop and from L1 through Resume, so the recordset and connection
        ' are closed with the helpers for the active backend even when opening failed part way.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            mGlob.CloseRecordset(rsDomain, True)
            mGlob.CloseConnection(objDomain)
        Else
            CloseRecordsetEx(rsDomain)
            CloseDBConnectionEx(objDomain)
        End If

        Exit Function

L1:
        ' The error is logged under the module name mGlob and the routine GetDomains, then control
        ' resumes at lblExit for cleanup, and the function still returns True.
        mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomains")
        Resume lblExit

    End Function

End Module
End Namespace
