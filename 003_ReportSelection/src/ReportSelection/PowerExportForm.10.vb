' Builds and reads the report-selection parts of the export form. It fills the report tree under a
' domain root and a server root, checks the reports listed in the scheduled-reports table, and
' tests trees for checked nodes. It also fills a one-column grid with the hosts scheduled for a
' report tab. Schedule data comes from an MDB opened through ADODB or from SQL through the Ex
' helpers, and each loader branches on BackEndDatabase at open, read and close so it releases
' objects with the helper that matches. Grid loaders wrap their work in a wait cursor and
' LockWindowUpdate on the grid handle, releasing with LockWindowUpdate(0).
' LoadSelectedHostsForReport picks the domain, computer or applied-profile loader from the
' report's host input option.
Option Explicit On
Imports Microsoft.Win32
Imports System.IO.Path
Imports System.ComponentModel
Imports SELLETOCommon.mGlob
Namespace ReportSelection
Partial Friend Class PowerExportForm
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These suffixes are added to domain names in the grid when scan options are shown: scan
    ''' option 0 maps to the full label and any other value maps to the restricted label.
    ''' </summary>
    Const FullScanLabel As String = "[Full Scan]"
	Const RestrictedScanLabel As String = "[Restricted Scan]"

    ''' <summary>
    ''' Rebuilds the report tree with two roots keyed "Domains" and "Servers Reports"; the only
    ''' difference between the two LoadCategoriesEx calls is the True/False flag. Clearing first
    ''' keeps repeated calls from stacking duplicate roots, and the first root ends up selected and
    ''' scrolled into view.
    ''' </summary>
    Private Sub LoadReportCategories()
        tvwReports.Nodes.Clear()
        Dim rootNode As TreeNode = tvwReports.Nodes.Add("Domains", "Domain Reports")
        DomainTreeBuilder.LoadCategoriesEx(tvwReports, rootNode, True)
        rootNode = tvwReports.Nodes.Add("Servers Reports", "Server Reports")
        DomainTreeBuilder.LoadCategoriesEx(tvwReports, rootNode, False)
        tvwReports.ExpandAll()
        tvwReports.Nodes(0).EnsureVisible()
        tvwReports.SelectedNode = tvwReports.Nodes(0)
    End Sub
    ''' <summary>
    ''' Checks every tree node whose key matches a "Report Name" row in tblScheduledReports and runs
    ''' the node-click handler for it, so previously scheduled reports appear selected. Any failure
    ''' along the way is skipped rather than reported.
    ''' </summary>
    Private Sub LoadScheduledReports(Optional ByRef checkState As String = "unchecked")
        ' With Resume Next, a report name that has no node makes Nodes.Find return an empty array,
        ' and indexing (0) fails without stopping the loop.
        On Error Resume Next

        Dim Rs As Object = Nothing
        Dim Cn As Object = Nothing
        Dim OpenDBConnection As Boolean = False
        Dim OpenRS As Boolean = False
        Dim oNode As TreeNode
        Dim sTableResName As String = String.Empty

        ' The MDB path opens by DbName; the SQL path uses SingleSQLDbName and also fetches a table
        ' prefix that becomes part of the bracketed table name below.
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Cn = CreateObject("ADODB.Connection")
            OpenDBConnection = SELLETOCommon.mGlob.OpenConnection(Cn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            OpenDBConnection = mGlob.OpenDBConnectionEx(Cn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            sTableResName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If OpenDBConnection = True Then
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                Rs = CreateObject("ADODB.Recordset")
                OpenRS = SELLETOCommon.mGlob.OpenRecordSet(Rs, "Select * from tblScheduledReports", Cn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockReadOnly, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
            ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                ' For SQL, the table name is built as GetSQLTablesName followed by the resource
                ' prefix followed by tblScheduledReports, all inside one pair of brackets.
                OpenRS = SELLETOCommon.mGlob.OpenRecordsetEx(Cn, Rs, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & sTableResName & "tblScheduledReports]")
            End If

            If OpenRS Then
                Do While Not Rs.EOF
                    ' Resetting oNode before each lookup matters: if Find fails, the assignment is
                    ' skipped under Resume Next, and the Nothing test then ignores the row instead
                    ' of reusing the previous node.
                    oNode = Nothing
                    ' Find searches all levels and matches node keys (Name), not display text, so
                    ' the keys must equal the stored report names.
                    oNode = tvwReports.Nodes.Find(Rs("Report Name").Value, True)(0)
                    If Not oNode Is Nothing Then
                        oNode.Checked = True
                        ' Calls the click handler directly with MouseButtons.None and zero
                        ' coordinates, so a restored node goes through the same processing as one
                        ' the user clicked.
                        OnReportTreeNodeMouseClick(Me.tvwReports, New System.Windows.Forms.TreeNodeMouseClickEventArgs(oNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))
                    End If
                    Rs.MoveNext()
                Loop

                ' Close objects with the helper that belongs to the backend that opened them; the
                ' MDB and SQL helpers are not interchangeable here.
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    SELLETOCommon.mGlob.CloseRecordset(Rs, True)
                Else
                    mGlob.CloseRecordsetEx(Rs)
                End If
            End If

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                SELLETOCommon.mGlob.CloseConnection(Cn)
            Else
                mGlob.CloseDBConnectionEx(Cn)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True as soon as any node that IsRootNode_Builtin does not flag is checked, searching
    ''' depth-first. Each top-level node is tested here and then again with its whole subtree by
    ''' MarkIfBuiltinChecked, and the search stops at the first hit.
    ''' </summary>
    Private Function HasCheckedNodeInTree(ByRef tree As TreeView) As Boolean
        Dim bReturnVal As Boolean = False

        For Each node As TreeNode In tree.Nodes
            If Not IsRootNode_Builtin(node.Text) Then
                If node.Checked Then
                    bReturnVal = True
                    Exit For
                End If
            End If
            MarkIfBuiltinChecked(node, bReturnVal)
            If bReturnVal Then
                Exit For
            End If
        Next

        HasCheckedNodeInTree = bReturnVal
        Exit Function
    End Function
    ''' <summary>
    ''' Same search as HasCheckedNodeInTree, but IsRootNode decides which nodes are excluded. A
    ''' checked root does not count, while checked nodes beneath it do.
    ''' </summary>
    Private Function HasCheckedNonRootNode(ByRef tree As TreeView) As Boolean
        Dim bReturnVal As Boolean = False

        For Each node As TreeNode In tree.Nodes
            If Not IsRootNode(node.Text) Then
                If node.Checked Then
                    bReturnVal = True
                    Exit For
                End If
            End If
            MarkIfNonRootChecked(node, bReturnVal)
            If bReturnVal Then
                Exit For
            End If
        Next

        HasCheckedNonRootNode = bReturnVal
        Exit Function
    End Function
    ''' <summary>
    ''' Recursive depth-first helper that only ever sets found to True, never back to False, so
    ''' callers must pass False. A root node's own check box is ignored but its children are still
    ''' visited, and recursion unwinds at the first checked node.
    ''' </summary>
    Private Sub MarkIfNonRootChecked(ByVal node As TreeNode, ByRef found As Boolean)
        If Not IsRootNode(node.Text) Then
            If node.Checked = True Then
                found = True
                Exit Sub
            End If
        End If

        Dim childNode As TreeNode

        For Each childNode In node.Nodes
            MarkIfNonRootChecked(childNode, found)
            If found Then
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirror of MarkIfNonRootChecked using IsRootNode_Builtin as the exclusion test; it has the
    ''' same early exit and the same rule that found is never reset.
    ''' </summary>
    Private Sub MarkIfBuiltinChecked(ByVal node As TreeNode, ByRef found As Boolean)
        If Not IsRootNode_Builtin(node.Text) Then
            If node.Checked Then
                found = True
                Exit Sub
            End If
        End If

        Dim childNode As TreeNode

        For Each childNode In node.Nodes
            MarkIfBuiltinChecked(childNode, found)
            If found Then
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Searches at most two levels below each node it visits. The start node's children need depth
    ''' of at least 1, and grandchildren plus the start node's following siblings need depth of at
    ''' least 2, so depths 2 and 3 behave the same. For example, with depth 1 and an unchecked start
    ''' node whose children are A (unchecked) and B (checked), the result is True. With depth 0, the
    ''' result is True only if the start node itself is checked.
    ''' </summary>
    Private Function IsNodeOrChildChecked(ByVal startNode As TreeNode, Optional ByVal depth As Short = 3) As Boolean
        '=3, to check all levels

        Dim currentNode As TreeNode = startNode
        Dim childNode As TreeNode
        Dim found As Boolean
        Dim grandChildNode As TreeNode

        If currentNode.Checked Then
            IsNodeOrChildChecked = True
        Else
            found = False
            While Not (currentNode Is Nothing) And Not (found)
                ' A sibling that has children is judged only by its children and grandchildren;
                ' its own Checked value is read only when it has no children or depth is below 1.
                If (currentNode.GetNodeCount(False) > 0) And (depth >= 1) Then
                    childNode = currentNode.FirstNode

                    While Not (childNode Is Nothing) And Not (found)
                        found = childNode.Checked
                        If (Not found) And (childNode.GetNodeCount(False) > 0) And (depth >= 2) Then
                            grandChildNode = childNode.FirstNode

                            While Not (grandChildNode Is Nothing) And Not (found)
                                found = grandChildNode.Checked
                                grandChildNode = grandChildNode.NextNode
                            End While
                        Else
                            found = childNode.Checked
                        End If
                        childNode = childNode.NextNode
                    End While
                Else
                    found = currentNode.Checked
                End If

                ' Below depth 2 only the start node is examined; otherwise the loop walks the
                ' following siblings until NextNode returns Nothing or a checked node is found.
                If depth < 2 Then
                    Exit While
                Else
                    currentNode = currentNode.NextNode
                End If
            End While
            IsNodeOrChildChecked = found
        End If
    End Function
    ''' <summary>
    ''' Resets the grid to exactly one column; setting ColumnCount to 0 first discards whatever
    ''' columns were there before. A non-empty headerText takes precedence over the domain or server
    ''' default.
    ''' </summary>
    Private Sub ConfigureGridColumns(ByRef grid As Object, ByRef isDomainGrid As Boolean, Optional ByRef headerText As String = "")
        With grid
            .ColumnCount = 0
            .ColumnCount = 1
            If mGlob.ISEmpty(headerText) Then
                If isDomainGrid Then
                    .Columns(0).HeaderText = "DomainName"
                Else
                    .Columns(0).HeaderText = "Server Name"
                End If
            Else
                .Columns(0).HeaderText = headerText
            End If
        End With
    End Sub
    ''' <summary>
    ''' Lists the "Src Name" of each tblSchedules row whose STab equals the internal name of the
    ''' given tab. When requested, each name is followed by its scan label.
    ''' </summary>
    Private Sub LoadDomainScheduleRows(ByRef grid As DataGridView, ByRef sSTab As String, ByRef showScanOption As Boolean)
        Dim bEmptyRs As Boolean
        Dim scanOption As Short
        Dim Cn As Object = Nothing
        Dim Rs As Object = Nothing
        Dim oRetVal As Boolean = False
        Dim openrs As Boolean = False
        Dim Query As String
        Dim displaytabname As String
        Dim srcName As String
        Dim ProductVerName As String

        Cursor.Current = Cursors.WaitCursor

        ' Locks repainting of the grid while rows are added one at a time; the lock is released
        ' near the end with LockWindowUpdate(0).
        DomainTreeBuilder.LockWindowUpdate(grid.Handle.ToInt32)

        ConfigureGridColumns(grid, True)

        displaytabname = DomainTreeBuilder.GetInternalTabNameFromDisplayTabName(sSTab)

        If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Cn = CreateObject("ADODB.Connection")
            Query = "Select * from tblSchedules where [STab] = " & mGlob.Quotes(displaytabname)
            oRetVal = SELLETOCommon.mGlob.OpenConnection(Cn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
            If oRetVal = True Then
                Rs = CreateObject("ADODB.Recordset")
                openrs = SELLETOCommon.mGlob.OpenRecordSet(Rs, Query, Cn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockReadOnly, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
            End If
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            ProductVerName = String.Empty

            ProductVerName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")

            oRetVal = mGlob.OpenDBConnectionEx(Cn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            Query = "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & ProductVerName & "tblSchedules] where [STab] = " & mGlob.Quotes(displaytabname)
            If oRetVal = True Then
                openrs = SELLETOCommon.mGlob.OpenRecordsetEx(Cn, Rs, Query)
            End If
        End If

        If oRetVal = True Then
            If openrs Then
                ' EOF is captured before the loop, so the placeholder row is added only when the
                ' query ran and returned no rows. If the connection or recordset fails to open,
                ' bEmptyRs stays False and the grid stays empty.
                bEmptyRs = Rs.EOF
                Do While Not Rs.EOF
                    If showScanOption Then
                        srcName = Rs("Src Name").Value
                        ' Scan option is looked up per row. For example, a source named DOM1 with
                        ' option 0 is shown as "DOM1 [Full Scan]", while rows whose STab is
                        ' "Domains-Trust" keep the bare name.
                        scanOption = DomainTreeBuilder.GetDomainScanOption(srcName, displaytabname, "", True)
                        If Rs("STab").Value <> "Domains-Trust" Then
                            srcName = srcName & " " & IIf(scanOption = 0, FullScanLabel, RestrictedScanLabel)
                        End If
                        ' Rows are appended by growing RowCount by one and writing into the new
                        ' last row.
                        grid.RowCount = grid.RowCount + 1
                        grid.Rows(grid.RowCount - 1).Cells(0).Value = srcName
                    Else
                        grid.RowCount = grid.RowCount + 1
                        grid.Rows(grid.RowCount - 1).Cells(0).Value = Rs("Src Name").Value
                    End If
                    Rs.MoveNext()
                Loop

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    SELLETOCommon.mGlob.CloseRecordset(Rs, True)
                Else
                    mGlob.CloseRecordsetEx(Rs)
                End If
            End If

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                SELLETOCommon.mGlob.CloseConnection(Cn)
            Else
                mGlob.CloseDBConnectionEx(Cn)
            End If
        End If

        If bEmptyRs Then
            grid.RowCount = grid.RowCount + 1
            grid.Rows(grid.RowCount - 1).Cells(0).Value = "No Domain Selected"
        End If

        DomainTreeBuilder.LockWindowUpdate(0)

        Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Fills the grid for a report tab according to GetReportHostInputOption, which also returns
    ''' the profile text and profile type through its ByRef arguments. Option 0 loads schedule rows
    ''' for a domain or computer host type, option 1 shows the applied scan profile, and any other
    ''' value leaves the grid unchanged.
    ''' </summary>
    Private Sub LoadSelectedHostsForReport(ByRef grid As Object, ByRef sSTab As String, ByRef showScanOption As Boolean, ByRef HostTypeEx As AppConstants.ReportHostType)
        On Error GoTo ErrorHandler

        Dim displaytabname As String = ""
        Dim ReportOptionType As Short
        Dim sReturnType As String = ""
        Dim scanProfileType As AppConstants.ScanProfileType2

        Cursor.Current = Cursors.WaitCursor

        DomainTreeBuilder.LockWindowUpdate(grid.Handle.ToInt32)
        displaytabname = DomainTreeBuilder.GetInternalTabNameFromDisplayTabName(sSTab)
        ReportOptionType = DomainTreeBuilder.GetReportHostInputOption(displaytabname, String.Empty, True, sReturnType, scanProfileType)

        If ReportOptionType = 0 Then
            If HostTypeEx = AppConstants.ReportHostType.ReportHostTypeDomain Then
                LoadDomainScheduleRows(grid, displaytabname, showScanOption)
            ElseIf HostTypeEx = AppConstants.ReportHostType.ReportHostTypeComputer Then
                LoadComputerScheduleRows(grid, displaytabname, showScanOption)
            End If
        ElseIf ReportOptionType = 1 Then
            AddAppliedProfileRow(grid, displaytabname, showScanOption, sReturnType, scanProfileType)
        End If

ExitHandler:
        DomainTreeBuilder.LockWindowUpdate(0)

        Cursor.Current = Cursors.Default
        Exit Sub

' Errors raised here, or passed up from the loaders, are logged and then routed through
' ExitHandler so the repaint lock and wait cursor are still released.
ErrorHandler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-frmPowerExport", "PrepareLoadSelectedHostsForReport")
        Resume ExitHandler
    End Sub
    ''' <summary>
    ''' Replaces the grid contents with a single row holding the applied scan profile text under the
    ''' header "Applied Scan Profile".
    ''' </summary>
    Private Sub AddAppliedProfileRow(ByRef grid As Object, ByRef sSTab As String, ByRef showScanOption As Boolean, ByRef ReportHostAML As String, ByRef ReportHostFilterType As AppConstants.ScanProfileType2)
        Dim Cn As Object = Nothing
        Dim Rs As Object = Nothing

        Cursor.Current = Cursors.WaitCursor
        DomainTreeBuilder.LockWindowUpdate(grid.Handle.ToInt32)

        ConfigureGridColumns(grid, False, "Applied Scan Profile")

        grid.RowCount = grid.RowCount + 1
        grid.Rows(grid.RowCount - 1).Cells(0).Value = ReportHostAML

        DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Same tblSchedules query as the domain loader, but sSTab is used as given without tab-name
    ''' conversion, and scan labels are never added.
    ''' </summary>
    Private Sub LoadComputerScheduleRows(ByRef grid As Object, ByRef sSTab As String, ByRef showScanOption As Boolean)

        Dim oRetVal As Boolean = False
        Dim openrs As Boolean = False
        Dim Cn As Object = Nothing
        Dim Rs As Object = Nothing
        Dim bEmptyRs As Boolean
        Dim sTmpStr As String
        Dim displaytabname As String
        Dim Query As String

        displaytabname = sSTab

        Cursor.Current = Cursors.WaitCursor
        DomainTreeBuilder.LockWindowUpdate(grid.Handle.ToInt32)

        ConfigureGridColumns(grid, False)

        If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Cn = CreateObject("ADODB.Connection")

            Query = "Select * from tblSchedules where [STab] = " & mGlob.Quotes(displaytabname)
            oRetVal = SELLETOCommon.mGlob.OpenConnection(Cn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))

            If oRetVal Then
                Rs = CreateObject("ADODB.Recordset")
                openrs = SELLETOCommon.mGlob.OpenRecordSet(Rs, Query, Cn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockReadOnly, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
            End If
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            Dim ProductVerName As String
            ProductVerName = ""

            oRetVal = mGlob.OpenDBConnectionEx(Cn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))

            ProductVerName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")

            Query = "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & ProductVerName & "tblSchedules] where [STab] = " & mGlob.Quotes(displaytabname)
            If oRetVal Then
                openrs = SELLETOCommon.mGlob.OpenRecordsetEx(Cn, Rs, Query)
            End If
        End If

        If oRetVal = True Then
            If openrs Then
                bEmptyRs = Rs.EOF
                Do While Not Rs.EOF

                    sTmpStr = Rs("Src Name").Value

                    ' Drops the first character of each stored name, so "ABC" is shown as "BC"; a
                    ' one-character or empty name shows as an empty cell.
                    sTmpStr = Mid(sTmpStr, 2)

                    grid.RowCount = grid.RowCount + 1
                    grid.Rows(grid.RowCount - 1).Cells(0).Value = sTmpStr

                    Rs.MoveNext()
                Loop

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    SELLETOCommon.mGlob.CloseRecordset(Rs, True)
                Else
                    mGlob.CloseRecordsetEx(Rs)
                End If
            End If

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                SELLETOCommon.mGlob.CloseConnection(Cn)
            Else
                mGlob.CloseDBConnectionEx(Cn)
            End If
        End If

        ' The placeholder is added only when the recordset opened with no rows, as in the domain
        ' loader.
        If bEmptyRs Then
            grid.RowCount = grid.RowCount + 1
            grid.Rows(grid.RowCount - 1).Cells(0).Value = "No Server Selected"
        End If

        DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Acts only when OptThe becomes selected: it refreshes the schedule label, disables the
    ''' month-day control, and enables the day and week-ordinal combos with a normal window
    ''' background. Nothing happens when it is cleared.
    ''' </summary>
    Private Sub OnScheduleCheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OptThe.CheckedChanged
        If eventSender.Checked Then
            UpdateScheduleLabel()
            UDMonthDay.Enabled = False
            cboday.Enabled = True
            cboday.BackColor = System.Drawing.SystemColors.Window
            WeekOrdinalCombo.Enabled = True
            WeekOrdinalCombo.BackColor = System.Drawing.SystemColors.Window
        End If
    End Sub

    ''' <summary>
    ''' A double-click on a leaf criteria node opens its settings by calling the settings button's
    ''' handler directly; double-clicking a parent node only resets the description text.
    ''' </summary>
    Private Sub OnCriteriaSelectionChanged(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles tvwCriteriaSettings.DoubleClick
        If Not (tvwCriteriaSettings.SelectedNode Is Nothing) Then
            txtCriteriaDesc.Text = "Not Applicable"
            If tvwCriteriaSettings.SelectedNode.GetNodeCount(False) = 0 Then
                OnCriteriaSettingsClick(cmdCriteriaSettings, New System.EventArgs())
            End If
        End If
    End Sub
    Private Sub OnTreeMouseDown3(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles tvwCriteriaSettings.MouseDown
        ' MouseButtons values are bit flags, so integer division by &H100000 gives 1 for Left, 2
        ' for Right and 4 for Middle. Likewise, ModifierKeys divided by &H10000 gives 1 for Shift,
        ' 2 for Control and 4 for Alt. _isEditing becomes True only for a right-button press.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = Control.ModifierKeys \ &H10000
        Dim x As Single = eventArgs.X
        Dim y As Single = eventArgs.Y

        ''RIGHT CLICK =2
        Me._isEditing = Button = 2
    End Sub
    ''' <summary>
    ''' Makes the clicked node the selected node so the leaf test uses it, and enables the settings
    ''' button only for nodes without children. Wrapping oSelNode.Name in parentheses passes a copy,
    ''' so if LoadReportCriteria takes that argument ByRef it still cannot change the node's Name.
    ''' </summary>
    Private Sub OnCriteriaNodeClicked(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwCriteriaSettings.NodeMouseClick
        Dim oSelNode As System.Windows.Forms.TreeNode = eventArgs.Node

        tvwCriteriaSettings.SelectedNode = oSelNode
        If tvwCriteriaSettings.SelectedNode.GetNodeCount(False) = 0 Then
            cmdCriteriaSettings.Enabled = True
        Else
            cmdCriteriaSettings.Enabled = False
        End If

        LoadReportCriteria((oSelNode.Name), _reportCache)
    End Sub
End Class
End Namespace
