' Writes the properties of shared files and folders, and each account's effective rights on them,
' into report tables. SELLETOCommon.ADConnectionManager.BackEndDatabase picks the storage path: 0
' adds rows directly through an ADO-style recordset, and 1 routes through StoreFilePropertiesSQL
' or builds grant strings for InsertBulkFileSecurity. The permission methods read a dictionary
' keyed by a SID string plus a suffix, merge the inherited and non-inherited allow and deny
' strings, and turn the result into one row per right. The path helpers derive share names and
' parent paths from UNC paths. Failures are logged through WriteToLog and not rethrown.
Partial Public Class BuiltinReports


    ''' <summary>
    ''' Returns True only when a row was added and updated on back end 0, or when
    ''' StoreFilePropertiesSQL reports success. A failed OpenConnection or OpenRecordSet leaves the
    ''' result at the Boolean default, False. Any back end value other than 0 takes the SQL branch.
    ''' </summary>
    Private Function StoreFileProperties(ByVal tableName As String, ByVal hostName As String, ByVal shareName As String, ByVal resourceName As String, ByVal resourceType As String, ByVal uncPath As String, ByVal owner As String) As Boolean
        Dim connection As Object = Nothing
        Dim recordset As Object = Nothing
        Dim query As String = String.Empty
        Dim resourcePath As String = String.Empty
        Try
            If (SELLETOCommon.ADConnectionManager.BackEndDatabase = 0) Then
                ' The parent path is computed only for back end 0. Back end 1 passes the raw UNC
                ' path to StoreFilePropertiesSQL.
                GetSharePathFromUNCPathForStoring(uncPath, resourcePath)
                ' DatabaseName is not local, so a database swapped here stays swapped after this
                ' call, and later calls open the swapped file.
                If (Not IsValidFileSize(CurrentPath(DatabaseName))) Then
                    DatabaseName = SwapDatabase(DatabaseName)
                End If
                If (SELLETOCommon.mGlob.OpenConnection(connection, CurrentPath(DatabaseName))) Then
                    ' The condition 1=2 matches no rows, so the recordset holds only the table's
                    ' columns, and AddNew appends the single new row.
                    query = "SELECT * FROM " & tableName & " Where 1=2"
                    If (SELLETOCommon.mGlob.OpenRecordSet(recordset, query, connection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)) Then
                        ' Clearing Err first means the check after the field assignments sees only
                        ' errors raised by those assignments.
                        Err.Clear()
                        recordset.AddNew()
                        recordset("Host Name") = hostName
                        recordset("Share Name") = shareName
                        recordset("Folder or File Name") = resourceName
                        recordset("Folder or File Type") = resourceType
                        recordset("Folder or File Path") = resourcePath
                        recordset("Owner") = owner

                        ' When a field assignment fails, the pending row is cancelled so no
                        ' partial record is written.
                        If (Err.Number <> 0) Then
                            recordset.CancelUpdate()
                            StoreFileProperties = False
                            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileProperties-RecorStore")
                        Else
                            recordset.Update()
                            StoreFileProperties = True
                        End If
                    End If
                    ' The recordset is closed whether or not OpenRecordSet succeeded, and the
                    ' connection likewise below.
                    SELLETOCommon.mGlob.CloseRecordset(recordset, True)
                End If
                SELLETOCommon.mGlob.CloseConnection(connection)
            Else
                StoreFileProperties = StoreFilePropertiesSQL(tableName, hostName, shareName, resourceName, resourceType, uncPath, owner)
            End If
        Catch ex As Exception
            StoreFileProperties = False
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreFileProperties")
            ' Only objects that were actually created are closed, because the failure may come
            ' before either one is opened.
            If recordset IsNot Nothing Then SELLETOCommon.mGlob.CloseRecordset(recordset, True)
            If connection IsNot Nothing Then SELLETOCommon.mGlob.CloseConnection(connection)
        Finally
            connection = Nothing
            recordset = Nothing
            resourcePath = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the effective rights of one SID on one resource and stores them with the caller's
    ''' accessSource. The ByRef arguments are only read. Each value in permissions is a
    ''' "#"-separated list of right names, as the Split on "#" below and the appended admin rights
    ''' show.
    ''' </summary>
    Private Sub StoreEffectivePermissionForUser_File(ByVal permissions As Dictionary(Of String, String), ByRef sid As String, ByRef shareName As String, ByRef resourceName As String, ByRef resourceType As String, ByRef accessSource As String)
        Dim grants As List(Of String)
        Dim rights() As String
        Dim allowRights As String = String.Empty
        Dim allowNonInherited As String
        Dim combinedRights As String
        Dim effectiveRights As String
        Dim builder As System.Text.StringBuilder
        Dim denyRights As String = String.Empty
        combinedRights = String.Empty
        builder = New System.Text.StringBuilder
        allowNonInherited = String.Empty
        Dim denyNonInherited As String = String.Empty
        effectiveRights = String.Empty
        grants = New List(Of String)
        Dim accountType As String
        Dim userName As String
        Dim identifier As System.Security.Principal.SecurityIdentifier
        Dim grantList As String
        Try
            allowRights = String.Empty
            denyRights = String.Empty
            combinedRights = String.Empty

            ' Dictionary.TryGetValue sets the output to Nothing when the key is missing, so a SID
            ' with no deny entry takes part below with an empty deny list.
            permissions.TryGetValue(sid & ALLOW, allowRights)
            permissions.TryGetValue(sid & DENY, denyRights)

            permissions.TryGetValue(sid & "$AllowNI", allowNonInherited)
            permissions.TryGetValue(sid & "$DenyNI", denyNonInherited)

            allowRights = RemoveRepeatedPermissionsFromString(allowRights)
            denyRights = RemoveRepeatedPermissionsFromString(denyRights)
            allowNonInherited = RemoveRepeatedPermissionsFromString(allowNonInherited)
            denyNonInherited = RemoveRepeatedPermissionsFromString(denyNonInherited)

            ' The inherited allow and deny lists are merged first. The merged result is then added
            ' to the non-inherited allow list and merged again with the non-inherited deny list,
            ' so the non-inherited entries are applied last.
            InterSectGrouprights(allowRights, denyRights, combinedRights)

            allowNonInherited = allowNonInherited + combinedRights

            InterSectGrouprights(allowNonInherited, denyNonInherited, effectiveRights)
            effectiveRights = RemoveRepeatedPermissionsFromString(effectiveRights)

            ' combinedRights is reused to hold the deduplicated final set, which is what gets
            ' split into rows.
            combinedRights = ""
            combinedRights = combinedRights + effectiveRights
            combinedRights = RemoveRepeatedPermissionsFromString(combinedRights)
            ' The SecurityIdentifier constructor throws on a malformed SID string. The Catch below
            ' then logs it and nothing is stored for this SID.
            identifier = New System.Security.Principal.SecurityIdentifier(sid)
            userName = String.Empty
            accountType = String.Empty
            TranslateAccountSid(identifier, AssignedServerName, userName, accountType)
            ' Only accounts that TranslateAccountSid reports as "User" and that pass
            ' IsMemberOfAdminstrator get the two extra rights. Groups are never given them here.
            If accountType = "User" Then
                If IsMemberOfAdminstrator(userName) Then
                    combinedRights = combinedRights & "Read Permissions#Change Permissions#"
                End If
            End If
            ' A trailing "#" leaves an empty last element. For example, "Read#Write#" splits into
            ' "Read", "Write" and "", so the loops below write two rows and skip the empty one.
            rights = Split(combinedRights, "#")
            ' A back end value other than 0 or 1 writes nothing for this SID.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                ' When IsEmptyList returns True, a row with an empty right is written in addition to the
                ' rows below.
                If IsEmptyList(rights) Then
                    StoreFileSecuirty(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, "", "", "", accessSource)
                End If
                ' When IsFullControl returns True, a single "Full control" row replaces the individual
                ' rights.
                If IsFullControl(rights) Then
                    StoreFileSecuirty(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, "Full control", "", "", accessSource)
                Else
                    For i As Integer = 0 To rights.Length - 1
                        If Not rights(i) = "" Then
                            StoreFileSecuirty(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, rights(i), "", "", accessSource)
                        End If
                    Next
                End If
            ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                If IsEmptyList(rights) Then
                    CreateFileSecBulkInsertQuery(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, "", "", "", accessSource, grants)
                End If
                If IsFullControl(rights) Then
                    CreateFileSecBulkInsertQuery(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, "Full control", "", "", accessSource, grants)
                Else
                    For i As Integer = 0 To rights.Length - 1
                        If Not rights(i) = "" Then
                            CreateFileSecBulkInsertQuery(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, rights(i), "", "", accessSource, grants)
                        End If
                    Next
                End If
            End If

            ' On back end 1 the rows only collect into grants, and InsertBulkFileSecurity receives them joined with
            ' ";". Here InsertBulkFileSecurity is called even with an empty list. The group variant skips it in that
            ' case.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                grantList = String.Empty
                If grants.Count > 0 Then
                    grantList = String.Join(";", grants.ToArray)
                End If
                InsertBulkFileSecurity(g_strFolderSecurityTable, grantList)
            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreEffectivePermissionForUser_File")
        End Try
    End Sub

    ''' <summary>
    ''' Does the same merge as StoreEffectivePermissionForUser_File for every SID key in groups.
    ''' Each row is tagged "Explicitly assigned group", and no administrator check is made. On back
    ''' end 1, all groups share one grants list, so one bulk insert covers the whole resource.
    ''' </summary>
    Private Sub StoreEffectivePermission_File(ByVal permissions As Dictionary(Of String, String), ByRef groups As Dictionary(Of String, String), ByRef shareName As String, ByRef resourceName As String, ByRef resourceType As String)
        Dim grants As List(Of String)
        Dim rights() As String
        Dim allowRights As String = String.Empty
        Dim allowNonInherited As String
        Dim combinedRights As String
        Dim effectiveRights As String
        Dim builder As System.Text.StringBuilder
        Dim denyRights As String = String.Empty
        combinedRights = String.Empty
        builder = New System.Text.StringBuilder
        allowNonInherited = String.Empty
        Dim denyNonInherited As String = String.Empty
        effectiveRights = String.Empty
        grants = New List(Of String)
        Dim userName As String
        Dim identifier As System.Security.Principal.SecurityIdentifier
        Dim grantList As String

        Try
            ' Keys of groups are SID strings and their values are not read. The Try is outside the
            ' loop, so a failure on one group skips all later groups and also skips the final InsertBulkFileSecurity
            ' call.
            For Each entry As String In groups.Keys

                allowRights = String.Empty
                denyRights = String.Empty
                combinedRights = String.Empty

                ' Each TryGetValue overwrites its variable, including with Nothing when the key is
                ' absent, so the non-inherited lists do not carry values over from the previous
                ' group.
                permissions.TryGetValue(entry & ALLOW, allowRights)
                permissions.TryGetValue(entry & DENY, denyRights)

                permissions.TryGetValue(entry & "$AllowNI", allowNonInherited)
                permissions.TryGetValue(entry & "$DenyNI", denyNonInherited)

                allowRights = RemoveRepeatedPermissionsFromString(allowRights)
                denyRights = RemoveRepeatedPermissionsFromString(denyRights)
                allowNonInherited = RemoveRepeatedPermissionsFromString(allowNonInherited)
                denyNonInherited = RemoveRepeatedPermissionsFromString(denyNonInherited)

                InterSectGrouprights(allowRights, denyRights, combinedRights)

                allowNonInherited = allowNonInherited + combinedRights

                InterSectGrouprights(allowNonInherited, denyNonInherited, effectiveRights)
                effectiveRights = RemoveRepeatedPermissionsFromString(effectiveRights)

                combinedRights = ""
                combinedRights = combinedRights + effectiveRights
                combinedRights = RemoveRepeatedPermissionsFromString(combinedRights)
                identifier = New System.Security.Principal.SecurityIdentifier(entry)
                userName = String.Empty
                ' Only the account name is resolved here, from the SID's canonical string form.
                ' The account type is not needed because no group gets extra rights.
                TranslateAccountSidWithoutType(identifier.Value, AssignedServerName, userName)
                rights = Split(combinedRights, "#")
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                    If IsEmptyList(rights) Then
                        StoreFileSecuirty(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, "", "", "", "Explicitly assigned group")
                    End If
                    If IsFullControl(rights) Then
                        StoreFileSecuirty(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, "Full control", "", "", "Explicitly assigned group")

                    Else
                        For i As Integer = 0 To rights.Length - 1
                            If Not rights(i) = "" Then
                                StoreFileSecuirty(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, rights(i), "", "", "Explicitly assigned group")
                            End If
                        Next
                    End If
                ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                    If IsEmptyList(rights) Then
                        CreateFileSecBulkInsertQuery(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, "", "", "", "Explicitly assigned group", grants)
                    End If
                    If IsFullControl(rights) Then
                        CreateFileSecBulkInsertQuery(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, "Full control", "", "", "Explicitly assigned group", grants)
                    Else
                        For i As Integer = 0 To rights.Length - 1
                            If Not rights(i) = "" Then
                                CreateFileSecBulkInsertQuery(g_strFolderSecurityTable, AssignedServerName, shareName, resourceName, resourceType, userName, rights(i), "", "", "Explicitly assigned group", grants)
                            End If
                        Next
                    End If
                End If
            Next

            ' Unlike the per-user variant, InsertBulkFileSecurity is not called when no group
            ' produced a row.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                grantList = String.Empty
                If grants.Count > 0 Then
                    grantList = String.Join(";", grants.ToArray)
                    InsertBulkFileSecurity(g_strFolderSecurityTable, grantList)
                End If
            End If

        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreEffectivePermission_File")
        End Try
    End Sub

    ''' <summary>
    ''' File.Exists returns False for directories and also for paths that are missing or cannot be
    ''' read, so any path that is not a readable file is classed as TYPE_FOLDER.
    ''' </summary>
    Private Sub CheckResourceType(ByVal resourcePath As String, ByRef resourceType As String)
        Try
            If System.IO.File.Exists(resourcePath) Then
                resourceType = TYPE_FILE
            Else
                resourceType = TYPE_FOLDER
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "CheckResourceType")
        End Try
    End Sub

    ''' <summary>
    ''' Strips the leading "\\" from a UNC path. For example, "\\srv\share\f.txt" gives
    ''' "srv\share\f.txt". A path without that prefix leaves strShareName as the caller passed it. A
    ''' Nothing path throws inside the Try and is only logged.
    ''' </summary>
    Public Sub GetShareFolderNameFromUNCPathForFile(ByVal ShareFolderUNCPath As String, ByRef strShareName As String)

        Try
            If ShareFolderUNCPath.StartsWith("\\") Then
                strShareName = ShareFolderUNCPath.Remove(0, 2)
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetShareFolderNameFromUNCPathForFile")
        End Try
    End Sub

    ''' <summary>
    ''' If any step fails, sharePath keeps whatever value the caller passed in. StoreFileProperties
    ''' passes an empty string, so it would then store an empty path.
    ''' </summary>
    Private Sub GetSharePathFromUNCPathForStoring(ByVal uncPath As String, ByRef sharePath As String)
        Dim path As String = String.Empty
        Try
            ' When uncPath equals mstrCurrentFolderPath it is stored unchanged. Otherwise its parent directory is
            ' stored. For example, if GetShareFolderNameFromUNCPath gives "srv\share\a.txt", the
            ' result is "\\srv\share".
            If Not String.Equals(mstrCurrentFolderPath, uncPath) Then
                path = GetShareFolderNameFromUNCPath(uncPath)
                path = System.IO.Path.GetDirectoryName(path)
                ' Path.GetDirectoryName works on the prefix-less form, so the UNC "\\" prefix is
                ' added back before the result is returned.
                path = "\\" + path
                sharePath = path
            Else
                sharePath = uncPath
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "GetSharePathFromUNCPathForStoring")
        Finally
            path = Nothing
        End Try
    End Sub

End Class
