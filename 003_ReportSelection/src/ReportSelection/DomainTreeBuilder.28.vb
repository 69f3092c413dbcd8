' Reads and writes the action-pane flags in the tblCustomPropertySettings table of the "Filter"
' database, prepares DataGridView controls, reads domain and host names from the selected TreeView
' node, and fills TreeViews with domains and computers. Every database routine checks
' ADConnectionManager.BackEndDatabase before it opens, queries and closes anything: MDB goes
' through ADODB objects and mGlob helpers, and any other back end goes through the Ex helpers with
' a prefixed SQL table name. Each setting is one row keyed by [Property Name], with its value in
' [Property Value] stored as 'Y' or 'N'. The tree fillers share the Processing flag and a
' LockWindowUpdate freeze, and both release them in Finally.
Imports ARKWECommon
Imports System.Runtime.InteropServices
Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Reads the four action-pane rows into the ByRef strings and returns True only if the
    ''' recordset held at least one row. A row whose name matches none of the four cases is skipped,
    ''' and any output with no row keeps the caller's value. An empty table, a failed open or an
    ''' exception all return False.
    ''' </summary>
    Function GetActionPaneSetting(Optional ByRef strShowActionPane As String = "", Optional ByRef strAutoHideMode As String = "", Optional ByRef strActionPaneALertMSG As String = "", Optional ByRef strEnumMode As String = "") As Boolean
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnResult As Boolean = False
        Dim blnRecordsetOpened As Boolean = False
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConn = CreateObject("ADODB.Connection")
                objRS = CreateObject("ADODB.Recordset")
                blnResult = mGlob.OpenConnection(objConn, GObj_DataHandler.DbName("Filter"))
            Else
                blnResult = OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName("Filter"))
            End If

            ' Nothing is queried when the connection fails to open, so the function result stays
            ' False.
            If blnResult = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' The MDB path opens the table unprefixed with a dynamic, pessimistic,
                    ' client-side cursor.
                    blnRecordsetOpened = mGlob.OpenRecordSet(objRS, "Select * from tblCustomPropertySettings", objConn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' On the SQL back end the table name is the GetSQLTablesName() prefix plus the
                    ' literal "Info", enclosed in brackets.
                    blnRecordsetOpened = mGlob.OpenRecordsetEx(objConn, objRS, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "InfotblCustomPropertySettings]")
                End If


                If blnRecordsetOpened = True Then
                    ' Scans every row, because each setting is its own row rather than a column.
                    Do While Not objRS.EOF
                        'Processing here
                        Select Case objRS("Property Name").Value
                            Case "ShowActionPane"
                                strShowActionPane = objRS("Property Value").Value
                            Case "AutoHideMode"
                                strAutoHideMode = objRS("Property Value").Value
                            Case "ActionPaneAlertMSG"
                                strActionPaneALertMSG = objRS("Property Value").Value
                            Case "EnumMode"
                                strEnumMode = objRS("Property Value").Value
                        End Select
                        objRS.MoveNext()
                        ' Set on every pass, so True means at least one row was read, not that all
                        ' four settings were found.
                        GetActionPaneSetting = True
                    Loop



                    ' The close here and again in Finally go through the same back-end check, so
                    ' the recordset is released on both the normal path and the exception path.
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        mGlob.CloseRecordset(objRS, True)
                    Else
                        CloseRecordsetEx(objRS)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseConnection(objConn)
                Else
                    CloseDBConnectionEx(objConn)
                End If
            End If

        Catch ex As Exception
            ' Any values already copied into the ByRef strings before the exception stay with the
            ' caller.
            GetActionPaneSetting = False
        Finally
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes 'Y' when the flag is True and 'N' otherwise into the ActionPaneAlertMSG row. The
    ''' statement only updates, so if the row is missing nothing is written and no error is raised.
    ''' </summary>
    Sub SetActionPaneAlertSetting(ByRef blnActionPaneAlertSetting As Boolean)
        Dim objConn As Object = Nothing
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConn = CreateObject("ADODB.Connection")
                If mGlob.OpenConnection(objConn, GObj_DataHandler.DbName("Filter")) Then
                    objConn.Execute("Update tblCustomPropertySettings set [Property Value] = '" & IIf(blnActionPaneAlertSetting, "Y", "N") & "' WHERE [Property Name] = 'ActionPaneAlertMSG'", , adExecuteNoRecords)
                    mGlob.CloseConnection(objConn)
                End If
            Else
                If OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName("Filter")) Then
                    ' On SQL the table name is the tables prefix followed by
                    ' GetTableResName("Filter"), whereas the reader above uses the literal "Info"
                    ' in that position.
                    objConn.Execute("Update [" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings] set [Property Value] = '" & IIf(blnActionPaneAlertSetting, "Y", "N") & "' WHERE [Property Name] = 'ActionPaneAlertMSG'", , adExecuteNoRecords)
                    CloseDBConnectionEx(objConn)
                End If
            End If

        Catch ex As Exception
            ' Failures are only logged, so the caller cannot tell whether the value was stored.
            mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SetActionPaneAlertSetting")
        Finally
            ' Finally closes the connection on every path, including the one where it never
            ' opened.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same update pattern as SetActionPaneAlertSetting, applied to the ShowActionPane row.
    ''' </summary>
    Sub SetShowActionPaneSetting(ByRef blnShowActionPaneSetting As Boolean)
        Dim objConn As Object = Nothing
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConn = CreateObject("ADODB.Connection")
                If mGlob.OpenConnection(objConn, GObj_DataHandler.DbName("Filter")) Then
                    objConn.Execute("Update tblCustomPropertySettings set [Property Value] = '" & IIf(blnShowActionPaneSetting, "Y", "N") & "' WHERE [Property Name] = 'ShowActionPane'", , adExecuteNoRecords)
                    mGlob.CloseConnection(objConn)
                End If
            Else
                If OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName("Filter")) Then
                    ' Uses the same literal "Info" prefix as GetActionPaneSetting, so this write
                    ' targets the table the reader queries.
                    objConn.Execute("Update [" & ADConnectionManager.GetSQLTablesName() & "Info" & "tblCustomPropertySettings] set [Property Value] = '" & IIf(blnShowActionPaneSetting, "Y", "N") & "' WHERE [Property Name] = 'ShowActionPane'", , adExecuteNoRecords)
                    CloseDBConnectionEx(objConn)
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SetShowActionPaneSetting")
        Finally
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same update pattern, applied to the AutoHideMode row.
    ''' </summary>
    Sub SetAutoHideModeSetting(ByRef blnAutoHideModeSetting As Boolean)
        Dim objConn As Object = Nothing
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objConn = CreateObject("ADODB.Connection")
                If mGlob.OpenConnection(objConn, GObj_DataHandler.DbName("Filter")) Then
                    objConn.Execute("Update tblCustomPropertySettings set [Property Value] = '" & IIf(blnAutoHideModeSetting, "Y", "N") & "' WHERE [Property Name] = 'AutoHideMode'", , adExecuteNoRecords)
                    mGlob.CloseConnection(objConn)
                End If
            Else
                ' The resource name is fetched before the connection opens and forms the middle
                ' part of the bracketed table name.
                Dim resName As String = GObj_DataHandler.GetTableResName("Filter")
                If OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName("Filter")) Then
                    objConn.Execute("Update [" & ADConnectionManager.GetSQLTablesName() & resName & "tblCustomPropertySettings] set [Property Value] = '" & IIf(blnAutoHideModeSetting, "Y", "N") & "' WHERE [Property Name] = 'AutoHideMode'", , adExecuteNoRecords)
                    CloseDBConnectionEx(objConn)
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SetAutoHideModeSetting")
        Finally
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes the grid read-only with full-row selection, no user adding or deleting of rows, fixed
    ''' column and row sizes, and auto-sized column headers. Row headers appear only when the caller
    ''' passes True, and the default is False.
    ''' </summary>
    Public Sub InitializeDataGridView(ByRef objDataGrid As System.Windows.Forms.DataGridView, Optional ByVal blnShowRowHeader As Boolean = False)
        objDataGrid.AllowUserToAddRows = False
        objDataGrid.AllowUserToResizeRows = True
        objDataGrid.AllowUserToDeleteRows = False
        objDataGrid.AllowUserToAddRows = False
        objDataGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        objDataGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        objDataGrid.ReadOnly = True
        objDataGrid.RowHeadersVisible = blnShowRowHeader
        objDataGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        objDataGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    End Sub

    ''' <summary>
    ''' On any error, including an unselected node (SelectedNode is Nothing), control jumps to the
    ''' handler, which logs it, and the outputs may be left partly assigned.
    ''' </summary>
    Public Sub GetDomainHost(ByRef ATree As TreeView, ByRef AStr_Resource As String, ByRef strDomainName As String, ByRef strHostName As String)
        ' Cette procedure remplit strDomainName avec le nom du domaine et strHostName avec le
        ' nom du computer à partir du noeud du treeview selectionné
        On Error GoTo ErrorHandler
        'ajout
        If (ATree Is Nothing) Then
            Exit Sub
        End If
        'fin ajout

        With ATree
            ' For "Registrys" the default is domain = node text and host = empty; only a
            ' "greencomputer" node overrides this.
            If AStr_Resource = "Registrys" Then
                strDomainName = .SelectedNode.Text
                strHostName = ""
                If .SelectedNode.Name = "" And .SelectedNode.ImageKey = "computers" Then
                    strDomainName = .SelectedNode.Text
                    strHostName = ""
                ElseIf .SelectedNode.ImageKey = "greencomputer" Then
                    ' The host is the text after the first backslash. For example, "DOM\PC1" gives
                    ' InStr = 4, so Mid(text, 5) = "PC1", and text with no backslash is used
                    ' whole.
                    strHostName = IIf(InStr(.SelectedNode.Text, "\") = 0, .SelectedNode.Text, Mid(.SelectedNode.Text, InStr(.SelectedNode.Text, "\") + 1))
                    ' The domain is the part of the node Name between its first character and the
                    ' first backslash. For example, Name "XDOM\PC1" gives InStr = 5 and Mid(Name,
                    ' 2, 3) = "DOM". A Name with no backslash gives a negative length, and the
                    ' handler logs the error.
                    strDomainName = Mid(.SelectedNode.Name, 2, InStr(.SelectedNode.Name, "\") - 2)
                End If
            ElseIf AStr_Resource = "Domains" Or AStr_Resource = "EnvironmentInfos" Then
                strDomainName = .SelectedNode.Text
                strHostName = ""
            ElseIf AStr_Resource = "Policies" Then
                strDomainName = ""
                strHostName = .SelectedNode.Text
            Else
                ' Any other resource treats the node as a computer and strips the part up to the
                ' backslash as above, leaving the domain empty.
                strHostName = IIf(InStr(.SelectedNode.Text, "\") = 0, .SelectedNode.Text, Mid(.SelectedNode.Text, InStr(.SelectedNode.Text, "\") + 1))
                strDomainName = ""
            End If
        End With
        Exit Sub
ErrorHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomain_Host")
    End Sub

    ''' <summary>
    ''' Optionally clears the tree, adds a bold root node and then loads the domains with the loader
    ''' for the current enumeration mode. When DomainProfileName is set, or the mode is neither
    ''' BrowserService nor ActiveDirectory, only the root node is added. Exceptions are logged and
    ''' not rethrown.
    ''' </summary>
    Sub FillTreeWithDomainsEX(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
        Dim newNod As TreeNode = Nothing
        Try
            mGlob.WriteToLog(Err.Number, "FillTree - Started", "ARKWE-Main-mGlob", "FillTreeWithDomainsEX")
            Cursor.Current = Cursors.WaitCursor
            ATTreeView.Refresh()
            ' Freezes repainting of the whole owning form until LockWindowUpdate(0), so the tree
            ' fills without flicker. FindForm must not be Nothing here.
            LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
            Processing = True

            ' Without AB_Forced, existing nodes stay and new ones are added after them.
            If AB_Forced = True Then
                ATTreeView.Nodes.Clear()
            End If

            ATTreeView.ImageList = frmImageList.img16by16
            If ABWithRoot = True Then
                ' newNod stays Nothing when AddRootTreeNode fails, and the later Expand and select
                ' step checks for that.
                If AddRootTreeNode(ATTreeView, GObj_DataHandler.GStr_Resource, newNod, "net") Then
                    ' Only the computer-chooser form relabels the root as "Enterprise"; every
                    ' other form keeps the text AddRootTreeNode gave it.
                    If ATTreeView.FindForm.Name = "frmChooseComputers" Then
                        newNod.Text = "Enterprise"
                    End If
                    newNod.ForeColor = SystemColors.Highlight
                    newNod.NodeFont = New Font(Control.DefaultFont, FontStyle.Bold)
                    newNod.Text &= ""
                End If
            End If
            If String.IsNullOrEmpty(DomainProfileName) Then
                ' Domain loading happens only for these two enumeration modes.
                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                    mGlob.WriteToLog(Err.Number, "GetDomainsEX - Started", "ARKWE-Main-mGlob", "FillTreeWithDomainsEX")

                    LoadDomainTree(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)

                    mGlob.WriteToLog(Err.Number, "GetDomainsEX - Ended", "ARKWE-Main-mGlob", "FillTreeWithDomainsEX")
                ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                    ADConnectionManager.GetADDomainsEX(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
                End If
            End If
            ' The root is expanded and selected only after its children are loaded, so the
            ' expansion shows the filled list.
            If ABWithRoot = True Then
                If newNod IsNot Nothing Then
                    newNod.Expand()
                    ATTreeView.SelectedNode = newNod
                End If
            End If

            ' Repeated in Finally so the flag, the window lock and the cursor are also reset when
            ' an exception is caught.
            Processing = False
            LockWindowUpdate(0)
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "FillTreeWithDomainsEX")
        Finally
            Processing = False
            LockWindowUpdate(0)
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Fills one domain node with its computers. Unlike FillTreeWithDomainsEX it has no Catch, so
    ''' exceptions reach the caller after Finally has run the cleanup.
    ''' </summary>
    Sub FillTreeWithComputersEX(ByRef ATTreeView As TreeView, ByRef ANodeDomain As TreeNode, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        Cursor.Current = Cursors.WaitCursor
        Try
        ATTreeView.Refresh()
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        Processing = True
        Dim m_blnErrorOccured As Boolean = False
        If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
            PopulateDomainNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
        ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
            ' The domain comes from the node text when a root is in use and the node exists;
            ' otherwise it comes from AStr_DomainName.
            Dim strDomainToEnumerate As String = String.Empty
            If ABWithRoot And ANodeDomain IsNot Nothing Then
                strDomainToEnumerate = ANodeDomain.Text
            Else
                strDomainToEnumerate = AStr_DomainName
            End If
            Dim blnIsLocalBinding As Boolean = False
            ' This branch runs only when binding options are found for the domain; otherwise the
            ' fallback below runs.
            If ADConnectionManager.GetBindingOptions(strDomainToEnumerate, blnIsLocalBinding, Nothing) Then
                ' The stored credentials are cleared before GetBindingCredentials refills them, so
                ' values from a previously enumerated domain do not carry over.
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty
                Dim blnLocal As Boolean = False
                ADConnectionManager.GetBindingCredentials(strDomainToEnumerate, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, blnLocal)
                ADConnectionManager.IsLocalBinding = blnLocal
                ADConnectionManager.ShowStatusEnumeration1("enumerateex", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, m_blnErrorOccured)

                ' m_blnErrorOccured starts False and is tested after ShowStatusEnumeration1
                ' returns.
                If m_blnErrorOccured Then
                    ' Removes the domain node's first child, which requires the node to have at
                    ' least one child.
                    ANodeDomain.Nodes(0).Remove()
                Else
                    AddNodes1(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                End If
            Else
                ' Passes Zap the table tblADServers, the path of ARKMain.lst and a filter on this
                ' domain's name in quotes, before the nodes are added.
                Zap("tblADServers", mGlob.CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(strDomainToEnumerate))
                AddNodes1(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                ' When the domain node carries the "domainerror" image, its first child is
                ' relabelled and given the computer-error icons; this requires that child to
                ' exist.
                If ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If
        Else
            ' Any other enumeration mode adds nodes directly, with the same error relabelling.
            AddNodes1(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            If ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If
        End If
        Finally
        ' The owning form is always left enabled and unlocked, whether the fill succeeds or
        ' throws.
        ATTreeView.FindForm.Enabled = True
        Processing = False
        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
        End Try
    End Sub
End Module
End Namespace
