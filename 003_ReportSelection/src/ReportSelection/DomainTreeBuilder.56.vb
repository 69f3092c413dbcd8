' Fills Windows Forms controls from saved scan profiles, and is compiled only when WEBMODE is 0.
' The tree routine reads each saved profile, asks for that profile's domains and then for each
' domain's computers, and nests keyed nodes as profile, domain and computer under a "Scan Profiles
' (Computers)" header. The list routine reads account names for one task and report from an
' accounts table and adds the ones the list view does not already hold. The tree routine sets the
' shared Processing flag and freezes form redraw until it finishes.
#If WEBMODE = 0 Then
Imports Microsoft.Win32
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob

Namespace ReportSelection
    Partial Module DomainTreeBuilder




        ''' <summary>
        ''' Unless AB_Forced clears the tree first, existing nodes are kept and every add is guarded
        ''' by a key check, so a repeat call adds only nodes that are new. ABWithRoot picks between
        ''' a styled root node and the header branch, and ShowLine creates that header.
        ''' </summary>
        Public Sub FillTreeWithScanProfileComputersWithDomains(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, _
            Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", _
            Optional ByRef AB_Forced As Boolean = False, Optional ByRef ShowLine As Boolean = False)
            Dim STRoot As TreeNode = New TreeNode
            Dim TNNode_Event As TreeNode
            Dim CURoot As TreeNode = New TreeNode
            Dim IUnCont As Short
            Dim arrProfileInfo As Object = Nothing
            Dim colDomainList As Object
            Dim colComputersList As Object
            Dim PSTName As String = ""
            Dim colTempList As List(Of String)
            Dim domainCount As Integer
            Dim strScanProfile, strComputer As String
            Dim ModuleType As Object

            ' LockWindowUpdate stops the form repainting while nodes are added; the Finally block
            ' releases it by passing 0 and restores the cursor.
            Cursor.Current = Cursors.WaitCursor
            ATTreeView.Refresh()
            LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
            Try
            ' Processing stays True for the whole build and is reset in Finally, even when an
            ' exception escapes.
            Processing = True
            If AB_Forced Then ATTreeView.Nodes.Clear()

            ATTreeView.ImageList = My.Forms.frmImageList.img16by16

            If ABWithRoot Then
                ' The root is styled only when AddRootTreeNode reports success; under the chooser
                ' form its caption becomes "Enterprise".
                If AddRootTreeNode(ATTreeView, GObj_DataHandler.GStr_Resource, STRoot, "net") Then
                    If ATTreeView.FindForm.Name = "frmChooseComputers" Then
                        STRoot.Text = "Enterprise"
                    End If
                    STRoot.ForeColor = SystemColors.Highlight
                    STRoot.NodeFont = New Font(Control.DefaultFont, FontStyle.Bold)
                    STRoot.Text = STRoot.Text & ""
                End If
            End If

            DomainProfileName = ""

            If ShowLine Then
                ' The key check keeps a single header when ShowLine is passed on repeated calls.
                If Not ATTreeView.Nodes.ContainsKey("SCANROOTSlash") Then
                    ATTreeView.Nodes.Add("SCANROOTSlash", "Scan Profiles (Computers)")
                    ATTreeView.Nodes("SCANROOTSlash").ImageKey = "dots"
                    ATTreeView.Nodes("SCANROOTSlash").SelectedImageKey = "dots"
                    ATTreeView.Nodes("SCANROOTSlash").NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                    ATTreeView.Nodes("SCANROOTSlash").Text = ATTreeView.Nodes("SCANROOTSlash").Text & ""
                End If
            End If

            If GetSavedProfiles(arrProfileInfo) Then

                If arrProfileInfo Is Nothing Then
                    ' Goes under the SCANROOTSlash header, which exists only when ShowLine is True
                    ' now or was True in an earlier call. Without the header nothing is added.
                    If ATTreeView.Nodes.ContainsKey("SCANROOTSlash") AndAlso Not ATTreeView.Nodes("SCANROOTSlash").Nodes.ContainsKey("SCANROOTempty") Then
                        ATTreeView.Nodes("SCANROOTSlash").Nodes.Add("SCANROOTempty", "<No Profile found. Configure using Scan Profiles Manager.>")
                        ATTreeView.Nodes("SCANROOTSlash").Nodes("SCANROOTempty").ImageKey = "dots"
                        ATTreeView.Nodes("SCANROOTSlash").Nodes("SCANROOTempty").SelectedImageKey = "dots"
                    End If
                End If

                ' When no profile array came back, the upper bound becomes -1 and the loop body
                ' never runs.
                For IUnCont = 0 To If(arrProfileInfo Is Nothing, -1, UBound(arrProfileInfo))
                    ' These are reset for each profile so a lookup that fills nothing cannot reuse
                    ' the previous profile's domains or module type.
                    colTempList = Nothing
                    colDomainList = Nothing
                    colComputersList = Nothing
                    ModuleType = Nothing
                    PSTName = ""
                    strScanProfile = arrProfileInfo(IUnCont)
                    ' Only the domain list is used below; computers are fetched again for each
                    ' domain.
                    If (GetDomainListForScanProfile(strScanProfile, colDomainList, colComputersList)) Then

                        If Not IsNothing(colDomainList) Then

                            'Loop through arrDomainlist gives Each and domain name.
                            'Pick up all the computers of each domain by calling function :GetComputerListForScanProfile.
                            'It will return the computer list as an arrray colComputersList.
                            'Now you will get computers from all the domains which were in Scan Profile.

                            For domainCount = 0 To UBound(colDomainList)

                                ' A new list for each domain keeps one domain's computers out of
                                ' the next domain's branch.
                                colTempList = New List(Of String)
                                If GetComputerListForScanProfile(strScanProfile, colDomainList(domainCount), colTempList, ModuleType) Then

                                    If Not IsNothing(colTempList) Then
                                        For Each strComputer In colTempList
                                            ' Nodes are added only in the header layout; with the
                                            ' root layout the computer lists are read but nothing
                                            ' is added. This branch indexes the SCANROOTSlash
                                            ' header directly, so it expects that header to exist.
                                            If Not ABWithRoot Then
                                                If Not ATTreeView.Nodes("SCANROOTSlash").Nodes.ContainsKey(arrProfileInfo(IUnCont)) Then
                                                    ' Profile nodes are keyed by profile name and use
                                                    ' AStr_SelPict as both the normal and the selected
                                                    ' image.
                                                    CURoot = ATTreeView.Nodes("SCANROOTSlash").Nodes.Add(arrProfileInfo(IUnCont), arrProfileInfo(IUnCont), AStr_SelPict, AStr_SelPict)
                                                End If

                                                If Not (ATTreeView.Nodes("SCANROOTSlash").Nodes.Item(arrProfileInfo(IUnCont)).Nodes.ContainsKey(colDomainList(domainCount))) Then
                                                    ATTreeView.Nodes("SCANROOTSlash").Nodes.Item(arrProfileInfo(IUnCont)).Nodes.Add(colDomainList(domainCount), colDomainList(domainCount))
                                                End If

                                                ' For example, profile P1 with domain D1 holding C1
                                                ' and C2 gives header > P1 > D1 > C1, C2. A computer
                                                ' listed twice in one domain is added once.
                                                If Not ATTreeView.Nodes("SCANROOTSlash").Nodes.Item(arrProfileInfo(IUnCont)).Nodes.Item(colDomainList(domainCount)).Nodes.ContainsKey(strComputer) Then
                                                    TNNode_Event = New TreeNode
                                                    TNNode_Event = ATTreeView.Nodes("SCANROOTSlash").Nodes.Item(arrProfileInfo(IUnCont)).Nodes.Item(colDomainList(domainCount)).Nodes.Add(strComputer, strComputer)
                                                    ' The "scanserver" tag marks this node as a computer
                                                    ' entry, which sets it apart from the profile and
                                                    ' domain nodes above it.
                                                    TNNode_Event.Tag = "scanserver"
                                                    ''Add Sub Node for users
                                                    TNNode_Event.Nodes.Add(USER_TAG, "Searching for users.....")
                                                    TNNode_Event.Nodes.Item(USER_TAG).Tag = USER_TAG
                                                End If
                                            End If
                                        Next
                                        colTempList = Nothing
                                    End If

                                End If
                            Next
                        End If
                    End If
                Next ' End for profile count
            Else
                ' When loading the saved profiles fails and no array came back, the same
                ' empty-profile note is placed under the header if one exists.
                If arrProfileInfo Is Nothing Then
                    If ATTreeView.Nodes.ContainsKey("SCANROOTSlash") AndAlso Not ATTreeView.Nodes("SCANROOTSlash").Nodes.ContainsKey("SCANROOTempty") Then
                        ATTreeView.Nodes("SCANROOTSlash").Nodes.Add("SCANROOTempty", "<No Profile found. Configure using Scan Profiles Manager.>")
                        ATTreeView.Nodes("SCANROOTSlash").Nodes("SCANROOTempty").ImageKey = "dots"
                        ATTreeView.Nodes("SCANROOTSlash").Nodes("SCANROOTempty").SelectedImageKey = "dots"
                    End If
                End If
            End If

            ' The root layout ends with the root expanded and selected; the header layout only
            ' expands the header.
            If ABWithRoot Then
                If Not STRoot Is Nothing Then
                    STRoot.Expand()
                    ATTreeView.SelectedNode = STRoot
                End If
            Else
                If ATTreeView.Nodes.ContainsKey("SCANROOTSlash") Then
                    ATTreeView.Nodes("SCANROOTSlash").Expand()
                End If
            End If

            Finally
            Processing = False
            LockWindowUpdate(0)
            Cursor.Current = Cursors.Default
            End Try
        End Sub

        ''' <summary>
        ''' Adds account names for one task and report to objListView. Names already in the list are
        ''' skipped, and any error is logged instead of being raised.
        ''' </summary>
        Public Sub LoadAccountsListForScanProfilePowerExport(ByRef objListView As ListView, ByVal strTaskName As String, ByVal strReportID As String, ByVal strDBName As String, ByVal strResName As String)

            Dim objConn As Object = Nothing
            Dim objRs As Object = Nothing
            Dim boolCheck As Boolean = False
            Dim boolFound As Boolean = False
            Dim boolTmp As Boolean

            Try

                ' With BackEndDatabase 0 an ADODB connection and recordset are used on a plain
                ' table name; any other value goes through the Ex helpers.
                If BackEndDatabase = 0 Then
                    objConn = CreateObject("ADODB.Connection")
                    boolCheck = OpenConnection(objConn, strDBName)
                Else
                    boolCheck = OpenDBConnectionEx(objConn, strDBName)
                End If


                If boolCheck = True Then

                    If BackEndDatabase = 0 Then
                        objRs = CreateObject("ADODB.Recordset")
                        boolFound = OpenRecordSet(objRs, "Select * from [tblAccountsList] where [TaskName]=" & Quotes(strTaskName) & " and [Reportid]= " & Quotes(strReportID), objConn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                    Else
                        ' On this back end the table name is built as GetSQLTablesName() &
                        ' strResName & "tblAccountsList", so each resource reads its own accounts
                        ' table.
                        boolFound = OpenRecordsetEx(objConn, objRs, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strResName & "tblAccountsList] where [TaskName]=" & Quotes(strTaskName) & " and [Reportid]= " & Quotes(strReportID))
                    End If

                    If boolFound = True Then
                        Do While Not objRs.Eof
                            ' ListItemPresent keeps each account name once, even when the table
                            ' holds it on several rows.
                            boolTmp = ListItemPresent(objListView, objRs("Account Name").Value)
                            If boolTmp = False Then
                                ' The account name is used as both the item key and the text, and
                                ' the image key is empty.
                                objListView.Items.Add(objRs("Account Name").Value, objRs("Account Name").Value, "")
                            End If
                            objRs.MoveNext()
                        Loop

                        ' The recordset is closed only when it was opened, but the connection is
                        ' closed whenever it opened.
                        If BackEndDatabase = 0 Then
                            CloseRecordset(objRs)
                        Else
                            CloseRecordsetEx(objRs)
                        End If

                    End If

                    If BackEndDatabase = 0 Then
                        CloseConnection(objConn)
                    Else
                        CloseDBConnectionEx(objConn)
                    End If

                End If

            Catch objExp As Exception
                ' The error is written to the log and not raised again, so items added before the
                ' failure stay in the list.
                WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadAccountsListForScanProfilePowerExport")
            End Try

        End Sub



    End Module
End Namespace
#End If
