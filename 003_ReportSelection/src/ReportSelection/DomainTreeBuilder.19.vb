' Under a compile-time condition, this code adds to the DomainTreeBuilder module only when the
' MANAGER symbol is not defined. It copies a task's report criteria rows and custom list rows from
' one ADO database to another. It reads one report's stored Criteria1 and Criteria2 values into
' caller-supplied arrays, from either the MDB or the SQL store. It also switches on a tree view's
' tooltip window. The two copy routines follow the same order: open both connections, begin a
' transaction on the writing connection, delete, insert row by row, then commit. On failure they
' log the error, roll back and fall into a shared cleanup block.
#If Not MANAGER Then
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Module DomainTreeBuilder
#Region "Win32Api"
#End Region
#Region "Functions"
    ''*************************************************************************************************************
    '   Discription : MoveReportCriteriaForTask
    '   Note        : Move Criteria Values Of Reports between the temporary and the destination database
    '   Created     : 10/DEC/2005
    '   Modified    : 10/DEC/2005
    ''*************************************************************************************************************
    Private Sub MoveReportCriteriaForTask(ByRef strFlag As String, ByRef strTempConnectString As String, ByRef strDestConnectString As String, Optional ByRef TaskName As String = "")

        ' Any runtime error jumps to Handle_Err, which logs and rolls back, then resumes at
        ' ErrHandler so the connections and recordset are still closed.
        On Error GoTo Handle_Err
        Dim CriteriaRst As Object
        Dim DestinationConn As Object = CreateObject("ADODB.Connection")
        Dim TempConn As Object = CreateObject("ADODB.Connection")
        Dim blnInTrans As Boolean = False

        CriteriaRst = CreateObject("ADODB.Recordset")

        ' Rows are read through DestinationConn, opened with strTempConnectString, and written
        ' through TempConn, opened with strDestConnectString. If either connection fails to open,
        ' nothing is deleted or copied and control drops to cleanup.
        If OpenConnection(DestinationConn, strTempConnectString) Then
            If OpenConnection(TempConn, strDestConnectString) Then
                ' The delete and the copy run in one transaction, so a failure leaves the target
                ' as it was.
                TempConn.BeginTrans()
                ' Tracks whether a transaction is open on TempConn, so the error handler rolls
                ' back only one that was actually begun.
                blnInTrans = True

                Dim r_tblCriteria1 As String
                Dim r_tblcriteria2 As String
                Dim s_tblCriteria1 As String
                Dim s_tblcriteria2 As String
                Dim r_strSQL As String
                Dim s_strSQL As String

                ' With "Temp" and TaskName "A", both target tables are emptied completely and only
                ' source rows whose TaskName is "A" are copied. With any other flag, every source
                ' row is copied after only the target's "A" rows are deleted. Both branches use
                ' the same table names.
                If strFlag = "Temp" Then
                    r_tblCriteria1 = "tblCriteria1"
                    s_tblCriteria1 = r_tblCriteria1
                    r_tblcriteria2 = "tblCriteria2"
                    s_tblcriteria2 = r_tblcriteria2

                    r_strSQL = "Select * from " & r_tblCriteria1 & " Where [TaskName] = " & Quotes(TaskName)
                    s_strSQL = "Select * from " & r_tblcriteria2 & " Where [TaskName] = " & Quotes(TaskName)
                    TempConn.Execute("Delete from " & s_tblCriteria1, , adExecuteNoRecords)
                    TempConn.Execute("Delete from " & s_tblcriteria2, , adExecuteNoRecords)
                Else
                    r_tblCriteria1 = "tblCriteria1"
                    s_tblCriteria1 = r_tblCriteria1
                    r_tblcriteria2 = "tblCriteria2"
                    s_tblcriteria2 = r_tblcriteria2

                    r_strSQL = "Select * from " & r_tblCriteria1
                    s_strSQL = "Select * from " & r_tblcriteria2
                    TempConn.Execute("Delete from " & s_tblCriteria1 & " Where [TaskName] =" & Quotes(TaskName), , adExecuteNoRecords)
                    TempConn.Execute("Delete from " & s_tblcriteria2 & " Where [TaskName] =" & Quotes(TaskName), , adExecuteNoRecords)
                End If

                ' Each tblCriteria1 row becomes one INSERT. The recordset is closed afterwards so
                ' the same object can be reopened for tblCriteria2.
                If OpenRecordSet(CriteriaRst, r_strSQL, DestinationConn) Then
                    While Not CriteriaRst.EOF
                        ' When TaskName is empty, the TaskName column is left out of the INSERT
                        ' and only ReportID and the criteria value are written.
                        If ISEmpty(TaskName) = False Then
                            TempConn.Execute("Insert into " & s_tblCriteria1 & "([TaskName],[ReportID],[Criteria1]) values(" & Quotes(TaskName) & "," & Quotes(CriteriaRst("ReportID").value) & "," & Quotes(CriteriaRst("Criteria1").value) & ")")
                        Else
                            TempConn.Execute("Insert into " & s_tblCriteria1 & "([ReportID],[Criteria1]) values(" & Quotes(CriteriaRst("ReportID").value) & "," & Quotes(CriteriaRst("Criteria1").value) & ")")
                        End If
                        CriteriaRst.MoveNext()
                    End While
                    CriteriaRst.Close()
                End If

                ' If OpenRecordSet returns False for either table, that table's copy is skipped,
                ' but its delete above is still committed.
                If OpenRecordSet(CriteriaRst, s_strSQL, DestinationConn) Then
                    While Not CriteriaRst.EOF
                        If ISEmpty(TaskName) = False Then
                            TempConn.Execute("Insert into " & s_tblcriteria2 & "([TaskName],[ReportID],[Criteria2]) values(" & Quotes(TaskName) & "," & Quotes(CriteriaRst("ReportID").value) & "," & Quotes(CriteriaRst("Criteria2").value) & ")")
                        Else
                            TempConn.Execute("Insert into " & s_tblcriteria2 & "([ReportID],[Criteria2]) values(" & Quotes(CriteriaRst("ReportID").value) & "," & Quotes(CriteriaRst("Criteria2").value) & ")")
                        End If
                        CriteriaRst.MoveNext()
                    End While

                    CloseRecordset(CriteriaRst, True)
                End If
                ' The flag is cleared right after commit, so a later error in cleanup does not try
                ' to roll back a finished transaction.
                TempConn.CommitTrans()
                blnInTrans = False
                CloseConnection(TempConn)
            End If
            CloseConnection(DestinationConn)
        End If

' This block is reached in two ways: by falling through after the normal path has already closed
' the objects, and by Resume from the handler.
ErrHandler:
        If CriteriaRst Is Nothing = False Then
            CloseRecordset(CriteriaRst, True)
        End If
        If DestinationConn Is Nothing = False Then
            CloseConnection(DestinationConn)
        End If
        If TempConn Is Nothing = False Then
            CloseConnection(TempConn)
        End If

        Exit Sub
Handle_Err:
        WriteToLog(Err.Number, Err.Description, "mGlob", "MoveCriteriaInfoOfReportsForTask")
        ' The flag is cleared before RollbackTrans in the same statement.
        If blnInTrans Then blnInTrans = False : TempConn.RollbackTrans()
        ' The error is logged and cleared, and nothing is raised to the caller. The target is
        ' left as it was.
        Resume ErrHandler
    End Sub

    ''*************************************************************************************************************
    '   Discription : MoveCustomDataForTask
    '   Note        : Move Custom List Values Of the task between the temporary and the destination database
    '   Created     : 28/jan/2011
    '   Modified    : 28/jan/2011
    ''*************************************************************************************************************
    Private Sub MoveCustomDataForTask(ByRef strFlag As String, ByRef strTempConnectString As String, ByRef strDestConnectString As String)

        ' Errors follow the same route as in MoveReportCriteriaForTask: log, roll back, then clean
        ' up at ErrHandler.
        On Error GoTo Handle_Err
        Dim CustomListRst As Object
        Dim DestinationConn As Object = CreateObject("ADODB.Connection")
        Dim TempConn As Object = CreateObject("ADODB.Connection")
        Dim blnInTrans As Boolean = False

        CustomListRst = CreateObject("ADODB.Recordset")

        ' Data flows in the same direction as in the criteria copy. It is read through
        ' DestinationConn, opened with strTempConnectString, and written through TempConn, opened
        ' with strDestConnectString.
        If OpenConnection(DestinationConn, strTempConnectString) Then
            If OpenConnection(TempConn, strDestConnectString) Then
                ' The delete and the copy run in one transaction, so a failure leaves the target
                ' as it was.
                TempConn.BeginTrans()
                blnInTrans = True

                Dim tbltCustomList As String
                Dim s_tbltCustomList As String
                Dim r_strSQL As String

                ' With "Temp", only source rows whose TaskName is the literal "Task" are read, and
                ' the whole target table is emptied first. With any other flag, every source row
                ' is read, and only target rows whose TaskName is "Task" are deleted.
                If strFlag = "Temp" Then
                    tbltCustomList = "tbltCustomList"
                    s_tbltCustomList = tbltCustomList

                    r_strSQL = "Select * from " & tbltCustomList & " Where [TaskName] = " & Quotes("Task")
                    TempConn.Execute("Delete from " & s_tbltCustomList, , adExecuteNoRecords)
                Else
                    tbltCustomList = "tbltCustomList"
                    s_tbltCustomList = tbltCustomList

                    r_strSQL = "Select * from " & tbltCustomList
                    TempConn.Execute("Delete from " & s_tbltCustomList & " Where [TaskName] =" & Quotes("Task"), , adExecuteNoRecords)
                End If

                If OpenRecordSet(CustomListRst, r_strSQL, DestinationConn) Then
                    While Not CustomListRst.EOF

                        ' Only NodeText and NodeTag come from the source row. Every inserted row
                        ' gets the fixed TaskName "Task" and ReportID "Report114", whatever the
                        ' source row held.
                        TempConn.Execute("Insert into " & s_tbltCustomList & "([TaskName],[ReportID],[NodeText],[NodeTag]) values(" & Quotes("Task") & "," & Quotes("Report114") & "," & Quotes(CustomListRst("NodeText").value) & "," & Quotes(CustomListRst("NodeTag").value) & ")")

                        CustomListRst.MoveNext()
                    End While

                    CloseRecordset(CustomListRst, True)
                End If

                ' Commit and flag reset happen in the same order as in the criteria copy, so
                ' cleanup never rolls back committed work.
                TempConn.CommitTrans()
                blnInTrans = False
                CloseConnection(TempConn)
            End If
            CloseConnection(DestinationConn)
        End If

' As above, this block runs both after the normal path and after Resume from Handle_Err.
ErrHandler:
        If CustomListRst Is Nothing = False Then
            CloseRecordset(CustomListRst, True)
        End If
        If DestinationConn Is Nothing = False Then
            CloseConnection(DestinationConn)
        End If
        If TempConn Is Nothing = False Then
            CloseConnection(TempConn)
        End If

        Exit Sub
Handle_Err:
        WriteToLog(Err.Number, Err.Description, "mGlob", "MoveCustomDataForTask")
        ' Rolls back only when the transaction was begun, which also undoes the delete.
        If blnInTrans Then blnInTrans = False : TempConn.RollbackTrans()
        Resume ErrHandler
    End Sub

    ''*************************************************************************************************************
    '   Discription : GetCriteriaSettings
    '   Parameters  : [in] Report ID [out] Array of Criteria1 values of the report
    '                  [out] Array of Criteria2 values of the report
    '                  [in] MissingParametersDetails : criteria ("1", "2") that are not to be read
    '   Returns     : Returns the criteria values of the report stored in TempScheduleInfo
    '   Created     : 16/Nov/2005
    ''*************************************************************************************************************
    Public Sub GetCriteriaSettings(ByRef strReportID As String, Optional ByRef varCriteria1 As Object = Nothing, Optional ByRef varCriteria2 As Object = Nothing, Optional ByVal MissingParametersDetails As String = "")
        Dim blnRst As Boolean
        Dim lngCriteriaCount As Short
        Dim ADOConnection As Object = Nothing
        Dim ADORecordset As Object = Nothing
        blnRst = False
        Dim bresult1 As Boolean = False
        Dim bresult2 As Boolean = False
        Try
            ' Only the exact string "12" returns early, leaving both arrays as passed. For
            ' example, "21" passes this test, but both Contains checks below then skip reading, so
            ' the connection is only opened and closed.
            If MissingParametersDetails = "12" Then
                Return
            End If
            ' The MDB store is opened by file name through OpenConnection. Any other backend uses
            ' OpenDBConnectionEx with a prefixed table name.
            If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ADOConnection = CreateObject("ADODB.Connection")
                blnRst = OpenConnection(ADOConnection, GObj_DataHandler.DbName("TempScheduleInfo"))
                If blnRst = True Then
                    ADORecordset = CreateObject("ADODB.Recordset")
                    ' A client-side cursor is used so that recordcount returns the real row count,
                    ' which the ReDim below uses to size the array.
                    ADORecordset.CursorLocation = 3     ''adUseClient 
                    bresult1 = OpenRecordSet(ADORecordset, "Select * from tblCriteria1 where ReportID = " & Quotes(strReportID), ADOConnection, CursorTypeEnum.adOpenDynamic, ARKWECommon.mGlob.LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                End If
            Else
                blnRst = OpenDBConnectionEx(ADOConnection, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
                If blnRst = True Then
                    ' The SQL table name is built from GetSQLTablesName, the resource name for
                    ' "TempScheduleInfo" and "tblCriteria1", all in brackets.
                    bresult1 = OpenRecordsetEx_WithLocation(ADOConnection, ADORecordset, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & GObj_DataHandler.GetTableResName("TempScheduleInfo") & "tblCriteria1] where ReportID = " & Quotes(strReportID), CursorLocation.adUseClient)
                End If
            End If
            If blnRst = True Then
                ' If "1" is in MissingParametersDetails, varCriteria1 is not filled. The open
                ' recordset is still closed so the object can be reopened for tblCriteria2.
                If MissingParametersDetails.Contains("1") = False Then
                    If bresult1 = True Then
                        If Not ADORecordset.EOF Then
                            ' For example, three rows give ReDim varCriteria1(2), which fills
                            ' indices 0 to 2. With no rows there is no ReDim, so the argument
                            ' keeps what the caller passed, which is Nothing by default.
                            ReDim varCriteria1(ADORecordset.recordcount - 1)
                        End If
                        ' The index is a Short, so it can count to at most 32767 rows.
                        lngCriteriaCount = 0
                        While (Not ADORecordset.EOF)
                            varCriteria1(lngCriteriaCount) = ADORecordset("Criteria1").value
                            lngCriteriaCount = lngCriteriaCount + 1
                            ADORecordset.MoveNext()
                        End While

                        ADORecordset.Close()
                    End If
                ElseIf bresult1 = True Then
                    ADORecordset.Close()
                End If

                If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' bresult1 is reused here to record whether the tblCriteria2 query opened.
                    bresult1 = OpenRecordSet(ADORecordset, "Select * from tblCriteria2 where ReportID = " & Quotes(strReportID), ADOConnection, CursorTypeEnum.adOpenDynamic, ARKWECommon.mGlob.LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                Else
                    bresult1 = OpenRecordsetEx(ADOConnection, ADORecordset, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & GObj_DataHandler.GetTableResName("TempScheduleInfo") & "tblCriteria2] where ReportID = " & Quotes(strReportID))
                End If
                ' Criteria2 is handled like Criteria1 and is skipped when "2" appears in
                ' MissingParametersDetails.
                If MissingParametersDetails.Contains("2") <> True Then
                    If (bresult1 = True) Then
                        If Not ADORecordset.EOF Then
                            ReDim varCriteria2(ADORecordset.recordcount - 1)
                        End If
                        lngCriteriaCount = 0
                        While (Not ADORecordset.EOF)
                            varCriteria2(lngCriteriaCount) = ADORecordset("Criteria2").Value
                            lngCriteriaCount = lngCriteriaCount + 1
                            ADORecordset.MoveNext()
                        End While
                        If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                            CloseRecordset(ADORecordset, True)
                        Else
                            CloseRecordsetEx(ADORecordset)
                        End If

                    End If
                End If
                ' The connection is closed with the helper that matches the backend that opened
                ' it.
                If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(ADOConnection)
                Else
                    CloseDBConnectionEx(ADOConnection)
                End If

            End If
        Catch exp As Exception
            ' Failures are only logged. The output arrays may be partly filled.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetCriteriaSettings")
            ' Cleanup picks the close helpers by backend, mirroring how the objects were opened.
            ' Each is called only if it was created.
            If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                If ADORecordset Is Nothing = False Then CloseRecordset(ADORecordset, True)
                If ADOConnection Is Nothing = False Then CloseConnection(ADOConnection)
            Else
                If ADORecordset Is Nothing = False Then CloseRecordsetEx(ADORecordset)
                If ADOConnection Is Nothing = False Then CloseDBConnectionEx(ADOConnection)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Gets the tree view's tooltip window and enables it if it is disabled. If the tree view has
    ''' no tooltip window, nothing happens.
    ''' </summary>
    Public Sub EnableTreeviewTooltips(ByRef ATreeview As TreeView)
        Dim ToolTipControl As Integer
        Dim dwStyle As Integer

        ' TVM_GETTOOLTIPS returns the handle of the tooltip window, or 0 when there is none.
        ToolTipControl = SendMessage(ATreeview.Handle.ToInt32, TVM_GETTOOLTIPS, 0, 0&)

        If ToolTipControl <> 0 Then
            ' Index -16 reads the window's style bits.
            dwStyle = GetWindowLong(ToolTipControl, -16)

            ' Only the WS_DISABLED bit is tested. EnableWindow with 1 enables the window, and
            ' other style bits are left as they are.
            If (dwStyle And WS_DISABLED) Then
                EnableWindow(ToolTipControl, 1)
            End If
        End If
    End Sub
#End Region

End Module
End Namespace
#End If
