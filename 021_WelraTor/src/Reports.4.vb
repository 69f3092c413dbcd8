' Turns the selected report tab into the parts of an SQL query and a grid layout. Most properties
' strip the "Reports-" prefix from _dataHandler.GStr_Tab and branch on the remaining report ID to
' choose source tables, ORDER BY and GROUP BY text, and tab-separated grid headers. Query joins
' Fields, BuildReportQuery(_filterClause), GroupBy and OrderBy in that order, so every piece must
' begin with its own leading space. The Is... functions take a bare report ID instead of reading
' the tab, and BuildReportIdFilter adds a ReportID condition for the reports that read tblUser.
' The warning is disabled because GroupBy leaves its result unassigned for two report IDs.
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

Partial Public Class Reports


#Region "Data Members"


#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the ORDER BY clause for the current report, with a leading space so Query can append
    ''' it straight after the FROM/WHERE text.
    ''' </summary>
    Public ReadOnly Property OrderBy() As String
        Get
            ' Start at Nothing so any path that sets no clause still returns a defined value; in
            ' VB string concatenation Nothing acts as an empty string, so Query then gets no sort
            ' clause.
            OrderBy = Nothing
            With _dataHandler
                ' Replace removes every "Reports-" in the tab name, so "Reports-Report212" becomes
                ' "Report212" before matching.
                Select Case Replace(.GStr_Tab, "Reports-", "")
                    Case "Report212"
                        OrderBy = " ORDER BY [Folder or File Type] DESC"
                    Case "Report223"
                        ' The two spaces after ORDER BY do no harm, since SQL ignores the extra
                        ' whitespace.
                        OrderBy = " ORDER BY  [User Name], [Folder or File Type] DESC"
                    Case "Report214"
                        OrderBy = " ORDER BY [Sub-Folders], [User/Group Name]"
                    Case "Report224"
                        OrderBy = " ORDER BY [Sub-Folders], [User/Group Name]"
                    Case "Report215"
                        OrderBy = " ORDER BY [Folder or File Name],[Folder or File Type],[User/Group Name]"
                    Case "Report225"
                        OrderBy = " ORDER BY [Folder or File Name],[Folder or File Type],[User/Group Name]"
                    Case Else
                        ' Report IDs not listed above still get a fixed sort when IsSearchReport
                        ' is true, ordered by item name and then by user or group.
                        If IsSearchReport Then
                            OrderBy = " ORDER BY [Folder or File Name], [User/Group Name]"
                        Else
                            OrderBy = Nothing
                        End If
                End Select
            End With
        End Get
    End Property

    ''' <summary>
    ''' GroupBy adds nothing to the query on any path: Report222 and Report223 hit an empty Case and
    ''' return the default Nothing, and every other ID gets String.Empty. Both produce no text when
    ''' concatenated.
    ''' </summary>
    Public ReadOnly Property GroupBy() As String
        Get
            With _dataHandler
                Select Case Replace(.GStr_Tab, "Reports-", "")
                    Case "Report222", "Report223"
                    Case Else
                        GroupBy = String.Empty
                End Select
            End With
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            ' Unlike the other properties, this compares the full prefixed tab name.
            ' "Reports-Report18" is the only tab whose query runs without DISTINCT, so duplicate
            ' rows are kept for that report.
            If _dataHandler.GStr_Tab <> "Reports-Report18" Then
                ' Example for tab "Reports-Report212": "Select distinct " & Fields &
                ' BuildReportQuery(_filterClause) & "" & " ORDER BY [Folder or File Type] DESC".
                Query = "Select distinct " & Fields & BuildReportQuery(_filterClause) & GroupBy & OrderBy
            Else
                Query = "Select " & Fields & BuildReportQuery(_filterClause) & GroupBy & OrderBy
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same field list and FROM/WHERE text as Query, but without DISTINCT, GroupBy or OrderBy. It
    ''' suits callers that add their own ordering or only need the unsorted rows.
    ''' </summary>
    Public ReadOnly Property QueryWithoutOrder() As String
        Get
            QueryWithoutOrder = "Select  " & Fields & BuildReportQuery(_filterClause)
        End Get
    End Property

    ''' <summary>
    ''' Returns the source table names for the current report as a one- or two-element array. When
    ''' there are two, index 0 holds the item table and index 1 its matching security table.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            ' Only the IDs listed below assign an array, and the Clone call at the end needs one,
            ' so this property should only be read when the tab holds one of those IDs.
            Dim strTables() As String = Nothing
            With _dataHandler
                Select Case Replace(.GStr_Tab, "Reports-", "")
                    Case "Report1"
                        ReDim strTables(0)
                        strTables(0) = "tblTrust"
                    Case "Report2"
                        ReDim strTables(0)
                        strTables(0) = "tblOSDetails"
                    Case "Report3"
                        ReDim strTables(0)
                        strTables(0) = "tblDomainMaster"
                    Case "Report4"
                        ReDim strTables(0)
                        strTables(0) = "tblDomainMaster"
                    Case "Report5"
                        ReDim strTables(0)
                        strTables(0) = "tblAppServers"
                    Case "Report6"
                        ReDim strTables(0)
                        strTables(0) = "tblService"
                    Case "Report7"
                        ReDim strTables(0)
                        strTables(0) = "tblAudit"
                    ' These eight report IDs all read tblUser. BuildReportIdFilter lists the same
                    ' IDs and adds a ReportID condition, which is how their rows in that shared
                    ' table are kept apart.
                    Case "Report8", "Report9", "Report10", "Report11", "Report12", "Report13", "Report114", "Report15"
                        ReDim strTables(0)
                        strTables(0) = "tblUser"
                    Case "Report16"
                        ReDim strTables(0)
                        ' When BackEndDatabase is 1, the name is the result of GetSQLTablesName(),
                        ' then _dataHandler.Gstr_TableTimeStamp, then the base table name, all
                        ' wrapped in one pair of square brackets. For any other value, just the
                        ' bracketed base name is used.
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare]"
                        Else
                            strTables(0) = "[tblShare]"
                        End If
                    Case "Report17"
                        ' ReDim with upper bound 1 allocates two slots, index 0 and 1, for the
                        ' item table and its security table.
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShareSecurity]"
                        Else
                            strTables(0) = "[tblShare]"
                            strTables(1) = "[tblShareSecurity]"
                        End If
                    Case "Report18"
                        ReDim strTables(0)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblGroupMembers]"
                        Else
                            strTables(0) = "[tblGroupMembers]"
                        End If
                    Case "Report222"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            ' The brackets are required because these names contain hyphens, which
                            ' SQL would otherwise read as a minus sign.
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-Folders]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-FolderSecurity]"
                        Else
                            strTables(0) = "[tblUserGroups-Folders]"
                            strTables(1) = "[tblUserGroups-FolderSecurity]"
                        End If
                    Case "Report211"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-UserGroups]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-UserGroups-FolderSecurity]"
                        Else
                            strTables(0) = "[tblFolders-UserGroups]"
                            strTables(1) = "[tblFolders-UserGroups-FolderSecurity]"
                        End If
                    Case "Report223"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-Files]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-FileSecurity]"
                        Else
                            strTables(0) = "[tblUserGroups-Files]"
                            strTables(1) = "[tblUserGroups-FileSecurity]"
                        End If
                    Case "Report212"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-UserGroups]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-UserGroups-FileSecurity]"
                        Else
                            strTables(0) = "[tblFiles-UserGroups]"
                            strTables(1) = "[tblFiles-UserGroups-FileSecurity]"
                        End If
                    Case "Report213"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Users-FolderPermissions]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-User-FolderPermissionsSecurity]"
                        Else
                            strTables(0) = "[tblFolders-Users-FolderPermissions]"
                            strTables(1) = "[tblFolders-User-FolderPermissionsSecurity]"
                        End If
                    Case "Report214"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Users-EffectivePermissions]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-User-EffectivePermissionsSecurity]"
                        Else
                            strTables(0) = "[tblFolders-Users-EffectivePermissions]"
                            strTables(1) = "[tblFolders-User-EffectivePermissionsSecurity]"
                        End If
                    Case "Report224"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Specific-EffectivePermissions]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Specific-EffectivePermissionsSecurity]"
                        Else
                            strTables(0) = "[tblFolders-Specific-EffectivePermissions]"
                            strTables(1) = "[tblFolders-Specific-EffectivePermissionsSecurity]"
                        End If
                    Case "Report215"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Users-EffectivePermissions]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-User-EffectivePermissionsSecurity]"
                        Else
                            strTables(0) = "[tblFiles-Users-EffectivePermissions]"
                            strTables(1) = "[tblFiles-User-EffectivePermissionsSecurity]"
                        End If
                    Case "Report225"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Specific-EffectivePermissions]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Specific-EffectivePermissionsSecurity]"
                        Else
                            strTables(0) = "[tblFiles-Specific-EffectivePermissions]"
                            strTables(1) = "[tblFiles-Specific-EffectivePermissionsSecurity]"
                        End If
                    Case "Report255"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            ' The two power-search reports build their names differently: the
                            ' literal "PowerSearch" replaces the timestamp between the
                            ' GetSQLTablesName() prefix and the table name.
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "PowerSearchtblFolders-PowerSearch-Property]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "PowerSearchtblFolders-PowerSearch-Security]"
                        Else
                            strTables(0) = "[tblFolders-PowerSearch-Property]"
                            strTables(1) = "[tblFolders-PowerSearch-Security]"
                        End If
                    Case "Report256"
                        ReDim strTables(1)
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
                            strTables(0) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "PowerSearchtblFolders-AuditPowerSearch-Property]"
                            strTables(1) = "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "PowerSearchtblFolders-AuditPowerSearch-Security]"
                        Else
                            strTables(0) = "[tblFolders-AuditPowerSearch-Property]"
                            strTables(1) = "[tblFolders-AuditPowerSearch-Security]"
                        End If
                    ' From here on the tables are plain, unbracketed names used the same way
                    ' whatever BackEndDatabase holds.
                    Case "Report301"
                        ReDim strTables(0)
                        strTables(0) = "tblLoggedOnUsers"
                    Case "Report302"
                        ReDim strTables(0)
                        strTables(0) = "tblPrinter"
                    Case "Report303"
                        ReDim strTables(0)
                        strTables(0) = "tblDrive"
                    Case "Report304"
                        ReDim strTables(0)
                        strTables(0) = "tblScheduledTasks"
                    Case "Report305"
                        ReDim strTables(0)
                        strTables(0) = "tblInstalledApps"
                    Case "Report318"
                        ReDim strTables(0)
                        strTables(0) = "tblPrivileges"
                End Select
            End With
            ' Array.Clone returns Object, so DirectCast restores the String() type. The caller
            ' gets a separate array from the local one.
            Tables = DirectCast(strTables.Clone(), String())
        End Get
    End Property

    ''' <summary>
    ''' Builds the grid column header as a tab-separated string. Every header begins with vbTab,
    ''' which leaves the grid's first column without a caption.
    ''' </summary>
    Public ReadOnly Property GetGridHeader() As String
        Get
            Dim strHeader As String
            Dim arrCols() As String
            With _dataHandler
                Select Case Replace(.GStr_Tab, "Reports-", "")
                    Case "Report1"
                        strHeader = vbTab & "Domain Name" & vbTab & "Domain Name(T)"
                        ' Report1 passes Nothing as the extra-columns array, so
                        ' BuildTabDelimitedColumns receives only the fixed header text.
                        GetGridHeader = BuildTabDelimitedColumns(strHeader, Nothing)
                    Case "Report2"
                        ' Upper bound 3 gives four slots, and all four column names are filled in
                        ' before the array is passed to BuildTabDelimitedColumns together with the
                        ' fixed leading columns.
                        ReDim arrCols(3)
                        arrCols(0) = "OS Type"
                        arrCols(1) = "Server Type"
                        arrCols(2) = "Service Pack"
                        arrCols(3) = "Build Number"
                        strHeader = vbTab & "Domain" & vbTab & "Server Name"
                        GetGridHeader = BuildTabDelimitedColumns(strHeader, arrCols)
                        arrCols = Nothing
                    Case "Report3"
                        strHeader = vbTab & "Domain" & vbTab & "Server Name" & vbTab & "OS Type"
                        ' Reports with a fixed column set return the literal header directly and
                        ' skip BuildTabDelimitedColumns.
                        GetGridHeader = strHeader
                    Case "Report4"
                        strHeader = vbTab & "Domain" & vbTab & "DC Name" & vbTab & "DC Type" & vbTab & "OS Type"
                        GetGridHeader = strHeader
                    Case "Report5"
                        ReDim arrCols(3)
                        arrCols(0) = "IIS Server"
                        arrCols(1) = "Exchange Server"
                        arrCols(2) = "SQL Server"
                        strHeader = vbTab & "Domain" & vbTab & "Server Name" & vbTab & "OS Type"
                        GetGridHeader = BuildTabDelimitedColumns(strHeader, arrCols)
                        arrCols = Nothing
                    Case "Report6"
                        ReDim arrCols(2)
                        arrCols(0) = "TCP/IP Service"
                        arrCols(1) = "TELNET Service"
                        arrCols(2) = "FTP Service"
                        strHeader = vbTab & "Domain" & vbTab & "Server Name" & vbTab & "OS Type"
                        GetGridHeader = BuildTabDelimitedColumns(strHeader, arrCols)
                        arrCols = Nothing
                    Case "Report7"
                        strHeader = vbTab & "Domain" & vbTab & "Server Name" & vbTab & "OS Type" & vbTab & "Audit Enabled"
                        GetGridHeader = strHeader
                    Case "Report9"
                        strHeader = vbTab & "Domain or Server" & vbTab & "User Name" & vbTab & "Description"
                        GetGridHeader = strHeader
                    ' The three reports share one layout because they all read tblUser with the
                    ' same columns, including Status.
                    Case "Report11", "Report12", "Report13"
                        strHeader = vbTab & "Domain or Server" & vbTab & "User Name" & vbTab & "Description" & vbTab & "Status"
                        GetGridHeader = strHeader
                    Case "Report10", "Report8"
                        strHeader = vbTab & "Domain or Server" & vbTab & "Account Name" & vbTab & "Description"
                        GetGridHeader = strHeader
                    Case "Report114"
                        strHeader = vbTab & "Domain or Server" & vbTab & "Group Name" & vbTab & "Member Name" & vbTab & "Member Type"
                        GetGridHeader = strHeader
                    Case "Report15"
                        strHeader = vbTab & "Domain or Server" & vbTab & "Account Name" & vbTab & "Type" & vbTab & "Privilege"
                        GetGridHeader = strHeader
                    Case "Report16"
                        strHeader = vbTab & "Domain or Server" & vbTab & "Share Name" & vbTab & "Path" & vbTab & "Maximum Uses" & vbTab & "Comment"
                        GetGridHeader = strHeader
                    Case "Report17"
                        strHeader = vbTab & "Domain or Server" & vbTab & "Share Name" & vbTab & "Path" & vbTab & "User Name" & vbTab & "Security" & vbTab & "Maximum Uses" & vbTab & "Comment"
                        GetGridHeader = strHeader
                    Case "Report301"
                        ' The 300-series headers are assigned directly without the strHeader
                        ' local; the result has the same form as the other cases.
                        GetGridHeader = vbTab & "Domain or Server" & vbTab & "User Name"
                    Case "Report302"
                        GetGridHeader = vbTab & "Domain or Server" & vbTab & "Printer Name" & vbTab & "Share Name" & vbTab & "Port Name" & vbTab & "Driver Name" & vbTab & "Comment"
                    Case "Report303"
                        GetGridHeader = vbTab & "Domain or Server" & vbTab & "Drive" & vbTab & "Capacity (MB)" & vbTab & "Space Used (MB)" & vbTab & "Space Free (MB)"
                    Case "Report304"
                        GetGridHeader = vbTab & "Domain or Server" & vbTab & "Task Name" & vbTab & "Application" & vbTab & "Run As" & vbTab & "Schedule Description" & vbTab & "Status"
                    Case "Report305"
                        GetGridHeader = vbTab & "Domain or Server" & vbTab & "Application Name" & vbTab & "Version" & vbTab & "Path" & vbTab & "Installed Date"
                    Case "Report318"
                        ' Report318 is the only header whose first captioned column is Privilege
                        ' rather than Domain or Server.
                        GetGridHeader = vbTab & "Privilege" & vbTab & "Domain or Server" & vbTab & "Account Name"
                    Case Else
                        ' Any report ID not listed, such as Report18 or the 200-series file and
                        ' folder reports, gets an empty header.
                        GetGridHeader = ""
                End Select
            End With
        End Get
    End Property


    ''' <summary>
    ''' Expects the bare report ID with no "Reports-" prefix. Returns True only for Report222,
    ''' Report223, Report224 and Report225. VB's Or evaluates every comparison, which is harmless
    ''' here because each one is a plain string test.
    ''' </summary>
    Public Function IsUsersListSelectionRequired(strReportID As String) As Boolean

        IsUsersListSelectionRequired = strReportID = "Report222" Or strReportID = "Report223" Or strReportID = "Report224" Or strReportID = "Report225"
    End Function


    Public Function IsSharesListSelectionRequired(ByVal strReportID As String) As Boolean

        ' True for nine file and folder permission IDs: 211 to 215 and 222 to 225. The user-list
        ' set above is a subset of this one, so those four reports need both selections.
        IsSharesListSelectionRequired = strReportID = "Report222" Or strReportID = "Report223" Or strReportID = "Report211" Or strReportID = "Report212" Or strReportID = "Report213" Or strReportID = "Report214" Or strReportID = "Report215" Or strReportID = "Report224" Or strReportID = "Report225"
    End Function
    ''' <summary>
    ''' Works by exclusion: returns False for the listed IDs and True for every other string,
    ''' including unknown IDs. For example, "Report4" gives True and "Report1" gives False.
    ''' </summary>
    Public Function IsCriteria2Required(ByVal strReportID As String) As Boolean


        IsCriteria2Required = Not (strReportID = "Report1" Or strReportID = "Report2" Or strReportID = "Report3" Or strReportID = "Report8" Or strReportID = "Report9" Or strReportID = "Report10" Or strReportID = "Report16" Or strReportID = "Report17" Or strReportID = "Report301" Or strReportID = "Report302" Or strReportID = "Report303" Or strReportID = "Report304" Or strReportID = "Report305" Or strReportID = "Report318" Or strReportID = "Report222" Or strReportID = "Report211" Or strReportID = "Report223" Or strReportID = "Report212" Or strReportID = "Report214" Or strReportID = "Report215" Or strReportID = "Report224" Or strReportID = "Report225" Or strReportID = "Report18")

    End Function

    ''' <summary>
    ''' The ID is passed ByRef but only read, so the caller's string is never changed. Returns True
    ''' for Report1 through Report7, the same IDs whose tables (tblTrust, tblOSDetails,
    ''' tblDomainMaster, tblAppServers, tblService, tblAudit) come from the branches above.
    ''' </summary>
    Public Function IsOnlyDomainReport(ByRef strReportID As String) As Boolean
        IsOnlyDomainReport = strReportID = "Report1" Or strReportID = "Report2" Or strReportID = "Report3" Or strReportID = "Report4" Or strReportID = "Report5" Or strReportID = "Report6" Or strReportID = "Report7"
    End Function

    ''' <summary>
    ''' Returns an extra condition that starts with " And ", so it must be appended after an
    ''' existing WHERE condition and never used as the first one. For example, "Report9" gives " And
    ''' ReportID = " followed by the ID passed through Utilities.DatabaseHelpers.Quotes.
    ''' </summary>
    Private Function BuildReportIdFilter(ByRef strReportID As String) As String
        ' Every ID outside the tblUser group returns an empty string, so appending the result
        ' never changes those reports' queries.
        BuildReportIdFilter = ""
        Select Case strReportID
            Case "Report8", "Report9", "Report10", "Report11", "Report12", "Report13", "Report114", "Report15"
                BuildReportIdFilter = " And ReportID = " & Utilities.DatabaseHelpers.Quotes(strReportID)
        End Select
    End Function
#End Region

End Class
