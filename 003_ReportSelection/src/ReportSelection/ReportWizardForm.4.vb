' Turns the wizard's tree selections into domain, server, credential and account lists and hands
' them back through _selectionInfo before the form closes. GetTreeElements picks one of three
' gathering paths from the optDomServers radio buttons. Each path fills parallel arrays of names,
' user names and passwords through ADConnectionManager lookups. In the two paths that walk
' tvwDomServers, one of those arrays is then passed to ADTableZap. A Reports object then decides
' whether account criteria are needed, and if they are, the checked nodes of tvwAccounts can
' replace the server or domain lists.
Imports WelraTor
Imports ARKWECommon


Namespace ReportSelection
Partial Friend Class ReportWizardForm
    Inherits System.Windows.Forms.Form
#Region "Methods" 
    ''' <summary>
    ''' The collection arrays follow one sizing rule: a counter is raised, the array is ReDim
    ''' Preserve'd to that counter as its upper bound, and the new item goes at counter - 1, so each
    ''' array keeps one spare slot at the end. For example, after two domains _domainCheckedCount is
    ''' 2, GobjArrDomainNew has indexes 0 to 2, and only 0 and 1 hold names. The counters are
    ''' published next to the arrays as DomainCounter and ServerCounter.
    ''' </summary>
    Public Sub GetTreeElements()

        ' A statement that raises an error is skipped and execution goes on at the next one, so a
        ' failed lookup leaves its variables at their previous values instead of ending the
        ' method; the output strings cleared before each lookup then simply stay empty.
        On Error Resume Next
        Dim blnSelCritariaRequired As Boolean
        Dim intSelec As Short, intCounter As Short
        Dim strToolTipText As String
        Dim arrDomain(0) As String
        Dim varRandomObject As Object = Nothing
        Dim varSelectedText As String
        Dim oScanNode As TreeNode, oDomainNode As TreeNode
        Dim varDomCol As Object, varDomSerSelect As Object, GobjArrDomainNew As Object
        Dim varDomSerConUN As Object, varDomSerConPwd As Object, varHostConUN As Object, varHostConPwd As Object
        Dim arrAccountsList() As String = Nothing
        Dim htDomainServer As New Dictionary(Of String, String)
        Dim strDomKey As String, strDesitngDomain As String
        Dim longRTime As Long
        Dim mchidy As Object
        Dim dictDomainMchCollection As Dictionary(Of String, String)
        Dim strparentdom As String, strcurMac As String, strScnKey As String, strUserName As String
        Dim strPassWord As String

        'Initializing Objects with nothing
        varRandomObject = Nothing
        ' Every list starts as Nothing, so a list that no path fills reaches _selectionInfo as
        ' Nothing.
        varDomCol = Nothing : varDomSerConUN = Nothing : varDomSerConPwd = Nothing
        GobjArrDomainNew = Nothing : varHostConUN = Nothing : varHostConPwd = Nothing : varDomSerSelect = Nothing

        ' Paints the form before the wait cursor and the redraw lock take effect.
        Me.Refresh()
        Cursor.Current = Cursors.WaitCursor

        ' Stops the form redrawing while the trees are walked. The lock is released just
        ' before Me.Close() below, or when no account is checked.
        DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32)

        ' First path: the whole gathering is handed to GetProfCompForNotDomReports or, for
        ' domain-only reports, to GetDomServerForEnumeration, which receive the arrays and both
        ' counters.
        If optDomServers2.Checked Then
            _childCheckedCount = 0
            _domainCheckedCount = 0

            ' For the Users and Groups and Domains categories, a BackEndDatabase of 0 is replaced
            ' by BackEndDatabaseBackUp for the helper call, and the check after the call sets it
            ' to MDB.
            If ADConnectionManager.BackEndDatabase = 0 And (_selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains") Then
                ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
            End If

            If _isOnlyDomainReport = False Then
                GetProfCompForNotDomReports(varDomCol, GobjArrDomainNew, _childCheckedCount, _domainCheckedCount, varDomSerConUN, varDomSerConPwd)
            Else
                GetDomServerForEnumeration(varDomCol, GobjArrDomainNew, varDomSerSelect, _childCheckedCount, _domainCheckedCount, varHostConUN, varHostConPwd, varDomSerConUN, varDomSerConPwd)
            End If

            If _selectionInfo.ReportCategory = "Users and Groups" Or _selectionInfo.ReportCategory = "Domains" Then
                ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
            End If
        ElseIf optDomServers1.Checked Then
            ' Second path: walk the top-level domain nodes of tvwDomServers. A checked domain that
            ' does not show the domainerror image is taken whole, while an unchecked one has its
            ' child nodes searched for individually checked servers.
            _domainCheckedCount = 0 : _childCheckedCount = 0
            ' With both counters at 0, each list starts with a single empty slot at index 0.
            ReDim Preserve varDomCol(_childCheckedCount), GobjArrDomainNew(_domainCheckedCount), varHostConUN(_domainCheckedCount), varHostConPwd(_domainCheckedCount), varDomSerConUN(_childCheckedCount), varDomSerConPwd(_childCheckedCount)
            oDomainNode = tvwDomServers.Nodes.Item(0)
            intSelec = 0 : intCounter = 0
            Do Until oDomainNode Is Nothing
                oScanNode = oDomainNode.FirstNode
                If oDomainNode.Checked = True AndAlso oDomainNode.ImageKey <> "domainerror" Then
                    ' For Report1 and Report4 only the domain name is collected, with no
                    ' credential lookup.
                    If _selectionInfo.ReportKey = "Report1" Or _selectionInfo.ReportKey = "Report4" Then
                        _domainCheckedCount = _domainCheckedCount + 1 : ReDim Preserve GobjArrDomainNew(_domainCheckedCount)
                        GobjArrDomainNew(_domainCheckedCount - 1) = oDomainNode.Text
                        intCounter = intCounter + 1
                    Else
                        ' BrowserService mode records the domain itself with its credentials,
                        ' while ActiveDirectory mode expands the domain into its machines.
                        If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                            _domainCheckedCount = _domainCheckedCount + 1
                            ReDim Preserve GobjArrDomainNew(_domainCheckedCount), varHostConUN(_domainCheckedCount), varHostConPwd(_domainCheckedCount)
                            strDomKey = "" : strUserName = ""
                            GobjArrDomainNew(_domainCheckedCount - 1) = oDomainNode.Text

                            intCounter = intCounter + 1
                            ' The empty Then branch means GetBindingOptions runs only for
                            ' categories other than Domains and Users and Groups, and it runs
                            ' before the credentials are read.
                            If _selectionInfo.ReportCategory = "Domains" Or _selectionInfo.ReportCategory = "Users and Groups" Then

                            Else
                                ADConnectionManager.GetBindingOptions(oDomainNode.Text)
                            End If

                            ' The values returned in the second and third arguments go into the
                            ' domain user-name and password lists at the same index as the domain
                            ' name, which keeps the three arrays parallel.
                            ADConnectionManager.GetUserNamePasswordForDomain(oDomainNode.Text, strDomKey, strUserName)
                            varHostConUN(_domainCheckedCount - 1) = strDomKey
                            varHostConPwd(_domainCheckedCount - 1) = strUserName
                        ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                            dictDomainMchCollection = New Dictionary(Of String, String)
                            ' The dictionary passed in is not read afterwards. The machine list is
                            ' taken from DomainMachines, whose values the TryGetValue lookups
                            ' below use as each machine's parent domain.
                            ADConnectionManager.ShowStatusForAllDomains(oDomainNode.Text, dictDomainMchCollection)
                            dictDomainMchCollection = ADConnectionManager.DomainMachines
                            ' When the domain yields no machines but its name answers a ping, the
                            ' domain name is added as its own machine, so a single-host domain
                            ' still produces one server entry.
                            If dictDomainMchCollection.Count = 0 Then
                                mchidy = Nothing
                                If ADConnectionManager.IsHostPinging(oDomainNode.Text, longRTime) Then
                                    dictDomainMchCollection.Add(oDomainNode.Text, oDomainNode.Text)
                                End If
                            End If
                            ' Reports other than 2, 3, 5, 6 and 7 get one "\\machine" entry per
                            ' machine, with credentials looked up from the machine's parent
                            ' domain.
                            If _selectionInfo.ReportKey <> "Report2" And _selectionInfo.ReportKey <> "Report3" And _
                                _selectionInfo.ReportKey <> "Report5" And _selectionInfo.ReportKey <> "Report6" And _
                                _selectionInfo.ReportKey <> "Report7" Then
                                For Each strScnKey In dictDomainMchCollection.Keys
                                    _childCheckedCount = _childCheckedCount + 1
                                    ReDim Preserve varDomCol(_childCheckedCount), varDomSerConUN(_childCheckedCount), varDomSerConPwd(_childCheckedCount)
                                    strDesitngDomain = ""
                                    strparentdom = "" : strPassWord = ""
                                    ' For example, machine SRV01 gives the entry "\\SRV01".
                                    varDomCol(_childCheckedCount - 1) = "\\" & strScnKey
                                    dictDomainMchCollection.TryGetValue(strScnKey, strparentdom)
                                    ADConnectionManager.GetUserNamePasswordForDomain(strparentdom, strDesitngDomain, strPassWord)
                                    varDomSerConUN(_childCheckedCount - 1) = strDesitngDomain
                                    varDomSerConPwd(_childCheckedCount - 1) = strPassWord
                                Next
                            ElseIf _selectionInfo.ReportKey = "Report2" Or _selectionInfo.ReportKey = "Report3" Or _
                                    _selectionInfo.ReportKey = "Report5" Or _selectionInfo.ReportKey = "Report6" Or _
                                    _selectionInfo.ReportKey = "Report7" Then
                                ' Reports 2, 3, 5, 6 and 7 build two parallel lists:
                                ' varDomSerSelect holds "\\machine" and varDomCol holds
                                ' "domain\machine", e.g. "CORP\SRV01". No credentials are gathered
                                ' here, and varDomSerSelect is the list later passed to ADTableZap
                                ' for these reports.
                                For Each strScnKey In dictDomainMchCollection.Keys
                                    _childCheckedCount = _childCheckedCount + 1
                                    ReDim Preserve varDomCol(_childCheckedCount), varDomSerSelect(_childCheckedCount)
                                    varDomSerSelect(_childCheckedCount - 1) = "\\" & strScnKey
                                    varDomCol(_childCheckedCount - 1) = oDomainNode.Text & "\" & strScnKey
                                Next
                            End If
                        End If
                    End If
                Else
                    ' An unchecked domain contributes only its checked servers.
                    ' GetSelectedServersInTreeView adds them to htDomainServer, whose values are
                    ' read below as each server's parent domain.
                    Do Until oScanNode Is Nothing
                        GetSelectedServersInTreeView(oScanNode, htDomainServer)
                        oScanNode = oScanNode.NextNode
                    Loop
                End If
                oDomainNode = oDomainNode.NextNode
            Loop

            ' Individually picked servers are appended after any machines from whole domains. Each
            ' is stored exactly as its key, with no "\\" prefix added here, and its credentials
            ' come from its parent domain.
            If htDomainServer.Count > 0 Then
                For Each strScnKey In htDomainServer.Keys
                    _childCheckedCount = _childCheckedCount + 1
                    ReDim Preserve varDomCol(_childCheckedCount), varDomSerConUN(_childCheckedCount), varDomSerConPwd(_childCheckedCount)
                    strDesitngDomain = "" : strPassWord = ""
                    strparentdom = ""
                    varDomCol(_childCheckedCount - 1) = strScnKey
                    htDomainServer.TryGetValue(strScnKey, strparentdom)
                    If _selectionInfo.ReportCategory = "Domains" Or _selectionInfo.ReportCategory = "Users and Groups" Then

                    Else
                        ADConnectionManager.GetBindingOptions(strparentdom)
                    End If

                    ADConnectionManager.GetUserNamePasswordForDomain(strparentdom, strDesitngDomain, strPassWord)
                    varDomSerConUN(_childCheckedCount - 1) = strDesitngDomain
                    varDomSerConPwd(_childCheckedCount - 1) = strPassWord
                Next
            End If

            ' The list handed to ADTableZap depends on the report: domain names for Report1 and
            ' Report4, varDomSerSelect for 2, 3, 5, 6 and 7, and varDomCol otherwise.
            ' BrowserService mode makes no call on this path.
            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory And Not (_selectionInfo.ReportKey = "Report1" Or _selectionInfo.ReportKey = "Report4") Then
                If _selectionInfo.ReportKey = "Report2" Or _selectionInfo.ReportKey = "Report3" Or _
                    _selectionInfo.ReportKey = "Report5" Or _selectionInfo.ReportKey = "Report6" Or _
                    _selectionInfo.ReportKey = "Report7" Then
                    ADTableZap(varDomSerSelect)
                Else
                    ADTableZap(varDomCol)
                End If
            ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory And (_selectionInfo.ReportKey = "Report1" Or _selectionInfo.ReportKey = "Report4") Then
                ADTableZap(GobjArrDomainNew)
            End If
        Else
            ' Third path, reached when neither radio button is checked: every domain node is used,
            ' whether it is checked or not.
            _childCheckedCount = 0 : _domainCheckedCount = 0
            oDomainNode = tvwDomServers.Nodes.Item(0)

            Do Until oDomainNode Is Nothing
                ' For reports that are not domain-only, BrowserService mode collects each domain
                ' with its credentials, while ActiveDirectory mode lists every machine of every
                ' domain as a server.
                If _isOnlyDomainReport = False Then
                    If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                        _domainCheckedCount = _domainCheckedCount + 1 : ReDim Preserve GobjArrDomainNew(_domainCheckedCount)
                        GobjArrDomainNew(_domainCheckedCount - 1) = oDomainNode.Text
                        ReDim Preserve varHostConUN(_domainCheckedCount), varHostConPwd(_domainCheckedCount)
                        strUserName = "" : strPassWord = ""
                        If _selectionInfo.ReportCategory = "Domains" Or _selectionInfo.ReportCategory = "Users and Groups" Then

                        Else
                            ADConnectionManager.GetBindingOptions(oDomainNode.Text)
                        End If

                        ADConnectionManager.GetUserNamePasswordForDomain(oDomainNode.Text, strUserName, strPassWord)
                        varHostConUN(_domainCheckedCount - 1) = strUserName
                        varHostConPwd(_domainCheckedCount - 1) = strPassWord
                    ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                        dictDomainMchCollection = New Dictionary(Of String, String)
                        ADConnectionManager.ShowStatusForAllDomains(oDomainNode.Text, dictDomainMchCollection)
                        dictDomainMchCollection = ADConnectionManager.DomainMachines
                        If dictDomainMchCollection.Count = 0 Then
                            mchidy = Nothing
                            If ADConnectionManager.IsHostPinging(oDomainNode.Text, longRTime) Then
                                dictDomainMchCollection.Add(oDomainNode.Text, oDomainNode.Text)
                            End If
                        End If
                        For Each strcurMac In dictDomainMchCollection.Keys
                            _childCheckedCount = _childCheckedCount + 1
                            ReDim Preserve varDomCol(_childCheckedCount), varDomSerConUN(_childCheckedCount), varDomSerConPwd(_childCheckedCount)
                            strDesitngDomain = "" : strparentdom = "" : strUserName = ""
                            varDomCol(_childCheckedCount - 1) = "\\" & strcurMac
                            dictDomainMchCollection.TryGetValue(strcurMac, strparentdom)
                            ADConnectionManager.GetUserNamePasswordForDomain(strparentdom, strDesitngDomain, strUserName)
                            varDomSerConUN(_childCheckedCount - 1) = strDesitngDomain
                            varDomSerConPwd(_childCheckedCount - 1) = strUserName
                        Next
                    End If
                Else
                    ' For domain-only reports, BrowserService mode collects domains as above. In
                    ' ActiveDirectory mode, Report1 and Report4 take bare domain names, and other
                    ' reports defer to GetAllInDomainServersFormat, which receives every list and
                    ' both counters.
                    If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                        _domainCheckedCount = _domainCheckedCount + 1 : ReDim Preserve GobjArrDomainNew(_domainCheckedCount)
                        GobjArrDomainNew(_domainCheckedCount - 1) = oDomainNode.Text
                        ReDim Preserve varHostConUN(_domainCheckedCount), varHostConPwd(_domainCheckedCount)
                        strUserName = "" : strPassWord = ""
                        If _selectionInfo.ReportCategory = "Domains" Or _selectionInfo.ReportCategory = "Users and Groups" Then

                        Else
                            ADConnectionManager.GetBindingOptions(oDomainNode.Text)
                        End If

                        ADConnectionManager.GetUserNamePasswordForDomain(oDomainNode.Text, strUserName, strPassWord)
                        varHostConUN(_domainCheckedCount - 1) = strUserName
                        varHostConPwd(_domainCheckedCount - 1) = strPassWord
                    ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                        If _selectionInfo.ReportKey = "Report1" Or _selectionInfo.ReportKey = "Report4" Then
                            _domainCheckedCount = _domainCheckedCount + 1 : ReDim Preserve GobjArrDomainNew(_domainCheckedCount)
                            GobjArrDomainNew(_domainCheckedCount - 1) = oDomainNode.Text
                        Else
                            GetAllInDomainServersFormat(oDomainNode.Text, varDomCol, GobjArrDomainNew, varDomSerSelect, _childCheckedCount, _domainCheckedCount, varHostConUN, varHostConPwd, varDomSerConUN, varDomSerConPwd)
                        End If
                    End If
                End If
                oDomainNode = oDomainNode.NextNode
            Loop

            ' In BrowserService mode ADTableZap receives each list only when its counter is above
            ' zero, so an empty list is not passed.
            If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                If _domainCheckedCount > 0 Then ADTableZap(GobjArrDomainNew)
                If _childCheckedCount > 0 Then ADTableZap(varDomCol)
            ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                ' This is the same report-based choice of list as on the second path.
                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory And Not (_selectionInfo.ReportKey = "Report1" Or _selectionInfo.ReportKey = "Report4") Then
                    If _selectionInfo.ReportKey = "Report2" Or _selectionInfo.ReportKey = "Report3" Or _
                        _selectionInfo.ReportKey = "Report5" Or _selectionInfo.ReportKey = "Report6" Or _
                        _selectionInfo.ReportKey = "Report7" Then
                        ADTableZap(varDomSerSelect)
                    Else
                        ADTableZap(varDomCol)
                    End If
                ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory And (_selectionInfo.ReportKey = "Report1" Or _selectionInfo.ReportKey = "Report4") Then
                    ADTableZap(GobjArrDomainNew)
                End If
            End If
        End If

        ' Reports is bound late through an Object variable. It receives the form's data handler,
        ' and the handler's GStr_Tab becomes "Reports-" plus the key, e.g. "Reports-Report3".
        varRandomObject = New Reports()
        varRandomObject.GObj_DataHandler = GObj_DataHandler
        GObj_DataHandler.GStr_Tab = "Reports-" & _selectionInfo.ReportKey

        ' When the report needs account criteria, the checked top-level nodes of tvwAccounts are
        ' gathered, and each one may replace the server or domain lists built above.
        blnSelCritariaRequired = varRandomObject.IsCriteriaRequiredToCollect(_selectionInfo.ReportKey)
        If blnSelCritariaRequired Then
            intCounter = 0
            For intSelec = 0 To tvwAccounts.Nodes.Count - 1
                strToolTipText = ""
                If tvwAccounts.Nodes.Item(intSelec).Checked Then
                    ' arrAccountsList is indexed by node position, not by a count: checking nodes
                    ' 0 and 2 grows the array to index 3 and leaves indexes 1 and 3 Nothing.
                    ReDim Preserve arrAccountsList(intSelec + 1) : varSelectedText = CStr(tvwAccounts.Nodes.Item(intSelec).Tag)
                    If varSelectedText = "" Then
                        strToolTipText = tvwAccounts.Nodes.Item(intSelec).Text
                    Else
                        ' With a tag, only the text after the first backslash is kept, e.g.
                        ' "CORP\Admins" gives "Admins". Without a tag the whole text is used.
                        strToolTipText = Mid(tvwAccounts.Nodes.Item(intSelec).Text, InStr(tvwAccounts.Nodes.Item(intSelec).Text, "\", CompareMethod.Binary) + 1)
                    End If
                    ' The stored entry is the tag followed by that text, or ".." followed by the
                    ' text when the tag is empty, e.g. an untagged "Everyone" becomes
                    ' "..Everyone".
                    arrAccountsList(intSelec) = IIf(varSelectedText = "", ".." & strToolTipText, varSelectedText & strToolTipText)
                    ' When the tag starts with "D", the text before the first backslash is taken
                    ' as a domain and both counters are reset, so this node's entry replaces what
                    ' the tree walk counted.
                    If Strings.Left(varSelectedText, CInt("1")) = "D" Then
                        _domainCheckedCount = 0 : _childCheckedCount = 0
                        arrDomain(0) = Mid(tvwAccounts.Nodes.Item(intSelec).Text, 1, InStr(tvwAccounts.Nodes.Item(intSelec).Text, "\", CompareMethod.Binary) - 1)
                        arrDomain(0) = GetDomainControllerName(arrDomain(0))
                        ' If a domain controller name comes back, the node becomes a single server
                        ' "\\controller" with that domain's credentials. Otherwise it becomes a
                        ' single domain entry with credentials. Either way the result is saved
                        ' through SaveReportSelections. For example, "CORP\Admins" whose
                        ' controller is DC1 yields "\\DC1".
                        If Len(Trim(arrDomain(0))) <> 0 Then
                            _childCheckedCount = 1
                            ReDim varDomCol(0)
                            varDomCol(0) = "\\" & arrDomain(0)
                            ReDim varDomSerConUN(0), varDomSerConPwd(0)
                            strUserName = "" : strPassWord = ""
                            ADConnectionManager.GetUserNamePasswordForDomain(Mid(tvwAccounts.Nodes.Item(intSelec).Text, 1, InStr(tvwAccounts.Nodes.Item(intSelec).Text, "\", CompareMethod.Binary) - 1), strUserName, strPassWord)
                            varDomSerConUN(0) = strUserName : varDomSerConPwd(0) = strPassWord
                            SaveReportSelections(_selectionInfo.ReportKey, False, varDomCol)
                        Else
                            ' ReDim without Preserve gives GobjArrDomainNew indexes 0 and 1, with
                            ' only 0 used, which matches the spare-slot rule.
                            _domainCheckedCount = 1
                            _childCheckedCount = 0
                            ReDim GobjArrDomainNew(_domainCheckedCount)
                            GobjArrDomainNew(0) = Mid(tvwAccounts.Nodes.Item(intSelec).Text, 1, InStr(tvwAccounts.Nodes.Item(intSelec).Text, "\", CompareMethod.Binary) - 1)
                            ReDim varHostConUN(_domainCheckedCount), varHostConPwd(_domainCheckedCount)
                            strUserName = "" : strPassWord = ""
                            ADConnectionManager.GetUserNamePasswordForDomain(CStr(GobjArrDomainNew(0)), strUserName, strPassWord)
                            varHostConUN(0) = strUserName : varHostConPwd(0) = strPassWord
                            SaveReportSelections(_selectionInfo.ReportKey, False, GobjArrDomainNew)
                        End If
                    ElseIf Strings.Left(varSelectedText, CInt("1")) = "S" Then
                        ' When the tag starts with "S", the text before the first backslash
                        ' becomes the only server, prefixed with "\\", and its credential slots
                        ' are left unset.
                        _domainCheckedCount = 0 : _childCheckedCount = 1
                        ReDim varDomCol(0)
                        varDomCol(0) = "\\" & Mid(tvwAccounts.Nodes.Item(intSelec).Text, 1, InStr(tvwAccounts.Nodes.Item(intSelec).Text, "\", CompareMethod.Binary) - 1)
                        ReDim varDomSerConUN(0), varDomSerConPwd(0)
                        SaveReportSelections(_selectionInfo.ReportKey, False, varDomCol)
                    End If
                    ' Each "D" or "S" node resets the counters, so the last such checked node
                    ' decides the counts that are published.
                    intCounter = intCounter + 1
                End If
            Next

            ' arrAccountsList stays Nothing only when no account node was checked. In that case
            ' the redraw lock is released but the form stays open.
            If Not arrAccountsList Is Nothing Then
                _selectionInfo.DomainCounter = _domainCheckedCount : _selectionInfo.ServerCounter = _childCheckedCount
                _selectionInfo.GroupsRequired = True : _selectionInfo.DomainList = GobjArrDomainNew
                _selectionInfo.ServerList = varDomCol : _selectionInfo.GroupsList = arrAccountsList
                _selectionInfo.IsDialogCancelled = False
                _selectionInfo.DomainUserNameList = varHostConUN : _selectionInfo.DomainPasswordList = varHostConPwd
                _selectionInfo.ServerUserNameList = varDomSerConUN : _selectionInfo.ServerPasswordList = varDomSerConPwd
                DomainTreeBuilder.LockWindowUpdate(0) : Me.Close()
            Else
                DomainTreeBuilder.LockWindowUpdate(0)
            End If
        Else
            ' Without criteria, the tree-walk results are published as gathered, GroupsRequired is
            ' False, and GroupsList receives arrAccountsList, which is still Nothing here.
            _selectionInfo.DomainCounter = _domainCheckedCount
            _selectionInfo.ServerCounter = _childCheckedCount
            _selectionInfo.DomainUserNameList = varHostConUN
            _selectionInfo.DomainPasswordList = varHostConPwd
            _selectionInfo.ServerUserNameList = varDomSerConUN
            _selectionInfo.ServerPasswordList = varDomSerConPwd
            _selectionInfo.GroupsRequired = False : _selectionInfo.DomainList = GobjArrDomainNew
            _selectionInfo.ServerList = varDomCol : _selectionInfo.GroupsList = arrAccountsList
            _selectionInfo.IsDialogCancelled = False : DomainTreeBuilder.LockWindowUpdate(0) : Me.Close()
        End If

        ' Me.Close() does not end the method, so this runs whether or not the form closed, and
        ' MergeColumn2 is copied before the Reports object is dropped.
        gblnSortColumn2 = varRandomObject.MergeColumn2
        varRandomObject = Nothing
        Cursor.Current = Cursors.Default

        varDomCol = Nothing
        GobjArrDomainNew = Nothing
    End Sub
#End Region
End Class
End Namespace
