' Fills a WinForms TreeView with the domain controllers and workstations of one domain, read from
' the tblADServers table in either the list file (through ADODB) or the SQL back end, depending on
' ADConnectionManager.BackEndDatabase. FillTreeWithComputersEXForUSERS is the entry point: it
' chooses a path by the shared EnumerationMode, fetches binding credentials into the shared
' ServerEnumUserName, ServerEnumPassword and IsLocalBinding fields when enumerating live, and then
' hands the drawing of nodes to AddNodesForUSERS. AddNodesForUSERS groups hosts under controller
' and workstation nodes when a domain root node is supplied, and otherwise lists them flat at the
' top of the tree. The shared Processing flag is raised for the whole build, and window redraw is
' locked until the tree is complete.
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports VB = Microsoft.VisualBasic

Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Builds the host list for a domain node. Mode 0 delegates entirely to LoadComputersIntoTree.
    ''' Mode 1 enumerates live with the domain's binding credentials before reading stored rows. Any
    ''' other mode reads only what tblADServers already holds. The domain name comes from the node's
    ''' text when ABWithRoot is set and a node is passed, and from AStr_DomainName otherwise.
    ''' </summary>
    Public Sub FillTreeWithComputersEXForUSERS( _
           ByRef ATTreeView As System.Windows.Forms.TreeView, _
           ByRef ANodeDomain As System.Windows.Forms.TreeNode, _
           Optional ByRef ABWithSelectedPicture As Boolean = True, _
           Optional ByRef AStr_SelPict As String = "greencomputer", _
           Optional ByRef AStr_DomainName As String = "", _
           Optional ByRef ABWithRoot As Boolean = True)

        Dim strDomainName As String
        Dim bIsLocal As Boolean
        Dim strSUserName As String
        Dim strSPassWord As String


        ' The wait cursor is shown and the tree is painted once before LockWindowUpdate suspends
        ' drawing of the owning form, so the whole rebuild appears in one repaint.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

        ' Processing stays True from here until the tree is built, so other code reading this
        ' shared flag can tell that a fill is running.
        Processing = True

        If EnumerationMode = 0 Then
            LoadComputersIntoTree(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
        ElseIf (EnumerationMode = 1) Then
            ' Live enumeration path. The domain name is resolved with the same rule that
            ' AddNodesForUSERS uses, so both look up the same DomainName.
            strDomainName = String.Empty
            If ABWithRoot And (Not (ANodeDomain Is Nothing)) Then
                strDomainName = ANodeDomain.Text
            Else
                strDomainName = AStr_DomainName
            End If
            ' When GetBindingOptions returns False for this domain, no enumeration is run and the
            ' Else branch works only from stored rows.
            If GetBindingOptions(strDomainName, False, Nothing) Then

                ' The shared credential fields and the local flag are reset before
                ' GetBindingCredentials is given them, so nothing from an earlier domain is passed
                ' along by default.
                ServerEnumUserName = String.Empty
                ServerEnumPassword = String.Empty
                bIsLocal = False


                GetBindingCredentials(strDomainName, ServerEnumUserName, ServerEnumPassword, bIsLocal)
                ' IsLocalBinding is shared state and is taken from the lookup result here, before
                ' it is passed on to the enumeration.
                IsLocalBinding = bIsLocal

                ' Local copies of the shared credentials are what the enumeration call receives.
                strSUserName = ServerEnumUserName
                strSPassWord = ServerEnumPassword


                ' Runs the "enumerateex" enumeration with the same tree, node and picture
                ' arguments, and the final argument False. AddNodesForUSERS runs afterwards, so
                ' the rows it reads are the ones present once this call returns.
                ShowStatusEnumeration1("enumerateex", strSUserName, strSPassWord, IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, False)
                AddNodesForUSERS(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            Else
                ' Passes the tblADServers table, the list file path and a DomainName filter quoted
                ' by Quotes to Zap before the tree is drawn from that table.
                Zap("tblADServers", mGlob.CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(strDomainName))
                AddNodesForUSERS(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                ' AddNodesForUSERS marks the domain node with "domainerror" when no rows matched.
                ' The same empty-result label and error images are then set on the node and its
                ' first child. This needs the placeholder first child that AddNodesForUSERS leaves
                ' in place on that outcome.
                If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If

        Else
            ' Any EnumerationMode other than 0 or 1 skips enumeration and draws only the rows
            ' already stored, with the same empty-result labelling afterwards.
            AddNodesForUSERS(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

            If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If
        End If

        ' The owning form is set enabled at the end of every mode path.
        ATTreeView.FindForm.Enabled = True

        Processing = False

        ' Passing 0 to LockWindowUpdate releases the redraw lock taken above.
        LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' Reads the distinct tblADServers rows whose DomainName equals the domain name and adds one
    ''' node per host. With a root node, hosts go under a controller group (DC_KEY) or a workstation
    ''' group (WK_KEY) inside it. Without one, the whole tree is cleared and hosts become top-level
    ''' nodes. Errors are logged rather than raised.
    ''' </summary>
    Public Sub AddNodesForUSERS(ByRef ATree As System.Windows.Forms.TreeView, _
                           ByRef ANodeDomain As System.Windows.Forms.TreeNode, _
                           ByRef ABWithSelectedPicture As Boolean, _
                           ByRef AStr_SelPict As String, _
                           Optional ByRef AStr_DomainName As String = "", _
                           Optional ByRef ABWithRoot As Boolean = True)
        Dim RCount As Short
        Dim objRS As Object = New Object
        Dim objConn As Object = Nothing
        Dim Recordset1 As Object = Nothing

        Dim strOU As String
        Dim nodX As System.Windows.Forms.TreeNode
        Dim bConnected As Boolean
        Dim bIsRS As Boolean
        Dim strNODEName As String

        strNODEName = String.Empty
        bConnected = False
        bIsRS = False

        Try
            If (ABWithRoot And (Not (ANodeDomain Is Nothing))) Then
                strNODEName = ANodeDomain.Text
            Else
                strNODEName = AStr_DomainName
            End If

            ' BackEndDatabase 0 means ADODB objects created late-bound and opened on the
            ' ARKMain.lst path. Any other value uses the SQL connection helpers and the database
            ' named by GetSQLDBName.
            If (ADConnectionManager.BackEndDatabase = 0) Then
                objConn = CreateObject("ADODB.Connection")
                Recordset1 = CreateObject("ADODB.Recordset")
                bConnected = OpenConnection(objConn, CurrentPath("ARKMain.lst", True))
            Else
                bConnected = OpenDBConnectionEx(objConn, GetSQLDBName)
            End If

            If bConnected Then

                If (ADConnectionManager.BackEndDatabase = 0) Then
                    ' Single quotes in the domain name are doubled before the name is put into the
                    ' SQL literal, so O'Brien becomes 'O''Brien'.
                    bIsRS = OpenRecordSet(Recordset1, "Select distinct * from tblADServers where DomainName='" & _
                                                    Replace(strNODEName, "'", "''") & "'", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' On the SQL back end, the table name is the GetSQLTablesName prefix followed
                    ' by MainDBtblADServers, wrapped in brackets.
                    bIsRS = OpenRecordsetEx(objConn, Recordset1, "Select distinct * from [" & GetSQLTablesName & "MainDBtblADServers] where DomainName='" & _
                                                    Replace(strNODEName, "'", "''") & "'")
                End If

                If bIsRS Then
                    RCount = 0
                    'clear whats currently in the tree
                    If (ABWithRoot And (Not (ANodeDomain Is Nothing))) Then
                        ' With no rows, the existing placeholder child is relabelled and given
                        ' error images instead of being removed. FillTreeWithComputersEXForUSERS
                        ' checks for that "domainerror" key afterwards.
                        If (Recordset1.EOF) Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' Removes the first child, the placeholder, before real hosts are
                            ' added. This needs the domain node to have at least one child, or
                            ' Nodes(0) throws and the error is only logged.
                            ANodeDomain.Nodes(0).Remove()
                            'start filling out the tree
                            Do While (Not Recordset1.EOF)
                                ' The "Server Type" column decides the group. Only a value equal
                                ' to DC_KEY goes under the controller group, and every other
                                ' value, including an empty one, goes under the workstation group.
                                strOU = Recordset1("Server Type").value.ToString

                                If (strOU = DC_KEY) Then
                                    If (Not (ANodeDomain Is Nothing)) Then
                                        If (Not ANodeDomain.Nodes.ContainsKey(DC_KEY)) Then
                                            ' The group node is created on the first row of its
                                            ' type, with DC_KEY as both key and tag, and is reused
                                            ' for later rows.
                                            nodX = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            nodX.Tag = DC_KEY
                                        End If

                                        ' Host keys are "D", the domain text, a backslash and the
                                        ' host name, so host SRV1 in CORP gets the key DCORP\SRV1.
                                        ' The ContainsKey test skips a host already added under
                                        ' this group.
                                        If ((Not (ANodeDomain Is Nothing)) And Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & Recordset1("Host Name").value)) Then
                                            nodX = ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & Recordset1("Host Name").value, Recordset1("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodX.Tag = "server"
                                            ' Each host gets one child placeholder whose key, tag
                                            ' and image are all USER_TAG. It gives the host an
                                            ' expand marker before its contents are loaded.
                                            nodX.Nodes.Add(DomainTreeBuilder.USER_TAG, "Searching for users").Tag = DomainTreeBuilder.USER_TAG
                                            nodX.Nodes(DomainTreeBuilder.USER_TAG).ImageKey = DomainTreeBuilder.USER_TAG
                                            If (ABWithSelectedPicture) Then
                                                nodX.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & strNODEName & "\" & Recordset1("Host Name").value, Recordset1("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If
                                Else
                                    If (Not (ANodeDomain Is Nothing)) Then
                                        If (Not ANodeDomain.Nodes.ContainsKey(WK_KEY)) Then
                                            nodX = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            nodX.Tag = WK_KEY
                                        End If

                                        ' Workstations follow the same key rule and duplicate
                                        ' check under the WK_KEY group. Their placeholder reads
                                        ' "Searching for shares" instead of "Searching for users".
                                        If (Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & Recordset1("Host Name").value)) Then
                                            nodX = ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & Recordset1("Host Name").value, Recordset1("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodX.Tag = "server"
                                            nodX.Nodes.Add(DomainTreeBuilder.USER_TAG, "Searching for shares").Tag = DomainTreeBuilder.USER_TAG
                                            nodX.Nodes(DomainTreeBuilder.USER_TAG).ImageKey = DomainTreeBuilder.USER_TAG
                                            If (ABWithSelectedPicture) Then
                                                nodX.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & strNODEName & "\" & Recordset1("Host Name").value, Recordset1("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"

                                    End If
                                End If
                                Recordset1.MoveNext()
                            Loop
                        End If

                    Else
                        ' Without a root node, everything in the tree is removed, not just the
                        ' hosts of this domain.
                        ATree.Nodes.Clear()
                        If Recordset1.EOF Then
                            ' Without a root node, an empty result becomes a single top-level node
                            ' with an empty key and the "domainerror" image.
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else
                            ' Here the grouping test repeats the one that sent control to this
                            ' branch. Each row therefore becomes a top-level "server" node keyed
                            ' D, domain, backslash, host. No duplicate check is made and no
                            ' placeholder child is added.
                            Do While (Not Recordset1.EOF)
                                strOU = Recordset1("Server Type").value.ToString

                                If (strOU = DC_KEY) Then
                                    If (ABWithRoot And (Not (ANodeDomain Is Nothing))) Then
                                        If (Not ANodeDomain.Nodes.ContainsKey(DC_KEY)) Then
                                            nodX = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            nodX.Tag = DC_KEY
                                        End If
                                        If ((Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & Recordset1("Host Name").value))) Then
                                            nodX = ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & Recordset1("Host Name").value, Recordset1("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodX.Tag = "server"
                                            nodX.Nodes.Add(DomainTreeBuilder.USER_TAG, "Searching for shares").Tag = DomainTreeBuilder.USER_TAG
                                            nodX.Nodes(DomainTreeBuilder.USER_TAG).ImageKey = DomainTreeBuilder.USER_TAG
                                            If (ABWithSelectedPicture) Then
                                                nodX.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & strNODEName & "\" & Recordset1("Host Name").value, Recordset1("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If
                                Else
                                    If (ABWithRoot And (Not (ANodeDomain Is Nothing))) Then
                                        If (Not ANodeDomain.Nodes.ContainsKey(WK_KEY)) Then
                                            nodX = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            nodX.Tag = WK_KEY
                                        End If
                                        If ((Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & Recordset1("Host Name").value))) Then
                                            nodX = ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & Recordset1("Host Name").value, Recordset1("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodX.Tag = "server"
                                            nodX.Nodes.Add(DomainTreeBuilder.USER_TAG, "Searching for shares").Tag = DomainTreeBuilder.USER_TAG
                                            nodX.Nodes(DomainTreeBuilder.USER_TAG).ImageKey = DomainTreeBuilder.USER_TAG
                                            If (ABWithSelectedPicture) Then
                                                nodX.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & strNODEName & "\" & Recordset1("Host Name").value, Recordset1("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If
                                End If
                                Recordset1.MoveNext()
                            Loop
                        End If
                    End If
                End If
                ' The recordset is closed only when the connection opened. The connection close
                ' below runs whenever no exception occurred.
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    CloseRecordset(Recordset1, True)
                Else
                    CloseRecordsetEx(Recordset1)
                End If
            End If
            If (ADConnectionManager.BackEndDatabase = 0) Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        Catch ex As Exception
            ' Failures are logged with Err.Number and the message and are not rethrown, so callers
            ' go on with whatever nodes were already added.
            WriteToLog(Err.Number, ex.Message, "mGlob", "AddNodesForUSERS")
            ' bIsRS and bConnected record how far the method got, so cleanup closes only the
            ' recordset or connection that was actually opened.
            If (bIsRS And Not (Recordset1 Is Nothing)) Then
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    CloseRecordset(Recordset1, True)
                Else
                    CloseRecordsetEx(Recordset1)
                End If
            End If

            If (bConnected And Not (objConn Is Nothing)) Then
                If (ADConnectionManager.BackEndDatabase = 0) Then
                    CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If
            End If

            ' Both late-bound references are dropped after cleanup.
            If (Not (objConn Is Nothing)) Then
                objConn = Nothing
            End If

            If (Not (Recordset1 Is Nothing)) Then
                Recordset1 = Nothing
            End If
        Finally


        End Try

    End Sub

End Module
End Namespace
