' Shared data-access helpers read per-resource filter and custom-view settings, work out report
' status from status and error tables, and delete or update rows, against either a local Jet
' database file or a SQL Server back end. Most routines branch on
' ADConnectionManager.BackEndDatabase. The Database branch builds late-bound ADODB objects with a
' Jet OLEDB connection string. The SQL Server branch goes through the mGlob ...Ex helpers and
' prefixes table names with GetSQLTablesName. Quotes builds the string literals in the queries,
' and the report-status routines call HasData, Zap and ZapSQLTable to detect and clear error rows.
' Objects opened by OpenConnection or OpenRecordSet are released by CloseConnection or
' CloseRecordset.
Imports WelraTor
Imports ARKWECommon

Namespace Global.Utilities
Module DatabaseHelpers
    ''' <summary>
    ''' The numbers match ADO's CursorLocationEnum values, so members can be assigned straight to
    ''' late-bound Recordset properties, as OpenRecordSet does.
    ''' </summary>
    Public Enum RecordsetCursorLocation
        adUseServer = 2
        adUseClient = 3

    End Enum
    ''' <summary>
    ''' Values match ADO's CursorTypeEnum. The read paths in this module pass adOpenForwardOnly
    ''' explicitly, while OpenRecordSet defaults to adOpenDynamic.
    ''' </summary>
    Public Enum RecordsetCursorType
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum
    ''' <summary>
    ''' Values match ADO's LockTypeEnum. Read paths use adLockReadOnly, and
    ''' UpdateSharesWithDomainInfo uses adLockOptimistic so that Update can write each row.
    ''' </summary>
    Public Enum RecordsetLockType
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum


    ''' <summary>
    ''' Win32 import: passing a window handle suspends redrawing of that window, and passing zero
    ''' turns redrawing back on.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer
    ''' <summary>
    ''' ADO execute option that tells Execute not to build a result recordset. Zap, ZapSQLTable,
    ''' ZapSQLTableWithConnection and CreateSQLDatabase pass it as the third Execute argument.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = 128
    Public Const adAsyncFetchNonBlocking As Short = 64
    Public Const adCmdText As Short = 1
    Private Const RESERVED_ERROR_NUMBER As Short = 90
    Public GStr_AppPath As String
    Public GStr_ResourceName As String
    ''' <summary>
    ''' Passed as the source tag to WriteToLog by several routines; others pass the literal
    ''' "modGlob" instead, so log entries from this module carry either tag.
    ''' </summary>
    Public Const MODULE_NAME = "SELLETO-Manager-modglob"
    Public Const DB_NAME_ENUMERATION_DATABASE = "ARKMain.lst"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Retrieves Filter condition from ARKInfo.mdb or SQL DATABASE
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetFilter(ByRef AObj_DataHandler As DataHandler) As String
        ' Returns the concatenated Conditions text of every tblFilter row for the handler's
        ' resource and tab, wrapped in parentheses, or "" when nothing matches. Errors are logged
        ' and resume at Exit_GetFilter, so any conditions gathered before the failure are still
        ' returned in parentheses.
        On Error GoTo Err_GetFilter

        Dim Cn_SQL As Object
        Dim Rs_SQL As Object
        Dim Flag As Boolean
        Dim STr_SQL As String
        Dim BlnFlag As Boolean
        Dim FilterCondition As String
        Dim strInfoTable As String = String.Empty

        Cn_SQL = Nothing
        Rs_SQL = Nothing
        Flag = False


        With AObj_DataHandler
            BlnFlag = False
            FilterCondition = ""

            ' The Jet branch opens ARKInfo.src under GStr_Path and leaves strInfoTable empty, so
            ' the table is plain [tblFilter]. The SQL branch sets strInfoTable to the prefix &
            ' "Info"; a prefix of "P_" gives [P_InfotblFilter].
            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                Cn_SQL = CreateObject("ADODB.Connection")
                Rs_SQL = CreateObject("ADODB.Recordset")
                Cn_SQL.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .GStr_Path & "ARKInfo.src")
            Else
                SELLETOCommon.mGlob.OpenDBConnectionEx(Cn_SQL, SELLETOCommon.ADConnectionManager.GetSQLDBName())
                strInfoTable = SELLETOCommon.ADConnectionManager.GetSQLTablesName & "Info"
            End If

            ' A nonzero State means the connection is open. If it did not open, no query runs and
            ' the function returns "".
            If Cn_SQL.State Then
                STr_SQL = "Select * from [" & strInfoTable & "tblFilter] Where RLevel=" & Quotes(.GStr_Resource) & " And STab=" & Quotes(.GStr_Tab)
                ' For the Reports resource only the custom domain narrows the rows, and no host
                ' clause or ordering is added. For other resources, domain and host each add a
                ' clause only when non-empty, and Order By Sno fixes the order in which conditions
                ' are joined.
                If .GStr_Resource = "Reports" Then
                    STr_SQL = STr_SQL & IIf(Len(.GstrCustomDomainName) = 0, "", " And DomainName=" & Quotes(.GstrCustomDomainName))
                Else
                    STr_SQL = STr_SQL & IIf(Len(.GStr_Domain) = 0, "", " And DomainName=" & Quotes(.GStr_Domain))
                    STr_SQL = STr_SQL & IIf(Len(.GStr_Host) = 0, "", " And [Host Name]=" & Quotes(.GStr_Host)) & " Order By Sno"
                End If

                If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                    Rs_SQL.Open(STr_SQL, Cn_SQL, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly)
                Else
                    SELLETOCommon.mGlob.OpenRecordsetEx(Cn_SQL, Rs_SQL, STr_SQL)
                End If

                If Rs_SQL.State Then
                    Do While Not Rs_SQL.EOF
                        ' Fragments are joined with no separator, so each stored Conditions value
                        ' must carry its own And/Or joiner. The Capacity replacement runs over the
                        ' whole accumulated text on every row, mapping the displayed column name
                        ' to the stored field name.
                        FilterCondition = FilterCondition & Rs_SQL("Conditions").Value
                        If FilterCondition.Contains("[Capacity (MB)]") = True Then
                            FilterCondition = FilterCondition.Replace("[Capacity (MB)]", "Capacity")
                        End If
                        Rs_SQL.MoveNext()
                    Loop
                    Rs_SQL.Close()
                End If
                Cn_SQL.Close()
            End If
            ' Both references are cleared here, so on the normal path the close calls below
            ' receive Nothing. They only do real work when an error jumped here with objects still
            ' open.
            Cn_SQL = Nothing
            Rs_SQL = Nothing
        End With

Exit_GetFilter:
        ' Rows "Size>5" and " And Free<2" give "(Size>5 And Free<2)". An empty result is returned
        ' without parentheses, so callers can test for "".
        If Len(FilterCondition) Then FilterCondition = "(" & FilterCondition & ")"
        GetFilter = FilterCondition
        If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
            CloseRecordset(Rs_SQL)
            CloseConnection(Cn_SQL)
        Else
            SELLETOCommon.mGlob.CloseRecordsetEx(Rs_SQL)
            SELLETOCommon.mGlob.CloseDBConnectionEx(Cn_SQL)
        End If
        Exit Function
Err_GetFilter:
        WriteToLog(Err.Number, Err.Description, "modGlob", "GetFilter")
        Resume Exit_GetFilter
    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Retrieves Customview from ARKInfo.mdb or SQL database
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function GetCustom(ByRef AObj_DataHandler As DataHandler) As String
        ' Returns SFields from the first matching tblCustomview row, or "" when no row matches,
        ' the connection fails, or an error occurs. Rows are narrowed the same way as in GetFilter
        ' but with no Reports special case and no ordering, so with several matches whichever row
        ' the provider returns first is used.
        On Error GoTo Err_GetCustom

        Dim Cn_SQL As Object, Rs_SQL As Object
        Dim Str_SQL As String, CustViewStr As String
        Dim strInfoTable As String = String.Empty

        Cn_SQL = Nothing

        Rs_SQL = Nothing

        CustViewStr = ""
        With AObj_DataHandler
            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                Cn_SQL = CreateObject("ADODB.Connection")
                Rs_SQL = CreateObject("ADODB.Recordset")
                Cn_SQL.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .GStr_Path & "ARKInfo.src")
            Else
                SELLETOCommon.mGlob.OpenDBConnectionEx(Cn_SQL, SELLETOCommon.ADConnectionManager.GetSQLDBName())
                strInfoTable = SELLETOCommon.ADConnectionManager.GetSQLTablesName & "Info"
            End If

            ' Domain and host clauses are added only when the handler values are non-empty. Empty
            ' values widen the match to rows for any domain or host.
            If Cn_SQL.State Then
                Str_SQL = "Select SFields from [" & strInfoTable & "tblCustomview] Where RLevel=" & Quotes(.GStr_Resource) & " And STab=" & Quotes(.GStr_Tab)
                Str_SQL = Str_SQL & IIf(Len(.GStr_Domain) = 0, "", " And DomainName=" & Quotes(.GStr_Domain))
                Str_SQL = Str_SQL & IIf(Len(.GStr_Host) = 0, "", " And [Host Name]=" & Quotes(.GStr_Host))

                If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                    Rs_SQL.Open(Str_SQL, Cn_SQL, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly)
                Else
                    SELLETOCommon.mGlob.OpenRecordsetEx(Cn_SQL, Rs_SQL, Str_SQL)
                End If

                If Rs_SQL.State Then
                    If Not Rs_SQL.EOF Then
                        CustViewStr = Rs_SQL("SFields").Value
                    End If
                    Rs_SQL.Close()
                End If
                Cn_SQL.Close()
            End If
            Cn_SQL = Nothing
            Rs_SQL = Nothing
        End With

Exit_GetCustom:
        GetCustom = CustViewStr
        ' Cleanup is split by back end, because Jet objects go through the local Close helpers and
        ' SQL Server objects through the mGlob ...Ex helpers.
        If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
            CloseRecordset(Rs_SQL)
        Else
            SELLETOCommon.mGlob.CloseRecordsetEx(Rs_SQL)
        End If
        If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
            CloseConnection(Cn_SQL)
        Else
            SELLETOCommon.mGlob.CloseDBConnectionEx(Cn_SQL)
        End If
        Exit Function
Err_GetCustom:
        WriteToLog(Err.Number, Err.Description, "modGlob", "GetCustom")
        Resume Exit_GetCustom
    End Function

    ''' <summary>
    ''' Works out a report's status from the collection database Astr_DbName. Rows in the error
    ''' table first set the result to "Error" and are cleared, after optionally being shown in
    ''' ErrorStatusForm. tblStatus is then read for key AStr_Key, optionally narrowed to ReportName
    ''' StatusOf. On SQL Server, table names are prefix &amp; TimeStamp &amp; strResname &amp;
    ''' table: prefix "P_", stamp "T1" and resource "Disk" give [P_T1DisktblStatus].
    ''' </summary>
    Public Function GetReportStatus(ByRef AStr_Key As String, _
                                    ByVal StatusOf As String, _
                                    ByVal Astr_DbName As String, _
                                    ByVal ABShowMessage As Boolean, _
                                    ByVal strResname As String, _
                                    ByRef ReportGeneratedDate As String, _
                                    ByVal TimeStamp As String) As String
        ' *** Purpose: reads the report's status from structured db

        ' *** Usage: as mentioned above ***
        ' *** Parameters: listed above. ***

        ' *** Return: Report's status
        '             uncollected
        '             done
        '             error
        '             canceled

        ' *** Note: none ***
        On Error GoTo Err_Get_Status

        Dim Cn_SQL As Object, Rs_SQL As Object
        Dim ODlg As ErrorStatusForm
        Dim StrStatusInfo As String
        Dim Lng_ErrCode As Integer
        Dim Str_ErrDesc As String

        Cn_SQL = Nothing
        Rs_SQL = Nothing

        ' Astr_DbName is a Jet file path in the first branch and a database name passed to
        ' OpenDBConnectionEx in the second.
        If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
            Cn_SQL = CreateObject("ADODB.Connection")
            Rs_SQL = CreateObject("ADODB.Recordset")
            Cn_SQL.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)
        Else
            SELLETOCommon.mGlob.OpenDBConnectionEx(Cn_SQL, Astr_DbName)
        End If

        If Cn_SQL.State Then
            Dim SelSql As String = String.Empty

            If ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                SelSql = "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & TimeStamp & strResname & "tblerror] order by src"
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabase.Database Then
                SelSql = "Select * from tblerror order by src"
            End If

            ' HasData opens and closes its own connection, so the error check is independent of
            ' Cn_SQL.
            If HasData(SelSql, Astr_DbName) Then
                If ABShowMessage Then
                    ' The dialog reads the error table itself from mstr_DbName and
                    ' mstr_ErrorTableName. ShowDialog blocks until the user closes it, and only
                    ' then are the rows deleted.
                    ODlg = New ErrorStatusForm
                    With ODlg
                        .mstr_DbName = Astr_DbName
                        .mstr_ErrorTableName = SELLETOCommon.ADConnectionManager.GetSQLTablesName & TimeStamp & strResname & "tblError"
                        .ShowDialog()
                        If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                            Cn_SQL.Execute("Delete from tblError")
                        Else
                            ZapSQLTable("[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & TimeStamp & strResname & "tblError]", Astr_DbName)
                        End If
                        ' Spins until Cn_SQL reports State 1 (open) before the status query below
                        ' reuses it.
                        While Cn_SQL.State <> 1
                        End While
                    End With
                Else
                    ' Without the dialog the error rows are still deleted, so each set of errors
                    ' is reported only once.
                    If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                        Zap("tblError", Astr_DbName)
                    ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                        ZapSQLTable("[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & TimeStamp & strResname & "tblError]", Astr_DbName)
                    End If
                End If
                ' This value can be replaced by the status lookup below, so "Error" only survives
                ' when no branch there assigns a status.
                StrStatusInfo = "Error"
            End If

            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                ' An empty StatusOf drops the ReportName clause, matching any report with this
                ' Src.
                Rs_SQL.Open("Select ReportStatus,ReportDate from tblStatus Where Src= " & Quotes(AStr_Key) & IIf(StatusOf = "", "", " And ReportName=" & Quotes(StatusOf)), Cn_SQL, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly)
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                SELLETOCommon.mGlob.OpenRecordsetEx(
                    Cn_SQL,
                    Rs_SQL,
                    "Select ReportStatus,ReportDate from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & TimeStamp & strResname & "tblStatus] Where Src=" & Quotes(AStr_Key) &
                    IIf(StatusOf = "", "", " And ReportName=" & Quotes(StatusOf)))
            End If

            ' EOF gives "NotCollected", even when error rows were found; "C" gives "Canceled" and
            ' "D" gives "Done", each with the report date as text. Any other status letter leaves
            ' both the result and ReportGeneratedDate unchanged, so the result is "Error" after
            ' error rows, otherwise empty.
            If Rs_SQL.State Then
                If Rs_SQL.EOF Then
                    StrStatusInfo = "NotCollected"
                    ReportGeneratedDate = "Not Collected"
                Else
                    If Rs_SQL("ReportStatus").Value = "C" Then
                        StrStatusInfo = "Canceled"
                        ReportGeneratedDate = Rs_SQL("ReportDate").Value.ToString
                    ElseIf Rs_SQL("ReportStatus").Value = "D" Then
                        StrStatusInfo = "Done"
                        ReportGeneratedDate = Rs_SQL("ReportDate").Value.ToString
                    End If
                End If
            End If
        End If

Exit_Get_Status:
        ' The wait cursor is set on every exit path, including after an error.
        Cursor.Current = Cursors.WaitCursor
        If (Not Rs_SQL Is Nothing) Then
            If Rs_SQL.State Then Rs_SQL.Close()
        End If
        If (Not Cn_SQL Is Nothing) Then
            If (Cn_SQL.State) Then Cn_SQL.Close()
        End If
        Cn_SQL = Nothing
        Rs_SQL = Nothing
        ODlg = Nothing
        GetReportStatus = StrStatusInfo
        Exit Function

' Every error is logged and forces the result to "Error". The message box is skipped only for the
' one error number tested below, and then the cleanup at Exit_Get_Status runs.
Err_Get_Status:
        Lng_ErrCode = Err.Number
        Str_ErrDesc = Err.Description
        If Lng_ErrCode <> -2147467259 Then
            MsgBox(Str_ErrDesc, MsgBoxStyle.Exclamation, "SELLETO")
        End If
        WriteToLog(Lng_ErrCode, Str_ErrDesc, "modGlob", "GetReportStatus")
        StrStatusInfo = "Error"
        Resume Exit_Get_Status
    End Function

    ''' <summary>
    ''' Same flow as GetReportStatus, but the caller supplies the full SQL Server error and status
    ''' table names, which are bracketed exactly as given. The Jet branch still uses fixed tblError
    ''' and tblStatus. Errors go to Catch, which logs without a message box and returns "Error";
    ''' Finally closes whatever is open.
    ''' </summary>
    Public Function GetReportStatusWithTableName(ByRef AStr_Key As String, _
                                        ByVal StatusOf As String, _
                                        ByVal Astr_DbName As String, _
                                        ByVal ABShowMessage As Boolean, _
                                        ByVal strErrorTableName As String, _
                                        ByVal strStatusTableName As String, _
                                        ByRef ReportGeneratedDate As String) As String
        ' *** Purpose: reads the report's status from structured db

        ' *** Usage: as mentioned above ***
        ' *** Parameters: listed above. ***

        ' *** Return: Report's status
        '             uncollected
        '             done
        '             error
        '             canceled

        ' *** Note: none ***

        Dim Cn_SQL As Object = Nothing, Rs_SQL As Object = Nothing
        Dim StrStatusInfo As String = String.Empty
        Dim Lng_ErrCode As Short = 0
        Dim Str_ErrDesc As String = String.Empty
        Dim objGrid As ErrorStatusForm
        Dim strErrorString As String = String.Empty

        StrStatusInfo = String.Empty
        Try

            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                Cn_SQL = CreateObject("ADODB.Connection")
                Rs_SQL = CreateObject("ADODB.Recordset")
                Cn_SQL.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)
            Else
                SELLETOCommon.mGlob.OpenDBConnectionEx(Cn_SQL, Astr_DbName)
            End If

            If Cn_SQL.State Then
                Dim SelSql As String = String.Empty

                If ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                    SelSql = "Select * from [" & strErrorTableName & "] order by src"
                ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabase.Database Then
                    SelSql = "Select * from tblerror order by src"
                End If

                ' Error rows are shown and deleted, or just deleted, before the status is read, as
                ' in GetReportStatus.
                If HasData(SelSql, Astr_DbName) Then
                    If ABShowMessage Then
                        objGrid = New ErrorStatusForm
                        With objGrid
                            .mstr_DbName = Astr_DbName
                            .mstr_ErrorTableName = strErrorTableName
                            .ShowDialog()
                            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                                Cn_SQL.Execute("Delete from tblError")
                            Else
                                ' The dialog and the delete use the same strErrorTableName, so the
                                ' rows the user saw are the ones removed.
                                ZapSQLTable("[" & strErrorTableName & "]", Astr_DbName)
                            End If
                            While Cn_SQL.State <> 1
                            End While
                        End With
                    Else
                        If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                            Zap("tblError", Astr_DbName)
                        ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                            ZapSQLTable("[" & strErrorTableName & "]", Astr_DbName)
                        End If
                    End If
                    StrStatusInfo = "Error"
                End If

                If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                    Rs_SQL.Open("Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(AStr_Key) & IIf(StatusOf = "", "", " And ReportName=" & Quotes(StatusOf)), Cn_SQL, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly)
                ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                    SELLETOCommon.mGlob.OpenRecordsetEx(
                            Cn_SQL,
                            Rs_SQL,
                            "Select ReportStatus,ReportDate from [" & strStatusTableName & "]" & " Where Src=" & Quotes(AStr_Key) &
                            IIf(StatusOf = "", "", " And ReportName=" & Quotes(StatusOf)))
                End If

                ' The same override rule applies: a status row or an empty result replaces an
                ' earlier "Error", and unknown status letters leave it.
                If Rs_SQL.State Then
                    If Rs_SQL.EOF Then
                        StrStatusInfo = "NotCollected"
                        ReportGeneratedDate = "Not Collected"
                    Else
                        If Rs_SQL("ReportStatus").Value = "C" Then
                            StrStatusInfo = "Canceled"
                            ReportGeneratedDate = Rs_SQL("ReportDate").Value.ToString
                        ElseIf Rs_SQL("ReportStatus").Value = "D" Then
                            StrStatusInfo = "Done"
                            ReportGeneratedDate = Rs_SQL("ReportDate").Value.ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "modGlob", "GetReportStatusWithTableName")
            StrStatusInfo = "Error"
        Finally
            ' Finally runs after both success and Catch, so the cursor is set and both objects are
            ' closed on every path.
            Cursor.Current = Cursors.WaitCursor

            If Rs_SQL IsNot Nothing Then
                If Rs_SQL.State Then
                    Rs_SQL.Close()
                End If
            End If

            If Cn_SQL IsNot Nothing Then
                If Cn_SQL.State Then
                    Cn_SQL.Close()
                End If
            End If
            Cn_SQL = Nothing
            Rs_SQL = Nothing
            objGrid = Nothing
        End Try
        Return StrStatusInfo
    End Function
    ''' <summary>
    ''' Returns the raw ReportStatus code of the tblStatus row matching strReportID and
    ''' strFolderPath through strStatus. The result is "" when there is no row, the open fails, or
    ''' an error is caught. Unlike the routines above, the code is not translated into a word.
    ''' </summary>
    Public Sub GetBuiltinReportStatus(ByRef strFolderPath As String, ByRef strReportID As String, ByRef strReportDBName As String, ByRef strStatus As String, ByVal TimeStampName As String)
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim strQuery As String
        Try
            strStatus = String.Empty
            ' The Jet path uses OpenConnection and OpenRecordSet, with strReportDBName as the Jet
            ' data source. The SQL table name has no resource part: prefix & TimeStampName &
            ' "tblStatus".
            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                strQuery = "Select [ReportStatus] from tblStatus where [ReportName]=" & _
                    Quotes(strReportID) & " and [Folder Path]=" & Quotes(strFolderPath)
                objConnection = CreateObject("ADODB.Connection")
                objRecordSet = CreateObject("ADODB.Recordset")
                If OpenConnection(objConnection, strReportDBName) = True Then
                    If OpenRecordSet(objRecordSet, strQuery, objConnection, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockBatchOptimistic, RecordsetCursorLocation.adUseServer) Then
                        If Not objRecordSet.Eof Then strStatus = objRecordSet("ReportStatus").value
                    End If
                    ' CloseRecordset and CloseConnection set the ByRef variables to Nothing, so on
                    ' the Jet path the Finally guards skip a second close.
                    CloseRecordset(objRecordSet)
                End If
                CloseConnection(objConnection)
            Else
                If ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                    strQuery = "Select [ReportStatus] from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & TimeStampName & "tblStatus] where [ReportName]=" & _
                               Quotes(strReportID) & " and [Folder Path]=" & Quotes(strFolderPath)
                    If SELLETOCommon.mGlob.OpenDBConnectionEx(objConnection, strReportDBName) Then
                        If SELLETOCommon.mGlob.OpenRecordsetEx(objConnection, objRecordSet, strQuery) = True Then
                            If Not objRecordSet.Eof Then strStatus = objRecordSet("ReportStatus").value
                        End If
                        SELLETOCommon.mGlob.CloseRecordsetEx(objRecordSet)
                    End If
                    SELLETOCommon.mGlob.CloseDBConnectionEx(objConnection)
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "modglob", "GetBuiltinReportStatus")
        Finally
            ' Finally releases objects left open when an exception skipped the normal close calls.
            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                If Not objRecordSet Is Nothing Then CloseRecordset(objRecordSet)
                If Not objConnection Is Nothing Then CloseConnection(objConnection)
            Else
                If Not objRecordSet Is Nothing Then SELLETOCommon.mGlob.CloseRecordsetEx(objRecordSet)
                If Not objConnection Is Nothing Then SELLETOCommon.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Removes Records Frm The Table Specified  ''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Zap(ByVal Astr_TableName As String, _
                        ByVal Astr_DbName As String, _
                        Optional ByVal astrCondition As String = "") As Boolean
        ' Deletes rows from a Jet table, optionally limited by astrCondition, which is raw SQL
        ' text without the Where keyword. Zap("tblError", path, "Src='A'") runs Delete from
        ' tblError Where Src='A'. Returns True on success. Any error jumps to Error_Zap, releases
        ' the connection and returns False. ZapSQLTable is the SQL Server counterpart.
        On Error GoTo Error_Zap

        Dim Cn_SQL As Object

        Cn_SQL = CreateObject("ADODB.Connection")

        Cn_SQL.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)
        ' The table name is inserted as given, so callers must bracket names that contain spaces.
        Cn_SQL.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), _
          , adExecuteNoRecords)
        Cn_SQL.Close()
        Cn_SQL = Nothing

        Return True

Error_Zap:
        CloseConnection(Cn_SQL)
        Return False

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Creates database if not exist else returns
    '''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function CreateMDB(ByRef AStr_Path As String) As Boolean

        ' Creates a new empty Jet database file at AStr_Path through ADOX. Returns True on
        ' success. Any error, including ADOX refusing a file that already exists, returns False.
        On Error GoTo Err_DB

        Dim Obj_Catalog As Object

        CreateMDB = True
        Obj_Catalog = CreateObject("ADOX.Catalog")
        Obj_Catalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_Path)
        Obj_Catalog = Nothing

Exit_DB:
        Exit Function
Err_DB:
        CreateMDB = False
        GoTo Exit_DB
    End Function
    '''''''''''''''''''''''''''''
    '' Checks if the query has data available. If HAs then returns ''True else returns false
    '''''''''''''''''''''''''''''
    Public Function HasData(ByRef AStr_Query As String, _
                            ByRef AStr_DbFullName As String) As Boolean

        ' *** Purpose: check if the query has data available.

        ' *** Usage: s_Query = " SELECT field1 FROM tbl1 WHERE Field1 > 5 AND Field1 < 20 "
        '            If (HasData(s_Query)) then  OK, Query has data.  Return value is true if data present
        '            Else   ' no data
        ' *** Parameters: AStr_Query
        '                 Query to validate against db.

        ' *** Return: True, False-based on Query validation.


        Dim Cn_SQL As Object = Nothing, Rs_SQL As Object = Nothing
        ' Returns True only when the query yields at least one row. Connection failure, query
        ' failure or any error leaves the result at its default False. Each call opens and closes
        ' its own connection.
        Try
            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                Cn_SQL = CreateObject("ADODB.Connection")
                Rs_SQL = CreateObject("ADODB.Recordset")
                Cn_SQL.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_DbFullName)
                ' The query runs only if the connection opened. A recordset that did not open
                ' leaves the result False.
                If Cn_SQL.State Then
                    Rs_SQL.Open(AStr_Query, Cn_SQL, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockReadOnly)

                    If Rs_SQL.State Then
                        HasData = Not Rs_SQL.EOF
                        Rs_SQL.Close()
                    End If
                    Cn_SQL.Close()
                End If
                ' On the Jet path the objects are released here, so Finally only clears the
                ' references for that back end.
                CloseRecordset(Rs_SQL)
                CloseConnection(Cn_SQL)
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                If SELLETOCommon.mGlob.OpenDBConnectionEx(Cn_SQL, AStr_DbFullName) Then
                    If SELLETOCommon.mGlob.OpenRecordsetEx(Cn_SQL, Rs_SQL, AStr_Query) Then
                        If Rs_SQL.State Then
                            HasData = Not Rs_SQL.EOF
                            SELLETOCommon.mGlob.CloseRecordsetEx(Rs_SQL)
                        End If
                    End If
                    SELLETOCommon.mGlob.CloseDBConnectionEx(Cn_SQL)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "HasData")
        Finally
            If ADConnectionManager.BackEndDatabase = BackEndDatabase.Database Then
                Cn_SQL = Nothing
                Rs_SQL = Nothing
            End If

            ' On SQL Server, Finally repeats the close calls so that objects opened before an
            ' exception are still released.
            If ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                SELLETOCommon.mGlob.CloseRecordsetEx(Rs_SQL)
                SELLETOCommon.mGlob.CloseDBConnectionEx(Cn_SQL)
            End If
        End Try

    End Function

    ''''''''''''''''
    '' Returns String With Leading and end single quotes
    '''''''''''''''
    Function Quotes(ByVal Data As Object) As String

        ' Embedded single quotes are doubled so the value stays one SQL literal: it's becomes
        ' 'it''s'. Every query in this module builds its WHERE values through this function.
        Quotes = "'" & Replace(Data, "'", "''") & "'"

    End Function

    Function DoubleQuotes(ByVal Data As Object) As String

        ' Wraps the value in Chr(34) and doubles embedded double quotes: a"b becomes "a""b".
        DoubleQuotes = Chr(34) & Replace(Data, Chr(34), Chr(34) & Chr(34)) & Chr(34)

    End Function

    ''''''''''''''''''''''''''''''''''''
    '' Returns Specified default if data available is Null
    ''''''''''''''''''''''''''''''''''''
    Public Function Nvl(ByRef AData As Object, ByRef AStr_Default As String) As Object

        ' Only DBNull is replaced. Nothing and empty strings are returned unchanged.
        If IsDBNull(AData) Then
            Nvl = AStr_Default
        Else
            Nvl = AData
        End If

    End Function

    '''''''''''''''''''''''''''''''''
    '' Returns Path to the Specified File passed to method
    '''''''''''''''''''''''''''''''''
    Public Function ProgramFilePath(ByRef AStr_FileName As String, _
                                    Optional ByVal IncludeBackSlash As Boolean = True) As String
        ' With IncludeBackSlash, a separator is added only when StartupPath lacks a trailing one:
        ' "D:\Prog" and "x.lst" give "D:\Prog\x.lst". Without it, the name is appended directly,
        ' so the caller supplies the separator.
        If IncludeBackSlash = True Then
            ProgramFilePath = System.Windows.Forms.Application.StartupPath & IIf(Right(Application.StartupPath, 1) <> "\", "\", "") & AStr_FileName
        Else
            ProgramFilePath = System.Windows.Forms.Application.StartupPath() & AStr_FileName
        End If
    End Function


    '-------------------------------------------------------------------------------
    '
    ' Description: The fundtion opens a connection on the specified object
    '
    '              The function will open a connection to the specified database;
    '              Use this to open a database connection when the connection
    '              needs to be used with multiple recordsets.
    '
    ' Paramters: objConnection - connection object to be opened
    '            strDatabaseName - database to connect to
    '
    ' Returns: True if connection is opened, false otherwise
    '
    '-------------------------------------------------------------------------------
    Public Function OpenConnection(ByRef objConnection As Object, _
    ByVal strDatabaseName As String) As Boolean

        ' Creates a Connection when the caller passes Nothing, sets the Jet provider, and opens
        ' strDatabaseName as the data source. On error it logs and returns False, and blnCreateOBJ
        ' makes the exit path set the caller's ByRef variable to Nothing, even when the caller
        ' created the object.
        On Error GoTo OpenConnection_ERR

        Dim blnCreateOBJ As Boolean

        OpenConnection = False
        blnCreateOBJ = False

        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")
        End If
        If Not objConnection Is Nothing Then
            With objConnection
                ' The provider must be set before Open, because only the data source path is
                ' passed to Open.
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)
            End With
            OpenConnection = True
        End If

OpenConnection_END:
        If blnCreateOBJ Then
            If Not objConnection Is Nothing Then objConnection = Nothing
        End If

        Exit Function

OpenConnection_ERR:
        OpenConnection = False
        blnCreateOBJ = True
        WriteToLog(Err.Number, Err.Description, "modGlob", "OpenConnection")
        Resume OpenConnection_END

    End Function

    '-------------------------------------------------------------------------------
    '
    ' Description: The fundtion opens a ADODB.Recordset on the specified object
    '
    '              The function will open a recordset against an existing
    '              connection. Use this to open the connection used by two or more
    '              recordsets
    '
    ' Paramters: objRecordset - recordset object to be opened
    '            strQuery - SQL string containing Query
    '            objconnection - object set to the connection required for the
    '              query
    '            CursorType - ADODB.CursorTypeEnum
    '            LockType - ADODB.LockTypeEnum
    '            CurorLocation - ADODB.CursorLocationEnum
    '
    ' Returns: True if connection is opened, false otherwise
    '
    '-------------------------------------------------------------------------------
    Public Function OpenRecordSet(ByRef objRecordset As Object, _
                                  ByVal strQuery As String, _
                                  ByVal objConnection As Object, _
                                  Optional ByVal CursorType As RecordsetCursorType = RecordsetCursorType.adOpenDynamic, _
                                  Optional ByVal LockType As RecordsetLockType = RecordsetLockType.adLockPessimistic, _
                                  Optional ByVal CurorLocation As RecordsetCursorLocation = RecordsetCursorLocation.adUseServer) As Boolean

        ' Opens a query on an already open connection. The lock type, cursor type and location
        ' must be set before Open, since they fix how the recordset behaves. Defaults are dynamic,
        ' pessimistic and server-side. On error it logs, returns False, and sets the caller's
        ' ByRef variable to Nothing.
        On Error GoTo OpenRecordset_ERR

        Dim blnCreateOBJ As Boolean

        OpenRecordSet = True
        blnCreateOBJ = False

        If objRecordset Is Nothing Then objRecordset = CreateObject("ADODB.Recordset")

        If Not objRecordset Is Nothing Then
            With objRecordset
                .LockType = LockType
                .CursorType = CursorType
                .CursorLocation = CurorLocation
                ' Binding ActiveConnection lets several recordsets share the caller's connection,
                ' which stays owned by the caller.
                .ActiveConnection = objConnection
                .Open(strQuery)
            End With
        End If
OpenRecordset_END:
        If blnCreateOBJ Then
            If Not objRecordset Is Nothing Then objRecordset = Nothing
        End If

        Exit Function

OpenRecordset_ERR:
        OpenRecordSet = False
        blnCreateOBJ = True
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenRecordset")
        Resume OpenRecordset_END

    End Function

    '-------------------------------------------------------------------------------
    '
    ' Description: The function can be used to close a connection object
    '
    '              The function closes the connection and sets to nothing
    '              The function cannot be used to set a conenction object passed
    '              ByVal to nothing. If passed ByVal set the var outside the
    '              call to this function
    '
    ' Paramters: objConnection = connection being closed and set to nothing
    '
    ' Returns: None
    '
    '-------------------------------------------------------------------------------
    Public Sub CloseConnection(ByRef objConnection As Object)

        ' Closes the connection only when its State is 1 (open), then sets the ByRef variable to
        ' Nothing so later Nothing checks skip it. Errors are logged and Resume Next continues, so
        ' the variable is cleared even when Close fails. A variable that is already Nothing is
        ' ignored.
        On Error GoTo CLOSECONNECTION_ERR

        ' If no connection open, exit sub
        If objConnection Is Nothing Then Exit Sub

        ' If connection open, close it

        If objConnection.State = 1 Then _
            objConnection.Close()

        ' Then release instance
        objConnection = Nothing

        Exit Sub

CLOSECONNECTION_ERR:
        WriteToLog(Err.Number, Err.Description, "modGlob", "CloseConnection")
        Resume Next


    End Sub

    '-------------------------------------------------------------------------------
    '
    ' Description: The function can be used to close a recordset object
    '
    '              The function closes the recordset and sets it to nothing if
    '              optional argument is true.
    '              Useful when used to release recordset ByVal objects
    '
    ' Paramters: objRecordset - connection object being closed
    '
    ' Returns: None
    '
    '-------------------------------------------------------------------------------

    Public Sub CloseRecordset(ByRef objRecordset As Object, Optional ByRef blnSetNothing As Boolean = True)

        ' Closes an open recordset (State 1) and, unless blnSetNothing is False, sets the ByRef
        ' variable to Nothing. Errors are logged and execution resumes at the next line. A
        ' recordset that is already closed is only released. Passing False keeps the object for
        ' reuse with a new query.
        On Error GoTo CLOSERECORDSET_ERR

        ' If of in no recordset object, exit sub
        If objRecordset Is Nothing Then Exit Sub

        ' If recordset open, close it.
        If objRecordset.State = 1 Then
            objRecordset.Close()
            If Err.Number <> 0 Then
                objRecordset.CancelUpdate()
            End If
            ' After the retry path above the recordset may still be open, so State is checked
            ' again before the second Close.
            If objRecordset.State = 1 Then
                objRecordset.Close()
            End If
        End If

        If blnSetNothing Then
            ' release instance
            objRecordset = Nothing
        End If

        Exit Sub

CLOSERECORDSET_ERR:
        WriteToLog(Err.Number, Err.Description, "modGlob", "CloseRecordset")
        Resume Next

    End Sub
    Public Function ISEmpty(ByVal strName As String) As Boolean

        ' True for empty or whitespace-only text. Trim returns "" for Nothing, so Nothing also
        ' yields True.
        If Trim(strName) = "" Then
            ISEmpty = True
        Else
            ISEmpty = False
        End If

    End Function
    '-------------------------------------------------------------------------------
    ' Function Name          : Function UpdateSharesWithDomainInfo
    '
    ' Purpose                : It updates Shares table Domain name with the Domain of the Server from which the Info.mdb is created
    '
    ' Input Parameters       : servername- Name of the Server, CollectionKey, DbNAme, Domainname
    '
    ' Output Parameters      : Returns False or True
    '---------------------------------------------------------------------------------------------------------------------
    Public Function UpdateSharesWithDomainInfo(servername As String, CollectionKey As String, dbname As String, domainname As String, strResName As String) As Boolean
        ' Sets DomainName on every tblShares row whose Server Name equals "\\" & servername;
        ' "SRV1" matches "\\SRV1". Returns True once the row loop finishes. If the recordset does
        ' not open or an error is caught, the result keeps its default False.
        Dim objConnection As Object, objRecordset As Object

        Dim Query As String

        Try
            objConnection = Nothing
            objRecordset = Nothing

            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                objConnection = CreateObject("ADODB.Connection")
                objRecordset = CreateObject("ADODB.Recordset")

                If OpenConnection(objConnection, dbname) = True Then
                    Query = "Select * from [tblShares] where [Server Name]=" & Quotes("\\" & servername)

                    ' Optimistic locking lets Update write each row before MoveNext moves on,
                    ' within one forward-only pass.
                    If OpenRecordSet(objRecordset, Query, objConnection, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockOptimistic, RecordsetCursorLocation.adUseServer) Then
                        Do While Not objRecordset.eof
                            objRecordset("DomainName") = domainname
                            objRecordset.Update()
                            objRecordset.MoveNext()
                        Loop
                        UpdateSharesWithDomainInfo = True
                    End If
                    CloseRecordset(objRecordset)
                End If

                CloseConnection(objConnection)
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                SELLETOCommon.mGlob.OpenDBConnectionEx(objConnection, dbname)
                ' The SQL table name is prefix & strResName & "tblShares", with no timestamp part,
                ' unlike the status tables.
                Query = "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & strResName & "tblShares] where [Server Name]=" & Quotes("\\" & servername)
                SELLETOCommon.mGlob.OpenRecordsetEx(objConnection, objRecordset, Query)

                Do While Not objRecordset.eof
                    objRecordset("DomainName") = domainname
                    objRecordset.Update()
                    objRecordset.MoveNext()
                Loop
                UpdateSharesWithDomainInfo = True
                SELLETOCommon.mGlob.CloseRecordsetEx(objRecordset)
                SELLETOCommon.mGlob.CloseDBConnectionEx(objConnection)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Mglob", "UpdateSharesWithDomainInfo")
        Finally
            If (ADConnectionManager.BackEndDatabase = BackEndDatabase.Database) Then
                If Not objRecordset Is Nothing Then CloseRecordset(objRecordset)
                If Not objConnection Is Nothing Then CloseConnection(objConnection)
            Else
                If Not objRecordset Is Nothing Then SELLETOCommon.mGlob.CloseRecordsetEx(objRecordset)
                If Not objConnection Is Nothing Then SELLETOCommon.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Checks the SQL existence
    ''' </summary>
    ''' <param name="SQLDBName"></param>
    ''' <returns>If exist returns true else false</returns>
    Public Function CheckSQLExistence(ByVal SQLDBName As String) As Boolean
        ' Counts sys.databases rows named SQLDBName over a connection to Master, so the check
        ' works before the database exists. A count above zero means it exists. A non-SQL back
        ' end, a failed open or an error returns False.
        Dim objSQLConnection As New System.Data.SqlClient.SqlConnection
        Dim strQuery As String = String.Empty
        Dim objSQLCommand As Object = Nothing
        Dim an_Check As Integer = 0
        Dim objSqlDataReader As String = String.Empty
        Dim blnSqlExist As Boolean = False
        Dim strErrorString As String = String.Empty

        Try
            If ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                strQuery = "Select count(*) from sys.databases where name= " & Quotes(SQLDBName)

                If SELLETOCommon.mGlob.OpenSQLConnection(objSQLConnection, "Master") Then
                    objSQLCommand = New System.Data.SqlClient.SqlCommand(strQuery, objSQLConnection)
                    ' ExecuteScalar returns count(*) as an Object, and the assignment converts it
                    ' to Integer.
                    an_Check = objSQLCommand.ExecuteScalar()

                    If an_Check > 0 Then
                        blnSqlExist = True
                    Else
                        blnSqlExist = False
                    End If
                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckSQLExistence")
        Finally
            SELLETOCommon.mGlob.CloseSQLConnection(objSQLConnection, False)
            objSQLConnection = Nothing
            objSQLCommand = Nothing
        End Try

        Return blnSqlExist
    End Function
    ''' <summary>
    ''' Used to create the SQL Database
    ''' </summary>
    ''' <param name="SQLDBName">Name of the database to create</param>
    ''' <returns>Returns true if database created else returns false</returns>
    Public Function CreateSQLDatabase(ByVal SQLDBName As String) As Boolean

        ' Issues Create database on a Master connection, so the new database does not need to
        ' exist in order to connect. Returns True only after Execute completes. A non-SQL back
        ' end, a failed open or an error returns False.
        Dim SQLConnection As Object = Nothing
        Dim blnCreated As Boolean = False
        Dim strString As String = String.Empty


        Try
            If ADConnectionManager.BackEndDatabase = BackEndDatabase.SQLServer Then
                If SELLETOCommon.mGlob.OpenDBConnectionEx(SQLConnection, "Master") Then
                    ' Closing brackets in the name are doubled so it stays one bracketed
                    ' identifier: a]b becomes [a]]b].
                    strString = "Create database [" & Replace(SQLDBName, "]", "]]") & "]"

                    SQLConnection.Execute(strString, , adExecuteNoRecords)
                    blnCreated = True
                End If
                SELLETOCommon.mGlob.CloseDBConnectionEx(SQLConnection)
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreateSQLDatabase")
        Finally
            ' Finally closes again so the connection is released when Execute throws before the
            ' close above.
            SELLETOCommon.mGlob.CloseDBConnectionEx(SQLConnection)
            SQLConnection = Nothing
        End Try
        Return blnCreated
    End Function
    Public Function ZapSQLTable(ByVal Astr_TableName As String, _
                       ByVal Astr_DbName As String, _
                       Optional ByVal astrCondition As String = "") As Boolean
        ' Opens its own connection to Astr_DbName through OpenDBConnectionEx, deletes rows, and
        ' closes the connection in Finally. Callers bracket the table name themselves, as
        ' GetReportStatus does. Returns True only after Execute completes; a failed open or an
        ' error returns False.
        Dim Cn_SQL As Object = Nothing

        Dim astrQuery As String
        Dim Deleted As Boolean
        Cn_SQL = Nothing
        astrQuery = String.Empty

        Try
            If SELLETOCommon.mGlob.OpenDBConnectionEx(Cn_SQL, Astr_DbName) Then
                Cn_SQL.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), _
                 , adExecuteNoRecords)
                Deleted = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ZapSQLTable")
        Finally
            SELLETOCommon.mGlob.CloseDBConnectionEx(Cn_SQL)
        End Try
        Return Deleted
    End Function
    Public Function ZapSQLTableWithConnection(ByVal objConnection As Object, _
                       ByVal Astr_TableName As String, _
                       ByVal Astr_DbName As String, _
                       Optional ByVal astrCondition As String = "") As Boolean

        ' Deletes rows through a connection the caller already holds and leaves it open, which
        ' avoids reconnecting for each delete. ConnectionState.Open has the value 1, the same as
        ' ADO's open state. A closed connection or an error returns False.
        Dim strQuery As String = String.Empty

        Dim Deleted As Boolean
        Try
            If objConnection.State = ConnectionState.Open Then
                objConnection.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), _
                 , adExecuteNoRecords)
                Deleted = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ZapSQLTableWithConnection")
        End Try
        Return Deleted
    End Function
    Public Function GetServerList(ByVal strDataBaseName As String, ByVal strQuery As String, ByRef VarServerlist() As Object) As Boolean
        ' Runs strQuery on the connection OpenSQLConnection opens for an empty database name and
        ' collects each row's "Host Name" into VarServerlist. Returns True once the query
        ' completes, even with zero rows, and then the array is left as passed in. Errors are
        ' logged and leave the result False.
        Dim objSQLConnection As New System.Data.SqlClient.SqlConnection
        Dim objSQLCommand As System.Data.SqlClient.SqlCommand
        Dim objSQLReader As System.Data.SqlClient.SqlDataReader = Nothing
        Dim index As Integer = 0
        Try
            SELLETOCommon.mGlob.OpenSQLConnection(objSQLConnection, String.Empty)

            objSQLCommand = New System.Data.SqlClient.SqlCommand(strQuery, objSQLConnection)
            objSQLReader = objSQLCommand.ExecuteReader
            If objSQLReader.HasRows Then
                While objSQLReader.Read
                    index = index + 1

                    ' ReDim Preserve with upper bound index keeps earlier names and leaves one
                    ' extra empty slot at the end. After two rows, elements 0 and 1 hold names and
                    ' element 2 is Nothing.
                    ReDim Preserve VarServerlist(index)
                    VarServerlist(index - 1) = objSQLReader("Host Name").ToString
                End While
            End If
            GetServerList = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetServerList")
        Finally
            ' The reader is closed before its connection, because an open reader keeps the
            ' connection busy.
            If objSQLReader IsNot Nothing Then objSQLReader.Close()
            SELLETOCommon.mGlob.CloseSQLConnection(objSQLConnection)
        End Try
    End Function
    Public Function IsValidDBInputs(ByVal Servername As String, ByVal IsWindows As Boolean, ByVal Username As String, ByVal password As String) As Object
        ' A server name is always required. User name and password are required only when
        ' IsWindows is False, meaning SQL authentication. The Boolean result is returned boxed as
        ' Object.
        Dim bIsvalid As Boolean = False

        Try
            If String.IsNullOrEmpty(Servername) Then Return bIsvalid

            If IsWindows = False Then
                If String.IsNullOrEmpty(Username) Then Return bIsvalid
                If String.IsNullOrEmpty(password) Then Return bIsvalid
            End If
            bIsvalid = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidDBInputs")
        End Try
        Return bIsvalid
    End Function
End Module
End Namespace
