' Holds the report-selection window's shared helpers, used through a late-bound form object and
' module-level state such as GObj_DataHandler, BackEndDatabase and TreeLastRefreshed. FormActivate
' binds the data handler, then reloads the domain tree only when the form's refresh stamp is out
' of date. The tip-setting and domain-scan-option routines each pick either the ADODB path
' (BackEndDatabase = 0) or the Ex helper path, which adds a table-name prefix. The tree helpers
' keep check marks consistent in both directions: downward from a clicked node, and upward so that
' a parent is checked only when all of its direct children are.
Imports System.Security
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' AFrm is late-bound, so members such as tvwEnterprise, GDt_TreeLastRefresh and
    ''' AFrm.ReportDate are resolved at run time, and a form lacking them fails into the Catch
    ''' block.
    ''' </summary>
    Public Sub FormActivate(ByRef AFrm As Object, ByRef AStr_Resource As String)
        Dim lStr_Checksum As String = String.Empty
        Dim lStr_ConnectionCheck As String = String.Empty
        Try
            Dim lObj_Form As Object
            Dim lBol_ConnStatus As Boolean

            lObj_Form = AFrm
            ' The data handler must be set before SetStatus and before the resource test below,
            ' because that test reads GObj_DataHandler.GStr_Resource rather than the argument.
            SetDataHandler(AFrm, AStr_Resource, Nothing, Nothing)

            SetStatus()

            ' The flag is True only for the listed inventory resources and is passed on to
            ' FillTreeWithDomains; every other resource gets False.
            If GObj_DataHandler.GStr_Resource = "Domains" Or GObj_DataHandler.GStr_Resource = "NetworkConfigurations" Or GObj_DataHandler.GStr_Resource = "OSInfos" Or GObj_DataHandler.GStr_Resource = "PrinterInfos" Or GObj_DataHandler.GStr_Resource = "HardwareInfos" Or GObj_DataHandler.GStr_Resource = "IEConfigurations" Or GObj_DataHandler.GStr_Resource = "DisplayConfigurations" Or GObj_DataHandler.GStr_Resource = "ComputerStatusInfos" Or GObj_DataHandler.GStr_Resource = "EnvironmentInfos" Then
                lBol_ConnStatus = True
            Else
                lBol_ConnStatus = False
            End If

            ' The Reports resource still gets its data handler and status set, but it never loads
            ' the tree.
            If AStr_Resource = "Reports" Then Exit Sub

            'Load the tree
            If lObj_Form.GDt_TreeLastRefresh <> TreeLastRefreshed Then
                FillTreeWithDomains(lObj_Form.tvwEnterprise, lBol_ConnStatus, True, "computers", False)
                lObj_Form.GDt_TreeLastRefresh = TreeLastRefreshed
                NodeClicked(AFrm, True, lObj_Form.AFrm.ReportDate, lObj_Form.AFrm.ReportStatus, True)
            End If

            lObj_Form = Nothing
        Catch e As Exception
            WriteToLog(Err.Number, e.Message, "ARKWE-Main-mGlob", "FormActivate")
        End Try
    End Sub


    ''' <summary>
    ''' Decrements the shared open-window counter; no lower bound is checked here.
    ''' </summary>
    Public Sub FormUnLoad()
        GI_ActiveWindows = GI_ActiveWindows - 1
    End Sub

    Public Sub SetCaption(ByRef AFrm As Object, Optional ByRef ABForced As Boolean = False)
        Try

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "SetCaption")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True and sets TaskBarHeight only when the shell call returns 1. On any other result
    ''' or on an error it returns False and leaves TaskBarHeight unchanged.
    ''' </summary>
    Public Function GetTaskBarHeight(ByRef TaskBarHeight As Integer) As Boolean
        Dim abd As AppBarData
        On Error GoTo TaskBarHeightErr
        ' The structure's size has to be stored in cbSize before the call, as SHAppBarMessage
        ' requires.
        abd.cbSize = Len(abd)

        If SHAppBarMessage(5, abd) = 1 Then
            GetTaskBarHeight = True
            ' The height is the filled rectangle's Bottom minus Top; for example, Top 1040 and
            ' Bottom 1080 give 40.
            TaskBarHeight = abd.Bounds.Bottom - abd.Bounds.Top
            Exit Function
        End If

TaskBarHeightErr:
        Exit Function
    End Function

    ''' <summary>
    ''' Returns True only when the first row's ShowTips column is "Y". Any other value, a failed
    ''' open or an error yields False.
    ''' </summary>
    Public Function GetTipSetting() As Boolean
        On Error GoTo ErrHandler
        Dim lConn As Object
        Dim lRs As Object
        Dim blnSet As Boolean
        lConn = Nothing
        lRs = Nothing

        If BackEndDatabase = 0 Then
            lConn = CreateObject("ADODB.Connection")
            lRs = CreateObject("ADODB.Recordset")

            ' The file-database path opens the "Filter" database by name, and its table name has
            ' no prefix.
            If OpenConnection(lConn, GObj_DataHandler.DbName("Filter")) Then
                If OpenRecordSet(lRs, "Select * from [tblTipSetting]", lConn, CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient) Then
                    ' Reading a field from an empty table raises an error, which jumps to
                    ' ErrHandler, so an empty table also returns False.
                    GetTipSetting = IIf(lRs("ShowTips").Value = "Y", True, False)
                    blnSet = True
                    CloseRecordset(lRs, blnSet)
                End If
                CloseConnection(lConn)
            End If
        ElseIf OpenDBConnectionEx(lConn, GObj_DataHandler.SingleSQLDbName("Filter")) Then
            ' On the other backend the table name is built from GetSQLTablesName plus the Filter
            ' resource name, then bracketed.
            If OpenRecordsetEx(lConn, lRs, "Select * from [" & GetSQLTablesName() & GObj_DataHandler.GetTableResName("Filter") & "tblTipSetting]") Then
                GetTipSetting = IIf(lRs("ShowTips").Value = "Y", True, False)
                CloseRecordsetEx(lRs)
            End If
            CloseDBConnectionEx(lConn)
        End If
' The cleanup runs after both the normal path and the error path, so the close helpers are called
' again on objects already closed above.
CloseObjects:
        If BackEndDatabase = 0 Then
            CloseRecordset(lRs, True)
        Else
            CloseRecordsetEx(lRs)
        End If
        If BackEndDatabase = 0 Then
            CloseConnection(lConn)
        Else
            CloseDBConnectionEx(lConn)
        End If
        Exit Function
ErrHandler:
        GetTipSetting = False
        Resume CloseObjects
    End Function

    ''' <summary>
    ''' The update has no WHERE clause, so every row in tblTipSetting gets the same 'Y' or 'N'.
    ''' </summary>
    Public Sub SetTipSetting(ByRef blnTipSetting As Boolean)
        On Error GoTo ErrHandler
        Dim lConn As Object
        Dim lRs As Object
        lConn = Nothing
        lRs = Nothing

        If BackEndDatabase = 0 Then
            lConn = CreateObject("ADODB.Connection")
            lRs = CreateObject("ADODB.Recordset")

            If OpenConnection(lConn, GObj_DataHandler.DbName("Filter")) Then
                lConn.Execute("Update [tblTipSetting] set ShowTips = '" & IIf(blnTipSetting = True, "Y", "N") & "'", , adExecuteNoRecords)
                CloseConnection(lConn)
            End If
        ElseIf OpenDBConnectionEx(lConn, GObj_DataHandler.SingleSQLDbName("Filter")) Then
            lConn.Execute("Update [" & GetSQLTablesName() & GObj_DataHandler.GetTableResName("Filter") & "tblTipSetting] set ShowTips = '" & IIf(blnTipSetting = True, "Y", "N") & "'", , adExecuteNoRecords)
            CloseDBConnectionEx(lConn)
        End If
CloseObjects:
        If BackEndDatabase = 0 Then
            CloseRecordset(lRs, True)
        Else
            CloseRecordsetEx(lRs)
        End If
        If BackEndDatabase = 0 Then
            CloseConnection(lConn)
        Else
            CloseDBConnectionEx(lConn)
        End If
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetTipSetting")
        Resume CloseObjects
    End Sub
    ''' <summary>
    ''' Keeps one row per matching key by deleting existing rows first and then inserting a fresh
    ''' one. blnFromSchedule chooses the TempScheduleInfo store over the Schedule store.
    ''' </summary>
    Public Sub SetDomainScanOption(ByRef strDomainName As String, ByRef iScanOption As Int16, Optional ByVal strReport As String = "", Optional strTaskName As String = "", Optional ByVal blnFromSchedule As Boolean = False)
        On Error GoTo ErrHandler
        Dim blnIsSQL As Boolean
        Dim lConn As Object = Nothing
        Dim lRs As Object = Nothing
        blnIsSQL = False
        Dim blnRecordset As Boolean = False
        Dim strSQL As String
        Dim lstrsnname As String = String.Empty
        Dim strTblName As String
        Dim strDBName As String
        If BackEndDatabase = 0 Then
            If blnFromSchedule Then
                strTblName = "tblDomainScanOption"
                strDBName = GObj_DataHandler.DbName("TempScheduleInfo")
            Else
                strTblName = "tblDomainScanOption"
                strDBName = GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule Then
                lstrsnname = GObj_DataHandler.GetTableResName("TempScheduleInfo")
                strTblName = "[" & GetSQLTablesName() & lstrsnname & "tblDomainScanOption]"
                strDBName = GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")
            Else
                lstrsnname = GObj_DataHandler.GetTableResName("Schedule")
                strTblName = "[" & GetSQLTablesName() & lstrsnname & "tblDomainScanOption]"
                strDBName = GObj_DataHandler.SingleSQLDbName("Schedule")
            End If
        End If
        ' The delete always filters on DomainName and narrows by report and task only when those
        ' are non-empty. For example, domain "D" with task "T" and no report deletes every row for
        ' D and T, whatever its report name.
        strSQL = "Delete from " & strTblName & " where DomainName = " & Quotes(strDomainName)
        If Not ISEmpty(strReport) Then
            strSQL = strSQL & " And [Report Name] = " & Quotes(strReport)
        End If
        If Not ISEmpty(strTaskName) Then
            strSQL = strSQL & " And [TaskName] = " & Quotes(strTaskName)
        End If
        If BackEndDatabase = 0 Then
            lConn = CreateObject("ADODB.Connection")
            blnIsSQL = OpenConnection(lConn, strDBName)
            If blnIsSQL Then
                lRs = CreateObject("ADODB.Recordset")
                ' The condition 1=2 returns no rows, so the recordset gives the table's columns
                ' for AddNew without loading existing data.
                blnRecordset = OpenRecordSet(lRs, "Select * from " & strTblName & " where 1=2", lConn, CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            End If
        Else
            blnIsSQL = OpenDBConnectionEx(lConn, strDBName)
            If blnIsSQL Then
                blnRecordset = OpenRecordsetEx(lConn, lRs, "Select * from " & strTblName & " where 1=2")
            End If
        End If
        If blnIsSQL Then
            ' The delete must run before the insert; in the other order the new row would match
            ' the filter and be removed.
            lConn.Execute(strSQL, , adExecuteNoRecords)

            If blnRecordset Then
                lRs.AddNew()
                lRs("DomainName") = strDomainName
                lRs("Scan Option") = iScanOption
                ' An empty report or task name leaves that column unset, matching the delete
                ' filter built above.
                If Not ISEmpty(strReport) Then
                    lRs("Report Name") = strReport
                End If
                If Not ISEmpty(strTaskName) Then
                    lRs("TaskName") = strTaskName
                End If
                lRs.Update()
                If BackEndDatabase = 0 Then
                    CloseRecordset(lRs, True)
                Else
                    CloseRecordsetEx(lRs)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(lConn)
            Else
                CloseDBConnectionEx(lConn)
            End If
        End If
' Cleanup here calls the file-database close helpers whatever BackEndDatabase holds.
CloseObjects:
        CloseRecordset(lRs, True)
        CloseConnection(lConn)
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetDomainScanOption")
        Resume CloseObjects
    End Sub
    ''' <summary>
    ''' Returns the Scan Option of the first row found for the domain, narrowed by task and report
    ''' when they are given. It returns 0 when nothing matches, nothing opens, or an error occurs.
    ''' </summary>
    Public Function GetDomainScanOption(ByRef strDomainName As String, Optional ByRef strReport As String = "", Optional strTaskName As String = "", Optional ByVal blnFromSchedule As Boolean = False) As Int16
        On Error GoTo ErrHandler
        Dim blnIsSQL As Boolean
        Dim iScanOption As Int16
        Dim lConn As Object = Nothing
        Dim lRs As Object = Nothing
        blnIsSQL = False
        Dim blnRecordset As Boolean = False
        Dim strSQL As String
        Dim lstrsnname As String = String.Empty
        Dim strTblName As String
        Dim strDBName As String
        If BackEndDatabase = 0 Then
            If blnFromSchedule Then
                strTblName = "tblDomainScanOption"
                strDBName = GObj_DataHandler.DbName("TempScheduleInfo")
            Else
                strTblName = "tblDomainScanOption"
                strDBName = GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule Then
                lstrsnname = GObj_DataHandler.GetTableResName("TempScheduleInfo")
                strTblName = "[" & GetSQLTablesName() & lstrsnname & "tblDomainScanOption]"
                strDBName = GObj_DataHandler.SingleSQLDbName("TempScheduleInfo")
            Else
                lstrsnname = GObj_DataHandler.GetTableResName("Schedule")
                strTblName = "[" & GetSQLTablesName() & lstrsnname & "tblDomainScanOption]"
                strDBName = GObj_DataHandler.SingleSQLDbName("Schedule")
            End If
        End If
        ' The WHERE clause is built separately and added to the SELECT below, in the same way on
        ' both backends.
        strSQL = " where DomainName = " & Quotes(strDomainName)
        If Not ISEmpty(strTaskName) Then
            strSQL = strSQL & " And [TaskName] = " & Quotes(strTaskName)
        End If

        ' With no report given, rows for every report of that domain match, and the value comes
        ' from whichever of them the recordset returns first.
        If Not ISEmpty(strReport) Then 'when Report is passed then we get the scan option of that report only 
            strSQL = strSQL & " And [Report Name] = " & Quotes(strReport)
        End If
        If BackEndDatabase = 0 Then
            lConn = CreateObject("ADODB.Connection")
            blnIsSQL = OpenConnection(lConn, strDBName)
            If blnIsSQL Then
                lRs = CreateObject("ADODB.Recordset")
                blnRecordset = OpenRecordSet(lRs, "Select * from " & strTblName & strSQL, lConn, CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            End If
        Else
            blnIsSQL = OpenDBConnectionEx(lConn, strDBName)
            If blnIsSQL Then
                blnRecordset = OpenRecordsetEx(lConn, lRs, "Select * from " & strTblName & strSQL)
            End If
        End If
        ' Zero is the result whenever no row sets it.
        iScanOption = 0
        If blnIsSQL Then
            If blnRecordset Then
                If Not lRs.EOF() Then
                    iScanOption = lRs("Scan Option").Value
                End If

                If BackEndDatabase = 0 Then
                    CloseRecordset(lRs, True)
                Else
                    CloseRecordsetEx(lRs)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(lConn)
            Else
                CloseDBConnectionEx(lConn)
            End If
        End If
CloseObjects:
        ' The result is assigned at the cleanup label, so an error reached through ErrHandler
        ' still returns the value held at that point, which is 0 unless it was already read.
        GetDomainScanOption = iScanOption
        If BackEndDatabase = 0 Then
            CloseRecordset(lRs, True)
        Else
            CloseRecordsetEx(lRs)
        End If
        If BackEndDatabase = 0 Then
            CloseConnection(lConn)
        Else
            CloseDBConnectionEx(lConn)
        End If
        Exit Function
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainScanOption")
        Resume CloseObjects
    End Function


    ''' <summary>
    ''' Counts the checked direct children of ANode. The first child is used before the loop's test,
    ''' so ANode must have at least one child.
    ''' </summary>
    Public Function GetChildSelCount(ByRef ANode As TreeNode) As Int16
        Dim ArrNode As TreeNode
        Dim i As Int16

        ArrNode = ANode.FirstNode()
        Do
            If ArrNode.Checked() Then
                i = i + 1
            End If
            ArrNode = ArrNode.NextNode
        Loop Until ArrNode Is Nothing

        GetChildSelCount = i

    End Function
    ''' <summary>
    ''' Sets every direct child of ANode to blnCheck and returns how many changed. For example, four
    ''' children with one already in the target state return 3. Grandchildren are not touched.
    ''' </summary>
    Public Function SetChildNodesCheckBox(ByRef ANode As TreeNode, ByRef blnCheck As Object) As Int16
        Dim ArrNode As TreeNode
        Dim iNodeCount As Int16

        'To Make the checks visible for child nodes
        ArrNode = ANode.FirstNode()
        Do Until ArrNode Is Nothing
            ' blnCheck is an Object, so IIf converts it to a Boolean before the comparison.
            If ArrNode.Checked() <> IIf(blnCheck, True, False) Then
                iNodeCount = iNodeCount + 1
            End If
            ArrNode.Checked() = IIf(blnCheck, True, False)
            ArrNode = ArrNode.NextNode
        Loop

        SetChildNodesCheckBox = iNodeCount
    End Function

    ''' <summary>
    ''' Applies blnCheck to nodes up to three levels below ANode and returns how many changed state.
    ''' Nodes deeper than the third level keep their check marks.
    ''' </summary>
    Public Function SetChildNodes(ByRef ANode As TreeNode, ByRef blnCheck As Boolean) As Int16
        Dim ArrChildNodeLVL2, ArrChildNodeLVL1, ArrChildNodeLVL3 As TreeNode
        Dim iNodeCount As Int16

        'To Make the checks visible for child nodes

        ArrChildNodeLVL1 = ANode.FirstNode()
        Do Until ArrChildNodeLVL1 Is Nothing
            ' A first-level node with children is set here and then has its subtree walked. A
            ' first-level node without children goes to the Else branch at the end.
            If ArrChildNodeLVL1.GetNodeCount(False) > 0 Then
                If ArrChildNodeLVL1.Checked() Or ArrChildNodeLVL1.Checked() = False Then
                    If ArrChildNodeLVL1.Checked() <> IIf(blnCheck, True, False) Then
                        iNodeCount = iNodeCount + 1
                    End If
                    ArrChildNodeLVL1.Checked() = IIf(blnCheck, True, False)
                End If
                ArrChildNodeLVL2 = ArrChildNodeLVL1.FirstNode
                Do Until ArrChildNodeLVL2 Is Nothing
                    If ArrChildNodeLVL2.Checked() Or ArrChildNodeLVL2.Checked() = False Then
                        If ArrChildNodeLVL2.Checked() <> IIf(blnCheck, True, False) Then
                            iNodeCount = iNodeCount + 1
                        End If
                        ArrChildNodeLVL2.Checked() = IIf(blnCheck, True, False)
                    End If
                    ' Second-level nodes with children pass their state down to their own
                    ' children. A leaf second-level node is set a second time in the Else branch,
                    ' but the count does not grow, because its state already matches.
                    If ArrChildNodeLVL2.GetNodeCount(False) > 0 Then
                        ArrChildNodeLVL3 = ArrChildNodeLVL2.FirstNode
                        Do Until ArrChildNodeLVL3 Is Nothing
                            If ArrChildNodeLVL3.Checked() Or ArrChildNodeLVL3.Checked() = False Then
                                If ArrChildNodeLVL3.Checked() <> IIf(blnCheck, True, False) Then
                                    iNodeCount = iNodeCount + 1
                                End If
                                ArrChildNodeLVL3.Checked() = IIf(blnCheck, True, False)
                            End If
                            ArrChildNodeLVL3 = ArrChildNodeLVL3.NextNode
                        Loop
                    Else
                        If ArrChildNodeLVL2.Checked() Or ArrChildNodeLVL2.Checked() = False Then
                            If ArrChildNodeLVL2.Checked() <> IIf(blnCheck, True, False) Then
                                iNodeCount = iNodeCount + 1
                            End If
                            ArrChildNodeLVL2.Checked() = IIf(blnCheck, True, False)
                        End If
                    End If
                    ArrChildNodeLVL2 = ArrChildNodeLVL2.NextNode
                Loop
            Else
                If ArrChildNodeLVL1.Checked() Or ArrChildNodeLVL1.Checked() = False Then
                    If ArrChildNodeLVL1.Checked() <> IIf(blnCheck, True, False) Then
                        iNodeCount = iNodeCount + 1
                    End If
                    ArrChildNodeLVL1.Checked() = IIf(blnCheck, True, False)
                End If
            End If
            ArrChildNodeLVL1 = ArrChildNodeLVL1.NextNode
        Loop
        SetChildNodes = iNodeCount
    End Function


    ''' <summary>
    ''' Walks from ANode's parent up to the root. Each ancestor is checked only when all of its
    ''' direct children are checked, and unchecked otherwise.
    ''' </summary>
    Public Sub SetParentNode(ByRef ANode As TreeNode)
        Dim ParentNode As TreeNode

        If ANode.Parent Is Nothing Then
            Exit Sub
        End If
        If ANode.Checked() And ANode.Checked() = False Then Exit Sub

        ' Each level is decided after the level below it, so one unchecked leaf unchecks every
        ' ancestor. For example, if a parent has 2 of 3 children checked, it becomes unchecked,
        ' and the grandparent then counts one fewer checked child.
        ParentNode = ANode.Parent()
        Do

            ' The parent always has at least ANode as a child, which meets GetChildSelCount's need
            ' for a first child.
            If ParentNode.GetNodeCount(False) = GetChildSelCount(ParentNode) Then
                ParentNode.Checked() = True
            Else
                ParentNode.Checked() = False
            End If
            ParentNode = ParentNode.Parent()

        Loop Until ParentNode Is Nothing
    End Sub
    ''' <summary>
    ''' Only ANode's immediate parent is updated; ancestors higher up keep their current state.
    ''' </summary>
    Public Sub SetParentNodeCheckBox(ByRef ANode As TreeNode)
        Dim ParentNode As TreeNode
        Dim iChildCnt As Integer
        If ANode.Parent Is Nothing Then
            Exit Sub
        End If

        iChildCnt = ANode.Parent.GetNodeCount(False)
        ParentNode = ANode.Parent
        If iChildCnt = GetChildSelCountForCheckedTree(ParentNode) Then
            ANode.Parent.Checked() = True
        Else
            ANode.Parent.Checked() = False
        End If

    End Sub
    ''' <summary>
    ''' Performs the same count as GetChildSelCount and has the same requirement that ANode has at
    ''' least one child.
    ''' </summary>
    Public Function GetChildSelCountForCheckedTree(ByRef ANode As TreeNode) As Int16
        Dim ArrNode As TreeNode
        Dim i As Int16

        ArrNode = ANode.FirstNode()
        Do

            If ArrNode.Checked() Then
                i = i + 1
            End If

            ArrNode = ArrNode.NextNode
        Loop Until ArrNode Is Nothing

        GetChildSelCountForCheckedTree = i

    End Function

End Module
End Namespace
