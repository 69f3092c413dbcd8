' Rebuilds group-membership report data for a list of group names, checked against server sources
' and domain sources. ProcessReportGroups first, when IsGlobal is set, deletes earlier report rows
' and status rows for every group and source pair. It then asks a late-bound ARKRpt70.UsersGroups
' object for each group's members on the sources that have no status row, and writes a status row
' for each source it queried. ClassifyGroupScopes turns each prefixed group name into a bare name
' and a scope label that go to that call together. The status table is chosen by back end, so
' lookup, clearing and writing all use the same table.
Imports SDSFH = ARKWECommon.ADConnectionManager
Imports ARKWECommon
Imports Utilities.DatabaseHelpers

Partial Public Class Reports
#Region "// Variable Declaration //" ' ---------------------------------------------------------------------

#End Region
#Region "// Implemented Methods/Events/Properties //" '---------------------------------------------------------

    ''' <summary>
    ''' Group names in ConsGrpNames carry a two-character prefix. The report tables match on the
    ''' name without that prefix, while status rows use REPORTID &amp; "-" &amp; the full prefixed
    ''' name.
    ''' </summary>
    Private Sub ProcessReportGroups( _
                        ByRef REPORTID As String, _
                        ByRef SeparateReportTo As Integer, _
                        ByRef IsGlobal As Boolean, _
        Optional ByRef ConsDomain As Object = Nothing, _
        Optional ByRef ConsServer As Object = Nothing, _
        Optional ByRef ConsGrpNames As Object = Nothing _
        )

        Dim DBCon As DataHandler
        Dim cnt As Short, MaxCnt As Short, MaxInnerCnt As Short
        Dim InnerCnt As Short, str As String, ReportFor As String
        Dim TblCnt As Short, MaxTblCnt As Short
        Dim GlobalObjects(), Globals(), LocalObjects() As Object
        Dim rsHistory As Object
        Dim GroupsDisplayName() As Object
        GlobalObjects = Nothing
        Globals = Nothing
        LocalObjects = Nothing

        DBCon = _dataHandler
        ' Status rows are looked up and cleared where WriteReportStatus puts them: tblStatus in
        ' DbName for Access, the prefixed status table in SingleSQLDbName otherwise.
        Dim StatusDb As String, StatusTable As String
        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
            StatusDb = DBCon.DbName : StatusTable = "tblStatus"
        Else
            StatusDb = DBCon.SingleSQLDbName : StatusTable = "[" & ADConnectionManager.GetSQLTablesName() & DBCon.Gstr_TableTimeStamp & "tblstatus]"
        End If

        ' Clearing runs before any query. Once a pair's status row is deleted, the status lookups
        ' below find nothing for that pair, so every listed source is queried again.
        If IsGlobal Then
            If Not IsNothing(ConsServer) And IsArray(ConsServer) Then
                ' This assumes ConsGrpNames is an array whenever ConsServer or ConsDomain is,
                ' since UBound is called on it without a check.
                MaxCnt = UBound(ConsGrpNames)
                For cnt = 0 To MaxCnt
                    If Trim(ConsGrpNames(cnt)) <> "" Then
                        MaxInnerCnt = UBound(ConsServer)
                        For InnerCnt = 0 To MaxInnerCnt
                            If Trim(ConsServer(InnerCnt)) <> "" Then
                                MaxTblCnt = UBound(Tables)
                                For TblCnt = 0 To MaxTblCnt
                                    ' Server rows are matched by a DomainName of a single space
                                    ' and by the server name with every backslash removed. The
                                    ' status row below uses the server name unchanged.
                                    str = "[DomainName] = ' ' And GroupName = " & _
                                    Quotes(Mid(ConsGrpNames(cnt), 3)) & _
                                    " And [Server Name] = " & _
                                    Quotes(Replace(ConsServer(InnerCnt), "\", "")) & _
                                    BuildReportIdFilter(REPORTID)
                                    Zap(Tables(TblCnt), DBCon.DbName, str)
                                    ' Status rows are keyed by the source as given and by the
                                    ' report ID joined to the prefixed group name.
                                    str = "Src=" & Quotes(ConsServer(InnerCnt)) & " And ReportName = " & Quotes(REPORTID & "-" & ConsGrpNames(cnt))
                                    If ADConnectionManager.BackEndDatabase = BackEnd.Access Then Zap(StatusTable, StatusDb, str) Else ZapSQLTable(StatusTable, StatusDb, str)
                                Next
                            End If
                        Next
                    End If
                Next
            End If
            If Not IsNothing(ConsDomain) And IsArray(ConsDomain) Then
                MaxCnt = UBound(ConsGrpNames)
                For cnt = 0 To MaxCnt
                    If Trim(ConsGrpNames(cnt)) <> "" Then
                        MaxInnerCnt = UBound(ConsDomain)
                        For InnerCnt = 0 To MaxInnerCnt
                            If Trim(ConsDomain(InnerCnt)) <> "" Then
                                MaxTblCnt = UBound(Tables)
                                For TblCnt = 0 To MaxTblCnt
                                    ' Domain rows are matched by domain and bare group name only,
                                    ' with no server condition.
                                    str = "[DomainName] = " & _
                                    Quotes(ConsDomain(InnerCnt)) & _
                                    " And GroupName = " & Quotes(Mid(ConsGrpNames(cnt), 3)) & _
                                    BuildReportIdFilter(REPORTID)
                                    Zap(Tables(TblCnt), DBCon.DbName, str)
                                    str = "Src=" & Quotes(ConsDomain(InnerCnt)) & " And ReportName = " & Quotes(REPORTID & "-" & ConsGrpNames(cnt))
                                    If ADConnectionManager.BackEndDatabase = BackEnd.Access Then Zap(StatusTable, StatusDb, str) Else ZapSQLTable(StatusTable, StatusDb, str)
                                Next
                            End If
                        Next
                    End If
                Next
            End If
        End If

        ' tmBef and tmNow count the sources still waiting to be queried for the current group, one
        ' counter for servers and one for domains.
        Dim tmBef As Short
        Dim tmNow As Short
        tmBef = 0
        tmNow = 0
        ' This is late bound through CreateObject, so the ARKRpt70.UsersGroups COM class must be
        ' registered. Its members are resolved only at run time.
        rsHistory = CreateObject("ARKRpt70.UsersGroups")
        With rsHistory
            .WndHandle = SeparateReportTo
            .ProductName = "Admin Report Kit for Windows Enterprise v9.0"
            .ProductCopyright = "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved."
            .ErrorLogFileName = _dataHandler.GStr_Path & "ARKWEErrorLog.Log"
            .DBFileName = DBCon.DbName
            .ReportID = REPORTID
        End With


        If Not IsNothing(ConsServer) And IsArray(ConsServer) Then
            MaxCnt = UBound(ConsGrpNames)
            For cnt = 0 To MaxCnt
                If Trim(ConsGrpNames(cnt)) <> "" Then
                    tmBef = 0
                    For InnerCnt = 0 To UBound(ConsServer)
                        If Trim(ConsServer(InnerCnt)) <> "" Then
                            ' A source is queued only if no status row matches REPORTID-group, so
                            ' a finished source is not queried again.
                            If HasData("Select ReportStatus from " & StatusTable & " Where " & _
                            "Src=" & Quotes(ConsServer(InnerCnt)) & _
                            "And ReportName = " & Quotes(REPORTID & "-" & ConsGrpNames(cnt)), StatusDb) = False Then
                                ' ReDim Preserve to the count leaves one spare slot at the end.
                                ' For example, after two unqueried servers, GlobalObjects holds
                                ' indices 0 to 2 and index 2 is empty. The status loop below skips
                                ' it because its Trim is blank.
                                tmBef = tmBef + 1
                                ReDim Preserve GlobalObjects(tmBef)
                                GlobalObjects(tmBef - 1) = ConsServer(InnerCnt)
                            End If
                        End If
                    Next InnerCnt

                    ' If every server for this group already has a status row, no members call is
                    ' made for the group.
                    If tmBef > 0 Then
                        ' LocalObjects gets two slots. Only slot 0 is filled, and
                        ' ClassifyGroupScopes still classifies the empty slot 1.
                        ReDim LocalObjects(1)
                        LocalObjects(0) = ConsGrpNames(cnt)
                        ClassifyGroupScopes(LocalObjects, Globals)
                        ' The final argument is False for server sources and True for domain
                        ' sources at the matching call below.
                        rsHistory.GetGroupMembers(GlobalObjects, LocalObjects, Globals, False)
                        ReportFor = REPORTID & "-" & ConsGrpNames(cnt)
                        For InnerCnt = 0 To UBound(GlobalObjects)
                            If Trim(GlobalObjects(InnerCnt)) <> "" Then
                                ' Status goes to StatusDb, where the lookup above and the
                                ' clearing read.
                                WriteReportStatus(GlobalObjects(InnerCnt), ReportFor, StatusDb, Nothing, Nothing)
                            End If
                        Next
                    End If
                End If
                ' The arrays are reset after each group, so the next group's source list and
                ' scopes start empty rather than carrying over entries.
                GlobalObjects = Nothing
                LocalObjects = Nothing
                Globals = Nothing
            Next
        End If

        If Not IsNothing(ConsDomain) And IsArray(ConsDomain) Then
            MaxCnt = UBound(ConsGrpNames)
            For cnt = 0 To MaxCnt
                If Trim(ConsGrpNames(cnt)) <> "" Then
                    tmNow = 0
                    For InnerCnt = 0 To UBound(ConsDomain)
                        If Trim(ConsDomain(InnerCnt)) <> "" Then
                            If HasData("Select ReportStatus from " & StatusTable & " Where " & _
                            "Src=" & Quotes(ConsDomain(InnerCnt)) & _
                            "And ReportName = " & Quotes(REPORTID & "-" & ConsGrpNames(cnt)), StatusDb) = False Then
                                tmNow = tmNow + 1
                                ' This uses the same one-extra-slot growth as GlobalObjects. The
                                ' blank last entry is skipped when status rows are written.
                                ReDim Preserve GroupsDisplayName(tmNow)
                                GroupsDisplayName(tmNow - 1) = ConsDomain(InnerCnt)
                            End If
                        End If
                    Next InnerCnt

                    If tmNow > 0 Then
                        ReDim LocalObjects(1)
                        LocalObjects(0) = ConsGrpNames(cnt)
                        ClassifyGroupScopes(LocalObjects, Globals)
                        rsHistory.GetGroupMembers(GroupsDisplayName, LocalObjects, Globals, True)
                        ReportFor = REPORTID & "-" & ConsGrpNames(cnt)
                        For InnerCnt = 0 To UBound(GroupsDisplayName)
                            If Trim(GroupsDisplayName(InnerCnt)) <> "" Then
                                WriteReportStatus(GroupsDisplayName(InnerCnt), ReportFor, StatusDb, Nothing, Nothing)
                            End If
                        Next
                    End If

                End If
                ' The reset happens even for blank group names, so a stale list never reaches the
                ' next iteration.
                GroupsDisplayName = Nothing
                LocalObjects = Nothing
                Globals = Nothing
            Next cnt
        End If

        ' This releases the COM object and the data handler reference once both phases are
        ' finished.
        DBCon = Nothing : rsHistory = Nothing
    End Sub



    ''' <summary>
    ''' Objs is changed in place: each entry loses its first two characters. ConObs is resized to
    ''' match Objs and gets a scope label for each entry at the same index.
    ''' </summary>
    Private Sub ClassifyGroupScopes(ByRef Objs() As Object, ByRef ConObs() As Object)
        Dim cnt As Short
        ReDim ConObs(UBound(Objs))
        For cnt = 0 To UBound(Objs)
            ' With a ".." prefix, names in the fixed built-in list are labelled Global and every
            ' other name is labelled Local.
            If Left(Objs(cnt), 2) = ".." Then
                Objs(cnt) = Mid(Objs(cnt), 3)
                Select Case Objs(cnt)
                    Case "Domain Admins", "Domain Guests", "Domain Users", "Domain Computers", "Domain Controllers", "Enterprise Admins", "Schema Admins", "Pre-Windows 2000 Compatible Access"
                        ConObs(cnt) = "Global"
                    Case Else
                        ConObs(cnt) = "Local"
                End Select
            Else
                ' Without ".." the second character picks the label: L gives CustomLocal, G gives
                ' CustomGlobal, and anything else gives CustomUser. For example, "#GSales" becomes
                ' "Sales" with the label CustomGlobal. An empty slot has no L or G in it, so it
                ' ends as CustomUser with an empty name.
                ConObs(cnt) = "Custom" & IIf(Mid(Objs(cnt), 2, 1) = "L", "Local", IIf(Mid(Objs(cnt), 2, 1) = "G", "Global", "User"))
                Objs(cnt) = Mid(Objs(cnt), 3)
            End If
        Next cnt
    End Sub

#End Region

End Class
