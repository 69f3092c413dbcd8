' Builds WelraTor objects from a class-name string, and loads the result of an OLE DB query
' against a Jet database file into a late-bound grid. Both grid loaders follow the same path.
' OpenOLEDBConnection opens a Jet 4.0 connection for the given file, and a data adapter fills a
' DataSet table named ResultTable. The grid is then filled, and CloseOLEDBConnection closes and
' releases the connection. FillDGrid copies values cell by cell and applies header and font rules,
' while FillDGridEx binds the table as the grid's data source. Redraw of the grid window is held
' with LockWindowUpdate while it is filled.
Option Strict Off
Option Explicit On
Imports OleDb
Imports ARKWECommon
Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Maps an exact class-name string to a new WelraTor instance, and any name without a matching
    ''' case returns Nothing. "Event" yields Event_Renamed and "Inventory Summar" yields
    ''' InventoryReport.
    ''' </summary>
    Public Function CreateObjectForWelraTor(ByVal strClassName As String) As Object
        Try
            Select Case strClassName
                Case "DataHandler"
                    CreateObjectForWelraTor = New WelraTor.DataHandler
                Case "Domain"
                    CreateObjectForWelraTor = New WelraTor.Domain
                Case "Enumerator"
                    CreateObjectForWelraTor = New WelraTor.Enumerator
                Case "Reports"
                    CreateObjectForWelraTor = New WelraTor.Reports
                Case "Resource"
                    CreateObjectForWelraTor = New WelraTor.Resource
                Case "ComputerStatusInfo"
                    CreateObjectForWelraTor = New WelraTor.ComputerStatusInfo()
                Case "DisplayConfiguration"
                    CreateObjectForWelraTor = New WelraTor.DisplayConfiguration()
                Case "User"
                    CreateObjectForWelraTor = New WelraTor.User
                Case "Event"
                    CreateObjectForWelraTor = New WelraTor.Event_Renamed
                Case "HardwareInfo"
                    CreateObjectForWelraTor = New WelraTor.HardwareInfo
                Case "IEConfiguration"
                    CreateObjectForWelraTor = New WelraTor.IEConfiguration
                Case "NetworkConfiguration"
                    CreateObjectForWelraTor = New WelraTor.NetworkConfiguration
                Case "OSInfo"
                    CreateObjectForWelraTor = New WelraTor.OSInfo
                Case "EnvironmentInfo"
                    CreateObjectForWelraTor = New WelraTor.EnvironmentInfo
                Case "PrinterInfo"
                    CreateObjectForWelraTor = New WelraTor.PrinterInfo
                Case "Service"
                    CreateObjectForWelraTor = New WelraTor.Service
                Case "Policie"
                    CreateObjectForWelraTor = New WelraTor.Policie
                Case "Inventory Summar"
                    CreateObjectForWelraTor = New WelraTor.InventoryReport
                Case Else
                    CreateObjectForWelraTor = Nothing
            End Select
        Catch
            ' A constructor failure is logged under the label "CreateObjectForManager", and the
            ' caller gets Nothing, the same result as an unknown name.
            WriteToLog(Err.Number, Err.Description, "Main", "CreateObjectForManager ")
            CreateObjectForWelraTor = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills Grd row by row from AStr_Query. When blnClearGrid is False, the existing columns stay
    ''' and new rows are appended after any rows already present.
    ''' </summary>
    Public Sub FillDGrid(ByRef Grd As Object, ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, Optional ByRef AStr_GrdHeader As String = "", Optional ByRef blnMergeCol2 As Boolean = False, Optional ByRef blnClearGrid As Boolean = True)
        On Error GoTo ErrorHandler
        Dim dbConnection As OleDb.OleDbConnection = Nothing
        Dim objOLEDBAdapter As OleDbDataAdapter = Nothing
        Dim AStr_TbName As String = String.Empty
        Dim oDS As DataSet = Nothing
        Dim oResultRows As DataRow
        Dim aIndex As Integer
        Dim aJndex As Short
        Dim bKey As Boolean
        Dim AObj_Var As Object = Nothing
        Dim AObj_Row As New Object
        Dim AVMerge As Object
        Dim ABln_NodeValid As Boolean
        Dim bUserNameColFound As Boolean
        Dim bSecurityColFound As Boolean
        Dim AStrarr_ColNames() As String = Nothing
        Dim Prog As ARKWE.FennodexProgressControl = Nothing

        Grd.Parent.Refresh()

        ' If the connection cannot be opened, nothing is filled, but header visibility and the
        ' cleanup steps below still run.
        If OpenOLEDBConnection(dbConnection, AStr_DbFullPath) Then
            objOLEDBAdapter = New OleDbDataAdapter(AStr_Query, dbConnection)
            oDS = New DataSet()
            ' Suppresses redraw of the grid window until LockWindowUpdate(0) releases it after the
            ' row loop or in the error handler.
            LockWindowUpdate(Grd.Handle.ToInt32)

            objOLEDBAdapter.Fill(oDS, "ResultTable")
            ' The progress control is created only when at least one row came back. With zero rows
            ' the row loop does not run, so Prog.Increment is never reached.
            If oDS.Tables("ResultTable").Rows.Count > 0 Then
                Prog = New ARKWE.FennodexProgressControl
                Prog.Initialize()
                Prog.Maximum = oDS.Tables("ResultTable").Rows.Count
            End If
            AVMerge = Grd
            bUserNameColFound = False
            bSecurityColFound = False
            If blnClearGrid = True Then
                Grd.ColumnCount = 0
            End If
            If blnClearGrid = True Then
                ' Without a header string, the grid gets one column per query column, and each
                ' column takes the caption of its query column.
                If ISEmpty(AStr_GrdHeader) = True Then
                    Grd.ColumnCount = oDS.Tables("ResultTable").Columns.Count
                Else
                    Grd.ColumnCount = Occurs(AStr_GrdHeader, vbTab) + 1
                End If
                If ISEmpty(AStr_GrdHeader) = True Then
                    For aIndex = 0 To Grd.ColumnCount - 1
                        Grd.Columns(aIndex).HeaderText = oDS.Tables("ResultTable").Columns(aIndex).Caption
                        ' On the Resources-Folders and Resources-Files tabs, this records whether
                        ' the query returned columns captioned "User Name" or "Security"; the row
                        ' loop uses that to decide bolding.
                        If GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files" Then
                            If bUserNameColFound = False Then
                                bUserNameColFound = oDS.Tables("ResultTable").Columns(aIndex).Caption = "User Name"
                            End If
                            If bSecurityColFound = False Then
                                bSecurityColFound = oDS.Tables("ResultTable").Columns(aIndex).Caption = "Security"
                            End If
                        End If
                    Next
                Else
                    ' The header string is tab-separated and its first piece is skipped. For "X",
                    ' Tab, "Name", Tab, "Size", Split gives 3 pieces, ColumnCount becomes 2 and
                    ' the headers are Name and Size. This count replaces the Occurs-based count
                    ' set above.
                    AStrarr_ColNames = AStr_GrdHeader.Split(vbTab)
                    Grd.ColumnCount = AStrarr_ColNames.GetLength(0) - 1
                    For aJndex = 1 To AStrarr_ColNames.GetLength(0) - 1
                        Grd.Columns(aJndex - 1).HeaderText = AStrarr_ColNames(aJndex)
                    Next
                End If
            End If
            Grd.AllowUserToAddRows = False
            ' Each result row adds one grid row at the end, so earlier rows stay when the grid was
            ' not cleared.
            For Each oResultRows In oDS.Tables("ResultTable").Rows
                Grd.RowCount = Grd.RowCount + 1
                ABln_NodeValid = False
                ' A row counts as inherited when its "User Name" or "Security" value is "Same as
                ' parent". When both columns exist, the Security test runs last and decides the
                ' result.
                If GObj_DataHandler.GStr_Tab = "Resources-Folders" Or GObj_DataHandler.GStr_Tab = "Resources-Files" Then
                    If bUserNameColFound = True Then
                        ABln_NodeValid = oResultRows("User Name") = "Same as parent"
                    End If
                    If bSecurityColFound = True Then
                        ABln_NodeValid = oResultRows("Security") = "Same as parent"
                    End If
                End If
                ' Values are copied by position for as many columns as the grid has, so the
                ' query's column order must match the header order.
                For aIndex = 0 To Grd.ColumnCount - 1
                    Grd.Rows(Grd.RowCount - 1).Cells(aIndex).Value = CStr(Nvl(oResultRows(aIndex), ""))
                    ' The cell to the right of a "Sub-Folders" column is set bold for inherited
                    ' rows and regular otherwise. Moving CurrentCell to that cell is a side effect
                    ' of this styling.
                    If Grd.Columns(aIndex).HeaderText = "Sub-Folders" Then
                        If ABln_NodeValid Then
                            Grd.CurrentCell = Grd.Rows(Grd.RowCount - 1).Cells(aIndex + 1)
                            Grd.CurrentCell.Style.Font = New Font(Control.DefaultFont, FontStyle.Bold)
                        Else
                            Grd.CurrentCell = Grd.Rows(Grd.RowCount - 1).Cells(aIndex + 1)
                            Grd.CurrentCell.Style.Font = New Font(Control.DefaultFont, FontStyle.Regular)
                        End If
                    End If
                Next

                Prog.Increment()
            Next
            AVMerge = Nothing
            LockWindowUpdate(0)
        End If
        Grd.Refresh()

        ' Every branch leaves the column headers visible, whatever the row count or resource.
        If Grd.RowCount = 2 And GObj_DataHandler.GStr_Resource <> "Reports" Then
            If Grd.RowCount > 1 Then
                Grd.ColumnHeadersVisible = True
            End If
        ElseIf Grd.RowCount >= 1 Then
            Grd.ColumnHeadersVisible = True
        Else
            Grd.ColumnHeadersVisible = True
        End If
        ' This cleanup runs both after a fill and after a failed open. CloseOLEDBConnection also
        ' absorbs a connection that is Nothing.
        CloseOLEDBConnection(dbConnection)
        If Not objOLEDBAdapter Is Nothing Then
            objOLEDBAdapter.Dispose()
            objOLEDBAdapter = Nothing
        End If
        If Not oDS Is Nothing Then
            oDS.Dispose()
            oDS = Nothing
        End If
        If Not AStrarr_ColNames Is Nothing Then
            AStrarr_ColNames = Nothing
        End If
        Prog = Nothing
        Exit Sub
' Each error is logged, the window lock is released, and execution resumes at the statement after
' the failing one. Error 3265 resumes without the second log entry.
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "mGolb", "FillDGrid")
        LockWindowUpdate(IntPtr.Zero.ToInt32)
        If Err.Number Then
            If Err.Number = 3265 Then Resume Next
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "FillGrid")
            Resume Next
        End If
        LockWindowUpdate(0)
        CloseOLEDBConnection(dbConnection)
    End Sub

    ''' <summary>
    ''' Uses the same connection and cleanup flow as FillDGrid, but binds the filled table as the
    ''' grid's DataSource instead of copying cells. No tab-specific font rules or progress display
    ''' apply here.
    ''' </summary>
    Public Sub FillDGridEx(ByRef Grd As Object, ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, Optional ByRef AStr_GrdHeader As String = "", Optional ByRef blnMergeCol2 As Boolean = False, Optional ByRef blnClearGrid As Boolean = True)
        On Error GoTo ErrorHandler
        Dim dbConnection As OleDb.OleDbConnection = Nothing
        Dim objOLEDBAdapter As OleDbDataAdapter = Nothing
        Dim AStr_TbName As String = String.Empty
        Dim oDS As DataSet = Nothing
        Dim aIndex As Integer
        Dim AVar_Obj As Object = Nothing
        Dim AObj_Row As New Object
        Dim AStrarr_ColNames() As String = Nothing
        Dim Prog As ARKWE.FennodexProgressControl = Nothing

        Grd.Parent.Refresh()

        If OpenOLEDBConnection(dbConnection, AStr_DbFullPath) Then
            objOLEDBAdapter = New OleDbDataAdapter(AStr_Query, dbConnection)
            oDS = New DataSet()
            LockWindowUpdate(Grd.Handle.ToInt32)

            objOLEDBAdapter.Fill(oDS, "ResultTable")

            If blnClearGrid = True Then Grd.DataSource = Nothing
            ' An empty result binds nothing and only sizes the grid to the query's column count.
            If oDS.Tables("ResultTable").Rows.Count > 0 Then
                Grd.DataSource = oDS.Tables("ResultTable")
            Else
                Grd.ColumnCount = oDS.Tables("ResultTable").Columns.Count
            End If
            objOLEDBAdapter = Nothing

            ' The connection is closed right after the fill, so the later CloseOLEDBConnection
            ' call receives Nothing.
            CloseOLEDBConnection(dbConnection)
            LockWindowUpdate(0)
        End If

        Grd.Refresh()

        If Grd.RowCount = 2 And GObj_DataHandler.GStr_Resource <> "Reports" Then
            If Grd.RowCount > 1 Then
                Grd.ColumnHeadersVisible = True
            End If
        ElseIf Grd.RowCount >= 1 Then
            Grd.ColumnHeadersVisible = True
        Else
            Grd.ColumnHeadersVisible = True
        End If
        CloseOLEDBConnection(dbConnection)
        If Not objOLEDBAdapter Is Nothing Then
            objOLEDBAdapter.Dispose()
            objOLEDBAdapter = Nothing
        End If
        If Not oDS Is Nothing Then
            oDS.Dispose()
            oDS = Nothing
        End If
        If Not AStrarr_ColNames Is Nothing Then
            AStrarr_ColNames = Nothing
        End If
        Prog = Nothing
        Exit Sub
' Same handling as in FillDGrid, logged under the same procedure names.
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "mGolb", "FillDGrid")
        LockWindowUpdate(IntPtr.Zero.ToInt32)
        If Err.Number Then
            If Err.Number = 3265 Then Resume Next
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "FillGrid")
            Resume Next
        End If
        LockWindowUpdate(0)
        CloseOLEDBConnection(dbConnection)
    End Sub

    ''' <summary>
    ''' Closes and disposes the connection, then clears the caller's variable through ByRef. The
    ''' first block handles an open connection, and the second covers one that exists but is not
    ''' open. A Nothing argument makes the State check throw, and the empty Catch swallows that, so
    ''' a second call raises no error to the caller.
    ''' </summary>
    Public Sub CloseOLEDBConnection(ByRef dbConnection As OleDb.OleDbConnection)
        Try
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If

            If Not dbConnection Is Nothing Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If

        Catch e As System.Exception
        End Try

    End Sub

    ''' <summary>
    ''' Creates a Jet 4.0 OLE DB connection for the file path in DataSource and returns True once it
    ''' is open. If opening fails the result is False, and dbConnection still holds the unopened
    ''' object for CloseOLEDBConnection to dispose.
    ''' </summary>
    Public Function OpenOLEDBConnection(ByRef dbConnection As OleDb.OleDbConnection, ByVal DataSource As String) As Boolean
        OpenOLEDBConnection = False
        Try
            dbConnection = New OleDb.OleDbConnection("Provider = Microsoft.jet.oledb.4.0; data source = " & DataSource)
            dbConnection.Open()
            OpenOLEDBConnection = True
        Catch ex As Exception
            OpenOLEDBConnection = False
        End Try
    End Function
End Module
End Namespace
