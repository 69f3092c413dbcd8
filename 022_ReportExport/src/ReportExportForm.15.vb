' Copies a report's saved option rows for the current task from the info store into the reports
' database: folder-permission report-level options in one method and shared-folder entries in the
' other. Both methods use the same sequence: open a source and a target connection for the active
' back end (Access or SQL), read the matching source rows forward-only, then append each one into
' an empty target recordset. They read shared form state: BackEndDatabase, _taskName, the current
' row of _recordset and _dataHandler. Any error is logged, every object still held is closed, and
' the error is then raised again to the caller.
Imports ARKWECommon

Partial Friend Class ReportExportForm
    Inherits Form

    ''' <summary>
    ''' For Saving Folder Permission ReportLevel to Table[tblFolderPermReportLevelOptions]
    ''' </summary>
    Private Sub WriteReportLevelOptions()
        ' The first failing statement stops the copy and is logged. The cleanup below still
        ' runs, and the error is then raised to the caller.
        On Error GoTo CopyFailed
        ' Holds the first caught error, because Resume clears the Err object before cleanup runs.
        ' After cleanup it is thrown again if it is set.
        Dim objCopyError As Exception = Nothing

        ' The success flags from OpenConnection or OpenDBConnectionEx. Only a True flag lets the
        ' copy and the matching close in the main path run.
        Dim blnConnectionFlgCopyFromIn As Boolean
        Dim blnConnectionFlgCopyToIn As Boolean

        ' These start as Nothing so that cleanup can tell which objects were actually created
        ' before an error.
        Dim objConCopyFromIn As Object = Nothing
        Dim objConCopyToIn As Object = Nothing

        Dim objRstCopyFromIn As Object
        Dim objRstCopyToIn As Object

        ' The WHERE clause of the source query matches both the task and the report currently
        ' selected in _recordset.
        Dim strSQLCopyFromIn As String

        objRstCopyFromIn = Nothing
        objRstCopyToIn = Nothing

        blnConnectionFlgCopyFromIn = False
        blnConnectionFlgCopyToIn = False

        ' The success flags for opening the recordsets. The row loop runs only when both source
        ' and target opened.
        Dim vblnRecordsetFlgCopyFromIn As Boolean
        Dim vblnRecordsetFlgCopyToIn As Boolean

        vblnRecordsetFlgCopyFromIn = False
        vblnRecordsetFlgCopyToIn = False

        ' Connection helpers, table names and close helpers all differ by back end. Each open and
        ' close pair in this method must follow the same branch.
        If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then

            ' In Access mode the source is the file that CurrentPath resolves for ARKInfo.src. The
            ' target is the "Reports" database named by _dataHandler.
            blnConnectionFlgCopyFromIn = OpenConnection(objConCopyFromIn, CurrentPath("ARKInfo.src", True))
            blnConnectionFlgCopyToIn = OpenConnection(objConCopyToIn, _dataHandler.DbName("Reports"))

            ' The values of _taskName and the report name are inserted into the SQL text through
            ' Quotes rather than passed as parameters.
            strSQLCopyFromIn = "SELECT * FROM [tblFolderPermReportLevelOptions]" & _
               " WHERE TaskName = " & Quotes(_taskName) & _
               " AND ReportID = " & _
               Quotes(_recordset("Report Name").value)

            ' The source is opened forward-only, read-only and client-side, because it is only
            ' walked once from start to EOF.
            vblnRecordsetFlgCopyFromIn = OpenRecordSet(objRstCopyFromIn, strSQLCopyFromIn, _
                                                       objConCopyFromIn, CursorType.adOpenForwardOnly, _
                                                       LockType.adLockReadOnly, CursorLocation.adUseClient)

            ' WHERE 1=2 returns no rows but gives the target's column schema. The optimistic
            ' server-side cursor allows AddNew and Update for appending.
            vblnRecordsetFlgCopyToIn = OpenRecordSet(objRstCopyToIn, "SELECT * FROM [tblFolderPermReportLevelOptions] WHERE 1=2", _
                                                     objConCopyToIn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, CursorLocation.adUseServer)
        Else
            'Open Connection To Copy From
            blnConnectionFlgCopyFromIn = OpenDBConnectionEx(objConCopyFromIn, ADConnectionManager.GetSQLDBName)
            'Open Connection To Copy To
            blnConnectionFlgCopyToIn = OpenDBConnectionEx(objConCopyToIn, _dataHandler.SingleSQLDbName("Reports"))

            ' In SQL mode the source table is the GetSQLTablesName prefix plus "Info" plus the
            ' base name. For example, the prefix "P" gives [PInfotblFolderPermReportLevelOptions].
            strSQLCopyFromIn = "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName & _
                "InfotblFolderPermReportLevelOptions] WHERE TaskName = " & Quotes(_taskName) & _
               " AND ReportID = " & _
               Quotes(_recordset("Report Name").value)

            vblnRecordsetFlgCopyFromIn = OpenRecordsetEx(objConCopyFromIn, objRstCopyFromIn, _
                                                         strSQLCopyFromIn)

            ' The target name puts Gstr_TableTimeStamp between the prefix and the base name. With
            ' prefix "P" and stamp "S" this gives [PStblFolderPermReportLevelOptions], which
            ' differs from the source table.
            vblnRecordsetFlgCopyToIn = OpenRecordsetEx(objConCopyToIn, objRstCopyToIn, _
                "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName & _dataHandler.Gstr_TableTimeStamp _
                       & "tblFolderPermReportLevelOptions] WHERE 1=2")

        End If

        ' The nesting makes each close in the main path run only for objects that opened
        ' successfully. If a recordset fails to open, its connection is still closed.
        If blnConnectionFlgCopyFromIn Then
            If blnConnectionFlgCopyToIn Then
                If vblnRecordsetFlgCopyFromIn Then
                    If vblnRecordsetFlgCopyToIn Then

                        ' If the source query matches nothing, EOF is already True and no rows are
                        ' written.
                        While Not (objRstCopyFromIn.EOF)

                            'Add New
                            objRstCopyToIn.AddNew()

                            'Copy the data objRstCopyFromIn the New Task id into objRstCopyToIn
                            objRstCopyToIn("TaskName").Value = objRstCopyFromIn("TaskName").Value
                            ' ReportID comes from the source row, so copied rows keep the report
                            ' name used in the filter. Each named column must exist in both
                            ' tables, or the assignment raises an error and jumps to CopyFailed.
                            objRstCopyToIn("ReportID").Value = objRstCopyFromIn("ReportID").Value
                            objRstCopyToIn("Hide Identical Permissions").Value = objRstCopyFromIn("Hide Identical Permissions").Value
                            objRstCopyToIn("Include Membership").Value = objRstCopyFromIn("Include Membership").Value
                            objRstCopyToIn("Include SID").Value = objRstCopyFromIn("Include SID").Value
                            objRstCopyToIn("CanValidate").Value = objRstCopyFromIn("CanValidate").Value
                            objRstCopyToIn("SkipCollection").Value = objRstCopyFromIn("SkipCollection").Value
                            objRstCopyToIn("ValdSMTPServer").Value = objRstCopyFromIn("ValdSMTPServer").Value
                            objRstCopyToIn("ValdMailBody").Value = objRstCopyFromIn("ValdMailBody").Value
                            objRstCopyToIn("ValdMailSubject").Value = objRstCopyFromIn("ValdMailSubject").Value
                            objRstCopyToIn("ValdFromAddress").Value = objRstCopyFromIn("ValdFromAddress").Value
                            objRstCopyToIn("ValdToAddress").Value = objRstCopyFromIn("ValdToAddress").Value


                            'Call the function to Save
                            objRstCopyToIn.Update()

                            ' Without MoveNext the loop would never reach EOF.
                            objRstCopyFromIn.MoveNext()
                        End While
                        'For BE Access
                        If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then

                            ' The target recordset is closed only after every row has been passed
                            ' to Update.
                            CloseRecordset(objRstCopyToIn)

                            'For BE SQL
                        Else
                            CloseRecordsetEx(objRstCopyToIn)
                        End If
                    End If
                    ' The source recordset is closed whether or not the target recordset opened.
                    If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                        CloseRecordset(objRstCopyFromIn)
                    Else
                        CloseRecordsetEx(objRstCopyFromIn)
                    End If
                End If

                ' The target connection is closed before the source connection.
                If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                    CloseConnection(objConCopyToIn)
                Else
                    CloseDBConnectionEx(objConCopyToIn)
                End If
            End If
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseConnection(objConCopyFromIn)
            Else
                CloseDBConnectionEx(objConCopyFromIn)
            End If
        End If

' Both the normal path and the error path reach this label. Each object that is not Nothing is
' closed again with the close helper for the current back end.
CopyCleanup:
        ' Resume Next lets every close here be attempted, even if an earlier one raises an error.
        On Error Resume Next
        If Not objRstCopyFromIn Is Nothing Then
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseRecordset(objRstCopyFromIn)
            Else
                CloseRecordsetEx(objRstCopyFromIn)
            End If
        End If

        If Not objRstCopyToIn Is Nothing Then
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseRecordset(objRstCopyToIn)
            Else
                CloseRecordsetEx(objRstCopyToIn)
            End If
        End If

        If Not objConCopyFromIn Is Nothing Then
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseConnection(objConCopyFromIn)
            Else
                CloseDBConnectionEx(objConCopyFromIn)
            End If
        End If

        If Not objConCopyToIn Is Nothing Then
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseConnection(objConCopyToIn)
            Else
                CloseDBConnectionEx(objConCopyToIn)
            End If
        End If

        ' Error handling is turned off before the rethrow, so the Throw leaves the method instead
        ' of going back to CopyFailed.
        On Error GoTo 0
        If objCopyError IsNot Nothing Then Throw objCopyError
        ' Exit Sub keeps the normal path from running into the error handler below.
        Exit Sub
CopyFailed:
        ' GetException captures the error as an Exception object while Err still describes it.
        objCopyError = Err.GetException()
        ' The log entry uses "Schedule" as its module label and the method name as its location.
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "WriteReportLevelOptions", "")
        ' Resume clears the error state and continues at CopyCleanup, where the stored exception
        ' is thrown again.
        Resume CopyCleanup

    End Sub

#Region "Shared Folder"

    ''' <summary>
    ''' 'For Saving Shared Folder Data to database
    ''' </summary>
    Private Sub WriteSharedFoldersList()

        ' Errors are handled as in WriteReportLevelOptions. The first error is logged, cleanup
        ' runs and the error is raised to the caller.
        On Error GoTo CopyFailed
        ' Follows the same pattern as the error variable in WriteReportLevelOptions. It survives
        ' the Resume so that cleanup can throw it again.
        Dim objCopyError As Exception = Nothing

        Dim blnConnectionFlgCopyFromSharedFolders As Boolean
        Dim blnConnectionFlgCopyToSharedFolders As Boolean

        Dim objConCopyFromSharedFolders As Object = Nothing
        Dim objConCopyToSharedFolders As Object = Nothing

        Dim objRstCopyFromSharedFolders As Object
        Dim objRstCopyToSharedFolders As Object

        Dim strSQLCopyFromSharedFolders As String

        objRstCopyFromSharedFolders = Nothing
        objRstCopyToSharedFolders = Nothing

        blnConnectionFlgCopyFromSharedFolders = False
        blnConnectionFlgCopyToSharedFolders = False

        Dim vblnRecordsetFlgCopyFromSharedFolders As Boolean
        Dim vblnRecordsetFlgCopyToSharedFolders As Boolean

        vblnRecordsetFlgCopyFromSharedFolders = False
        vblnRecordsetFlgCopyToSharedFolders = False

        ' The branch and the connection targets are the same as in WriteReportLevelOptions. Only
        ' the table differs.
        If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then

            blnConnectionFlgCopyFromSharedFolders = OpenConnection(objConCopyFromSharedFolders, CurrentPath("ARKInfo.src", True))
            blnConnectionFlgCopyToSharedFolders = OpenConnection(objConCopyToSharedFolders, _dataHandler.DbName("Reports"))

            ' The source rows are filtered by the current task and by the report name from
            ' _recordset.
            strSQLCopyFromSharedFolders = "SELECT * FROM [tblSharedFoldersList]" &
                            " WHERE TaskName = " & Quotes(_taskName) & _
                            " AND ReportID = " & Quotes(_recordset("Report Name").value)


            vblnRecordsetFlgCopyFromSharedFolders = OpenRecordSet(objRstCopyFromSharedFolders, strSQLCopyFromSharedFolders,
                objConCopyFromSharedFolders, CursorType.adOpenForwardOnly, LockType.adLockReadOnly, CursorLocation.adUseClient)

            ' The empty WHERE 1=2 recordset on an optimistic server-side cursor is used only to
            ' append new shared-folder rows.
            vblnRecordsetFlgCopyToSharedFolders = OpenRecordSet(objRstCopyToSharedFolders, "SELECT * FROM [tblSharedFoldersList]" & _
                           " WHERE 1=2", objConCopyToSharedFolders, _
                           CursorType.adOpenForwardOnly, LockType.adLockOptimistic, CursorLocation.adUseServer)

        Else
            'Open Connection To Copy From
            blnConnectionFlgCopyFromSharedFolders = OpenDBConnectionEx(objConCopyFromSharedFolders, ADConnectionManager.GetSQLDBName)
            'Open Connection To Copy To
            blnConnectionFlgCopyToSharedFolders = OpenDBConnectionEx(objConCopyToSharedFolders, _dataHandler.SingleSQLDbName("Reports"))

            ' In SQL mode the source table is the prefix from GetSQLTablesName plus
            ' "InfotblSharedFoldersList".
            strSQLCopyFromSharedFolders = "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName & "InfotblSharedFoldersList]" & _
                           " WHERE TaskName = " & Quotes(_taskName) & _
                            " AND ReportID = " & Quotes(_recordset("Report Name").value)

            vblnRecordsetFlgCopyFromSharedFolders = OpenRecordsetEx(objConCopyFromSharedFolders, objRstCopyFromSharedFolders,
                strSQLCopyFromSharedFolders)

            ' The target table puts Gstr_TableTimeStamp between the prefix and
            ' "tblSharedFoldersList".
            vblnRecordsetFlgCopyToSharedFolders = OpenRecordsetEx(objConCopyToSharedFolders, objRstCopyToSharedFolders,
                "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName & _dataHandler.Gstr_TableTimeStamp & "tblSharedFoldersList]" &
                       " WHERE 1=2")


        End If

        ' The copy runs only when both connections and both recordsets opened. The closes that
        ' follow are nested in the same way as in WriteReportLevelOptions.
        If blnConnectionFlgCopyFromSharedFolders Then
            If blnConnectionFlgCopyToSharedFolders Then
                If vblnRecordsetFlgCopyFromSharedFolders Then
                    If vblnRecordsetFlgCopyToSharedFolders Then

                        ' An empty source result skips the loop, so nothing is appended.
                        While Not (objRstCopyFromSharedFolders.EOF)

                            'Add New
                            objRstCopyToSharedFolders.AddNew()

                            'Copy the data objRstCopyFromSharedFolders the New Task id into objRstCopyToSF
                            objRstCopyToSharedFolders("TaskName").Value = objRstCopyFromSharedFolders("TaskName").Value
                            ' Each of these columns must exist in both the source and target
                            ' schemas. A missing column sends control to CopyFailed with the rows
                            ' already written left in place.
                            objRstCopyToSharedFolders("ReportID").Value = objRstCopyFromSharedFolders("ReportID").Value
                            objRstCopyToSharedFolders("Server Name").Value = objRstCopyFromSharedFolders("Server Name").Value
                            objRstCopyToSharedFolders("Folder Path").Value = objRstCopyFromSharedFolders("Folder Path").Value
                            objRstCopyToSharedFolders("Folder Level").Value = objRstCopyFromSharedFolders("Folder Level").Value
                            objRstCopyToSharedFolders("Include subFolders").Value = objRstCopyFromSharedFolders("Include subFolders").Value
                            objRstCopyToSharedFolders("DomainName").Value = objRstCopyFromSharedFolders("DomainName").Value

                            'Call the function to Save
                            objRstCopyToSharedFolders.Update()

                            ' Advancing the forward-only source is the only thing that ends the
                            ' loop.
                            objRstCopyFromSharedFolders.MoveNext()

                        End While
                        'For BE Access
                        If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then

                            CloseRecordset(objRstCopyToSharedFolders)

                            'For BE SQL
                        Else
                            CloseRecordsetEx(objRstCopyToSharedFolders)
                        End If
                    End If

                    If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                        CloseRecordset(objRstCopyFromSharedFolders)
                    Else
                        CloseRecordsetEx(objRstCopyFromSharedFolders)
                    End If
                End If

                ' The target connection is closed before the source connection, as in the first
                ' method.
                If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                    CloseConnection(objConCopyToSharedFolders)
                Else
                    CloseDBConnectionEx(objConCopyToSharedFolders)
                End If
            End If
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseConnection(objConCopyFromSharedFolders)
            Else
                CloseDBConnectionEx(objConCopyFromSharedFolders)
            End If
        End If

' Cleanup works as in WriteReportLevelOptions: each object still referenced is closed with the
' helper for the current back end, and errors during closing are ignored.
CopyCleanup:
        On Error Resume Next
        If Not objRstCopyFromSharedFolders Is Nothing Then
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseRecordset(objRstCopyFromSharedFolders)
            Else
                CloseRecordsetEx(objRstCopyFromSharedFolders)
            End If
        End If

        If Not objRstCopyToSharedFolders Is Nothing Then
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseRecordset(objRstCopyToSharedFolders)
            Else
                CloseRecordsetEx(objRstCopyToSharedFolders)
            End If
        End If

        If Not objConCopyFromSharedFolders Is Nothing Then
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseConnection(objConCopyFromSharedFolders)
            Else
                CloseDBConnectionEx(objConCopyFromSharedFolders)
            End If
        End If

        If Not objConCopyToSharedFolders Is Nothing Then
            If BackEndDatabase = gEnmBackEndDatabase.BEAccess Then
                CloseConnection(objConCopyToSharedFolders)
            Else
                CloseDBConnectionEx(objConCopyToSharedFolders)
            End If
        End If

        On Error GoTo 0
        ' The first error is thrown again only after every resource has been released.
        If objCopyError IsNot Nothing Then Throw objCopyError
        Exit Sub
CopyFailed:
        ' The exception must be taken before Resume clears Err.
        objCopyError = Err.GetException()
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "WriteSharedFoldersList", "")
        ' Control goes back to cleanup, so a failed copy still closes its connections before the
        ' error reaches the caller.
        Resume CopyCleanup

    End Sub

#End Region

End Class
