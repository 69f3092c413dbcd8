' Fills a caller's domain list and WPF TreeViewItem children from a local cache of domains and
' servers. The cache lives either in an Access file or in SQL Server, chosen by
' ADConnectionManager.BackEndDatabase. Each reader first asks HasData whether the cache already
' holds rows for the request. If not, a helper enumerates the network or directory and writes the
' rows; the reader then opens a connection and recordset, walks the rows, and closes both in
' Finally with the routines matching the backend. Host rows become TreeViewItems tagged "HOST" and
' deduplicated by HostNodeExists. The AD path runs GetComputerinDomainAD, then
' GetADComputersInDomain to fill tblADServers, then AddNodesForAD to render.
Imports Pelvera.Common
Imports Pelvera.HVDomainScanner
Imports Pelvera.Migration.System

Imports Pelvera.Win32.TaskScheduler
Imports System.Windows
Imports Hyper_V_Suite_Common

Partial Public Module mGlob

#Region "Utility Classes and structures"
    '''<summary>This library contains the functions for getting the list of AD computers and domains.</summary>




    Partial Public Class GetDomainsData


        ''' <summary>
        ''' Appends every "Domain Name" from the cached domain table to Domains, refreshing the
        ''' cache first when it is empty or when AB_Forced wipes it. The list is not cleared, so a
        ''' reused list keeps its earlier entries. AStr_SelPict only matters when it is
        ''' "greencomputer", which stamps TreeLastRefreshed on a refresh. The result is bSuccess,
        ''' which stays True on every path, including when an exception is logged.
        ''' </summary>
        Function GetDomainsForBrowserService(ByRef Domains As List(Of String), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
            Dim aConn As Object = Nothing, aRs As Object = Nothing
            Dim bRet As Boolean = False, bRsValid As Boolean = False
            Dim sTmp As String = String.Empty, sDbName As String, sJetKey As Object = Nothing
            Dim bSuccess As Boolean = True

            Try

                ' A forced call empties both the domain and server tables, so HasData below finds
                ' nothing and the domain list is rebuilt. Server rows for any domain are then
                ' refetched on the next GetHostsinDomainForBrowserService call, because its own
                ' HasData check also fails.
                If AB_Forced = True Then

                    If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access) Then

                        Zap("tblDomains", CurrentPath("HyperVMain.lst", True), "")
                        Zap("tblServers", CurrentPath("HyperVMain.lst", True), "")

                        sTmp = HYPERV_MDB_DOMAIN_QUERY

                    ElseIf (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer) Then

                        ' SQL table names are the prefix from GetSQLTablesName, then "MainDB",
                        ' then the table, all in brackets; a prefix of "X_" gives
                        ' "[X_MainDBtblDomains]".
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName(), "")
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName(), "")

                        sTmp = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"

                    End If
                Else
                    If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access) Then

                        sTmp = HYPERV_MDB_DOMAIN_QUERY

                    ElseIf (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer) Then

                        sTmp = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"

                    End If
                End If

                ' IIf evaluates both branches, so CurrentPath and GetSQLDBName are both called
                ' whichever backend is active. The Object it returns is converted to the String
                ' sDbName.
                sDbName = IIf(ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer, ADConnectionManager.GetSQLDBName, CurrentPath("HyperVMain.lst", True))

                ' HasData serves as an emptiness check here: only an empty domain table triggers
                ' GetDomainList, which writes into the Access path it is given.
                If HasData(sTmp, sDbName) = False Then

                    If (AStr_SelPict = "greencomputer") Then
                        TreeLastRefreshed = Now
                    End If

                    ARKWECommon.Utilities.GetDomainList(CurrentPath("HyperVMain.lst", True))

                End If

                ' The recordset is opened after the refresh step, so it is read after any rows
                ' GetDomainList has just added.
                If ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access Then

                    aConn = CreateObject("ADODB.Connection")
                    aRs = CreateObject("ADODB.Recordset")

                    bRet = mGloblive.OpenConnection(aConn, GObj_DataHandler.DbName("DomainList"))

                    If (bRet) Then

                        ' A forward-only, read-only, client-side cursor is enough because the rows
                        ' are read once, in order.
                        bRsValid = OpenRecordSet(aRs, HYPERV_MDB_DOMAIN_QUERY, aConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                    End If

                ElseIf ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer Then

                    bRet = OpenDBConnectionEx(aConn, GObj_DataHandler.SingleSQLDbName("DomainList"))

                    If (bRet) Then
                        bRsValid = OpenRecordsetEx(aConn, aRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
                    End If

                End If

                ' The connection and the recordset must both be open; otherwise Domains is left as
                ' the caller passed it.
                If bRet Then
                    If bRsValid = True Then
                        While (Not aRs.EOF)
                            Domains.Add(aRs("Domain Name").Value)
                            aRs.MoveNext()
                        End While
                    End If
                End If

            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomains")
            Finally
                ' Finally runs even when opening failed, so the close routines can receive objects
                ' that were never opened. The recordset is closed before its connection.
                If ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access Then
                    CloseRecordset(aRs, True)
                    CloseConnection(aConn)
                Else
                    CloseRecordsetEx(aRs)
                    CloseDBConnectionEx(aConn)
                End If
            End Try

            GetDomainsForBrowserService = bSuccess

        End Function

        ''' <summary>
        ''' Replaces the children of ATreeview with one node per distinct host name cached for
        ''' domainName. It fetches from the network with the given credentials only when the cache
        ''' has no server for that domain. The result is set True before any work and is not changed
        ''' afterwards; exceptions are logged instead.
        ''' </summary>
        Function GetHostsinDomainForBrowserService(ByRef domainName As String, ByRef ATreeview As System.Windows.Controls.TreeViewItem, ByVal Username As String, ByVal Password As String, ByVal blnLocalCred As Boolean) As Boolean
            Dim aConn As Object = Nothing, aRs As Object = Nothing
            Dim sTmp As String = String.Empty
            Dim bRet As Boolean = False
            Dim sSub As String = Nothing
            Dim sTN As System.Windows.Controls.TreeViewItem = New System.Windows.Controls.TreeViewItem

            Try

                ATreeview.Items.Clear()
                GetHostsinDomainForBrowserService = True
                sSub = domainName

                If ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access Then
                    sTmp = HYPERV_MDB_COMPUTER_QUERY
                ElseIf ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer Then
                    sTmp = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
                End If

                ' Single quotes are doubled for the SQL literal, so a domain named O'Neil becomes
                ' 'O''Neil'. The same escaping is applied in each query below.
                If HasData(sTmp & " where DomainName='" & Replace(sSub, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())) = False Then
                    ' Credentials are used only for this refresh; the reads that follow go to the
                    ' cache alone.
                    ARKWECommon.Utilities.GetComputersInDomain(sSub, CurrentPath("HyperVMain.lst", True), Username, Password, blnLocalCred)
                End If

                If ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access Then

                    aConn = CreateObject("ADODB.Connection")
                    aRs = CreateObject("ADODB.Recordset")

                    mGloblive.OpenConnection(aConn, CurrentPath("HyperVMain.lst", True))
                    OpenRecordSet(aRs, "Select * from tblServers where DomainName='" & Replace(sSub, "'", "''") & "'", aConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)

                ElseIf ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer Then

                    If OpenDBConnectionEx(aConn, ADConnectionManager.GetSQLDBName()) Then
                        OpenRecordsetEx(aConn, aRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(sSub, "'", "''") & "'")
                    End If
                End If

                ' Each row yields at most one node. Repeated host names are skipped by
                ' HostNodeExists, which sees only the nodes added in this pass because the items
                ' were cleared above.
                While (Not aRs.EOF())

                    ' This panel and text block are replaced inside the If before they are used.
                    Dim sp As Controls.StackPanel = New Controls.StackPanel
                    sp.Orientation = Controls.Orientation.Horizontal

                    Dim tb As Controls.TextBlock = New Controls.TextBlock


                    If Not HostNodeExists(ATreeview.Items, aRs("Host Name").value) Then

                        sp = New Controls.StackPanel
                        sp.Orientation = Controls.Orientation.Horizontal

                        Dim img As Controls.Image = New Controls.Image
                        tb = New Controls.TextBlock

                        ' The icon is a relative URI to /Images/computers.png, shown 15 units high
                        ' beside the host name.
                        img.Source = New Media.Imaging.BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                        img.Height = 15

                        sp.Children.Add(img)
                        tb.Text = aRs("Host Name").Value
                        sp.Children.Add(tb)
                        Dim tviHost As Controls.TreeViewItem
                        tviHost = New Controls.TreeViewItem
                        Dim Root As Controls.TreeViewItem
                        Root = New Controls.TreeViewItem

                        tviHost.Header = sp
                        ' The header holds only the panel, so the host name is reached through its
                        ' TextBlock, which is how HostNodeExists finds it. The "HOST" tag marks
                        ' the node's kind.
                        tviHost.Tag = "HOST"
                        ' The empty child TreeViewItem makes WPF draw an expander on the host node
                        ' even though it has no real children yet.
                        tviHost.Items.Add(Root)
                        tviHost.Margin = New Thickness(4)
                        ATreeview.Items.Add(tviHost)
                    End If

                    aRs.MoveNext()
                End While

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "SELLETOHyperV-mMain", "GetHostsinDomainForBrowserService")
            Finally
                ' The recordset is closed before the connection, each with the routine for the
                ' active backend.
                If ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access Then
                    CloseRecordset(aRs, True)
                Else
                    CloseRecordsetEx(aRs)
                End If

                If ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access Then
                    CloseConnection(aConn)
                Else
                    CloseDBConnectionEx(aConn)
                End If
            End Try

        End Function


        ''' <summary>
        ''' Has no As clause, so it returns Object, and since nothing is assigned it returns
        ''' Nothing. GetBindingOptions decides between loading the domain's computers from AD and
        ''' clearing the domain's cached AD rows. Either way the node is then rebuilt through
        ''' AddNodesForAD. Exceptions are caught and dropped without logging, leaving the tree in
        ''' whatever state it had reached.
        ''' </summary>
        Function GetComputerinDomainAD(ByRef ATreeView As System.Windows.Controls.TreeViewItem, ByRef domainName As String, _
                    Optional ByRef Astr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)

            Try

                Dim sNodeDomain As New System.Windows.Forms.TreeNode
                Dim p_DomainName As String = String.Empty

                p_DomainName = domainName

                Dim sDBName As String = String.Empty

                ' "MainDB" goes between the table prefix and the table name, giving
                ' "[<prefix>MainDBtblADServers]", the same name AddNodesForAD spells out
                ' literally.
                If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer) Then
                    sDBName = "MainDB"
                End If

                If (ADConnectionManager.GetBindingOptions(p_DomainName, False, Nothing)) Then
                    ' The shared credentials are cleared first, so values from an earlier domain
                    ' are not carried into this call unless GetBindingCredentials supplies them
                    ' again.
                    ADConnectionManager.ServerEnumUserName = String.Empty
                    ADConnectionManager.ServerEnumPassword = String.Empty
                    Dim bLocalBinding As Boolean = False

                    ' The properties are passed ByRef. VB copies each property value in and writes
                    ' it back after the call, so the shared properties end up holding the
                    ' credentials returned.
                    Call ADConnectionManager.GetBindingCredentials(p_DomainName, ADConnectionManager.ServerEnumUserName, _
                                                                   ADConnectionManager.ServerEnumPassword, bLocalBinding)

                    ' The binding kind is kept in shared state next to the credentials stored just
                    ' above.
                    ADConnectionManager.IsLocalBinding = bLocalBinding

                    ' The cache is filled first, only when it has no rows for the domain, and then
                    ' rendered; AddNodesForAD reads only the table.
                    Call GetADComputersInDomain(ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bLocalBinding, ATreeView, sNodeDomain, False, Astr_SelPict, domainName, True)
                    AddNodesForAD(ATreeView, domainName, Astr_SelPict, AB_Forced)

                Else
                    ' Without binding options, the domain's rows in tblADServers are deleted.
                    ' AddNodesForAD then queries that domain and, if the delete succeeded, finds
                    ' no hosts to show.
                    If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access) Then
                        Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "DomainName=" & Quotes(p_DomainName))
                    Else
                        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & sDBName & "tblADServers]", ADConnectionManager.GetSQLDBName, "DomainName=" & Quotes(p_DomainName))
                    End If
                    AddNodesForAD(ATreeView, domainName, Astr_SelPict, AB_Forced)
                End If
            Catch ex As Exception
            End Try

        End Function

        ''' <summary>
        ''' Clears ATTree and adds one host node per distinct host name in tblADServers for
        ''' strDomainName. It reads only the cache and never enumerates AD, so the table must
        ''' already be filled, as GetADComputersInDomain does.
        ''' </summary>
        Function AddNodesForAD(ByRef ATTree As System.Windows.Controls.TreeViewItem, ByRef strDomainName As String, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)

            Dim aConn As Object = Nothing, aRs As Object = Nothing, sTmp As String = String.Empty
            Dim bRet As Boolean = False, bRsValid As Boolean = False
            Dim sp As Controls.StackPanel
            Dim tvi As Controls.TreeViewItem = New Controls.TreeViewItem

            Try

                Dim p_sDomainName As String = strDomainName

                ATTree.Items.Clear()

                If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access) Then

                    aConn = CreateObject("ADODB.Connection")
                    aRs = CreateObject("ADODB.Recordset")

                    bRet = mGloblive.OpenConnection(aConn, CurrentPath("HyperVMain.lst", True))

                Else
                    bRet = OpenDBConnectionEx(aConn, ADConnectionManager.GetSQLDBName())
                End If


                ' When the connection fails, the tree stays empty because it was cleared above.
                If bRet Then

                    If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access) Then
                        ' DISTINCT * removes only rows that are identical in every column. Two
                        ' rows with the same host but differing elsewhere both come back, and
                        ' HostNodeExists still keeps one node per host.
                        bRsValid = OpenRecordSet(aRs, "Select distinct * from tblADServers where DomainName='" & Replace(p_sDomainName, "'", "''") & "'", aConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)

                    Else
                        bRsValid = OpenRecordsetEx(aConn, aRs, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(p_sDomainName, "'", "''") & "'")
                    End If

                    If bRsValid = True Then
                        While (Not aRs.EOF())
                            sp = New Controls.StackPanel
                            sp.Orientation = Controls.Orientation.Horizontal

                            Dim tb As Controls.TextBlock = New Controls.TextBlock

                            If Not HostNodeExists(ATTree.Items, aRs("Host Name").value) Then

                                sp = New Controls.StackPanel
                                sp.Orientation = Controls.Orientation.Horizontal

                                Dim img As Controls.Image = New Controls.Image
                                tb = New Controls.TextBlock

                                img.Source = New Media.Imaging.BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                                img.Height = 15

                                sp.Children.Add(img)
                                tb.Text = aRs("Host Name").value
                                sp.Children.Add(tb)

                                Dim tviHost As Controls.TreeViewItem
                                tviHost = New Controls.TreeViewItem
                                Dim Root As Controls.TreeViewItem
                                Root = New Controls.TreeViewItem

                                tviHost.Header = sp
                                tviHost.Tag = "HOST"
                                tviHost.Margin = New Thickness(4)
                                ATTree.Items.Add(tviHost)
                                tviHost.Items.Add(Root)

                            End If

                            ' Only the local reference is dropped; the tree item's header still
                            ' holds the panel.
                            sp = Nothing

                            aRs.MoveNext()
                        End While
                    End If

                End If

            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
            Finally
                If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access) Then
                    CloseRecordset(aRs, True)
                Else
                    CloseRecordsetEx(aRs)
                End If

                If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access) Then
                    CloseConnection(aConn)
                Else
                    CloseDBConnectionEx(aConn)
                End If
            End Try

        End Function


        ''' <summary>
        ''' Makes sure tblADServers holds rows for AStr_DomainName. When none exist, it enumerates
        ''' the domain's AD computers with the given credentials and saves them through
        ''' SaveADComputerListToDB. Errors are logged and leave the table as it was.
        ''' </summary>
        Public Sub GetADComputersInDomain(ByVal UserName As String, ByVal Password As String, ByVal LocalBinding As Boolean, _
                                      ByRef ATree As System.Windows.Controls.TreeViewItem, _
                                      ByRef ANodeDomain As System.Windows.Forms.TreeNode, ByRef ABWithSelectedPicture As Boolean, _
                                        ByRef AStr_SelPict As String, ByRef AStr_DomainName As String, _
                                      Optional ByRef ABWithRoot As Boolean = True)

            Dim aDictComputers As Dictionary(Of String, String)
            Dim aConn As Object = Nothing, aRS As Object = Nothing, bRet As Boolean = False

            Try

                Dim p_DomainName As String = AStr_DomainName
                Dim sDBName As String = String.Empty
                Dim sTmp As String = String.Empty

                If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer) Then
                    sDBName = "MainDB"
                End If

                ' The SQL query filters on DomainName and the Access query on [Domain Name]; each
                ' uses its own backend's column spelling.
                If (ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_SqlServer) Then
                    sTmp = "Select * from [" & ADConnectionManager.GetSQLTablesName() & sDBName & "tblADServers] where DomainName='" & Replace(p_DomainName, "'", "''") & "'"
                Else
                    sTmp = "Select * from [tblADServers] where [Domain Name]='" & Replace(p_DomainName, "'", "''") & "'"
                End If

                ' As above, IIf calls both CurrentPath and GetSQLDBName before picking one.
                Dim sDB As String = IIf((ADConnectionManager.BackEndDatabase = DataStorage.Microsoft_Access), CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)

                If Not (HasData(sTmp, sDB)) Then
                    'Get the list of computers in the AD Server.
                    aDictComputers = EnumerateComputersTreeNode(p_DomainName, UserName, Password, LocalBinding)

                    ' Cancellation is checked after enumeration returns. A cancelled run saves
                    ' nothing, so the cache stays empty and the next call enumerates again.
                    If Not (ADConnectionManager.isCancelled) Then
                        Call SaveADComputerListToDB(p_DomainName, aDictComputers)
                    Else
                        Exit Sub
                    End If
                End If

            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "mGlob", "GetADComputersInDomain")
            End Try
        End Sub

        ''' <summary>
        ''' Scans only the direct children of aItems. A host matches when any TextBlock in a
        ''' StackPanel header has exactly sHost as its text; items or headers of other types are
        ''' passed over. String.Equals is ordinal and case-sensitive, so "HV01" and "hv01" become
        ''' separate nodes. Each call walks all items, so adding n hosts costs about n²/2
        ''' comparisons.
        ''' </summary>
        Private Function HostNodeExists(ByVal aItems As Controls.ItemCollection, ByVal sHost As String) As Boolean
            For Each oItem As Object In aItems
                Dim tviItem As Controls.TreeViewItem = TryCast(oItem, Controls.TreeViewItem)
                If tviItem IsNot Nothing Then
                    Dim pnl As Controls.StackPanel = TryCast(tviItem.Header, Controls.StackPanel)
                    If pnl IsNot Nothing Then
                        For Each oChild As Object In pnl.Children
                            Dim tbx As Controls.TextBlock = TryCast(oChild, Controls.TextBlock)
                            If tbx IsNot Nothing AndAlso String.Equals(tbx.Text, sHost) Then
                                Return True
                            End If
                        Next
                    End If
                End If
            Next
            ' An empty collection, or one with no matching text, returns False.
            Return False
        End Function


    End Class
#End Region

End Module
