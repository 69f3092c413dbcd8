' Gathers share, folder and file permission data from a server and stores one row per permission
' entry in a report table. CollectAllShares and CollectObjects only copy their arguments into
' fields and shared globals, then show a modal ProcessingDialog that is given this instance as its
' data collector. GetFileDetails splits a pipe-delimited share list, opens a server session when
' credentials are set, and walks each share through fnFindSubFileDetails, which either traverses
' the full tree or a depth-limited list of subfolders. Each row is written by a Store* function,
' through an Access recordset or, for any other back end, a parameterized SQL Server insert.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports System.IO
Imports System.Security.AccessControl

Partial Public Class BuiltinReports
    ''' <summary>
    ''' Target server for CollectObjects. It is kept in a field because the dialog receives only
    ''' this instance, not the arguments.
    ''' </summary>
    Private mstrServerName As String
    Private mstrDBServer As String
    ''' <summary>
    ''' Credentials for the server session. GetFileDetails opens a session only when both this and
    ''' mstrDBUserName are non-empty.
    ''' </summary>
    Private mstrDBPassword As String
    Private mstrDBUserName As String
    ''' <summary>
    ''' True when CollectAllShares is run in domain mode; stored next to the credential arrays.
    ''' </summary>
    Private mblnIsDomain As Boolean
    ''' <summary>
    ''' Folder currently being processed. It is shared by the folder and file walks so the status
    ''' display and the skip-self test in their loops compare against the same value.
    ''' </summary>
    Private mstrCurrentFolderPath As String
    ''' <summary>
    ''' Local copy of the dialog's cancel flag, refreshed before each share and each folder so a
    ''' running walk can stop early.
    ''' </summary>
    Private mblnCollectionCanceled As Boolean
    ''' <summary>
    ''' Enumeration depth passed to CollectObjects. The walk routines take their depth as a
    ''' parameter instead.
    ''' </summary>
    Private mlngEnumFolderDepth As Long
    ''' <summary>
    ''' Parallel arrays from CollectAllShares: server names with their matching local user names and
    ''' passwords, kept at the same index.
    ''' </summary>
    Private mvarServerNames() As Object
    Private mvarUserNames() As Object
    Private mvarPasswords() As Object
    ''' <summary>
    ''' Domain names with matching domain user names and passwords, also index-aligned with one
    ''' another.
    ''' </summary>
    Private mvarDomainNames() As Object
    Private mvarDomUserNames() As Object
    Private mvarDomPasswords() As Object

    ''' <summary>
    ''' Entry point for the all-shares report. It records the database, report key, credential
    ''' arrays and domain flag, then hands control to the processing dialog. Errors are logged
    ''' rather than raised to the caller.
    ''' </summary>
    Public Sub CollectAllShares(ByVal VarServerNames() As Object, ByVal VarUserNames() As Object, _
                                ByVal varPasswords() As Object, ByVal VarDomainNames() As Object, _
                                ByVal varDomUserNames() As Object, ByVal varDomPasswords() As Object, _
                                ByVal blnCollectPerm As Boolean, ByVal blnIsDomain As Boolean, _
                                ByVal DatabaseName As String, ByVal ReportID As String)

        On Error GoTo ErrorHandler

        mstrDBServer = DatabaseName
        ' The report ID is stored as the table key used by the collection code.
        mstrTabName = ReportID

        mvarServerNames = VarServerNames
        mvarUserNames = VarUserNames
        mvarPasswords = varPasswords
        mvarDomainNames = VarDomainNames
        mvarDomUserNames = varDomUserNames
        mvarDomPasswords = varDomPasswords
        mblnIsDomain = blnIsDomain

        objProcessingDlg = New ProcessingDialog

        Dim ProcessDlg As New ProcessDialog
        ProcessDlg.Text = "Working"

        objProcessingDlg.ProgressDialog = ProcessDlg
        objProcessingDlg.ShowProgressBar(False)
        objProcessingDlg.DataCollectorObject = Me
        ' A non-interactive run ("N") puts the dialog in schedule mode. GetFileDetails reads this
        ' mode to decide whether to enable background-worker progress and cancellation.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(False)
        ' ShowDialog is modal, so the method does not continue until the dialog closes. Only then
        ' is the progress window disposed.
        objProcessingDlg.ShowDialog()
        ProcessDlg.Dispose()

        Exit Sub
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CollectObjects")
    End Sub

    ''' <summary>
    ''' Entry point for a single-server permission report. Every argument goes into a field or
    ''' global (share list, subfolder flag, depth, hide-identical flag, table names) because the
    ''' dialog is given only this instance.
    ''' </summary>
    Public Sub CollectObjects(ByVal strServerName As String, ByVal CollectionKey As String, ByVal varShareFoldersList As String, ByVal EnumerateSubFolders As Boolean, ByVal varEnumShareFolderslevel As Short, ByVal PassedHideIdenticalPermissons As Boolean, ByVal DatabaseName As String, ByVal strTableName1 As String, ByVal strTableName2 As String)

        On Error GoTo ErrorHandler

        mstrServerName = strServerName
        mstrDBServer = DatabaseName

        ' The share list is pipe-delimited in the same form GetFileDetails splits.
        ShareFolderPath = varShareFoldersList
        EnumerateSubFolder = EnumerateSubFolders
        mlngEnumFolderDepth = varEnumShareFolderslevel
        HideIdenticalPermissions = PassedHideIdenticalPermissons
        mstrTabName = CollectionKey
        ' Main and folder-security table names are shared globals, so a later collection run
        ' writes to whichever tables were set last.
        g_strMainTable = strTableName1
        g_strFolderSecurityTable = strTableName2

        objProcessingDlg = New ProcessingDialog

        Dim ProcessDlg As New ProcessDialog
        ProcessDlg.Text = "Working"

        objProcessingDlg.ProgressDialog = ProcessDlg
        objProcessingDlg.ShowProgressBar(False)
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(False)
        objProcessingDlg.ShowDialog()
        ProcessDlg.Dispose()

        Exit Sub
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CollectObjects")
    End Sub

#Region " Permission Tracker Object "

    ''' <summary>
    ''' Walks every share in varShareFoldersList and stores file and folder permissions for each
    ''' one. The session opened here is always removed in Finally, even when collection fails
    ''' part-way.
    ''' </summary>
    Public Sub GetFileDetails(ByVal StrServerName As String, ByVal CollectionKey As String, ByVal varShareFoldersList As String, ByVal EnumerateSubFolders As Boolean, _
                                   ByVal varEnumShareFolderslevel As Short, ByVal blnHideIdenticalPermissons As Boolean, _
                                   ByVal DatabaseName As String, ByVal strTableName1 As String, ByVal strTableName2 As String)

        Dim varArrShareFolder As Dictionary(Of String, String)
        ' Single-element separator array, as required by the String.Split overload that takes
        ' StringSplitOptions.
        Dim varSeparator(0) As String
        Dim varShares() As String
        Dim varCount As Integer
        Dim _SessionID As Long


        varArrShareFolder = New Dictionary(Of String, String)
        varSeparator(0) = "|"
        varCount = 0
        ' Zero means no session. EstablishSession fills in the ID, and RemoveSession receives the
        ' same value in Finally.
        _SessionID = 0

        Try
            objProcessingDlg.SetTitle("Collecting data...")
            ' Sets the normal arrow cursor while the dialog shows progress.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow

            g_strMainTable = strTableName1
            g_strFolderSecurityTable = strTableName2

            ' Textboxes from the dialog that ShowStatus updates with the current report item and
            ' folder.
            PermissionReportFolderTexboxORG = objProcessingDlg.GetReportNameIndicatorTextControl()
            PermissionReportFolderProcessingTexboxORG = objProcessingDlg.GetReportItemIndicatorTextControl()

            ' RemoveEmptyEntries drops blanks, so "a||b" gives two entries, not three. The list is
            ' read as pairs of entries.
            varShares = varShareFoldersList.Split(varSeparator, StringSplitOptions.RemoveEmptyEntries)
            ' The session is only opened when both credential fields hold text. Otherwise the
            ' current process identity is used for the UNC access.
            If Not String.IsNullOrEmpty(mstrDBUserName) And Not String.IsNullOrEmpty(mstrDBPassword) Then
                Utilities.EstablishSession(StrServerName, mstrDBUserName, mstrDBPassword, _SessionID, 0)
            End If
            ' Progress reporting and cancellation are switched on for the background worker only
            ' in interactive mode.
            If objProcessingDlg.IsScheduleMode = False Then
                ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
                ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            ' Steps by two through the pairs and uses the second entry of each pair as the
            ' directory. For "A|\\srv\A|B|\\srv\B" the loop visits indexes 0 and 2 and passes
            ' "\\srv\A" and "\\srv\B".
            For varCount = 0 To varShares.Length - 1 Step 2
                If varCount <= varShares.Length Then
                    ' The cancel flag is read from the dialog before each share, so a cancel takes
                    ' effect between shares.
                    mblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                    If mblnCollectionCanceled Then Exit For
                    ' The server name is turned into a UNC host prefix ("\\" plus the name).
                    ' StartPath is empty for a top-level share.
                    fnFindSubFileDetails("\\" & StrServerName, varShares(varCount + 1), EnumerateSubFolders, varEnumShareFolderslevel, blnHideIdenticalPermissons, String.Empty)
                End If
            Next

        Catch ex As Exception
            ' Any failure ends the whole loop. The remaining shares are skipped, and only the log
            ' entry records it.
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetShareFilePermissions")
        Finally
            Utilities.RemoveSession(StrServerName, _SessionID)
        End Try
    End Sub

    ''' <summary>
    ''' Stores permissions for one folder, then for its subfolders. Depth 0 means a full traversal
    ''' through TraverseDirectory. Any other depth uses FindSubFolderPermissions to fill a list,
    ''' limited by that depth, and stores each entry in turn.
    ''' </summary>
    Private Sub FindSubFolderDetails(ByVal ServerName As String, ByVal varDirectory As String, ByVal blnEnumerateSubFolders As Boolean, ByVal varEnumShareFolderslevel As Int64, ByVal blnHideIdenticalPermissons As Boolean, ByVal StartPath As String)

        Dim varDirectories As New List(Of String)

        Try

            mstrCurrentFolderPath = varDirectory

            ' Status shows the share root as both the report and the current item before its own
            ' permissions are read.
            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)
            ' The starting folder is stored first. This is why the loop below skips any entry
            ' equal to it.
            GetFolderObjectPermissions(ServerName, mstrCurrentFolderPath, blnHideIdenticalPermissons, StartPath)

            If varEnumShareFolderslevel = 0 Then

                TraverseDirectory(blnEnumerateSubFolders, mstrCurrentFolderPath, ServerName, blnHideIdenticalPermissons)

            Else
                FindSubFolderPermissions(varDirectory, varEnumShareFolderslevel, varDirectories)

                For Each strDirectory As String In varDirectories
                    mblnCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                    ' The cancel flag is checked for each subfolder, so a long share can be
                    ' stopped part-way.
                    If mblnCollectionCanceled Then Exit For
                    ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(strDirectory), "", False)
                    ' The listing may include the starting folder. Skipping it avoids writing its
                    ' permission rows twice.
                    If Not String.Equals(strDirectory, mstrCurrentFolderPath) Then

                        GetFolderObjectPermissions(ServerName, strDirectory, blnHideIdenticalPermissons, StartPath)

                    End If
                Next

            End If


        Catch ex As Exception
            ' Error 5 is logged with fixed access-denied text in place of the runtime description.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Acess is denied", "Built-in Reports", "FindSubFolderDetails")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "FindSubFolderDetails")
            End If

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Writes one permission entry for a folder. With an Access back end it adds a row through an
    ''' ADO-style recordset in the report database file. Otherwise it delegates to
    ''' StoreFolderSecurityDetailsSQL. It returns True only when a row was saved.
    ''' </summary>
    Private Function StoreBasicFolderSecurity(ByVal strTableName As String, ByVal HostName As String, ByVal ShareName As String, ByVal FolderName As String, _
                                       ByVal FolderPath As String, ByVal UserName As String, ByVal Permission As String, ByVal InheritFromParent As String, _
                                       ByVal varApplytoString As String, ByVal DatasourceName As String, ByVal varSIDName As String, ByVal SecurityType As String, ByVal DatabaseName As String) As Boolean

        Dim DBConnection As Object
        Dim DBRecordSet As Object
        Dim varReturn As Boolean
        Dim strSQL As String
        Dim strValues As String

        DBConnection = Nothing
        DBRecordSet = Nothing
        varReturn = False
        strSQL = String.Empty
        strValues = String.Empty

        Try

            If ADConnectionManager.BackEndDatabase = BackEndDBTypeEnum.AccessDB Then

                ' Turns the UNC folder path into the share-relative form stored in SecFolderPath.
                ' The converted value, not FolderPath itself, is what gets written.
                GetSharePathFromUNCPathForStoring(FolderPath, strValues)

                Dim strCurrentPath As String = String.Empty

                ' Resource reports and built-in reports are kept in separate Access files, chosen
                ' by IsResourceReport.
                If IsResourceReport Then

                    strCurrentPath = CurrentPath("ARKResource.ark")

                Else

                    strCurrentPath = CurrentPath("ARKBR.ark")

                End If


                If OpenConnection(DBConnection, strCurrentPath) Then
                    ' The condition "1=2" matches no rows, so the recordset carries only the
                    ' table's column layout, which AddNew needs for the new row.
                    strSQL = "SELECT * FROM " & strTableName & " Where 1=2"
                    If OpenRecordSet(DBRecordSet, strSQL, DBConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then

                        ' Clears any earlier error so the Err.Number check below reflects only the
                        ' field assignments.
                        Err.Clear()
                        DBRecordSet.AddNew()
                        DBRecordSet("Host Name") = HostName
                        DBRecordSet("SecShareName") = ShareName
                        DBRecordSet("SecFolderName") = FolderName
                        DBRecordSet("SecFolderPath") = strValues
                        DBRecordSet("User Name") = UserName

                        ' When a SID name is supplied it prefixes the permission, for example
                        ' "Everyone" and "Full Control" become "Everyone - Full Control". Blank or
                        ' whitespace-only names leave the permission alone.
                        If Not String.IsNullOrWhiteSpace(varSIDName) Then
                            DBRecordSet("Security") = varSIDName & " - " & Permission
                        Else
                            DBRecordSet("Security") = Permission
                        End If

                        DBRecordSet("Inherited") = InheritFromParent
                        DBRecordSet("Apply To") = varApplytoString 'ApplyTo

                        ' If any assignment set an error, the pending row is cancelled and nothing
                        ' is saved. Otherwise Update commits it.
                        If Err.Number <> 0 Then
                            varReturn = False
                            DBRecordSet.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecurity-Storedata")
                        Else
                            DBRecordSet.Update()

                            varReturn = True
                        End If
                    End If
                    ' The recordset is closed inside the connection block, so it is only closed
                    ' when a connection was opened.
                    CloseRecordset(DBRecordSet, True)
                End If
                CloseConnection(DBConnection)

            Else

                varReturn = StoreFolderSecurityDetailsSQL(strTableName, HostName, ShareName, FolderName, FolderPath, _
                UserName, Permission, InheritFromParent, varApplytoString, DatasourceName, varSIDName, SecurityType, DatabaseName)

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFolderSecurity")
            ' Closes whatever was opened before the exception so the database file is not left
            ' held open.
            If DBRecordSet IsNot Nothing Then CloseRecordset(DBRecordSet, True)
            If DBConnection IsNot Nothing Then CloseConnection(DBConnection)

        Finally
            DBConnection = Nothing
            DBRecordSet = Nothing
            strValues = Nothing
        End Try

        ' The result stays False unless the Update branch was reached.
        StoreBasicFolderSecurity = varReturn
    End Function

    ''' <summary>
    ''' SQL Server version of the folder-row insert. Table and database names are concatenated into
    ''' the statement, while all eight values go in as parameters. It returns True only when
    ''' ExecuteNonQuery completes without setting an error.
    ''' </summary>
    Private Function StoreFolderSecurityDetailsSQL(ByVal strTableName As String, ByVal HostName As String, ByVal ShareName As String, ByVal FolderName As String, _
                                      ByVal FolderPath As String, ByVal UserName As String, ByVal Permission As String, ByVal InheritFromParent As String, _
                                      ByVal varApplytoString As String, ByVal DatasourceName As String, ByVal varSIDName As String, ByVal SecurityType As String, ByVal DatabaseName As String) As Boolean

        Dim DBConnection As SqlClient.SqlConnection
        Dim cmdDB As SqlClient.SqlCommand
        Dim varReturn As Boolean
        Dim strSQL As String
        Dim strValues As String
        Dim strSQL1 As String

        varReturn = False
        strSQL = String.Empty
        strValues = String.Empty
        strSQL1 = String.Empty
        ' The connection object is created before Try so Finally can always dispose it.
        DBConnection = New SqlClient.SqlConnection

        Try

            ' As with the Access path, the share-relative path, not the raw UNC path, is stored.
            GetSharePathFromUNCPathForStoring(FolderPath, strValues)
            strSQL = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName & "].dbo." & strTableName & " Where 1=2"

            If OpenSQLConnection(DBConnection, ADConnectionManager.GetSQLDBName) Then

                ' Column names with spaces or slashes are bracketed. The column order must match
                ' the values list in the statement.
                strSQL1 = "Insert into [" & ADConnectionManager.GetSQLDBName & "].dbo." & strTableName & "([Host Name],[SecShareName],[SecFolderName],[SecFolderPath],[User Name],[Security] ,[Inherited],[Apply To]) values (" & _
                          "@HostName,@ShareName,@FolderName,@FolderPath,@UserName,@Security,@Inherited,@ApplyTo )"

                cmdDB = New SqlClient.SqlCommand(strSQL1, DBConnection)
                ' If(CObj(x), DBNull.Value) sends DBNull for a Nothing string, so missing values
                ' are stored as SQL NULL rather than failing the parameter.
                cmdDB.Parameters.AddWithValue("@HostName", If(CObj(HostName), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@ShareName", If(CObj(ShareName), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@FolderName", If(CObj(FolderName), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@FolderPath", If(CObj(strValues), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@UserName", If(CObj(UserName), DBNull.Value))
                ' Only the permission is stored in Security here. The SID prefix used in the
                ' Access path is not applied.
                cmdDB.Parameters.AddWithValue("@Security", If(CObj(Permission), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@Inherited", If(CObj(InheritFromParent), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@ApplyTo", If(CObj(varApplytoString), DBNull.Value))
                Err.Clear()
                cmdDB.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    varReturn = False
                    cmdDB.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderSecurityDetailsSQL")
                Else
                    varReturn = True
                End If
            End If

            ' Closes the connection after the insert. The Dispose in Finally also covers the path
            ' where an exception skips this line.
            CloseSQLConnection(DBConnection, True)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFolderSecurityDetailsSQL")
        Finally
            If DBConnection IsNot Nothing Then DBConnection.Dispose()
            DBConnection = Nothing
            cmdDB = Nothing
            strValues = Nothing
        End Try

        StoreFolderSecurityDetailsSQL = varReturn

    End Function

    ''' <summary>
    ''' File-level walk for one share. It stores file object permissions for the starting folder,
    ''' then either traverses the whole tree when the depth is 0 or processes the list that
    ''' FindSubFileLevelsPermissions builds, limited by the depth. Its loop does not poll the cancel
    ''' flag, so cancellation is seen by GetFileDetails between shares.
    ''' </summary>
    Private Sub fnFindSubFileDetails(ByVal ServerName As String, ByVal varDirectory As String, ByVal blnEnumerateSubFolders As Boolean, ByVal varEnumShareFolderslevel As Int64, ByVal blnHideIdenticalPermissons As Boolean, ByVal StartPath As String)

        Dim varDirectories As New List(Of String)
        Dim varIsInherit As Boolean = False
        Dim varSignature As String = String.Empty
        Dim varCompanyOwned As Boolean = False
        Try

            mstrCurrentFolderPath = varDirectory

            ShowStatus(mstrCurrentFolderPath, mstrCurrentFolderPath, "", False)
            ' The starting folder is stored before its children, and the loop below skips it so it
            ' is not stored twice.
            StoreFileobjectPermission(ServerName, mstrCurrentFolderPath, blnHideIdenticalPermissons)


            If varEnumShareFolderslevel = 0 Then

                ' TraverseDirectoryWithFile takes no subfolder flag, unlike the folder walk's
                ' TraverseDirectory.
                TraverseDirectoryWithFile(mstrCurrentFolderPath, ServerName, blnHideIdenticalPermissons)

            Else
                FindSubFileLevelsPermissions(varDirectory, varEnumShareFolderslevel, varDirectories)

                For Each strDirectory As String In varDirectories

                    ShowStatus(mstrCurrentFolderPath, System.IO.Path.GetFileName(strDirectory), "", False)

                    ' Same skip-self test as the folder walk, with the string arguments in the
                    ' opposite order.
                    If Not String.Equals(mstrCurrentFolderPath, strDirectory) Then

                        StoreFileobjectPermission(ServerName, strDirectory, blnHideIdenticalPermissons)

                    End If

                Next

            End If


        Catch ex As Exception
            ' As in the folder walk, error 5 gets a fixed access-denied message in the log.
            If Err.Number = 5 Then
                WriteToLog(Err.Number, "Access is denied", "Built-in Reports", "FindSubFileDetails")
            Else
                WriteToLog(Err.Number, Err.Description, "Built-in Reports", "FindSubFileDetails")
            End If

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' File or folder counterpart of StoreBasicFolderSecurity. The flow is the same, but the name
    ''' and path go into the combined "SecFolder/FileName" and "SecFolder/FilePath" columns, so it
    ''' must target a table that has those columns.
    ''' </summary>
    Private Function StoreBasicFileSecuirty(ByVal strTableName As String, ByVal HostName As String, ByVal ShareName As String, ByVal FolderName As String, _
                                        ByVal FolderPath As String, ByVal UserName As String, ByVal Permission As String, ByVal InheritFromParent As String, _
                                        ByVal varApplytoString As String, ByVal DatasourceName As String, ByVal varSIDName As String, ByVal SecurityType As String, ByVal DatabaseName As String) As Boolean


        Dim DBConnection As Object
        Dim DBRecordSet As Object
        Dim varReturn As Boolean
        Dim strSQL As String
        Dim strValues As String

        DBConnection = Nothing
        DBRecordSet = Nothing
        varReturn = False
        strSQL = String.Empty
        strValues = String.Empty

        Try

            ' Any back end other than Access goes to the SQL Server insert below.
            If ADConnectionManager.BackEndDatabase = BackEndDBTypeEnum.AccessDB Then

                GetSharePathFromUNCPathForStoring(FolderPath, strValues)

                Dim strCurrentPath As String = String.Empty

                If IsResourceReport Then

                    strCurrentPath = CurrentPath("ARKResource.ark")

                Else

                    strCurrentPath = CurrentPath("ARKBR.ark")

                End If


                If OpenConnection(DBConnection, strCurrentPath) Then
                    ' The empty recordset gives a schema-only row template for AddNew, as in the
                    ' folder version.
                    strSQL = "SELECT * FROM " & strTableName & " Where 1=2"
                    If OpenRecordSet(DBRecordSet, strSQL, DBConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then

                        Err.Clear()
                        DBRecordSet.AddNew()
                        DBRecordSet("Host Name") = HostName
                        DBRecordSet("SecShareName") = ShareName
                        DBRecordSet("SecFolder/FileName") = FolderName
                        DBRecordSet("SecFolder/FilePath") = strValues
                        DBRecordSet("User Name") = UserName

                        ' A SID name, when present, prefixes the permission in the form "name -
                        ' permission".
                        If Not String.IsNullOrWhiteSpace(varSIDName) Then
                            DBRecordSet("Security") = varSIDName & " - " & Permission
                        Else
                            DBRecordSet("Security") = Permission
                        End If

                        DBRecordSet("Inherited") = InheritFromParent
                        DBRecordSet("Apply To") = varApplytoString ' ApplyTo

                        ' An error during the assignments cancels the new row, so a partly filled
                        ' record is never saved.
                        If Err.Number <> 0 Then
                            varReturn = False
                            DBRecordSet.CancelUpdate()
                            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileSecurity(Storedata)")
                        Else
                            DBRecordSet.Update()
                            varReturn = True
                        End If
                    End If
                    CloseRecordset(DBRecordSet, True)

                End If
                CloseConnection(DBConnection)

            Else
                varReturn = StoreBasicFileSecuirtySQL(strTableName, HostName, ShareName, FolderName, FolderPath, _
                UserName, Permission, InheritFromParent, varApplytoString, DatasourceName, varSIDName, SecurityType, DatabaseName)

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFileSecuirty")
            ' Cleanup on exception. Objects still Nothing were never opened and are left alone.
            If DBRecordSet IsNot Nothing Then CloseRecordset(DBRecordSet, True)
            If DBConnection IsNot Nothing Then CloseConnection(DBConnection)

        Finally
            DBConnection = Nothing
            DBRecordSet = Nothing
            strSQL = Nothing
            strValues = Nothing
        End Try

        StoreBasicFileSecuirty = varReturn
    End Function

    ''' <summary>
    ''' SQL Server insert for the file-level table. It matches StoreFolderSecurityDetailsSQL except
    ''' for the two combined name and path columns, and it returns True only when the insert
    ''' completes.
    ''' </summary>
    Private Function StoreBasicFileSecuirtySQL(ByVal strTableName As String, ByVal HostName As String, ByVal ShareName As String, ByVal FolderName As String, _
                                      ByVal FolderPath As String, ByVal UserName As String, ByVal Permission As String, ByVal InheritFromParent As String, _
                                      ByVal varApplytoString As String, ByVal DatasourceName As String, ByVal varSIDName As String, ByVal SecurityType As String, ByVal DatabaseName As String) As Boolean

        Dim DBConnection As SqlClient.SqlConnection
        Dim cmdDB As SqlClient.SqlCommand
        Dim varReturn As Boolean
        Dim strSQL As String
        Dim strValues As String
        Dim strSQL1 As String

        varReturn = False
        strSQL = String.Empty
        strValues = String.Empty
        strSQL1 = String.Empty

        DBConnection = New SqlClient.SqlConnection

        Try

            GetSharePathFromUNCPathForStoring(FolderPath, strValues)
            strSQL = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName & "].dbo." & strTableName & " Where 1=2"

            If OpenSQLConnection(DBConnection, ADConnectionManager.GetSQLDBName) Then
                ' The slash in the column names requires brackets, and the order must line up with
                ' the parameter list.
                strSQL1 = "Insert into [" & ADConnectionManager.GetSQLDBName & "].dbo." & strTableName & "([Host Name],[SecShareName],[SecFolder/FileName],[SecFolder/FilePath],[User Name],[Security] ,[Inherited],[Apply To]) values (" & _
                          "@HostName,@ShareName,@FolderName,@FolderPath,@UserName,@Security,@Inherited,@ApplyTo )"

                cmdDB = New SqlClient.SqlCommand(strSQL1, DBConnection)
                cmdDB.Parameters.AddWithValue("@HostName", If(CObj(HostName), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@ShareName", If(CObj(ShareName), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@FolderName", If(CObj(FolderName), DBNull.Value))
                ' The converted share-relative path fills @FolderPath, and a Nothing result
                ' becomes NULL.
                cmdDB.Parameters.AddWithValue("@FolderPath", If(CObj(strValues), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@UserName", If(CObj(UserName), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@Security", If(CObj(Permission), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@Inherited", If(CObj(InheritFromParent), DBNull.Value))
                cmdDB.Parameters.AddWithValue("@ApplyTo", If(CObj(varApplytoString), DBNull.Value))
                Err.Clear()
                cmdDB.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    varReturn = False
                    cmdDB.Cancel()
                    WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFileSecuirtySQL(Storedata)")
                Else
                    varReturn = True
                End If
            End If
            ' Closes the connection after the insert, with Dispose in Finally as a fallback when
            ' an exception skips this line.
            CloseSQLConnection(DBConnection, True)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreBasicFileSecuirtySQL")
        Finally
            If DBConnection IsNot Nothing Then DBConnection.Dispose()
            DBConnection = Nothing
            cmdDB = Nothing
            strSQL = Nothing
            strValues = Nothing
        End Try

        StoreBasicFileSecuirtySQL = varReturn
    End Function

#End Region

End Class
