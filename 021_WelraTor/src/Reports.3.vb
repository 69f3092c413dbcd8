Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports Utilities

Partial Public Class Reports

#Region "SQLReports"
    ''' <summary>
    ''' Builds only the From and Where part of the query for the report named by the current tab;
    ''' the result never contains a Select list. Optional e is used only as input to
    ''' BuildFolderPathCondition. A tab that matches no case and is not a search report yields an
    ''' empty string.
    ''' </summary>
    Friend Function BuildReportQuery(Optional ByVal e As String = "") As String
        Dim sSQLQuery As String = ""
        Dim strUname As String = ""
        Dim strGName As String = ""
        Dim strFieldName As String = ""
        Dim strPath As String = ""
        Dim aCriteria() As String
        Dim i As Short

        With _dataHandler
        ' Replace removes every "Reports-" in the tab name, not only a leading one, so
        ' "Reports-Report8" selects the Report8 case. Filter values come from tblReportConfig
        ' rows: detail1 is compared with domain and server names, name with OS, account and share
        ' types, and detail with each report's status, group, audit or privilege value.
        Select Case Replace(.GStr_Tab, "Reports-", "")

            Case "Report1"

                ' The leading space keeps the From keyword apart from whatever text comes before
                ' it. Only trusts of domains listed in detail1 are returned.
                sSQLQuery = " " &
                                          "From tblTrust " &
                                          "Where" &
                                          " DomainName in " &
                                          " " &
                                          "(Select detail1 from tblReportConfig Where detail1 <> null)"

            Case "Report2"

                ' Joins on DomainName and ServerName together. A match on only one of them would
                ' pair rows of different servers.
                sSQLQuery = " " &
                                          "From tblOSDetails,tblDomainMaster " &
                                          "Where " &
                                          "tblOSDetails.DomainName = tblDomainMaster.DomainName " &
                                          " " &
                                          "And" &
                                          " tblOSDetails.[ServerName] = tblDomainMaster.[ServerName] " &
                                          " " &
                                          "And" &
                                          " tblOSDetails.DomainName in " &
                                          " " &
                                          "(Select detail1 from tblReportConfig Where detail1 <> null)"

            Case "Report3"

                ' Rows whose OSType begins with Error pass whatever OS types are selected, so
                ' error rows still show in the report.
                sSQLQuery = " " &
                                          "From tblDomainMaster " &
                                          "Where" &
                                          " DomainName in" &
                                          " (Select detail1 from tblReportConfig where detail1 is not null) " &
                                          "And ( OSType in (select name from tblReportConfig where name is not null) or OSType like 'Error%')"


            Case "Report4"

                sSQLQuery = " " &
                                          "From tblDomainMaster " &
                                          "Where" &
                                          " DomainName in" &
                                          " (Select detail1 from tblReportConfig where detail1 is not null) " &
                                          "And servertype in (select detail from tblReportConfig where detail is not null) " &
                                          "And  ostype in (select name from tblReportConfig where name is not null) " &
                                          "or [ServerName] like 'Error%'"


            Case "Report5"

                ' OS types are tested on the joined tblDomainMaster row. Error rows pass the OS
                ' type filter.
                sSQLQuery = " " &
                                          "From tblAppServers,tblDomainMaster " &
                                          "Where " &
                                          "tblAppServers.DomainName = tblDomainMaster.DomainName " &
                                          " " &
                                          "And" &
                                          " tblAppServers.[ServerName] = tblDomainMaster.[ServerName] " &
                                          " " &
                                          "And" &
                                          " ( OSType in (Select Name from tblReportConfig Where Name <> null) or OSType like 'Error%') " &
                                          "And" &
                                          " tblAppServers.DomainName in " &
                                          " " &
                                          "(Select detail1 from tblReportConfig Where detail1 <> null)"

            Case "Report6"

                ' Same join and filters as Report5, applied to tblService.
                sSQLQuery = " " &
                                          "From tblService,tblDomainMaster " &
                                          "Where " &
                                          "tblService.DomainName = tblDomainMaster.DomainName " &
                                          " " &
                                          "And" &
                                          " tblService.[ServerName] = tblDomainMaster.[ServerName]" &
                                          " And ( OSType in (Select Name from tblReportConfig Where Name <> null) or OSType like 'Error%') " &
                                          "And tblService.DomainName in (Select detail1 from tblReportConfig Where detail1 <> null)"

            Case "Report7"

                ' A row passes when its audit status is selected or either status starts with
                ' Error. The OS type test that follows also lets error rows through.
                sSQLQuery = " " &
                                          "From tblAudit,tblDomainMaster " &
                                          "Where " &
                                          "tblAudit.DomainName = tblDomainMaster.DomainName " &
                                          "And" &
                                          " tblAudit.[ServerName] = tblDomainMaster.[ServerName] " &
                                          "And" &
                                          " tblAudit.DomainName in (Select detail1 from tblReportConfig Where detail1 <> null) " &
                                          "And " &
                                          "(tblAudit.Auditstatus in (Select detail from tblreportconfig where detail <> null) " &
                                          "Or AuditStatus like 'Error%' or ostype like 'Error%') " &
                                          "And (OSType in (Select name from tblreportconfig where name <> null) or ostype like 'Error%')"

            Case "Report8"

                Dim sCondition As String = ""

                ' Works on a copy of the GetCriteria1 array, so replacing elements here does not
                ' touch the source array.
                aCriteria = (CType(GetCriteria1.Clone(), String()))
                ' i is a Short, so an array with more than 32767 entries would overflow the
                ' counter. An empty array has UBound -1 and the loop does not run.
                For i = 0 To UBound(aCriteria)
                    Dim sSQL As String = "Select name" &
                                        " from tblreportconfig" &
                                        " where name = " + DatabaseHelpers.Quotes(aCriteria(i))
                    ' Runs one lookup per criterion against the database given by DbName("."). A
                    ' criterion counts only when some tblReportConfig row has exactly that name.
                    Dim sConnection As String = .DbName(".")

                    If DatabaseHelpers.HasData(sSQL, sConnection) = True Then
                        ' With Option Strict Off, the position InStr returns becomes a Boolean: 1
                        ' or more is True and 0 is False. A criterion that contains both words
                        ' gets UserName, because User is tested first. After an earlier match, a
                        ' criterion with neither word keeps that field name, which is already in
                        ' sCondition, so it adds nothing.
                        If InStr(aCriteria(i), "User") Then
                            strFieldName = "UserName"
                        ElseIf InStr(aCriteria(i), "Group") Then
                            strFieldName = "GroupName"
                        End If

                        ' Each field's error test is added at most once. Example: matching
                        ' criteria containing "User", "User" and "Group" give "UserName like
                        ' 'Error:%' or GroupName like 'Error:%'".
                        If InStr(sCondition, strFieldName) Then
                            'do nothing
                        Else
                            ' IIf leaves out the leading " or " for the first term. It evaluates
                            ' both arms, and under Option Strict Off its Object result is stored
                            ' back as a String.
                            sCondition = sCondition & IIf(sCondition = "", strFieldName & " like 'Error:%'", " or " & strFieldName & " like 'Error:%'")
                        End If
                    End If
                Next

                ' SQL applies And before Or, so the last clause means: DomainName is selected, or
                ' ServerName is selected and DomainName is a single space. Rows with that blank
                ' domain are matched by server name alone. The ReportID test keeps out rows that
                ' belong to the other user reports stored in tbluser.
                sSQLQuery = " " &
                                          "From tbluser where (type in (Select name from tblReportConfig where name <> null) or " & sCondition & ") " &
                                          "And ReportID = 'Report8' And (DomainName in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and DomainName = ' ')"


            Case "Report9"

                ' A row is kept when its type is selected or it is an error row. The domain,
                ' server and ReportID tests apply to both.
                sSQLQuery = " " &
                                          "From tbluser where (type in (Select name from tblReportConfig where name <> null) or UserName like 'Error:%') " &
                                          "And ReportID = 'Report9' And (DomainName in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and DomainName= ' ')"

            Case "Report10"


                aCriteria = (CType(GetCriteria1.Clone(), String()))
                For i = 0 To UBound(aCriteria)
                    Dim sSQL As String = "Select name" &
                                           " from tblreportconfig" &
                                           " where name = " + DatabaseHelpers.Quotes(aCriteria(i))

                    Dim sConnection As String = .DbName(".")

                    If DatabaseHelpers.HasData(sSQL, sConnection) = True Then
                        ' Collects each matching criterion with " Info." appended, passed through
                        ' DatabaseHelpers.Quotes and separated by commas. Example: matching
                        ' criteria A and B give two list entries, built from "A Info." and "B
                        ' Info.".
                        strGName = strGName & IIf(strGName = "", DatabaseHelpers.Quotes(aCriteria(i) & " Info."), "," & DatabaseHelpers.Quotes(aCriteria(i) & " Info."))
                    End If
                Next
                ' The parentheses turn the list into an In operand. The list needs at least one
                ' matching criterion to hold a value.
                strFieldName = "(" & strGName & ")"

                ' A group error row is kept only when its Type is one of the "<criterion> Info."
                ' values built above. Rows of the selected types are kept regardless.
                sSQLQuery = " " &
                                          "From tbluser where (type in (Select name from tblReportConfig where name <> null) or (GroupName like 'Error%' and Type in " & strFieldName & ")) " &
                                          "And ReportID = 'Report10' And (DomainName in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and DomainName = ' ')"

            Case "Report11"


                ' And binds before Or inside the second bracket, so this reads (type and Status
                ' selected) or UserName starts with Error. An error row passes whatever its type
                ' and status.
                sSQLQuery = " " &
                                          "From tbluser " &
                                          "where " &
                                          "(DomainName in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and DomainName = ' ') " &
                                          "and (type in (Select name from tblReportConfig where name <> null) And " &
                                          "Status in (Select detail from tblReportConfig where detail <> null) " &
                                          "or UserName like 'Error%') " &
                                          "And ReportID = 'Report11'"

            Case "Report12"


                ' Same grouping as Report11, with AccountStatus in place of Status.
                sSQLQuery = " " &
                                          "From tbluser " &
                                          "where " &
                                          "(DomainName in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and DomainName = ' ') " &
                                          "And (type in (Select name from tblReportConfig where name <> null) And " &
                                          "AccountStatus in (Select detail from tblReportConfig where detail <> null) " &
                                          "or UserName like 'Error%') " &
                                          "And ReportID = 'Report12'"


            Case "Report13"

                ' Two alternatives, each limited to Report13 and the selected domains or servers:
                ' error rows, or rows whose type and PwdStatus are both selected.
                sSQLQuery = " " &
                                          "From tbluser " &
                                          "where " &
                                          "(UserName like 'Error%' and ReportID = 'Report13' and (DomainName in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and DomainName = ' ')) or ((DomainName in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and DomainName = ' ') And type in (Select name from tblReportConfig where name <> null) And " &
                                          "(PwdStatus in (Select detail from tblReportConfig where detail <> null) " &
                                          "And ReportID = 'Report13'))"


            Case "Report114"

                ' Three alternatives, each limited to Report114 and the selected domains or
                ' servers. The first takes placeholder rows whose UserName is 'No members found'
                ' for a selected group. The second takes error rows for a selected group, and the
                ' third takes member rows of a selected type in a selected group. GroupName is
                ' trimmed before the comparison, so padding spaces in stored names do not block a
                ' match.
                sSQLQuery = " " &
                                          "From tbluser " &
                                          "where " &
                                          "(UserName = 'No members found' and ReportID = 'Report114' And trim(GroupName) in (Select detail from tblReportConfig where detail <> null) and (DomainName in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and [DomainName] = ' ')) or (UserName like 'Error%' and ReportID = 'Report114' And trim(GroupName) in (Select detail from tblReportConfig where detail <> null) and ([DomainName] in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and [DomainName] = ' ')) or (([DomainName] in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and [DomainName] = ' ') And type in (Select name from tblReportConfig where name <> null) And " &
                                          "(trim(GroupName) in (Select detail from tblReportConfig where detail <> null) And ReportID = 'Report114'))"

            Case "Report15"

                ' Same grouping as Report11, with Privilege in place of Status.
                sSQLQuery = " " &
                                          "From tbluser " &
                                          "where " &
                                          "([DomainName] in (Select detail1 from tblReportConfig where detail1 <> null) or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and [DomainName] = ' ') " &
                                          "And (type in (Select name from tblReportConfig where name <> null) And " &
                                          "Privilege in (Select detail from tblReportConfig where detail <> null) " &
                                          "or UserName like 'Error%') " &
                                          "And ReportID = 'Report15'"

            Case "Report16"

                ' SQL Server tables are named [database].dbo.[table prefix + timestamp + table],
                ' built from GetSQLDBName, GetSQLTablesName and Gstr_TableTimeStamp. The other
                ' back end uses bare table names. Example: database Inv, prefix P_ and timestamp
                ' T_ give [Inv].dbo.[P_T_tblShare].
                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    ' The share tables spell the column [Server Name] with a space.
                    ' tblDomainMaster, tbluser and tblPrivileges use [ServerName].
                    sSQLQuery = " " &
                                              "From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare] " &
                                              "where " &
                                              "([ShareType] in (Select [name] from [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] where name is not null) or ShareName like 'Error:%') " &
                                              "And (DomainName in (Select detail1 from [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] where detail1 is not null) or [Server Name] in (Select detail1 from [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] where [detail1] is not null) and DomainName = ' ')"
                Else
                    sSQLQuery = " " &
                                              "From tblShare " &
                                              "where " &
                                              "([ShareType] in (Select name from tblReportConfig where name <> null)) or (ShareName like 'Error:%') " &
                                              "And (DomainName in (Select detail1 from tblReportConfig where detail1 <> null)) or ([Server Name] in (Select detail1 from tblReportConfig where detail1 <> null)) and (DomainName = ' ')"
                End If

            Case "Report17"

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    ' Pairs each share with its security rows on domain, server name and ShareName
                    ' = SecShareName. Every table reference repeats the full three-part name.
                    sSQLQuery = " " &
                                                "From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare],[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShareSecurity] " &
                                                "where " &
                                                "([ShareType] in (Select [name] from [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] where [name] is not null) or [ShareName] like 'Error%') " &
                                                "And ([" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].[DomainName] in (Select detail1 from [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] where detail1 is not null) or [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].[Server Name] in (Select detail1 from [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblReportConfig] where [detail1] is not null) and [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].[DomainName]= ' ') And [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].[DomainName] =[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShareSecurity].[DomainName] And [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].[Server Name] =[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShareSecurity].[Server Name] And [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShare].[ShareName] =[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblShareSecurity].[SecShareName]"
                Else
                    sSQLQuery = " " &
                                                "From tblShare,tblShareSecurity " &
                                                "where " &
                                                "([ShareType] in (Select name from tblReportConfig where name <> null)) or ([ShareName] like 'Error%') " &
                                                "And (tblShare.DomainName in (Select detail1 from tblReportConfig where detail1 <> null)) or (tblShare.[Server Name] in (Select detail1 from tblReportConfig where detail1 <> null)) and (tblShare.DomainName = ' ') And (tblShare.DomainName = tblShareSecurity.DomainName) And (tblShare.[Server Name] = tblShareSecurity.[Server Name]) And (tblShare.ShareName = tblShareSecurity.SecShareName)"
                End If

            Case "Report18"


                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    Dim strDefaultDB As String = Nothing

                    strDefaultDB = "[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblGroupMembers]"


                    ' DomainCondition and ServerCondition go into In (...) as raw text, so each
                    ' must already be a comma-separated list of SQL literals. When both are set,
                    ' rows match by domain, or by host with a blank domain. When only the domain
                    ' list is set, rows match by domain. When only the server list is set, rows
                    ' match by host with a blank domain.
                    If ((Not String.IsNullOrEmpty(DomainCondition)) And (Not String.IsNullOrEmpty(ServerCondition))) Then
                        sSQLQuery = " From " & strDefaultDB & " where ([DomainName] in (" & DomainCondition & ") or [Host Name] in (" & ServerCondition & ") and [DomainName] = ' ')"
                    ElseIf (String.IsNullOrEmpty(ServerCondition)) Then
                        sSQLQuery = " From " & strDefaultDB & " where ([DomainName] in (" & DomainCondition & "))"
                    Else
                        ' Only the SQL Server form also requires Host Name to be non-null.
                        sSQLQuery = " From " & strDefaultDB & " where ([Host Name] in (" & ServerCondition & ") and [DomainName] = ' ' and [Host Name] is not null)"
                    End If
                Else
                    If ((Not String.IsNullOrEmpty(DomainCondition)) And (Not String.IsNullOrEmpty(ServerCondition))) Then
                        sSQLQuery = " From [tblGroupMembers] where ([DomainName] in (" & DomainCondition & ") or [Host Name] in (" & ServerCondition & ") and [DomainName] = ' ')"
                    ElseIf (String.IsNullOrEmpty(ServerCondition)) Then
                        sSQLQuery = " From [tblGroupMembers] where ([DomainName] in (" & DomainCondition & "))"
                    Else
                        sSQLQuery = " From [tblGroupMembers] where ([Host Name] in (" & ServerCondition & ") and [DomainName] = ' ')"
                    End If
                End If


                ' Both back ends get this Order By last, so any condition added later must go in
                ' before it.
                sSQLQuery = sSQLQuery & " order by [Host Name], [Group Name], [Members]"

            Case "Report222"

                ' strUname is the bare report id, e.g. "Report222". It is matched against
                ' tblAccountsList.ReportID so that only accounts listed for this report appear.
                strUname = Replace(.GStr_Tab, "Reports-", "")

                strPath = BuildFolderPathCondition(e, "[Folder Path]")

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    ' Pairs each folder row with its security row on host, folder name
                    ' (Sub-Folders = SecFolderName), folder path and share name. The unqualified
                    ' column names must each exist in only one of the two tables, or the join
                    ' becomes ambiguous.
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-Folders], [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-FolderSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-Folders].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-FolderSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName  And [User Name] in (Select [Account name] from [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblAccountsList] where [ReportID] = " & DatabaseHelpers.Quotes(strUname) & ")"
                Else
                    sSQLQuery = " From [tblUserGroups-Folders], [tblUserGroups-FolderSecurity] Where [tblUserGroups-Folders].[Host Name] = [tblUserGroups-FolderSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName  And [User Name] in (Select [Account name] from tblAccountsList where [ReportID] = " & DatabaseHelpers.Quotes(strUname) & ")"
                End If

                If (Not IsNothing(strPath)) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If

            Case "Report211"

                strUname = Replace(.GStr_Tab, "Reports-", "")
                strPath = BuildFolderPathCondition(e, "[Folder Path]")

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-UserGroups], [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-UserGroups-FolderSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-UserGroups].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-UserGroups-FolderSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName "
                Else
                    sSQLQuery = " From [tblFolders-UserGroups], [tblFolders-UserGroups-FolderSecurity] Where [tblFolders-UserGroups].[Host Name] = [tblFolders-UserGroups-FolderSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName "
                End If

                ' Here the path filter is skipped whenever DatabaseHelpers.ISEmpty reports it
                ' empty, not only when it is Nothing.
                If (DatabaseHelpers.ISEmpty(strPath) = False) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If


            Case "Report213"


                strUname = Replace(.GStr_Tab, "Reports-", "")
                strPath = BuildFolderPathCondition(e, "[Folder Path]")

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Users-FolderPermissions], [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-User-FolderPermissionsSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Users-FolderPermissions].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-User-FolderPermissionsSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName "
                Else
                    sSQLQuery = " From [tblFolders-Users-FolderPermissions], [tblFolders-User-FolderPermissionsSecurity] Where [tblFolders-Users-FolderPermissions].[Host Name] = [tblFolders-User-FolderPermissionsSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName "
                End If

                If (DatabaseHelpers.ISEmpty(strPath) = False) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If

            Case "Report223"


                strUname = Replace(.GStr_Tab, "Reports-", "")
                strPath = BuildFolderPathCondition(e, "[Folder or File Path]")

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    ' File tables pair rows on [Folder or File Name] and [Folder or File Path]
                    ' instead of Sub-Folders and Folder Path. The path filter uses [Folder or File
                    ' Path] to match.
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-Files], [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-FileSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-Files].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblUserGroups-FileSecurity].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path] = [SecFolder/FilePath] And [Share Name]=[SecShareName]  And [User Name] in (Select [Account name] from [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblAccountsList] where [ReportID] = " & DatabaseHelpers.Quotes(strUname) & ")"
                Else
                    sSQLQuery = " From [tblUserGroups-Files], [tblUserGroups-FileSecurity] Where [tblUserGroups-Files].[Host Name] = [tblUserGroups-FileSecurity].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path] = [SecFolder/FilePath] And [Share Name]=[SecShareName]  And [User Name] in (Select [Account name] from tblAccountsList where [ReportID] = " & DatabaseHelpers.Quotes(strUname) & ")"
                End If

                If (Not IsNothing(strPath)) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If

            Case "Report212"


                strUname = Replace(.GStr_Tab, "Reports-", "")

                ' The path filter is built inside each branch because the column reference
                ' differs. The Access form qualifies it with [tblFiles-UserGroups], and SQL Server
                ' uses the bare name.
                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    strPath = BuildFolderPathCondition(e, "[Folder or File Path]")
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-UserGroups], [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-UserGroups-FileSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-UserGroups].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-UserGroups-FileSecurity].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=[SecShareName]"
                Else
                    strPath = BuildFolderPathCondition(e, "[tblFiles-UserGroups].[Folder or File Path]")
                    ' Every column in this form is qualified with its table name, including the
                    ' path column passed to BuildFolderPathCondition above.
                    sSQLQuery = " From [tblFiles-UserGroups], [tblFiles-UserGroups-FileSecurity] Where [tblFiles-UserGroups].[Host Name] = [tblFiles-UserGroups-FileSecurity].[Host Name]  And [tblFiles-UserGroups].[Folder or File Name]=[tblFiles-UserGroups-FileSecurity].[SecFolder/FileName] And [tblFiles-UserGroups].[Folder or File Path]=[tblFiles-UserGroups-FileSecurity].[SecFolder/FilePath] And [tblFiles-UserGroups].[Share Name]=[tblFiles-UserGroups-FileSecurity].[SecShareName]"
                End If

                If (Not IsNothing(strPath)) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If

            Case "Report214"

                strUname = Replace(.GStr_Tab, "Reports-", "")

                strPath = BuildFolderPathCondition(e, "[Folder Path]")

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Users-EffectivePermissions],[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-User-EffectivePermissionsSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Users-EffectivePermissions].[Host Name] =[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-User-EffectivePermissionsSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName "
                Else
                    sSQLQuery = " From [tblFolders-Users-EffectivePermissions],[tblFolders-User-EffectivePermissionsSecurity] Where [tblFolders-Users-EffectivePermissions].[Host Name] =[tblFolders-User-EffectivePermissionsSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName "
                End If

                If (Not IsNothing(strPath)) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If

            Case "Report224"

                strUname = Replace(.GStr_Tab, "Reports-", "")
                strPath = BuildFolderPathCondition(e, "[Folder Path]")

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Specific-EffectivePermissions],[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Specific-EffectivePermissionsSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Specific-EffectivePermissions].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-Specific-EffectivePermissionsSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName "
                Else
                    sSQLQuery = " From [tblFolders-Specific-EffectivePermissions], [tblFolders-Specific-EffectivePermissionsSecurity] Where [tblFolders-Specific-EffectivePermissions].[Host Name] = [tblFolders-Specific-EffectivePermissionsSecurity].[Host Name]  And [Sub-Folders]=SecFolderName And [Folder Path]=SecFolderPath And [Share Name]=SecShareName "
                End If

                If (Not IsNothing(strPath)) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If

            Case "Report215"


                strUname = Replace(.GStr_Tab, "Reports-", "")
                strPath = BuildFolderPathCondition(e, "[Folder or File Path]")

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Users-EffectivePermissions], [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-User-EffectivePermissionsSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Users-EffectivePermissions].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-User-EffectivePermissionsSecurity].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=[SecShareName]"
                Else
                    sSQLQuery = " From [tblFiles-Users-EffectivePermissions], [tblFiles-User-EffectivePermissionsSecurity] Where [tblFiles-Users-EffectivePermissions].[Host Name] = [tblFiles-User-EffectivePermissionsSecurity].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=[SecShareName]"
                End If

                If (Not IsNothing(strPath)) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If

            Case "Report225"

                strUname = Replace(.GStr_Tab, "Reports-", "")
                strPath = BuildFolderPathCondition(e, "[Folder or File Path]")

                If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                    sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Specific-EffectivePermissions], [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Specific-EffectivePermissionsSecurity] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Specific-EffectivePermissions].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFiles-Specific-EffectivePermissionsSecurity].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=[SecShareName]"
                Else
                    sSQLQuery = " From [tblFiles-Specific-EffectivePermissions], [tblFiles-Specific-EffectivePermissionsSecurity] Where [tblFiles-Specific-EffectivePermissions].[Host Name] = [tblFiles-Specific-EffectivePermissionsSecurity].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=[SecShareName]"
                End If

                If (Not IsNothing(strPath)) Then
                    sSQLQuery = sSQLQuery & " And " & strPath
                End If

            Case "Report301"

                ' Rows match by domain, or by [Server Name] when DomainName is a single space.
                ' Reports 302 to 305 use the same pattern on their own tables.
                sSQLQuery = " " &
                                          "From tblLoggedOnUsers " &
                                          "where " &
                                          "([DomainName] in (Select detail1 from tblReportConfig where detail1 <> null) " &
                                          " " &
                                          "or [Server Name] in (Select detail1 from tblReportConfig where detail1 <> null) and [DomainName] = ' ')"

            Case "Report302"

                sSQLQuery = " " &
                                          "From tblPrinter " &
                                          "where " &
                                          "([DomainName] in (Select detail1 from tblReportConfig where detail1 is not null) " &
                                          " " &
                                          "or [Server Name] in (Select detail1 from tblReportConfig where detail1 is not null) and [DomainName] = ' ')"

            Case "Report303"

                sSQLQuery = " " &
                                          "From tblDrive " &
                                          "where " &
                                          "([DomainName] in (Select detail1 from tblReportConfig where detail1 is not null) " &
                                          " " &
                                          "or [Server Name] in (Select detail1 from tblReportConfig where detail1 is not null) and [DomainName] = ' ')"

            Case "Report304"

                sSQLQuery = " " &
                                          "From tblScheduledTasks " &
                                          "where " &
                                          "([DomainName] in (Select detail1 from tblReportConfig where detail1 is not null) " &
                                          " " &
                                          "or [Server Name] in (Select detail1 from tblReportConfig where detail1 is not null) and [DomainName] = ' ')"

            Case "Report305"

                sSQLQuery = " " &
                                          "From tblInstalledApps " &
                                          "where " &
                                          "([DomainName] in (Select detail1 from tblReportConfig where detail1 is not null) " &
                                          " " &
                                          "or [Server Name] in (Select detail1 from tblReportConfig where detail1 is not null) and [DomainName] = ' ')"

            Case "Report318"

                ' tblPrivileges uses [ServerName] without a space, unlike the other tables in this
                ' group.
                sSQLQuery = " " &
                                          "From tblPrivileges " &
                                          "where " &
                                          "([DomainName] in (Select detail1 from tblReportConfig where detail1 <> null) " &
                                          " " &
                                          "or [ServerName] in (Select detail1 from tblReportConfig where detail1 <> null) and [DomainName] = ' ')"

            Case Else

                ' Search reports read power-search tables for the task named ReportName.
                ' IsAuditReport picks the audit variants.
                If (IsSearchReport) Then
                    strPath = BuildFolderPathCondition(e, "[Folder Path]")
                    If (IsAuditReport = False) Then
                        If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                            ' Property and security rows are matched on TaskName and host as well
                            ' as on the file columns, so rows from other tasks never pair.
                            sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-PowerSearch-Property],[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-PowerSearch-Security] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-PowerSearch-Security].[TaskName]=" & DatabaseHelpers.Quotes(ReportName) & " And [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-PowerSearch-Property].[TaskName] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-PowerSearch-Security].[TaskName] And [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-PowerSearch-Property].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-PowerSearch-Security].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=SecShareName "
                        Else
                            sSQLQuery = " From [tblFolders-PowerSearch-Property],[tblFolders-PowerSearch-Security] Where [tblFolders-PowerSearch-Security].[TaskName]=" & DatabaseHelpers.Quotes(ReportName) & " And [tblFolders-PowerSearch-Property].[TaskName] = [tblFolders-PowerSearch-Security].[TaskName] And [tblFolders-PowerSearch-Property].[Host Name] = [tblFolders-PowerSearch-Security].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=SecShareName "
                        End If
                    Else
                        If (ADConnectionManager.BackEndDatabase = CONNECTION_DATABASE.CONNECTION_SQLDATABASE) Then
                            sSQLQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-AuditPowerSearch-Property],[" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-AuditPowerSearch-Security] Where [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-AuditPowerSearch-Security].[TaskName]=" & DatabaseHelpers.Quotes(ReportName) & " And [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-AuditPowerSearch-Property].[TaskName] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-AuditPowerSearch-Security].[TaskName] And [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-AuditPowerSearch-Property].[Host Name] = [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & _dataHandler.Gstr_TableTimeStamp & "tblFolders-AuditPowerSearch-Security].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=SecShareName "
                        Else
                            sSQLQuery = " From [tblFolders-AuditPowerSearch-Property],[tblFolders-AuditPowerSearch-Security] Where [tblFolders-AuditPowerSearch-Security].[TaskName]=" & DatabaseHelpers.Quotes(ReportName) & " And [tblFolders-AuditPowerSearch-Property].[TaskName] = [tblFolders-AuditPowerSearch-Security].[TaskName] And [tblFolders-AuditPowerSearch-Property].[Host Name] = [tblFolders-AuditPowerSearch-Security].[Host Name]  And [Folder or File Name]=[SecFolder/FileName] And [Folder or File Path]=[SecFolder/FilePath] And [Share Name]=SecShareName "
                        End If
                    End If

                    If (Not IsNothing(strPath)) Then
                        sSQLQuery = sSQLQuery & " And " & strPath
                    End If
                Else
                    ' Any other tab produces an empty query.
                    sSQLQuery = ""
                End If
        End Select
        End With

        ' When EnumMode is 1, the finished text is also passed to GetADFromQuery before returning,
        ' including the empty text from the Case Else branch.
        If (EnumMode = 1) Then
            GetADFromQuery(sSQLQuery)
        End If

        BuildReportQuery = sSQLQuery
    End Function

#End Region

End Class
