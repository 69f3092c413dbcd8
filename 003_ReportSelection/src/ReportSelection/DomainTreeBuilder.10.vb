' Holds shared helpers for report selection: deleting rows from a database table, right-padding
' values to a fixed width, filling filter trees with report categories, subcategories and fields,
' and refreshing the current report or enterprise tree on F5. The tree loaders take category names
' from the global GObj_DataHandler and build a category object for each through
' CreateObjectForWelraTor. Each object is given a WelraTor.DataHandler whose path and resource
' (and, for fields, tab) are set, and its Categories or Fields are read to make child nodes. Node
' keys are the category name, a hyphen and the subcategory or field, so lookups by key depend on
' that format.
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Deletes the rows of Astr_TableName in the database named by Astr_DbName and returns True.
    ''' When astrCondition is non-empty it is appended verbatim after Where, so it must be a
    ''' complete predicate. Any failure is logged, the connection is closed and False is returned
    ''' instead of raising.
    ''' </summary>
    Public Function Zap(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean
        ' Zap a Database Table
        On Error GoTo Err_Zap
        Dim ado_Con As Object

        ado_Con = CreateObject("ADODB.Connection")
        OpenConnection(ado_Con, Astr_DbName)
        ' adExecuteNoRecords tells ADO that the delete returns no recordset.
        ado_Con.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)
        CloseConnection(ado_Con)
        Zap = True
        Exit Function
Err_Zap:
        Zap = False
        WriteToLog(Err.Number, Err.Description, "mGlobalFunctionDef", "Zap")
        CloseConnection(ado_Con)
    End Function

    ''' <summary>
    ''' Returns the text of aInfo right-padded with astrAddCharacter, or cut, to exactly
    ''' aiResultWidth characters. Example: "ab" with width 5 runs the loop for i = 2 to 5 and
    ''' appends four spaces, and Left keeps "ab   ". A 7-character value skips the loop and is cut
    ''' to its first 5.
    ''' </summary>
    Public Function Pad(ByVal aInfo As Object, ByVal aiResultWidth As Short, Optional ByVal astrAddCharacter As String = " ") As String
        'Purpose	     :Function to pad spaces if number of characters is less
        'than specified
        Dim lInfo As String
        Dim i As Short
        Dim lInfoLen As Short
        Dim lstrPadded As String

        lInfo = CStr(aInfo)
        lInfoLen = CShort(Len(lInfo))
        ' The loop appends width minus length plus one characters, one more than needed, and Left
        ' trims the surplus.
        For i = lInfoLen To aiResultWidth
            lInfo = lInfo & astrAddCharacter
        Next i
        lstrPadded = Left(lInfo, aiResultWidth)

        Pad = lstrPadded
    End Function

    '================================================================================
    'Routine for loading the main drop down in the filter tree
    Public Sub LoadCategories(ByRef ATree As TreeView, ByVal AB_ForDomain As Boolean)
        ' Adds one top-level node per category and one child per subcategory, all with the
        ' "unchecked" image. Errors are logged and Resume Next carries on with the statement after
        ' the failing one, so one bad category does not stop the rest from loading.
        On Error GoTo Err_LoadCategories
        Dim K As Short, lstr_CategoryKey As String
        Dim llng_Count As Short, x As Short, lobj_Category As Object
        Dim lobj_DataHandler As New WelraTor.DataHandler
        ' One DataHandler is shared by every category object in the loop; only its resource name
        ' changes per category.
        lobj_DataHandler.GStr_Path = CurrentPath("", True)
        Dim lvar_Category As String(), lstr_CategoryName As String
        With ATree
            ' The category list comes from the global GObj_DataHandler, with AB_ForDomain passed
            ' straight through to choose which list is returned.
            lvar_Category = GObj_DataHandler.ExportPlusCategories(AB_ForDomain)
            For K = 0 To UBound(lvar_Category)
                ' Dropping the last character turns a plural category name into its object name,
                ' for example "SystemInfos" becomes "SystemInfo". The two host categories that do
                ' not follow that rule are named explicitly, as in LoadCategoriesEx.
                Select Case True
                    Case lvar_Category(K) = "Users and Groups"
                        lobj_Category = CreateObjectForWelraTor("User")
                    Case lvar_Category(K) = "Shares and Resources"
                        lobj_Category = CreateObjectForWelraTor("Resource")
                    Case Else
                        lobj_Category = CreateObjectForWelraTor(lvar_Category(K).Substring(0, Len(lvar_Category(K)) - 1))
                End Select
                lstr_CategoryName = lvar_Category(K)
                ' Only SystemInfos gets different display text here; the node key stays the raw
                ' category name.
                If lvar_Category(K) = "SystemInfos" Then
                    lstr_CategoryName = "System Info"
                End If
                .Nodes.Add(lvar_Category(K), lstr_CategoryName)
                .Nodes(lvar_Category(K)).ImageKey = "unchecked"
                lobj_DataHandler.gstr_resource = lvar_Category(K)
                lobj_Category.GObj_DataHandler = lobj_DataHandler
                Dim lstr_Categorydef As String()
                ' A copy of the category object's Categories array is iterated.
                lstr_Categorydef = lobj_Category.Categories.clone
                llng_Count = UBound(lstr_Categorydef)
                For x = 0 To llng_Count
                    ' Key example: category "Computers" with subcategory "Installed Applications"
                    ' gives "Computers-Installed"; any other subcategory keeps its full text after
                    ' the hyphen.
                    lstr_CategoryKey = CStr(lvar_Category(K) & "-" & IIf(lstr_Categorydef(x) = "Installed Applications", "Installed", lstr_Categorydef(x)))
                    ' Find with True searches the whole tree, and (0) takes the first node whose
                    ' key matches.
                    .Nodes.Find(lvar_Category(K), True)(0).Nodes.Add(lstr_CategoryKey, lstr_Categorydef(x))
                    .Nodes.Find(lstr_CategoryKey, True)(0).ImageKey = "unchecked"
                Next x
                lobj_Category = Nothing
            Next K
        End With
        Exit Sub
Err_LoadCategories:
        WriteToLog(Err.Number, Err.Description, "mGlob", "LoadCategories")
        Resume Next
    End Sub
    '================================================================================


    'Routine for loading the main drop down in the filter tree
    Public Sub LoadCategoriesEx(ByRef ATree As TreeView, ByRef RootNode As TreeNode, ByRef blnLoadReportsForDomain As Boolean)

        ' Loads the same categories and subcategories as LoadCategories, but under RootNode
        ' instead of the tree's top level. More categories get friendly display names here, and
        ' the category nodes themselves get no image key. Error handling is the same
        ' log-and-continue pattern.
        On Error GoTo Err_LoadCategories
        Dim K As Short, lstr_CategoryKey As String
        Dim llng_Count As Short, x As Short, lobj_Category As Object
        Dim lobj_DataHandler As New WelraTor.DataHandler
        lobj_DataHandler.GStr_Path = CurrentPath("", True)
        Dim lvar_Category As String(), lstr_CategoryName As String
        With ATree
            lvar_Category = GObj_DataHandler.ExportPlusCategories(blnLoadReportsForDomain)
            For K = 0 To UBound(lvar_Category)
                Select Case True
                    Case lvar_Category(K) = "Users and Groups"
                        lobj_Category = CreateObjectForWelraTor("User")
                    Case lvar_Category(K) = "Shares and Resources"
                        lobj_Category = CreateObjectForWelraTor("Resource")
                    Case Else
                        lobj_Category = CreateObjectForWelraTor(lvar_Category(K).Substring(0, Len(lvar_Category(K)) - 1))
                End Select

                lstr_CategoryName = lvar_Category(K)
                Select Case True
                    Case lvar_Category(K) = "SystemInfos"
                        lstr_CategoryName = "System Info"
                    Case lvar_Category(K) = "NetworkConfigurations"
                        lstr_CategoryName = "Network Configuration"
                    Case lvar_Category(K) = "OSInfos"
                        lstr_CategoryName = "Operating System & Hot Fixes"
                    Case lvar_Category(K) = "PrinterInfos"
                        lstr_CategoryName = "Printer Info"
                    Case lvar_Category(K) = "HardwareInfos"
                        lstr_CategoryName = "Hardware Info"
                    Case lvar_Category(K) = "IEConfigurations"
                        lstr_CategoryName = "Internet Explorer Configuration"
                    Case lvar_Category(K) = "DisplayConfigurations"
                        lstr_CategoryName = "Display Configuration"
                    Case lvar_Category(K) = "ComputerStatusInfos"
                        lstr_CategoryName = "Current Status"
                    Case lvar_Category(K) = "EnvironmentInfos"
                        lstr_CategoryName = "Environment Info"
                    Case lvar_Category(K) = "Inventory Summary"
                        lstr_CategoryName = "Inventory Summary"
                End Select

                RootNode.Nodes.Add(lvar_Category(K), lstr_CategoryName)
                lobj_DataHandler.gstr_resource = lvar_Category(K)
                lobj_Category.GObj_DataHandler = lobj_DataHandler
                Dim lstr_Categorydef As String()
                lstr_Categorydef = lobj_Category.Categories.clone
                llng_Count = UBound(lstr_Categorydef)
                For x = 0 To llng_Count
                    lstr_CategoryKey = CStr(lvar_Category(K) & "-" & IIf(lstr_Categorydef(x) = "Installed Applications", "Installed", lstr_Categorydef(x)))
                    ' Subcategory nodes get "unchecked" as both image and selected image, so
                    ' selecting one does not change its icon.
                    RootNode.Nodes(lvar_Category(K)).Nodes.Add(lstr_CategoryKey, lstr_Categorydef(x), "unchecked", "unchecked")
                Next x
                lobj_Category = Nothing
            Next K
        End With
        Exit Sub
Err_LoadCategories:
        WriteToLog(Err.Number, Err.Description, "mGlob", "LoadCategoriesEx")
        Resume Next
    End Sub
    '================================================================================

    'Routine for loading the drop downs in the filter tree
    Public Sub LoadFields(ByRef ATree As TreeView, ByRef AStr_Category As String, ByRef AStr_Key As String)
        '================================================================================
        Dim lstr_fields As String, lvar_fields() As String, K As Short, llng_UBound As Short
        Dim lstr_Field As String, lobj_Category As Object
        Dim lobj_DataHandler As New WelraTor.DataHandler
        lobj_DataHandler.GStr_Path = CurrentPath("", True)
        ' The category object is named by the category minus its last character, so "Computers"
        ' becomes "Computer". GStr_Tab narrows the handler to the subcategory in AStr_Key before
        ' Fields is read.
        lobj_Category = CreateObjectForWelraTor(AStr_Category.Substring(0, Len(AStr_Category) - 1))
        lobj_DataHandler.gstr_resource = AStr_Category
        lobj_DataHandler.GStr_Tab = AStr_Key
        lobj_Category.GObj_DataHandler = lobj_DataHandler

        ' Drawing is frozen and the form disabled while the tree is rebuilt; re-enabling the form
        ' and LockWindowUpdate(0) follow the loop.
        LockWindowUpdate(ATree.FindForm.Handle.ToInt32)
        ATree.FindForm.Enabled = False
        Cursor.Current = Cursors.WaitCursor

        ' Existing nodes are discarded, so the tree holds only the fields of this category and
        ' tab.
        ATree.Nodes.Clear()
        ATree.ImageList = frmImageList.img16by16
        lstr_fields = lobj_Category.Fields
        lvar_fields = Split(lstr_fields, ",")
        llng_UBound = UBound(lvar_fields)
        For K = 0 To llng_UBound
            ' Fields is a comma-separated list. Example: " [Last Logon]" loses brackets and outer
            ' spaces to become the text "Last Logon", and for category "Computers" the key is
            ' "Computers-LastLogon" with inner spaces removed.
            lstr_Field = Trim(Replace(Replace(lvar_fields(K), "[", ""), "]", ""))
            ATree.Nodes.Add(CStr(AStr_Category & "-" & Replace(lstr_Field, " ", "")), lstr_Field, "unchecked")
        Next
        ATree.FindForm.Enabled = True
        Cursor.Current = Cursors.Default
        LockWindowUpdate(0)

        lobj_Category = Nothing
        lobj_DataHandler = Nothing
    End Sub
    '================================================================================

    Public Sub SetMenuFor(ByVal AStr_Type As String, Optional ByVal x As Single = 0, Optional ByVal Y As Single = 0)
        On Error Resume Next
    End Sub

    Public Sub RefreshData(ByRef KeyCode As Integer, Optional ByRef refreshWhat As AppConstants.SourceControl2 = AppConstants.SourceControl2.SourceControlNothing)
        Dim blnIsTabbed As Boolean
        Dim lstr_ActiveControl As String = "", lstr_ReportDate As String = String.Empty
        ' Only F5 triggers a refresh; every other key returns at once.
        If KeyCode <> Keys.F5 Then Exit Sub
        If CObj(CommonForm).ActiveControl IsNot Nothing Then
            lstr_ActiveControl = CObj(CommonForm).ActiveControl.Name
        End If
        If (CommonForm.Name = "frmBuiltinReport") Or (CommonForm.Name = "frmPowerSearchReports") Then
            ' For the Domains and Users and Groups report categories on an MDB backend, the
            ' backend is switched to SQL for the collect, with MDB kept in BackEndDatabaseBackUp.
            If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) And ((CObj(CommonForm).BRSelectionInfoObject.ReportCategory = "Domains") Or _
   (CObj(CommonForm).BRSelectionInfoObject.ReportCategory = "Users and Groups")) Then
                ADConnectionManager.BackEndDatabaseBackUp = ADConnectionManager.BackEndDatabase
                ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL
            End If
            With CObj(CommonForm)

                ' Those two categories use Collect except for Report18, which, like every other
                ' report, goes through CollectReport.
                If ((.BRSelectionInfoObject.ReportCategory = "Domains") Or (.BRSelectionInfoObject.ReportCategory = "Users and Groups")) And Not (.BRSelectionInfoObject.ReportKey = "Report18") Then
                    .Collect(True)
                Else
                    .CollectReport(True)
                End If
            End With
            ' When the backup holds MDB, the backend is restored from it and the backup is left at
            ' MDB.
            If ADConnectionManager.BackEndDatabaseBackUp = DomainTreeBuilder.DatabaseType.MDB Then
                ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseBackUp
                ADConnectionManager.BackEndDatabaseBackUp = DomainTreeBuilder.DatabaseType.MDB
            End If
        Else
            ' The enterprise tree is rebuilt only when the caller asks for the tree view or the
            ' tree itself has focus.
            If (refreshWhat = AppConstants.SourceControl2.SourceControlTreeView) Or (lstr_ActiveControl = "tvwEnterprise") Then
                ' Tabbed resources ignore the scan profile. For the rest, a non-empty profile name
                ' loads only that profile's domains instead of all domains.
                Select Case GObj_DataHandler.GStr_Resource
                    Case "Domains", "NetworkConfigurations", "OSInfos", "PrinterInfos", "HardwareInfos", "IEConfigurations", _
                        "DisplayConfigurations", "ComputerStatusInfos", "EnvironmentInfos", "Inventory Summary"
                        blnIsTabbed = True
                    Case Else
                        blnIsTabbed = False
                End Select
                Dim lstr_ProfileName As String = Nothing
                If Not blnIsTabbed Then
                    lstr_ProfileName = CObj(CommonForm).ScanProfileName
                End If

                If ISEmpty(lstr_ProfileName) Then
                    FillTreeWithDomains(CObj(CommonForm).tvwEnterprise, blnIsTabbed, True, "computers", True)
                Else
                    LoadDomainsForProfile(lstr_ProfileName, CObj(CommonForm).tvwEnterprise, blnIsTabbed, True, "computers")
                End If
                ' After rebuilding, the first root node is expanded, the refresh time stored on
                ' the form and the resource tab reselected.
                CObj(CommonForm).tvwEnterprise.Nodes(0).Expand()
                CObj(CommonForm).GDt_TreeLastRefresh = TreeLastRefreshed
                SetTabSel(CommonForm, GObj_DataHandler.GStr_Resource, True)
            End If
            ' Both branches call NodeClicked the same way; only for Domains and Resources does a
            ' non-empty lstr_ReportDate afterwards become the form's ReportDate.
            If GObj_DataHandler.GStr_Resource = "Domains" Or GObj_DataHandler.GStr_Resource = "Resources" Then
                NodeClicked(CommonForm, True, lstr_ReportDate, CStr(True), True)
                If Not String.IsNullOrEmpty(lstr_ReportDate) Then
                    CObj(CommonForm).ReportDate = lstr_ReportDate
                End If
            Else
                NodeClicked(CommonForm, True, lstr_ReportDate, CStr(True), True)
            End If
        End If
    End Sub


End Module
End Namespace
