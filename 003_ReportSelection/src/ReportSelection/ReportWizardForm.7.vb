' Gathers the report wizard's target selection of domains, computers and account groups, saves it
' through Zap and SaveReportSelections, and returns it in _selectionInfo before closing the form.
' The targets come from one of three places: a saved scan profile (optDomServers2), the checked
' nodes of tvwDomServers (optDomServers1), or every domain node in that tree. EnumerationMode and
' ReportKey decide whether the saved list holds domain names, "\\"-prefixed computer names or, for
' Report2, domain\computer pairs. For two report categories, BackEndDatabase is switched to its
' backup around each profile lookup and set to MDB afterwards. When the report needs criteria, a
' second pass over tvwAccounts adds the checked groups, and a checked domain or server group can
' replace the lists returned.
Imports WelraTor
Imports ARKWECommon

Namespace ReportSelection
Partial Friend Class ReportWizardForm
    Inherits System.Windows.Forms.Form

    Public Sub GetTreeElements_Orginal()
        ' Every runtime error is skipped and the next statement runs. A failed lookup, conversion
        ' or array index therefore leaves the affected variable as it was, and the method still
        ' goes on to fill _selectionInfo.
        On Error Resume Next
        Dim l_str_tempValue1 As String
        Dim l_obj_Domain As Object
        Dim l_boolFlag As Boolean
        Dim l_arr_GroupsList() As String
        Dim l_node_Domain As System.Windows.Forms.TreeNode
        Dim l_node_Computer As System.Windows.Forms.TreeNode
        ' Has one slot. The group pass uses it to hold a server name taken from a group node's
        ' text.
        Dim ArrServer1() As String = New String(0) {}
        Dim arrDomainList As Object = Nothing
        Dim arrServerList2 As Object = Nothing

        Dim l_str_TempDc As String
        Dim ArrComputers As Object = Nothing
        ' m_int_jArr and d_int_iArr count the checked domains and computers during the tree walk.
        ' d_int_iArr is reused later as the node index in the tvwAccounts loop.
        Dim m_int_jArr As Short = 0
        Dim d_int_iArr As Short = 0
        arrDomainList = Nothing
        arrServerList2 = Nothing
        Dim resVal As Int16
        ' Painting first and then locking the window keeps the form drawn as it was while the
        ' selection is gathered. The lock is released by LockWindowUpdate(0) just before each
        ' Me.Close, or when no group is checked.
        Me.Refresh()
        ' The wait cursor stays on until the end of the method, where it is set back to the
        ' default.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim hwndedit As IntPtr
        hwndedit = Me.Handle

        LockWindowUpdate(hwndedit.ToInt32)

        'Check for Domain Controllers Option

        If Me.optDomServers2.Checked = True Then
            ' The profile branch starts the counters at 1 and 0. In the non-domain path,
            ' _childCheckedCount is then replaced by the number of computers in the profile.
            _childCheckedCount = 1
            _domainCheckedCount = 0

            If _isOnlyDomainReport = False Then

                Dim ArrayList As New List(Of String)
                ' For "Users and Groups" and "Domains" reports on an MDB back end, the backup back
                ' end is made active for the profile read. Afterwards the setting is set to MDB
                ' for those two categories whatever it held before.
                If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) And ((_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains")) Then
                    ARKWECommon.ADConnectionManager.BackEndDatabase = ARKWECommon.ADConnectionManager.BackEndDatabaseBackUp
                End If
                GetComputerListView(Me.SavedProfilesComboBox.SelectedItem.ToString, ArrayList)

                If (_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains") Then
                    ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                End If
                _childCheckedCount = ArrayList.Count
                ' The upper bound is count minus one. Three profile computers give indexes 0 to 2,
                ' and an empty profile gives a bound of -1, which is an empty array.
                ReDim arrServerList2(_childCheckedCount - 1)
                ReDim arrDomainList(_domainCheckedCount)

                For l_int_Index As Integer = 0 To ArrayList.Count - 1
                    ' Each name gets the "\\" prefix, so "PC01" is stored as "\\PC01".
                    arrServerList2(l_int_Index) = "\\" & ArrayList(l_int_Index).ToString
                Next

                ' Zap is run on tblReportConfig in the Reports database with the filter [TaskName]
                ' is null before the new selection is saved. Every save path in this method calls
                ' it first.
                Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "[TaskName] is null")
                ' The number after "Report" sets the second argument. "Report45" gives 45, so True
                ' is passed, while "Report310" passes False. If the remainder is not numeric,
                ' CShort fails, the error is skipped and resVal keeps its earlier value.
                resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrServerList2)

            Else
                If ARKWECommon.ADConnectionManager.EnumerationMode = 0 Then
                    Dim ArrDomainList1 As New Object
                    Dim ArrDomainList3 As New Object
                    If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) And ((_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains")) Then
                        ARKWECommon.ADConnectionManager.BackEndDatabase = ARKWECommon.ADConnectionManager.BackEndDatabaseBackUp
                    End If
                    ' The loop below treats ArrDomainList3 as a count and ArrDomainList1 as the
                    ' domain names, indexed from zero.
                    GetDomainListForScanProfile(Me.SavedProfilesComboBox.SelectedItem.ToString, ArrDomainList1, ArrDomainList3)

                    If (_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains") Then
                        ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                    End If
                    ' The array grows one slot ahead of the index being filled. Two domains leave
                    ' a bound of 2, with names at 0 and 1 and the last slot empty.
                    For l_int_Index As Integer = 0 To ArrDomainList3 - 1
                        _domainCheckedCount = _domainCheckedCount + 1
                        ReDim Preserve arrDomainList(_domainCheckedCount)
                        arrDomainList(l_int_Index) = ArrDomainList1(l_int_Index)
                    Next
                    Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "[TaskName] is null")
                    resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                    SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrDomainList)
                ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then
                    ' In mode 1, Report1 follows the same domain-list path as mode 0. Every other
                    ' report key goes to the computer path below.
                    If _selectionInfo.ReportKey = "Report1" Then
                        Dim ArrDomainList1 As New Object
                        Dim ArrDomainList3 As New Object
                        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) And ((_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains")) Then
                            ARKWECommon.ADConnectionManager.BackEndDatabase = ARKWECommon.ADConnectionManager.BackEndDatabaseBackUp
                        End If
                        GetDomainListForScanProfile(Me.SavedProfilesComboBox.SelectedItem.ToString, ArrDomainList1, ArrDomainList3)

                        If (_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains") Then
                            ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                        End If
                        For l_int_Index As Integer = 0 To ArrDomainList3 - 1
                            _domainCheckedCount = _domainCheckedCount + 1
                            ReDim Preserve arrDomainList(_domainCheckedCount)
                            arrDomainList(l_int_Index) = ArrDomainList1(l_int_Index)
                        Next
                        Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "[TaskName] is null")
                        resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                        SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrDomainList)
                    Else
                        ' Two lists are read from the profile: the plain computer list into
                        ' ArrComputers and the domain-with-computer list into arrServerList2
                        ' without a prefix. Only ArrComputers is saved, but arrServerList2 is what
                        ' ServerList later receives.
                        Dim ArrComputers1 As New Object
                        Dim ArrComputers2 As New Object
                        Dim ArrayList As New List(Of String)
                        Dim ArrayList1 As New List(Of String)
                        Dim arrDomain As Long = 0
                        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) And ((_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains")) Then
                            ARKWECommon.ADConnectionManager.BackEndDatabase = ARKWECommon.ADConnectionManager.BackEndDatabaseBackUp
                        End If
                        GetComputerListView(Me.SavedProfilesComboBox.SelectedItem.ToString, ArrayList)
                        If (_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains") Then
                            ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                        End If
                        _childCheckedCount = ArrayList.Count
                        ReDim ArrComputers(_childCheckedCount - 1)
                        ReDim arrDomainList(_domainCheckedCount)
                        For l_int_Index As Integer = 0 To ArrayList.Count - 1
                            ArrComputers(l_int_Index) = "\\" & ArrayList(l_int_Index).ToString
                        Next

                        If (ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) And ((_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains")) Then
                            ARKWECommon.ADConnectionManager.BackEndDatabase = ARKWECommon.ADConnectionManager.BackEndDatabaseBackUp
                        End If
                        GetDomianwithComputerListView(Me.SavedProfilesComboBox.SelectedItem.ToString, ArrayList1)
                        If (_selectionInfo.ReportCategory = "Users and Groups") Or (_selectionInfo.ReportCategory = "Domains") Then
                            ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                        End If

                        arrDomain = ArrayList1.Count
                        ReDim Preserve arrServerList2(arrDomain - 1)
                        ReDim arrDomainList(_domainCheckedCount)

                        For l_int_Index As Integer = 0 To ArrayList1.Count - 1
                            arrServerList2(l_int_Index) = ArrayList1(l_int_Index).ToString
                        Next
                        Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "[TaskName] is null")
                        resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                        SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), ArrComputers)
                    End If
                End If
            End If

        ElseIf optDomServers1.Checked = True Then

            ' The counters start at zero and both arrays start with a single empty slot. Each
            ' entry added below grows its array by one.
            _domainCheckedCount = 0
            _childCheckedCount = 0
            ReDim arrServerList2(_childCheckedCount)
            ReDim arrDomainList(_domainCheckedCount)
            ' Top-level nodes are domains and their children are computers. The walk moves through
            ' sibling domains with NextNode until it reaches Nothing.
            l_node_Domain = tvwDomServers.Nodes(0)

            m_int_jArr = 0
            d_int_iArr = 0

            '1. Iterarting through Tree View Control
            While Not l_node_Domain Is Nothing
                ' The first child is taken before the domain's check state is tested, so the
                ' computer loop below can start from it.
                l_node_Computer = l_node_Domain.FirstNode
                If l_node_Domain.Checked Then

                    '   Domain
                    If _selectionInfo.ReportKey = "Report1" Then
                        _domainCheckedCount = _domainCheckedCount + 1
                        ReDim Preserve arrDomainList(_domainCheckedCount)
                        arrDomainList(_domainCheckedCount - 1) = l_node_Domain.Text
                        m_int_jArr = m_int_jArr + 1
                    Else
                        If ARKWECommon.ADConnectionManager.EnumerationMode = 0 Then
                            _domainCheckedCount = _domainCheckedCount + 1
                            ReDim Preserve arrDomainList(_domainCheckedCount)
                            arrDomainList(_domainCheckedCount - 1) = l_node_Domain.Text
                            m_int_jArr = m_int_jArr + 1
                        ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then
                            ' In mode 1, a checked domain is expanded into its machines.
                            ' ShowStatusForAllDomains is called with the domain name, and the keys
                            ' of DomainMachines are then used as the machine names.
                            Dim ARKWEDomainList As New Dictionary(Of String, String)
                            ARKWECommon.ADConnectionManager.ShowStatusForAllDomains(l_node_Domain.Text, ARKWEDomainList)
                            ARKWEDomainList = ARKWECommon.ADConnectionManager.DomainMachines
                            Dim ArkweKey As String
                            Dim ArkweKey1 As String
                            If _selectionInfo.ReportKey <> "Report2" Then
                                For Each ArkweKey In ARKWEDomainList.Keys
                                    _childCheckedCount = _childCheckedCount + 1
                                    ' Each added machine grows arrServerList2 to the new count and
                                    ' fills index count minus one. After three machines the bound
                                    ' is 3, with entries at 0 to 2.
                                    ReDim Preserve arrServerList2(_childCheckedCount)
                                    arrServerList2(_childCheckedCount - 1) = "\\" & ArkweKey
                                Next
                            ElseIf _selectionInfo.ReportKey = "Report2" Then
                                ' For Report2, each machine produces two entries. Domain CORP with
                                ' machine PC1 gives "\\PC1" in ArrComputers and "CORP\PC1" in
                                ' arrServerList2.
                                For Each ArkweKey1 In ARKWEDomainList.Keys
                                    _childCheckedCount = _childCheckedCount + 1
                                    ReDim Preserve arrServerList2(_childCheckedCount)
                                    ReDim Preserve ArrComputers(_childCheckedCount)
                                    ArrComputers(_childCheckedCount - 1) = "\\" & ArkweKey1
                                    arrServerList2(_childCheckedCount - 1) = l_node_Domain.Text & "\" & ArkweKey1
                                Next
                            End If
                        End If
                    End If
                End If
                '   Computers in Domain
                If l_node_Domain.Checked = False Then
                    ' Computers are read only under unchecked domains, because a checked domain
                    ' has already been recorded as a whole above.
                    While Not l_node_Computer Is Nothing
                        If l_node_Computer.Checked Then
                            _childCheckedCount = _childCheckedCount + 1
                            ReDim Preserve arrServerList2(_childCheckedCount)
                            arrServerList2(_childCheckedCount - 1) = "\\" & l_node_Computer.Text
                            d_int_iArr = d_int_iArr + 1
                        End If
                        l_node_Computer = l_node_Computer.NextNode
                    End While
                End If

                l_node_Domain = l_node_Domain.NextNode
            End While

            ' After the walk, only mode 1 saves anything here. Report2 saves ArrComputers, Report1
            ' saves the domain list and other keys save arrServerList2. In mode 0 nothing is saved
            ' in this branch, but the lists still reach _selectionInfo.
            If ARKWECommon.ADConnectionManager.EnumerationMode = 1 And _selectionInfo.ReportKey <> "Report1" Then

                Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "[TaskName] is null")
                resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                If _selectionInfo.ReportKey = "Report2" Then
                    SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), ArrComputers)
                Else
                    SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrServerList2)
                End If
            ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 And _selectionInfo.ReportKey = "Report1" Then
                Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "[TaskName] is null")
                resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrDomainList)
            End If

        Else

            'Check For DomainControllers
            '1.  All Domain Controllers
            _childCheckedCount = 0
            ' With neither option checked, every top-level domain node is taken and its check mark
            ' is ignored.
            _domainCheckedCount = 0

            '1. Iterarting through Tree View Control
            l_node_Domain = Me.tvwDomServers.Nodes(0)
            While Not l_node_Domain Is Nothing

                ' When _isOnlyDomainReport is False, mode 0 records domain names and mode 1
                ' expands each domain into "\\"-prefixed machine names.
                If _isOnlyDomainReport = False Then
                    If ARKWECommon.ADConnectionManager.EnumerationMode = 0 Then
                        _domainCheckedCount = _domainCheckedCount + 1
                        ReDim Preserve arrDomainList(_domainCheckedCount)
                        arrDomainList(_domainCheckedCount) = l_node_Domain.Text
                    ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then

                        Dim ARKWEDomainList As New Dictionary(Of String, String)
                        ARKWECommon.ADConnectionManager.ShowStatusForAllDomains(l_node_Domain.Text, ARKWEDomainList)
                        ARKWEDomainList = ARKWECommon.ADConnectionManager.DomainMachines
                        Dim ArkweKey As String
                        For Each ArkweKey In ARKWEDomainList.Keys
                            _childCheckedCount = _childCheckedCount + 1
                            ReDim Preserve arrServerList2(_childCheckedCount)
                            arrServerList2(_childCheckedCount) = "\\" & ArkweKey
                        Next

                    End If
                Else
                    If ARKWECommon.ADConnectionManager.EnumerationMode = 0 Then
                        _domainCheckedCount = _domainCheckedCount + 1
                        ReDim Preserve arrDomainList(_domainCheckedCount)
                        arrDomainList(_domainCheckedCount) = l_node_Domain.Text
                    ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then

                        ' For an only-domain report in mode 1, Report1 keeps domain names. Other
                        ' keys expand each domain into machines, with Report2 filling both
                        ' ArrComputers and the domain\machine list as in the checked-node branch.
                        If _selectionInfo.ReportKey = "Report1" Then
                            _domainCheckedCount = _domainCheckedCount + 1
                            ReDim Preserve arrDomainList(_domainCheckedCount)
                            arrDomainList(_domainCheckedCount) = l_node_Domain.Text
                        Else
                            Dim ARKWEDomainList As New Dictionary(Of String, String)
                            ARKWECommon.ADConnectionManager.ShowStatusForAllDomains(l_node_Domain.Text, ARKWEDomainList)
                            ARKWEDomainList = ARKWECommon.ADConnectionManager.DomainMachines
                            Dim ArkweKey As String
                            If _selectionInfo.ReportKey <> "Report2" Then
                                For Each ArkweKey In ARKWEDomainList.Keys
                                    _childCheckedCount = _childCheckedCount + 1
                                    ReDim Preserve arrServerList2(_childCheckedCount)
                                    arrServerList2(_childCheckedCount - 1) = "\\" & ArkweKey
                                Next
                            Else
                                For Each ArkweKey In ARKWEDomainList.Keys
                                    _childCheckedCount = _childCheckedCount + 1
                                    ReDim Preserve arrServerList2(_childCheckedCount)
                                    ReDim Preserve ArrComputers(_childCheckedCount)
                                    ArrComputers(_childCheckedCount - 1) = "\\" & ArkweKey
                                    arrServerList2(_childCheckedCount - 1) = l_node_Domain.Text & "\" & ArkweKey
                                Next
                            End If
                        End If
                    End If
                End If
                l_node_Domain = l_node_Domain.NextNode
            End While

            ' In mode 0, the domain list and the server list are saved in separate calls, each
            ' only when its counter is above zero. Here the filter is written without brackets.
            If ARKWECommon.ADConnectionManager.EnumerationMode = 0 Then
                Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "TaskName is null")
                resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                If _domainCheckedCount > 0 Then
                    SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrDomainList)
                End If
                If _childCheckedCount > 0 Then
                    SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrServerList2)
                End If
            ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then
                If ARKWECommon.ADConnectionManager.EnumerationMode = 1 And _selectionInfo.ReportKey <> "Report1" Then

                    Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "[TaskName] is null")
                    resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                    If _selectionInfo.ReportKey = "Report2" Then
                        SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), ArrComputers)
                    Else
                        SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrServerList2)
                    End If
                ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 And _selectionInfo.ReportKey = "Report1" Then
                    Zap("tblReportConfig", MainModule.GObj_DataHandler.DbName("Reports"), "[TaskName] is null")
                    resVal = CShort(Replace(_selectionInfo.ReportKey, "Report", ""))
                    SaveReportSelections(_selectionInfo.ReportKey, (resVal < 300), arrDomainList)
                End If
            End If
        End If
        'Group Loop
        'Check Group Selections
        l_obj_Domain = New WelraTor.Reports
        ' The reports object is given the shared data handler. GStr_Tab is set to "Reports-" plus
        ' the key, such as "Reports-Report12", before the object is asked whether the report needs
        ' criteria.
        l_obj_Domain.GObj_DataHandler = MainModule.GObj_DataHandler
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-" & _selectionInfo.ReportKey

        l_boolFlag = l_obj_Domain.IsCriteriaRequiredToCollect(_selectionInfo.ReportKey)
        ' Only reports that need criteria read tvwAccounts. Other reports return the target
        ' selection as it was collected and close the form.
        If l_boolFlag Then

            m_int_jArr = 0
            For d_int_iArr = 0 To tvwAccounts.Nodes.Count - 1
                l_str_tempValue1 = ""
                If tvwAccounts.Nodes(d_int_iArr).Checked Then

                    ' The group array is indexed by node position rather than by how many nodes
                    ' are checked. Checking nodes 0 and 2 gives a bound of 3, with entries at 0
                    ' and 2 and the other slots left as Nothing.
                    ReDim Preserve l_arr_GroupsList(d_int_iArr + 1)

                    ' An empty Tag makes the entry ".." plus the whole node text, so "CORP\Admins"
                    ' becomes "..CORP\Admins". Otherwise the Tag is prefixed to the text after the
                    ' first "\", giving Tag & "Admins".
                    l_str_TempDc = tvwAccounts.Nodes(d_int_iArr).Tag
                    If l_str_TempDc = "" Then
                        l_str_tempValue1 = tvwAccounts.Nodes(d_int_iArr).Text
                    Else
                        l_str_tempValue1 = Mid(tvwAccounts.Nodes(d_int_iArr).Text, InStr(tvwAccounts.Nodes(d_int_iArr).Text, "\") + 1)
                    End If
                    l_arr_GroupsList(d_int_iArr) = IIf(l_str_TempDc = "", ".." & l_str_tempValue1, l_str_TempDc & l_str_tempValue1)
                    '   Domain
                    If Strings.Left(l_str_TempDc, "1") = "D" Then
                        'Domain Selected For Report But No Specific Server Select
                        _domainCheckedCount = 0
                        ' Each domain or server group resets both counters. The lists returned are
                        ' therefore the ones left by the last such group, which replace the
                        ' earlier tree or profile selection.
                        _childCheckedCount = 0
                        ArrServer1(0) = Mid(tvwAccounts.Nodes(d_int_iArr).Text, 1, InStr(tvwAccounts.Nodes(d_int_iArr).Text, "\") - 1)

                        ArrServer1(0) = ""
                        If Len(Trim(ArrServer1(0))) Then
                            _childCheckedCount = 1
                            ReDim arrServerList2(0)
                            arrServerList2(0) = "\\" & ArrServer1(0)
                            SaveReportSelections(_selectionInfo.ReportKey, False, arrServerList2)
                        Else
                            _domainCheckedCount = 1
                            _childCheckedCount = 0
                            ReDim arrDomainList(_domainCheckedCount)
                            ' The part of the node text before the first "\" becomes a one-domain
                            ' list, so "CORP\Admins" gives "CORP". It is saved with False as the
                            ' second argument, whatever the report number.
                            arrDomainList(0) = Mid(tvwAccounts.Nodes(d_int_iArr).Text, 1, InStr(tvwAccounts.Nodes(d_int_iArr).Text, "\") - 1)
                            SaveReportSelections(_selectionInfo.ReportKey, False, arrDomainList)

                        End If
                        '   Servers
                    ElseIf Strings.Left(l_str_TempDc, "1") = "S" Then

                        ' A Tag beginning with "S" saves one server taken from the text before the
                        ' first "\". For example, "SRV1\Users" is saved as "\\SRV1", with False as
                        ' the second argument.
                        _domainCheckedCount = 0
                        _childCheckedCount = 1
                        ReDim arrServerList2(0)
                        arrServerList2(0) = "\\" & Mid(tvwAccounts.Nodes(d_int_iArr).Text, 1, InStr(tvwAccounts.Nodes(d_int_iArr).Text, "\") - 1)
                        SaveReportSelections(_selectionInfo.ReportKey, False, arrServerList2)
                    End If
                    m_int_jArr = m_int_jArr + 1
                End If
            Next

            ' If no group node was checked, l_arr_GroupsList stays Nothing. In that case the
            ' window is unlocked and the form stays open without _selectionInfo being filled.
            If Not l_arr_GroupsList Is Nothing Then
                ' The counters are passed as strings. GroupsRequired marks this path, and
                ' IsDialogCancelled is cleared so the caller can tell a completed choice from a
                ' cancel.
                _selectionInfo.DomainCounter = CStr(_domainCheckedCount)
                _selectionInfo.ServerCounter = CStr(_childCheckedCount)
                _selectionInfo.GroupsRequired = True
                _selectionInfo.DomainList = arrDomainList
                _selectionInfo.ServerList = arrServerList2
                _selectionInfo.GroupsList = l_arr_GroupsList
                _selectionInfo.IsDialogCancelled = False

                LockWindowUpdate(0)

                Me.Close()
            Else
                LockWindowUpdate(0)
            End If
        Else
            ' Without criteria, the counters and lists from the target branch are returned as they
            ' are. GroupsList is whatever the method holds, which is Nothing here since the group
            ' pass never ran.
            _selectionInfo.DomainCounter = CStr(_domainCheckedCount)
            _selectionInfo.ServerCounter = CStr(_childCheckedCount)
            _selectionInfo.GroupsRequired = False
            _selectionInfo.DomainList = arrDomainList
            _selectionInfo.ServerList = arrServerList2
            _selectionInfo.GroupsList = l_arr_GroupsList
            _selectionInfo.IsDialogCancelled = False
            ' The window is unlocked before Close so the form can repaint normally from then on.
            LockWindowUpdate(0)
            Me.Close()
        End If


        ' This line also runs after Close. MergeColumn2 is read from the reports object even when
        ' the form was left open because no group was checked.
        MainModule.gblnSortColumn2 = l_obj_Domain.MergeColumn2

        l_obj_Domain = Nothing

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Only the local references are cleared. _selectionInfo still refers to the arrays
        ' assigned earlier, because arrays are reference types.
        arrServerList2 = Nothing
        arrDomainList = Nothing

    End Sub

End Class
End Namespace
