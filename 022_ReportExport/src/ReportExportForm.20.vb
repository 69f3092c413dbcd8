' Lets the report-export form hide itself and reappear from menu items or a tray-icon
' double-click. It fills a grid with a short preview of a query's rows, and picks a sort clause
' for the report tab that is open. It also gives the current Windows user an inheritable
' full-control rule on a folder. Errors in the window handlers and the grid loader are written to
' the log rather than raised.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports WelraTor

Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the folder's current access control and adds one rule, so existing rules stay. The
    ''' rule gives the current user full control, inherited by subfolders and files; InheritOnly
    ''' means the rule does not apply to the folder itself.
    ''' </summary>
    Public Sub AddDirectorySecurity(ByRef folderPath As String)
        Dim DInformation As New System.IO.DirectoryInfo(folderPath)
        Dim ds As System.Security.AccessControl.DirectorySecurity = DInformation.GetAccessControl()
        Dim RuleProt As New Security.AccessControl.FileSystemAccessRule(System.Security.Principal.WindowsIdentity.GetCurrent().User, Security.AccessControl.FileSystemRights.FullControl, Security.AccessControl.InheritanceFlags.ContainerInherit Or Security.AccessControl.InheritanceFlags.ObjectInherit, Security.AccessControl.PropagationFlags.InheritOnly, System.Security.AccessControl.AccessControlType.Allow)
        ds.AddAccessRule(RuleProt)
        ' Changes made to ds stay in memory until they are written back here.
        DInformation.SetAccessControl(ds)
    End Sub

    ''' <summary>
    ''' Hides the window only when it is in the Normal state; a minimized or maximized window is
    ''' left as it is.
    ''' </summary>
    Private Sub HideWindow(ByVal o As Object, ByVal E As EventArgs) Handles HideMenuItem.Click
        Try
            If Me.WindowState = FormWindowState.Normal Then
                If Me.Visible = True Then
                    Me.Visible = False
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so a click never raises an exception out of the
            ' handler.
            WriteToLog(Err.Number, Err.Description, "Schedule", "HideMenuItem_Click")
        End Try
    End Sub


    Private Sub ShowWindow(ByVal o As Object, ByVal e As EventArgs) Handles ShowMenuItem.Click
        Try
            If Not Me.Visible Then
                Me.Visible = True
            End If
            Me.StartPosition = FormStartPosition.CenterScreen
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Schedule", "ShowMenuItem_Click")
        End Try
    End Sub

    ''' <summary>
    ''' A double-click on the notification icon makes the window visible, but only when it is in the
    ''' Normal state.
    ''' </summary>
    Private Sub RestoreWindow(ByVal o As Object, ByVal e As EventArgs) Handles NTFSSANotification.DoubleClick
        Try
            If Me.WindowState = FormWindowState.Normal Then
                If Not Me.Visible Then
                    Me.Visible = True
                End If
            End If
            Me.StartPosition = FormStartPosition.CenterScreen
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Schedule", "SELLETONotification_DoubleClick")
        End Try
    End Sub

    Public Sub FillGridViewForEvalSQlExport(ByRef Grd As DataGridView, ByVal AStr_Query As String)
        '---------------------------------------------------------------------------
        '-- To Populate a specific Report into gridview using Query
        '---------------------------------------------------------------------------
        On Error GoTo Cleanup
        Dim Lint_counter As Short
        Dim AObj_Conn As Object = Nothing
        Dim ARst_Data As Object = Nothing

        ' The recordset is opened with a client-side cursor, and only if the connection opens.
        If OpenDBConnectionEx(AObj_Conn, ADConnectionManager.GetSQLDBName()) Then
            OpenRecordsetEx_WithLocation(AObj_Conn, ARst_Data, AStr_Query, CursorLocation.adUseClient)
        End If
        ARst_Data.Requery()
        With Grd
            ' Rows are added only while the grid holds fewer than 10. If it already has 8 rows,
            ' just 2 more are added.
            If Grd.Rows.Count < 10 Then
                If ResultGrid.ColumnCount = 0 Then
                    ResultGrid.ColumnCount = ARst_Data.Fields.Count
                    For Lint_counter = 0 To ARst_Data.Fields.Count - 1
                        .Columns(Lint_counter).HeaderText = ARst_Data(Lint_counter).Name
                    Next

                End If
                While Not ARst_Data.EOF
                    .RowCount += 1
                    For Lint_counter = 0 To .ColumnCount - 1
                        ' Null fields are stored as empty strings through Nvl; "Yes" and "No" are
                        ' stored unchanged.
                        If Nvl(ARst_Data(Lint_counter).value, "") = "Yes" Or _
                                          Nvl(ARst_Data(Lint_counter).value, "") = "No" Then
                            .Rows(.RowCount - 1).Cells(Lint_counter).Value = ARst_Data(Lint_counter).value
                        Else
                            .Rows(.RowCount - 1).Cells(Lint_counter).Value = Nvl(ARst_Data(Lint_counter).value, "")
                        End If
                    Next
                    ' The limit is checked after a row is filled, so the grid stops at exactly 10
                    ' rows.
                    If Grd.Rows.Count >= 10 Then Exit While
                    ARst_Data.MoveNext()
                End While
            End If

        End With
' Any error jumps here and is logged once. Cleanup then runs on both success and failure.
Cleanup:
        If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, "Schedule", "FillGridViewForEvalSQlExport")
        ' Resume Next lets the Close calls go ahead even if the connection or recordset never
        ' opened.
        On Error Resume Next
        With Grd
            ARst_Data.Close()
            AObj_Conn.Close()
            ARst_Data = Nothing
            AObj_Conn = Nothing
        End With
    End Sub

    Private Function GetOrderByClause() As String

        GetOrderByClause = ""
        With _dataHandler
            ' The "Reports-" prefix is removed with a case-sensitive match, so "Reports-Report223"
            ' selects the file-path ordering. Any other tab returns "", so no ORDER BY is added.
            ' Each clause starts with a space so it can be appended directly to a query.
            Select Case Replace(.GStr_Tab, "Reports-", "", 1, -1, CompareMethod.Binary)
                Case "Report222"
                    GetOrderByClause = " ORDER BY [Full Path], [Folder Path], [Sub-Folders], [Owner], [User Name], [Account Type], [Access Type], [Inherited], [Security], [Apply To]"
                Case "Report223"
                    GetOrderByClause = " ORDER BY [Full Path], [Folder/File Path], [Folder/File Name], [Folder/File Type], [Owner], [User Name], [Account Type], [Access Type], [Inherited], [Security], [Apply To]"
                Case "Report224"
                    GetOrderByClause = " ORDER BY  [Full Path], [Folder Path], [Sub-Folders], [Owner], [User/Group Name], [Account Type], [Type (Inherited & Explicit)], [Effective Permissions]"
                Case "Report225"
                    GetOrderByClause = " ORDER BY [Full Path], [Folder/File Path], [Folder/File Name], [Folder/File Type], [Owner], [User/Group Name], [Account Type], [Type (Inherited & Explicit)], [Effective Permissions] "
            End Select
        End With

    End Function

    ''' <summary>
    ''' Unknown is 0, which is also the value a variable of this enum holds before it is assigned.
    ''' </summary>
    Private Enum ReportCategory
        BuiltinReportCategory_Unknown = 0
        BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS = 1
        BuiltinReportCategory_PERMISSIONS_REPORTS = 2
    End Enum

End Class
