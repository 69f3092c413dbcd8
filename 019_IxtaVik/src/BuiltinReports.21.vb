' Turns the permission-name lists gathered for one user or group on one share folder into
' line-break-separated text and stores them in the folder security table. The back end decides the
' path. With the data-table back end, a row is added through a recordset over the PowerSearch.dat
' file. With SQL Server, the values go to CreateFolderSearchBulkInsertQuery, whose output is
' joined and passed to InsertSearchBulkFolderSecuritySQL. The inheritance type and the IsBasic
' flag pick which lists fill which columns, and nothing is stored when every list is empty.
Imports ARKWECommon

Partial Public Class BuiltinReports

#Region " Fields - Constants"
    ' <summary>
    ' Suffix appended to a SID to form the dictionary key for inherited allow entries.
    ' </summary>
    ' <summary>
    ' Compared, ignoring case, with the inheritance type to choose the not-inherited permission
    ' lists.
    ' </summary>
    ' <summary>
    ' Value written to the Inherited column for entries found under the inherited keys.
    ' </summary>

#End Region

#Region "Search all permissions for FullControl"
    ''' <summary>
    ''' Callers supply six lists. The N and IN variants are chosen by inheritance type, while IE and
    ''' E feed the basic or special columns. Failures are logged and not passed on, so the caller
    ''' gets no signal that storing did not happen.
    ''' </summary>
    Private Sub StoreSearchPermissionsCompacted1(Username As String, ByRef strShareName As String, ByRef strShareFolderName As String, ByRef strFolderPath As String, strServerName As String, additionsIE As List(Of String), additionsE As List(Of String), additionsIN As List(Of String), additionsN As List(Of String), DirCurrentSID As String, strAccessControlType As String, strInherited As String, strObjectType As String, strInheritanceType As String, extrasIN As List(Of String), extrasN As List(Of String), IsBasic As Boolean)
        Dim IsConnected As Boolean = False
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing

        Dim strQuery As String = String.Empty
        Dim strCurrentPath As String = String.Empty

        Dim IsValid As Boolean = False
        Dim IsStored As Boolean = False
        ' Each builder collects one list with every entry followed by vbCrLf, so a list of Read
        ' and Write becomes Read CRLF Write CRLF, and an empty list leaves an empty string.
        Dim sbAdditionsE As New System.Text.StringBuilder
        Dim sbAdditionsIE As New System.Text.StringBuilder
        Dim sbAdditionsIN As New System.Text.StringBuilder
        Dim sbAdditionsN As New System.Text.StringBuilder
        Dim sbExtrasIN As New System.Text.StringBuilder
        Dim sbExtrasN As New System.Text.StringBuilder


        Try
            ' With ExactPermissions set, additionsE is not joined, so every column and argument
            ' fed from sbAdditionsE receives empty text.
            If ExactPermissions = False Then
                For Each permissionE As String In additionsE
                    If String.IsNullOrEmpty(sbAdditionsE.ToString) = False Then
                        sbAdditionsE.Append(permissionE).Append(vbCrLf)
                    Else
                        sbAdditionsE.Append(permissionE).Append(vbCrLf)
                    End If
                Next
            End If

            For Each permissionIE As String In additionsIE
                If String.IsNullOrEmpty(sbAdditionsIE.ToString) = False Then
                    sbAdditionsIE.Append(permissionIE).Append(vbCrLf)
                Else
                    sbAdditionsIE.Append(permissionIE).Append(vbCrLf)
                End If
            Next

            For Each permissionIN As String In additionsIN
                If String.IsNullOrEmpty(sbAdditionsIN.ToString) = False Then
                    sbAdditionsIN.Append(permissionIN).Append(vbCrLf)
                Else
                    sbAdditionsIN.Append(permissionIN).Append(vbCrLf)
                End If
            Next

            For Each extraIN As String In extrasIN
                If String.IsNullOrEmpty(sbExtrasIN.ToString) = False Then
                    sbExtrasIN.Append(extraIN).Append(vbCrLf)
                Else
                    sbExtrasIN.Append(extraIN).Append(vbCrLf)
                End If
            Next


            For Each permissionN As String In additionsN
                If String.IsNullOrEmpty(sbAdditionsN.ToString) = False Then
                    sbAdditionsN.Append(permissionN).Append(vbCrLf)
                Else
                    sbAdditionsN.Append(permissionN).Append(vbCrLf)
                End If
            Next
            For Each extraN As String In extrasN
                If String.IsNullOrEmpty(sbExtrasN.ToString) = False Then
                    sbExtrasN.Append(extraN).Append(vbCrLf)
                Else
                    sbExtrasN.Append(extraN).Append(vbCrLf)

                End If
            Next


            ' The row is stored only when at least one of the six lists has an entry; otherwise no
            ' connection is opened and nothing is written.
            If (additionsIE.Count > 0 OrElse additionsE.Count > 0 OrElse additionsIN.Count > 0 OrElse additionsN.Count > 0) OrElse (extrasN.Count > 0 OrElse extrasIN.Count > 0) Then
                ' Any BackEndDatabase value other than DataTable or SqlServer stores nothing.
                If (ADConnectionManager.BackEndDatabase = BackEndDatabases.DataTable) Then
                    IsConnected = mGlob.OpenConnection(objConnection, Me.CurrentPath("PowerSearch.dat"))
                    ' The data file receives strCurrentPath from GetSharePathFromUNCPathForStoring, while the SQL
                    ' branch is passed strFolderPath unchanged.
                    GetSharePathFromUNCPathForStoring(strFolderPath, strCurrentPath)
                    If IsConnected Then
                        ' The condition 1=2 matches no rows, so the recordset opens empty and is
                        ' used only to append the new row.
                        strQuery = ("SELECT * FROM  " & g_strFolderSecurityTable & " Where 1=2")
                        IsValid = mGlob.OpenRecordSet(objRecordset, strQuery, objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                        If IsValid Then
                            objRecordset.AddNew()
                            objRecordset("TaskName") = ReportName
                            objRecordset("Host Name") = strServerName
                            objRecordset("SecShareName") = strShareName
                            objRecordset("SecFolder/FileName") = strShareFolderName
                            objRecordset("SecFolder/FilePath") = strCurrentPath
                            objRecordset("User/Group Name") = Username

                            ' Not basic and not inherited writes the N lists, and not basic with
                            ' any other inheritance type writes the IN lists. Basic writes IE to
                            ' Permissions and E to Additional Permissions whatever the inheritance
                            ' type. For example, IsBasic False with an inheritance type differing
                            ' from NOTINHERITED puts the sbAdditionsIN text in Permissions.
                            If String.Equals(strInheritanceType, BuiltinReports.NOTINHERITED, StringComparison.InvariantCultureIgnoreCase) Then
                                If IsBasic = False Then
                                    objRecordset("Permissions") = sbAdditionsN.ToString
                                    objRecordset("Extra Permissions") = sbExtrasN.ToString
                                Else
                                    objRecordset("Permissions") = sbAdditionsIE.ToString
                                    objRecordset("Additional Permissions") = sbAdditionsE.ToString
                                End If
                            Else
                                If IsBasic = False Then
                                    objRecordset("Permissions") = sbAdditionsIN.ToString
                                    objRecordset("Extra Permissions") = sbExtrasIN.ToString
                                Else
                                    objRecordset("Permissions") = sbAdditionsIE.ToString
                                    objRecordset("Additional Permissions") = sbAdditionsE.ToString
                                End If
                            End If


                            ' Only non-basic rows fill the Special columns, reusing the IE and E
                            ' text that basic rows put in Permissions and Additional Permissions
                            ' instead.
                            If IsBasic = False Then
                                objRecordset("Special Permissions") = sbAdditionsIE.ToString
                                objRecordset("Special Extra Permissions") = sbAdditionsE.ToString
                            End If

                            objRecordset("SID") = DirCurrentSID
                            objRecordset("Access Control Type") = strAccessControlType
                            objRecordset("Inherited") = strInherited
                            objRecordset("Object Type") = strObjectType

                            ' A nonzero Err.Number cancels the pending row and logs it under the
                            ' Storedata label.
                            If Err.Number Then
                                IsStored = False
                                objRecordset.CancelUpdate()
                                mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchCompactedPermissions-Storedata")
                            End If
                            ' Update commits the appended row to the data file table.
                            objRecordset.Update()
                            IsStored = True
                        End If
                    End If
                ElseIf (ADConnectionManager.BackEndDatabase = BackEndDatabases.SqlServer) Then
                    ' AccessList is handed to CreateFolderSearchBulkInsertQuery and read
                    ' afterwards, so its entries come only from that call.
                    Dim AccessList As New List(Of String)
                    Dim perms As String = String.Empty
                    Dim addtionperms As String = String.Empty
                    ' The SQL branch picks perms by inheritance type alone and passes IsBasic on
                    ' to CreateFolderSearchBulkInsertQuery.
                    If String.Equals(strInheritanceType, BuiltinReports.NOTINHERITED, StringComparison.InvariantCultureIgnoreCase) Then
                        perms = sbAdditionsN.ToString
                        addtionperms = sbExtrasN.ToString
                    Else
                        perms = sbAdditionsIN.ToString
                        addtionperms = sbExtrasIN.ToString
                    End If
                    CreateFolderSearchBulkInsertQuery(g_strFolderSecurityTable, strServerName, strShareName, strShareFolderName, strFolderPath, Username, sbAdditionsIE.ToString, sbAdditionsE.ToString, DirCurrentSID, strAccessControlType, strInherited, strObjectType, AccessList, perms, strInheritanceType, addtionperms, IsBasic)
                    Dim Access As String = String.Empty
                    ' Entries are joined with semicolons, so two items A and B go out as A;B, and
                    ' with no entries the insert call is skipped.
                    If AccessList.Count > 0 Then
                        Access = String.Join(";", AccessList.ToArray())
                        InsertSearchBulkFolderSecuritySQL(g_strFolderSecurityTable, Access)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged through the Err object's number and description and are not
            ' rethrown.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchCompactedPermissions")
        Finally
            ' The recordset and the connection are closed on every path, a failed Update included.
            mGlob.CloseRecordset(objRecordset, True)
            mGlob.CloseConnection(objConnection)
        End Try
    End Sub


#End Region
End Class
