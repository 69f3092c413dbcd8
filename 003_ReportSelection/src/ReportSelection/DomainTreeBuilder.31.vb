' Reads per-report values from status and option tables. Three routines look up one tblStatus row
' by a name column plus either the folder path or the SRC column, and return its ReportStatus and
' ReportDate; the others read the Hide Identical Permissions flag for a report ID. Each routine
' chooses its access path from ADConnectionManager.BackEndDatabase: value 0 uses the mGlob ADODB
' helpers against the plain table name, and value 1 uses OpenDBConnectionEx/OpenRecordsetEx with a
' table name prefixed by GetSQLTablesName() and strResName. Results come back through ByRef
' arguments that are reset first. Every routine opens and closes its own connection.
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Fills strStatus and ReportDate from the first tblStatus row whose ReportName equals
    ''' strReportID and whose Folder Path equals strFolderPath; only those two ByRef arguments are
    ''' written. strReportDBName is handed to the open helpers, and strResName is used only by the
    ''' value-1 path as part of the table name.
    ''' </summary>
    Public Sub GetBuiltinReportStatus(ByRef strFolderPath As String, ByRef strReportID As String, ByRef strReportDBName As String, ByRef strStatus As String, strResName As String, ByRef ReportDate As String)
        Dim sqlResults As Object = Nothing
        Dim rsResults As Object = Nothing
        Dim strSQL As String
        Try

            ' Cleared before any lookup, so no match, a failed open or an exception before the
            ' reads leaves both outputs empty rather than holding the caller's earlier values.
            strStatus = String.Empty
            ReportDate = String.Empty
            ' Backend values other than 0 and 1 match neither branch, so the outputs stay empty;
            ' the Finally block still treats any non-zero value like 1.
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The value-0 path queries tblStatus with no prefix, and both filter values are
                ' wrapped by Quotes before concatenation.
                strSQL = "Select [ReportStatus],[ReportDate] from tblStatus where [ReportName]=" & Quotes(strReportID) & " and [Folder Path]=" & Quotes(strFolderPath)
                sqlResults = CreateObject("ADODB.Connection")
                rsResults = CreateObject("ADODB.Recordset")
                If mGlob.OpenConnection(sqlResults, strReportDBName) Then
                    ' A forward-only cursor is enough because at most the first row is read.
                    If mGlob.OpenRecordSet(rsResults, strSQL, sqlResults, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockBatchOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        ' Only the first matching row is used; further rows with the same name and
                        ' path are ignored.
                        If Not rsResults.Eof Then
                            strStatus = rsResults("ReportStatus").value
                            ' If ReportStatus was read but this read throws, control goes to Catch
                            ' with strStatus already set and ReportDate still empty.
                            ReportDate = rsResults("ReportDate").value
                        End If
                    End If
                    ' The recordset is closed here only when the connection opened; the connection
                    ' close below runs either way.
                    mGlob.CloseRecordset(rsResults)
                End If
                mGlob.CloseConnection(sqlResults)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ' The table name is prefix + strResName + tblStatus inside one pair of brackets;
                ' for example, prefix A and strResName B give [ABtblStatus].
                strSQL = "Select [ReportStatus],[ReportDate] from [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblStatus] where [ReportName]=" & Quotes(strReportID) & " and [Folder Path]=" & Quotes(strFolderPath)
                If OpenDBConnectionEx(sqlResults, strReportDBName) Then
                    If mGlob.OpenRecordsetEx(sqlResults, rsResults, strSQL) Then
                        If Not rsResults.Eof Then
                            strStatus = rsResults("ReportStatus").value
                            ReportDate = rsResults("ReportDate").value
                        End If
                    End If
                    CloseRecordsetEx(rsResults)
                End If
                CloseDBConnectionEx(sqlResults)
            End If
        Catch ex As Exception
            ' The error is logged from the VB Err object under module name modglob and is not
            ' rethrown, so the caller sees the same empty outputs as for a missing row.
            mGlob.WriteToLog(Err().Number, Err().Description, "modglob", "GetBuiltinReportStatus")
        Finally
            ' Cleanup picks the helper family from BackEndDatabase again, so it matches the body
            ' for values 0 and 1; any handle still non-Nothing, such as after an exception
            ' mid-query, is closed here.
            If ADConnectionManager.BackEndDatabase = 0 Then
                If Not sqlResults Is Nothing Then
                    mGlob.CloseConnection(sqlResults)
                End If
                If Not rsResults Is Nothing Then
                    mGlob.CloseRecordset(rsResults)
                End If
            Else
                If Not sqlResults Is Nothing Then
                    CloseDBConnectionEx(sqlResults)
                End If
                If Not rsResults Is Nothing Then
                    CloseRecordsetEx(rsResults)
                End If
            End If

        End Try
    End Sub
    ''' <summary>
    ''' The same lookup as GetBuiltinReportStatus, except the row is matched on the SRC column
    ''' against strSourceName instead of on Folder Path.
    ''' </summary>
    Public Sub GetBuiltinReportStatusEX(ByRef strSourceName As String, ByRef strReportID As String, ByRef strReportDBName As String, ByRef strStatus As String, strResName As String, ByRef ReportDate As String)
        Dim sqlResults As Object = Nothing
        Dim rsResults As Object = Nothing
        Dim strSQL As String
        Try

            strStatus = String.Empty
            ReportDate = String.Empty
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The second condition is on [SRC], not [Folder Path]; the table and the returned
                ' columns are the same as in GetBuiltinReportStatus.
                strSQL = "Select [ReportStatus],[ReportDate] from tblStatus where [ReportName]=" & Quotes(strReportID) & " and [SRC]=" & Quotes(strSourceName)
                sqlResults = CreateObject("ADODB.Connection")
                rsResults = CreateObject("ADODB.Recordset")
                If mGlob.OpenConnection(sqlResults, strReportDBName) Then
                    If mGlob.OpenRecordSet(rsResults, strSQL, sqlResults, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockBatchOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        If Not rsResults.Eof Then
                            strStatus = rsResults("ReportStatus").value
                            ReportDate = rsResults("ReportDate").value
                        End If
                    End If
                    mGlob.CloseRecordset(rsResults)
                End If
                mGlob.CloseConnection(sqlResults)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strSQL = "Select [ReportStatus],[ReportDate] from [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblStatus] where [ReportName]=" & Quotes(strReportID) & " and [SRC]=" & Quotes(strSourceName)
                If OpenDBConnectionEx(sqlResults, strReportDBName) Then
                    If mGlob.OpenRecordsetEx(sqlResults, rsResults, strSQL) Then
                        If Not rsResults.Eof Then
                            strStatus = rsResults("ReportStatus").value
                            ReportDate = rsResults("ReportDate").value
                        End If
                    End If
                    CloseRecordsetEx(rsResults)
                End If
                CloseDBConnectionEx(sqlResults)
            End If
        Catch ex As Exception
            ' The error is logged under this routine's own name, so its entries differ from those
            ' of the non-EX variant.
            mGlob.WriteToLog(Err().Number, Err().Description, "modglob", "GetBuiltinReportStatusEX")
        Finally
            If ADConnectionManager.BackEndDatabase = 0 Then
                If Not sqlResults Is Nothing Then
                    mGlob.CloseConnection(sqlResults)
                End If
                If Not rsResults Is Nothing Then
                    mGlob.CloseRecordset(rsResults)
                End If
            Else
                If Not sqlResults Is Nothing Then
                    CloseDBConnectionEx(sqlResults)
                End If
                If Not rsResults Is Nothing Then
                    CloseRecordsetEx(rsResults)
                End If
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Returns the same two outputs as GetBuiltinReportStatus, but strReportID is matched against
    ''' the TaskName column instead of ReportName, and Folder Path must still match.
    ''' </summary>
    Public Sub GetSearchReportStatus(ByRef strFolderPath As String, ByRef strReportID As String, ByRef strReportDBName As String, ByRef strStatus As String, strResName As String, ByRef ReportDate As String)
        Dim sqlResults As Object = Nothing
        Dim rsResults As Object = Nothing
        Dim strSQL As String
        Try

            strStatus = String.Empty
            ReportDate = String.Empty
            If ADConnectionManager.BackEndDatabase = 0 Then
                strSQL = "Select [ReportStatus],[ReportDate] from tblStatus where [TaskName]=" & Quotes(strReportID) & " and [Folder Path]=" & Quotes(strFolderPath)
                sqlResults = CreateObject("ADODB.Connection")
                rsResults = CreateObject("ADODB.Recordset")
                If mGlob.OpenConnection(sqlResults, strReportDBName) Then
                    If mGlob.OpenRecordSet(rsResults, strSQL, sqlResults, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockBatchOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        If Not rsResults.Eof Then
                            strStatus = rsResults("ReportStatus").value
                            ReportDate = rsResults("ReportDate").value
                        End If
                    End If
                    mGlob.CloseRecordset(rsResults)
                End If
                mGlob.CloseConnection(sqlResults)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strSQL = "Select [ReportStatus],[ReportDate] from [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblStatus] where [TaskName]=" & Quotes(strReportID) & " and [Folder Path]=" & Quotes(strFolderPath)
                If OpenDBConnectionEx(sqlResults, strReportDBName) Then
                    If mGlob.OpenRecordsetEx(sqlResults, rsResults, strSQL) Then
                        If Not rsResults.Eof Then
                            strStatus = rsResults("ReportStatus").value
                            ReportDate = rsResults("ReportDate").value
                        End If
                    End If
                    CloseRecordsetEx(rsResults)
                End If
                CloseDBConnectionEx(sqlResults)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, "modglob", "GetSearchReportStatus")
        Finally
            If ADConnectionManager.BackEndDatabase = 0 Then
                If Not sqlResults Is Nothing Then
                    mGlob.CloseConnection(sqlResults)
                End If
                If Not rsResults Is Nothing Then
                    mGlob.CloseRecordset(rsResults)
                End If
            Else
                If Not sqlResults Is Nothing Then
                    CloseDBConnectionEx(sqlResults)
                End If
                If Not rsResults Is Nothing Then
                    CloseRecordsetEx(rsResults)
                End If
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Reads only ReportStatus, matched on ReportName and Folder Path. It always goes through the
    ''' mGlob ADODB helpers and the unprefixed tblStatus, with no BackEndDatabase check and no date
    ''' output.
    ''' </summary>
    Public Sub GetBuiltinReportStatus_ORG(ByRef strFolderPath As String, ByRef strReportID As String, ByRef strReportDBName As String, ByRef strStatus As String)
        ' Any runtime error jumps to L1, which logs it and resumes at L0 for cleanup.
        On Error GoTo L1
        Dim sqlResults As Object = Nothing
        Dim rsResults As Object = Nothing
        Dim strSQL As String

        strStatus = ""
        strSQL = "Select [ReportStatus] from tblStatus where [ReportName]=" & Quotes(strReportID) & " and [Folder Path]=" & Quotes(strFolderPath)
        sqlResults = CreateObject("ADODB.Connection")
        rsResults = CreateObject("ADODB.Recordset")
        If mGlob.OpenConnection(sqlResults, strReportDBName) Then
            If mGlob.OpenRecordSet(rsResults, strSQL, sqlResults, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockBatchOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                If Not rsResults.Eof Then
                    strStatus = rsResults("ReportStatus").value
                End If
            End If
            mGlob.CloseRecordset(rsResults)
        End If
        mGlob.CloseConnection(sqlResults)
' Reached both after a normal run and through Resume from L1, so the closes below run on either
' path.
L0:
        If Not sqlResults Is Nothing Then mGlob.CloseConnection(sqlResults)
        If Not rsResults Is Nothing Then mGlob.CloseRecordset(rsResults)
        Exit Sub
L1:
        ' The entry is logged under the name GetBuiltinReportStatus, the same text the Try-based
        ' routine logs.
        mGlob.WriteToLog(Err().Number, Err().Description, "modglob", "GetBuiltinReportStatus")
        Resume L0
    End Sub

    'Gets the report level option values
    Public Sub GetFolderPermReportLevelOptions_ORG(ByVal strDBFullPath As String, ByVal strReportID As String, ByRef blnHideIdenticalPermissions As Boolean)
        ' An error skips straight to the L0 cleanup without logging, and the flag keeps whatever
        ' it held at that point, which is False unless the value had already been read.
        On Error GoTo L0

        Dim sqlResults As Object = Nothing
        Dim rsResults As Object = Nothing
        Dim strSQL As String

        blnHideIdenticalPermissions = False

        sqlResults = CreateObject("ADODB.Connection")
        ' Opens the file named by strDBFullPath directly with the Jet 4.0 OLE DB provider rather
        ' than through the mGlob helpers.
        sqlResults.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBFullPath)

        ' State is non-zero once the connection is open, so a zero state skips the query and
        ' leaves the flag False.
        If sqlResults.State Then
            rsResults = CreateObject("ADODB.Recordset")
            strSQL = "SELECT * FROM [tblFolderPermReportLevelOptions] WHERE [ReportID] = " & Quotes(strReportID)
            rsResults.open(strSQL, sqlResults, CursorType.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)

            If rsResults.state Then

                If Not rsResults.EOF Then
                    ' Only the exact text Y sets the flag True; any other value leaves it False,
                    ' and only the first row for the report ID is read.
                    blnHideIdenticalPermissions = IIf(rsResults("Hide Identical Permissions").Value = "Y", True, False)
                End If
                rsResults.close()

            End If
            sqlResults.Close()
        End If

' Each handle is closed only if it exists and still reports an open state, so objects already
' closed in the body are not closed again.
L0:
        If Not rsResults Is Nothing Then
            If rsResults.State Then rsResults.close()
        End If

        If Not sqlResults Is Nothing Then
            If sqlResults.state Then sqlResults.close()
        End If

        sqlResults = Nothing
        rsResults = Nothing
    End Sub

    ''' <summary>
    ''' The same flag lookup, routed by BackEndDatabase. Value 1 uses the Ex helpers and the table
    ''' prefix + strResName + tblFolderPermReportLevelOptions; value 0 uses the mGlob helpers
    ''' against the unprefixed table. strDBFullPath goes to whichever open helper runs.
    ''' </summary>
    Public Sub GetFolderPermReportLevelOptions(ByVal strDBFullPath As String, ByVal strReportID As String, ByRef blnHideIdenticalPermissions As Boolean, ByVal strResName As String)
        ' Errors jump to L0 without logging; L0 is also reached by falling through after a normal
        ' run.
        On Error GoTo L0

        Dim sqlResults As Object = Nothing
        Dim rsResults As Object = Nothing
        Dim strSQL As String
        Dim sqlGenlOptions As New SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand


        blnHideIdenticalPermissions = False

        If ADConnectionManager.BackEndDatabase = 1 Then
            If OpenDBConnectionEx(sqlResults, strDBFullPath) Then
                strSQL = "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblFolderPermReportLevelOptions] WHERE [ReportID] = " & Quotes(strReportID)
                If mGlob.OpenRecordsetEx(sqlResults, rsResults, strSQL) Then

                    If Not rsResults.EOF Then
                        blnHideIdenticalPermissions = IIf(rsResults("Hide Identical Permissions").Value = "Y", True, False)
                    End If
                    CloseRecordsetEx(rsResults)
                End If
                CloseDBConnectionEx(sqlResults)
            End If
        ElseIf ADConnectionManager.BackEndDatabase = 0 Then
            sqlResults = CreateObject("ADODB.Connection")
            rsResults = CreateObject("ADODB.Recordset")
            If mGlob.OpenConnection(sqlResults, strDBFullPath) Then
                ' This read uses a read-only lock, unlike the batch-optimistic lock used for the
                ' tblStatus reads.
                If mGlob.OpenRecordSet(rsResults, "SELECT * FROM [tblFolderPermReportLevelOptions] WHERE [ReportID] = " & Quotes(strReportID), sqlResults, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) Then

                    If Not rsResults.EOF Then
                        blnHideIdenticalPermissions = IIf(rsResults("Hide Identical Permissions").Value = "Y", True, False)
                    End If
                    mGlob.CloseRecordset(rsResults)

                End If
                mGlob.CloseConnection(sqlResults)
            End If
        End If

L0:
        ' Cleanup depends on BackEndDatabase again. Value 1 calls CloseRecordsetEx without a
        ' Nothing check, value 0 closes only handles whose state is still open, and any other
        ' value does no cleanup.
        If ADConnectionManager.BackEndDatabase = 1 Then
            CloseRecordsetEx(rsResults)
            If Not sqlResults Is Nothing Then CloseDBConnectionEx(sqlResults)
            cmd = Nothing

        ElseIf ADConnectionManager.BackEndDatabase = 0 Then
            If Not rsResults Is Nothing Then
                If rsResults.State Then rsResults.close()
            End If

            If Not sqlResults Is Nothing Then
                If sqlResults.state Then sqlResults.close()
            End If

            ' The references are set to Nothing only in the value-0 branch.
            sqlResults = Nothing
            rsResults = Nothing
        End If
    End Sub
End Module
End Namespace
