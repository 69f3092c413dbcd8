' Saves report settings into SQL tables and opens ADO recordsets over a database connection. Both
' save routines follow the same order: open the connection, open an empty recordset on the target
' table, delete the existing rows for the report ID, then add and update the new rows. Table names
' are built from the GetSQLTablesName prefix. The two functions at the end open recordsets, one
' with an explicit cursor location and one that also opens the connection.
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Namespace ReportSelection
Partial Module DomainTreeBuilder
    Public Sub SaveAccountsListForScanProfileSQL(ByRef objListView As ListView, ByVal strTaskName As String, ByVal strReportID As String, ByVal strDBName As String)
        ' Any failure, such as a missing column, is skipped and execution moves to the next
        ' statement; nothing is logged.
        On Error Resume Next
        Dim i As Int16
        Dim cnSRC As Object = Nothing
        Dim rstargetcheck As Object = Nothing
        Dim servername As String
        If OpenDBConnectionEx(cnSRC, strDBName) Then
            ' WHERE 1=2 returns no rows, so the recordset only supplies the column layout that
            ' AddNew needs.
            If (OpenRecordsetEx(cnSRC, rstargetcheck, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "BRtblAccountsList] " & "where 1=2")) Then
                ' Existing rows for this report are deleted before inserting, so a save replaces
                ' the list instead of appending to it.
                ZapSQLTable("[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "BRtblAccountsList]", strDBName, "[ReportID] = " & Quotes(strReportID))
                For i = 0 To objListView.Items.Count - 1
                    rstargetcheck.AddNew()
                    ' TaskName is written only when the trimmed task name is not empty; otherwise
                    ' the column keeps its default.
                    If Not ISEmpty(Trim(strTaskName)) Then
                        rstargetcheck("TaskName").Value = strTaskName
                    End If
                    servername = String.Empty
                    ' The server name is read from the Tag of the second subitem, not from its
                    ' text, and a leading UNC prefix is removed, so "\\FS01" is stored as "FS01".
                    servername = CType(objListView.Items(i).SubItems(1).Tag, String)
                    If Not String.IsNullOrEmpty(servername) Then
                        If servername.StartsWith("\\") Then servername = servername.Remove(0, 2)
                    End If

                    rstargetcheck("Server Name").Value = servername
                    ' The account name is the list item's main text.
                    rstargetcheck("Account Name").Value = objListView.Items(i).Text
                    rstargetcheck("ReportID").Value = strReportID
                    rstargetcheck.Update()
                Next i
                CloseRecordsetEx(rstargetcheck)
            End If
            CloseDBConnectionEx(cnSRC)
        End If
        rstargetcheck = Nothing

    End Sub
    Public Sub SaveFolderPermBuiltinReportLevelOptionsSQL(ByVal strDBFullPath As String, ByVal strReportID As String, ByRef blnHideIdenticalPermissions As Boolean, ByVal strResName As String, ByVal blnIncludeMemberShip As Boolean, ByVal blnIncludeSID As Boolean, ByVal strValidate As String, ByVal strSkipCollection As String, ByVal ValdSMTpServer As String, ByVal ValdMailSubject As String, ByVal ValdMailBody As String, ByVal ValdFromAddress As String, ByVal ValdToaddress As String)
        On Error GoTo ErrHandler
        Dim cnSRC As Object = Nothing
        Dim rstargetcheck As Object = Nothing
        Dim strHideIdenticalPermissions As String
        Dim strIncludeMemberShip As String = String.Empty
        Dim strIncludeSID As String = String.Empty
        ' A missing path or report ID goes straight to cleanup without opening the database.
        If ISEmpty(strDBFullPath) Or ISEmpty(strReportID) Then GoTo ExitLine
        If OpenDBConnectionEx(cnSRC, strDBFullPath) Then
            If OpenRecordsetEx(cnSRC, rstargetcheck, "SELECT * FROM [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "BRtblFolderPermReportLevelOptions] WHERE 1=2") Then
                ZapSQLTable("[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "BRtblFolderPermReportLevelOptions]", strDBFullPath, "[ReportID] = " & Quotes(strReportID))
                ' Boolean options are stored as "Y" or "N" flags.
                strHideIdenticalPermissions = CType(IIf(blnHideIdenticalPermissions, "Y", "N"), String)
                strIncludeMemberShip = CType(IIf(blnIncludeMemberShip, "Y", "N"), String)
                strIncludeSID = CType(IIf(blnIncludeSID, "Y", "N"), String)
                rstargetcheck.AddNew()
                rstargetcheck("ReportID").Value = strReportID
                rstargetcheck("Hide Identical Permissions").Value = strHideIdenticalPermissions
                rstargetcheck("Include Membership").Value = strIncludeMemberShip
                rstargetcheck("Include SID").Value = strIncludeSID
                rstargetcheck("CanValidate").Value = strValidate
                rstargetcheck("SkipCollection").Value = strSkipCollection
                ' The validation mail fields are written only when an SMTP server is given;
                ' otherwise those columns are left unset.
                If Not ValdSMTpServer = "" Then
                    rstargetcheck("ValdSMTPServer") = ValdSMTpServer
                    rstargetcheck("ValdMailBody") = ValdMailBody
                    rstargetcheck("ValdMailSubject") = ValdMailSubject
                    rstargetcheck("ValdFromAddress") = ValdFromAddress
                    rstargetcheck("ValdToAddress") = ValdToaddress
                End If
                rstargetcheck.Update()
                CloseRecordsetEx(rstargetcheck)
            End If
            CloseDBConnectionEx(cnSRC)
        End If
ExitLine:
        ' Cleanup runs on both the normal path and the error path and closes whatever is still
        ' referenced.
        If Not rstargetcheck Is Nothing Then CloseRecordsetEx(rstargetcheck)
        If Not cnSRC Is Nothing Then CloseDBConnectionEx(cnSRC)
        Exit Sub
ErrHandler:
        ' The error is logged under this routine's name, and execution resumes at ExitLine so the
        ' connection is released.
        WriteToLog(Err.Number, Err.Description, "mGlob", "SaveFolderPermBuiltinReportLevelOptionsSQL")
        Resume ExitLine
    End Sub
    Public Function OpenRecordsetEx_WithLocation(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, ByVal Location As CursorLocation) As Boolean
        OpenRecordsetEx_WithLocation = False
        Try
            ' This function only works when BackEndDatabase is 1; in every other case it returns
            ' False without opening anything.
            If BackEndDatabase = 1 Then
                If objRsSrc Is Nothing Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                    ' The cursor location is applied only when a new recordset is created; a
                    ' recordset passed in keeps its current location.
                    objRsSrc.CursorLocation = Location
                End If
                ' State 1 is ADO's open state, so an open recordset is closed before it is
                ' reopened with the new query.
                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If
                Err.Clear()
                ' A keyset cursor with optimistic locking gives an updatable recordset for AddNew
                ' and Update.
                objRsSrc.open(strQuery, objCnSrc, CursorType.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                OpenRecordsetEx_WithLocation = True
            End If
        Catch ex As Exception
            OpenRecordsetEx_WithLocation = False
            WriteToLog(Err.Number, (Err.Description), "ARKWE-Main-mGlob", "OpenRecordsetExWithLocation")
        End Try
    End Function
    Public Function GetSQLRecordSet(ByRef objCnSRC As Object, ByRef objSQLRS As Object, ByVal strSQLDatabaseName As String, ByVal strQuery As String) As Boolean
        GetSQLRecordSet = False
        Try
            If OpenDBConnectionEx(objCnSRC, strSQLDatabaseName) Then
                ' True means the connection opened; the result of opening the recordset is not
                ' examined here.
                OpenRecordsetEx(objCnSRC, objSQLRS, strQuery)
                GetSQLRecordSet = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, (Err.Description), "ARKWE-Main-mGlob", "GetSQLRecordSet")
        End Try
    End Function
End Module
End Namespace
