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
    Public Function SearchAllItemsForAllFullControlPermissions1(ByRef HoldingBasicPermssions As Dictionary(Of String, String), ByRef HoldingAdvancedPermissions As Dictionary(Of String, String), Username As String, strFolderPath As String, strCurrentSID As String, InheritanceType As String, strShareName As String, strShareFolderName As String, strServerName As String, ObjectType As String, IsBasic As Boolean) As Boolean
        Dim ListAllAdvanced As New List(Of String)
        Dim ListAllBasic As New List(Of String)
        Dim ADvancedPermissionValue As String = String.Empty
        Dim BasicPermissionValue As String = String.Empty
        Dim FullControlArray As String()
        Dim PermissionArray As String()
        Dim AllowFullControl As Boolean = False
        Dim MatchNotInherited As Boolean = False
        Dim MatchInherited As Boolean = False

        Dim AdvancedPermissionArray As String()

        ' Stored permission values are '#'-separated lists, and RemoveEmptyEntries drops blank
        ' segments, so "Read#FullControl#" splits to {"Read", "FullControl"}.
        FullControlArray = {"#"}

        Try
            ' InheritanceMode 0 reports both inherited and explicit entries, 1 reports only
            ' inherited ones and 2 only explicit ones. Any other value leaves all three flags
            ' False, so nothing is stored.
            If InheritanceMode = 0 Then
                AllowFullControl = True
            ElseIf InheritanceMode = 1 Then
                MatchInherited = True
            ElseIf InheritanceMode = 2 Then
                MatchNotInherited = True
            End If

            ' Keys are the SID plus a suffix. "$Allow" and "$Deny" hold inherited entries, which
            ' are stored with Inherited "Yes". "$AllowNI" and "$DenyNI" hold explicit entries,
            ' which are stored with Inherited "No".
            Select Case InheritanceType
                Case BuiltinReports.ALLOW_ONLY
                    If HoldingBasicPermssions.ContainsKey(strCurrentSID & BuiltinReports.ALLOW) Then
                        HoldingBasicPermssions.TryGetValue(strCurrentSID & BuiltinReports.ALLOW, BasicPermissionValue)
                        PermissionArray = BasicPermissionValue.Split(FullControlArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each actualPerm As String In PermissionArray
                            If actualPerm = "FullControl" Then
                                If (AllowFullControl Or MatchInherited) Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, actualPerm, strCurrentSID, BuiltinReports.ALLOW_ONLY, BuiltinReports.YES, ObjectType)
                                    ' Stop at the first match so one list yields at most one
                                    ' record, even if "FullControl" appears in it more than once.
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' Cleared between lookups. Each block reads the value only after its own
                    ' ContainsKey check succeeds.
                    BasicPermissionValue = String.Empty
                    If HoldingAdvancedPermissions.ContainsKey(strCurrentSID & BuiltinReports.ALLOW) Then
                        HoldingAdvancedPermissions.TryGetValue(strCurrentSID & BuiltinReports.ALLOW, BasicPermissionValue)
                        AdvancedPermissionArray = BasicPermissionValue.Split(FullControlArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each actualProm As String In AdvancedPermissionArray
                            If actualProm = "FullControl" Then
                                If (AllowFullControl Or MatchInherited) Then

                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, actualProm, strCurrentSID, BuiltinReports.ALLOW_ONLY, BuiltinReports.YES, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    PermissionArray = Nothing
                    AdvancedPermissionArray = Nothing

                    ' Explicit (not inherited) allow entries are only reported when the mode
                    ' includes explicit entries.
                    If HoldingBasicPermssions.ContainsKey(strCurrentSID & "$AllowNI") Then
                        HoldingBasicPermssions.TryGetValue(strCurrentSID & "$AllowNI", BasicPermissionValue)
                        PermissionArray = BasicPermissionValue.Split(FullControlArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each actualPerm As String In PermissionArray
                            If actualPerm = "FullControl" Then
                                If (AllowFullControl Or MatchNotInherited) Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, actualPerm, strCurrentSID, BuiltinReports.ALLOW_ONLY, BuiltinReports.NO, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    BasicPermissionValue = String.Empty
                    If HoldingAdvancedPermissions.ContainsKey(strCurrentSID & "$AllowNI") Then
                        HoldingAdvancedPermissions.TryGetValue(strCurrentSID & "$AllowNI", BasicPermissionValue)
                        AdvancedPermissionArray = BasicPermissionValue.Split(FullControlArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each actualProm As String In AdvancedPermissionArray
                            If actualProm = "FullControl" Then
                                If (AllowFullControl Or MatchNotInherited) Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, actualProm, strCurrentSID, BuiltinReports.ALLOW_ONLY, BuiltinReports.NO, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                ' The deny branch mirrors the allow branch, with DENY_ONLY as the access control
                ' type.
                Case BuiltinReports.DENY_ONLY
                    If HoldingBasicPermssions.ContainsKey(strCurrentSID & BuiltinReports.DENY) Then
                        HoldingBasicPermssions.TryGetValue(strCurrentSID & BuiltinReports.DENY, BasicPermissionValue)
                        PermissionArray = BasicPermissionValue.Split(FullControlArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each actualPerm As String In PermissionArray
                            If actualPerm = "FullControl" Then
                                If (AllowFullControl Or MatchInherited) Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, actualPerm, strCurrentSID, BuiltinReports.DENY_ONLY, BuiltinReports.YES, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    BasicPermissionValue = String.Empty
                    If HoldingAdvancedPermissions.ContainsKey(strCurrentSID & BuiltinReports.DENY) Then
                        HoldingAdvancedPermissions.TryGetValue(strCurrentSID & BuiltinReports.DENY, BasicPermissionValue)
                        AdvancedPermissionArray = BasicPermissionValue.Split(FullControlArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each actualProm As String In AdvancedPermissionArray
                            If actualProm = "FullControl" Then
                                If (AllowFullControl Or MatchInherited) Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, actualProm, strCurrentSID, BuiltinReports.DENY_ONLY, BuiltinReports.YES, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    PermissionArray = Nothing
                    AdvancedPermissionArray = Nothing

                    If HoldingBasicPermssions.ContainsKey(strCurrentSID & "$DenyNI") Then
                        HoldingBasicPermssions.TryGetValue(strCurrentSID & "$DenyNI", BasicPermissionValue)
                        PermissionArray = BasicPermissionValue.Split(FullControlArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each actualPerm As String In PermissionArray
                            If actualPerm = "FullControl" Then
                                If (AllowFullControl Or MatchNotInherited) Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, actualPerm, strCurrentSID, BuiltinReports.DENY_ONLY, BuiltinReports.NO, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    BasicPermissionValue = String.Empty
                    If HoldingAdvancedPermissions.ContainsKey(strCurrentSID & "$DenyNI") Then
                        HoldingAdvancedPermissions.TryGetValue(strCurrentSID & "$DenyNI", BasicPermissionValue)
                        AdvancedPermissionArray = BasicPermissionValue.Split(FullControlArray, StringSplitOptions.RemoveEmptyEntries)
                        For Each actualProm As String In AdvancedPermissionArray
                            If actualProm = "FullControl" Then
                                If (AllowFullControl Or MatchNotInherited) Then
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, actualProm, strCurrentSID, BuiltinReports.DENY_ONLY, BuiltinReports.NO, ObjectType)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

            End Select

        Catch ex As Exception


            ' The error is logged and not rethrown. Records stored before the failure stay stored.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchAllItemsForAllFullControlPermissions")
        End Try
    End Function

    ''' <summary>
    ''' Writes one finding row when at least one of the six lists has entries. The backend decides
    ''' whether it goes to the local data file or to SQL Server.
    ''' </summary>
    Private Sub StoreSearchPermissionsCompacted1(Username As String, ByRef strShareName As String, ByRef strShareFolderName As String, ByRef strFolderPath As String, strServerName As String, additionsIE As List(Of String), additionsE As List(Of String), additionsIN As List(Of String), additionsN As List(Of String), DirCurrentSID As String, strAccessControlType As String, strInherited As String, strObjectType As String, strInheritanceType As String, extrasIN As List(Of String), extrasN As List(Of String), IsBasic As Boolean)
        Dim IsConnected As Boolean = False
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing

        Dim strQuery As String = String.Empty
        Dim strCurrentPath As String = String.Empty

        Dim IsValid As Boolean = False
        Dim IsStored As Boolean = False
        Dim sbAdditionsE As New System.Text.StringBuilder
        Dim sbAdditionsIE As New System.Text.StringBuilder
        Dim sbAdditionsIN As New System.Text.StringBuilder
        Dim sbAdditionsN As New System.Text.StringBuilder
        Dim sbExtrasIN As New System.Text.StringBuilder
        Dim sbExtrasN As New System.Text.StringBuilder


        Try
            ' With ExactPermissions set, sbAdditionsE stays empty, so the Additional and Special
            ' Extra columns are written blank.
            If ExactPermissions = False Then
                For Each permissionE As String In additionsE
                    If String.IsNullOrEmpty(sbAdditionsE.ToString) = False Then
                        sbAdditionsE.Append(permissionE).Append(vbCrLf)
                    Else
                        sbAdditionsE.Append(permissionE).Append(vbCrLf)
                    End If
                Next
            End If

            ' Each list becomes CRLF-terminated text. {"Read", "Write"} becomes "Read" CRLF
            ' "Write" CRLF, and an empty list gives "".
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


            ' If every list is empty, no row is written, so matchless items leave no blank record.
            If (additionsIE.Count > 0 OrElse additionsE.Count > 0 OrElse additionsIN.Count > 0 OrElse additionsN.Count > 0) OrElse (extrasN.Count > 0 OrElse extrasIN.Count > 0) Then
                ' Only the DataTable and SqlServer backends store anything. With any other backend
                ' the lists are built and then dropped.
                If (ADConnectionManager.BackEndDatabase = BackEndDatabases.DataTable) Then
                    ' The connection is opened and closed once for each record written.
                    IsConnected = mGlob.OpenConnection(objConnection, Me.CurrentPath("PowerSearch.dat"))
                    ' The data file receives strCurrentPath from ResolveFolderPath, while the SQL
                    ' branch is passed strFolderPath unchanged.
                    ResolveFolderPath(strFolderPath, strCurrentPath)
                    If IsConnected Then
                        ' "Where 1=2" matches no rows. The recordset is opened only for its column
                        ' layout, so AddNew can append a row.
                        strQuery = ("SELECT * FROM  " & MtFKiZ & " Where 1=2")
                        IsValid = mGlob.OpenRecordSet(objRecordset, strQuery, objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                        If IsValid Then
                            objRecordset.AddNew()
                            objRecordset("TaskName") = ReportName
                            objRecordset("Host Name") = strServerName
                            objRecordset("SecShareName") = strShareName
                            objRecordset("SecFolder/FileName") = strShareFolderName
                            objRecordset("SecFolder/FilePath") = strCurrentPath
                            objRecordset("User/Group Name") = Username

                            ' The comparison ignores case. An inheritance type of "NI" takes the N
                            ' lists, and any other value takes the IN lists.
                            If String.Equals(strInheritanceType, BuiltinReports.NOTINHERITED, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Advanced rows put the N or IN lists in Permissions and Extra
                                ' Permissions. Basic rows put the IE and E lists in Permissions
                                ' and Additional Permissions.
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


                            ' Advanced rows also carry the IE and E lists in the Special columns,
                            ' so the Special columns are filled only for advanced results.
                            If IsBasic = False Then
                                objRecordset("Special Permissions") = sbAdditionsIE.ToString
                                objRecordset("Special Extra Permissions") = sbAdditionsE.ToString
                            End If

                            objRecordset("SID") = DirCurrentSID
                            objRecordset("Access Control Type") = strAccessControlType
                            objRecordset("Inherited") = strInherited
                            objRecordset("Object Type") = strObjectType

                            If Err.Number Then
                                IsStored = False
                                objRecordset.CancelUpdate()
                                mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchCompactedPermissions-Storedata")
                            End If
                            objRecordset.Update()
                            IsStored = True
                        End If
                        ' The recordset is closed whenever the connection opened, whether or not
                        ' it was valid. The connection itself is closed even if opening failed.
                        mGlob.CloseRecordset(objRecordset, True)
                    End If
                    mGlob.CloseConnection(objConnection)
                ElseIf (ADConnectionManager.BackEndDatabase = BackEndDatabases.SqlServer) Then
                    Dim AccessList As New List(Of String)
                    Dim perms As String = String.Empty
                    Dim addtionperms As String = String.Empty
                    ' The SQL branch picks perms by inheritance type alone and passes IsBasic on
                    ' to StoreSearchPermissionsToDatabase.
                    If String.Equals(strInheritanceType, BuiltinReports.NOTINHERITED, StringComparison.InvariantCultureIgnoreCase) Then
                        perms = sbAdditionsN.ToString
                        addtionperms = sbExtrasN.ToString
                    Else
                        perms = sbAdditionsIN.ToString
                        addtionperms = sbExtrasIN.ToString
                    End If
                    StoreSearchPermissionsToDatabase(MtFKiZ, strServerName, strShareName, strShareFolderName, strFolderPath, Username, sbAdditionsIE.ToString, sbAdditionsE.ToString, DirCurrentSID, strAccessControlType, strInherited, strObjectType, AccessList, perms, strInheritanceType, addtionperms, IsBasic)
                    Dim Access As String = String.Empty
                    ' Entries in AccessList are joined with ";" before the sequence update, so
                    ' {"a", "b"} becomes "a;b". If the list is empty, UpdateSearchSequence is not
                    ' called.
                    If AccessList.Count > 0 Then
                        Access = String.Join(";", AccessList.ToArray())
                        UpdateSearchSequence(MtFKiZ, Access)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures are logged under this name and swallowed, so the caller cannot tell whether
            ' the row was written.
            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "StoreSearchCompactedPermissions")
        End Try
    End Sub

    ''' <summary>
    ''' Matches the SID's advanced permission list against Me.AdvancedPermissions through
    ''' SearchForEqualityPermissions. Each entry that comes back is stored as its own record.
    ''' </summary>
    Public Function SearchForAdvancedPermissions_BACK(ByRef HoldingAdvancePerms As Dictionary(Of String, String), Username As String, strFolderPath As String, strCurrentSID As String, InheritanceType As String, strShareName As String, strShareFolderName As String, strServerName As String, ItemObejectType As String) As Boolean
        Dim AdvancedPermissionsValueHold As New List(Of String)
        Dim equal_ints As New List(Of String)
        Dim AdvancedPermissionsValue As String = String.Empty
        Try
            Select Case InheritanceType
                Case BuiltinReports.ALLOW_ONLY
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & BuiltinReports.ALLOW) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & BuiltinReports.ALLOW, AdvancedPermissionsValue)
                        ' An empty stored value skips the search, so no records are written for
                        ' it.
                        If String.IsNullOrEmpty(AdvancedPermissionsValue) = False Then
                            SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, AdvancedPermissionsValue, AdvancedPermissionsValueHold, equal_ints)
                            If AdvancedPermissionsValueHold.Count > 0 Then
                                For Each lim As String In AdvancedPermissionsValueHold
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lim, strCurrentSID, BuiltinReports.ALLOW_ONLY, BuiltinReports.YES, ItemObejectType)
                                Next
                            End If
                            ' Entries in equal_ints are stored only when ExactPermissions is
                            ' False.
                            If (equal_ints.Count > 0) And (ExactPermissions = False) Then
                                For Each liol As String In equal_ints
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, liol, strCurrentSID, BuiltinReports.ALLOW_ONLY, BuiltinReports.YES, ItemObejectType)
                                Next

                            End If
                        End If
                    End If


                Case BuiltinReports.DENY_ONLY
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & BuiltinReports.DENY) Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & BuiltinReports.DENY, AdvancedPermissionsValue)
                        If String.IsNullOrEmpty(AdvancedPermissionsValue) = False Then
                            SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, AdvancedPermissionsValue, AdvancedPermissionsValueHold, equal_ints)
                            If AdvancedPermissionsValueHold.Count > 0 Then
                                For Each lim As String In AdvancedPermissionsValueHold
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lim, strCurrentSID, BuiltinReports.DENY_ONLY, BuiltinReports.YES, ItemObejectType)
                                Next
                            End If
                            If (equal_ints.Count > 0) And (ExactPermissions = False) Then
                                For Each liol As String In equal_ints
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, liol, strCurrentSID, BuiltinReports.DENY_ONLY, BuiltinReports.YES, ItemObejectType)
                                Next

                            End If
                        End If
                    End If

                Case BuiltinReports.ALLOW_ONLY
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$AllowNI") Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$AllowNI", AdvancedPermissionsValue)
                        If String.IsNullOrEmpty(AdvancedPermissionsValue) = False Then
                            SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, AdvancedPermissionsValue, AdvancedPermissionsValueHold, equal_ints)
                            If AdvancedPermissionsValueHold.Count > 0 Then
                                For Each lim As String In AdvancedPermissionsValueHold
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lim, strCurrentSID, BuiltinReports.ALLOW_ONLY, BuiltinReports.NO, ItemObejectType)
                                Next
                            End If
                            If (equal_ints.Count > 0) And (ExactPermissions = False) Then
                                For Each liol As String In equal_ints
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, liol, strCurrentSID, BuiltinReports.ALLOW_ONLY, BuiltinReports.NO, ItemObejectType)
                                Next

                            End If
                        End If
                    End If

                Case BuiltinReports.DENY_ONLY
                    If HoldingAdvancePerms.ContainsKey(strCurrentSID & "$DenyNI") Then
                        HoldingAdvancePerms.TryGetValue(strCurrentSID & "$DenyNI", AdvancedPermissionsValue)
                        If String.IsNullOrEmpty(AdvancedPermissionsValue) = False Then
                            SearchForEqualityPermissions(Me.AdvancedPermissions, strCurrentSID, AdvancedPermissionsValue, AdvancedPermissionsValueHold, equal_ints)
                            If AdvancedPermissionsValueHold.Count > 0 Then
                                For Each lim As String In AdvancedPermissionsValueHold
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, lim, strCurrentSID, BuiltinReports.DENY_ONLY, BuiltinReports.NO, ItemObejectType)
                                Next
                            End If
                            If (equal_ints.Count > 0) And (ExactPermissions = False) Then
                                For Each liol As String In equal_ints
                                    StoreSearchPermissionsCompacted1(Username, strShareName, strShareFolderName, strFolderPath, strServerName, liol, strCurrentSID, BuiltinReports.DENY_ONLY, BuiltinReports.NO, ItemObejectType)
                                Next

                            End If
                        End If
                    End If


            End Select
        Catch ex As Exception


            mGlob.WriteToLog(Err.Number, Err.Description, "Built-in Reports", "SearchForAdvancedPermissions")
        End Try

    End Function


#End Region
End Class
