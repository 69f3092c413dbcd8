' Rebuilds the schedule rows in a Jet database so that every entry names an explicit target. "All"
' rows become one row per domain, and domain-level rows become one row per server. Domain and
' server lists are fetched on demand by LoadDomains and LoadDomainServers. Both routines fill the
' lists through a COM helper, writing either to the Jet file or through an empty SQL recordset,
' depending on ADConnectionManager.BackEndDatabase. RebuildSchedules shows any error in a message
' box and jumps to cleanup, while LoadDomains skips any failing statement and carries on.
Imports ARKWECommon
Imports Utilities
Partial Public Class DataHandler
    Private Sub RebuildSchedules(ByRef DBPath As String)
        On Error GoTo Err_Handler
        Dim eDBConnectn As Object
        Dim rDBRecordset As Object
        Dim wDBRecordset1 As Object
        Dim dBConnectn1 As Object
        eDBConnectn = CreateObject("ADODB.Connection")
        eDBConnectn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source = " & DBPath)
        Dim dBConnectn As Object
        dBConnectn = CreateObject("ADODB.Connection")
        dBConnectn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source = " & DbName("DomainList"))
        ' Both ServerList tables are emptied first, so the HasData check in the second pass finds
        ' no servers for each domain and reloads them fresh.
        DatabaseHelpers.Zap("tblServers", DbName("ServerList"), "")
        DatabaseHelpers.Zap("tblDomains", DbName("ServerList"), "")

        ' ADO State is nonzero only when the connection is open, so nothing is rebuilt if DBPath
        ' could not be opened.
        If (eDBConnectn.State) Then
            eDBConnectn.execute("Delete from [tblSchedules] where [Option] = " & DatabaseHelpers.Quotes("Single"))

            rDBRecordset = CreateObject("ADODB.Recordset")
            ' CursorLocation 3 selects a client-side cursor, and the Open arguments 0 and 1 give a
            ' forward-only, read-only recordset.
            rDBRecordset.CursorLocation = 3
            Dim wDBRecordset As Object = CreateObject("ADODB.Recordset")
            wDBRecordset.CursorLocation = 3

            rDBRecordset.Open("Select * from tblSchedules where [Option] = " & DatabaseHelpers.Quotes("All"), eDBConnectn, 0, 1)
            If (rDBRecordset.State) Then
                If (Not rDBRecordset.EOF) Then
                    ' The domain list is loaded only when at least one "All" row exists and
                    ' tblDomains is empty; passing True makes LoadDomains clear its tables first.
                    If (Not (DatabaseHelpers.HasData("Select * from tblDomains", DbName("DomainList")))) Then _
                        LoadDomains(True)
                End If
                While (Not rDBRecordset.EOF)
                    Dim SrcServerName As String
                    Dim TabServerName As String
                    Dim taskname As String
                    SrcServerName = Nothing
                    TabServerName = Nothing
                    SrcServerName = rDBRecordset("Src Name").Value
                    taskname = rDBRecordset("TaskName").Value

                    ' The same recordset object is reopened for each "All" row, which is why it is
                    ' closed again once the domain loop ends.
                    wDBRecordset.Open("Select * from tblDomains", dBConnectn, 0, 1)

                    If (wDBRecordset.State) Then
                        While (Not wDBRecordset.EOF)

                            ' For example, task T1 with source S and domains A and B gives the
                            ' rows (T1,S,A,Selected) and (T1,S,B,Selected).
                            eDBConnectn.execute("Insert into tblSchedules ([TaskName],[Src Name],[RLevel],[Option]) Values (" & DatabaseHelpers.Quotes(taskname) & "," & DatabaseHelpers.Quotes(SrcServerName) & "," & DatabaseHelpers.Quotes(wDBRecordset("DomainName").Value) & "," & DatabaseHelpers.Quotes("Selected") & ")")
                            wDBRecordset.MoveNext()
                        End While
                        wDBRecordset.Close()
                    End If
                    ' The "All" row is removed after expansion; if tblDomains has no rows, it is
                    ' removed with no replacement.
                    eDBConnectn.execute("Delete from tblSchedules where [TaskName] = " & DatabaseHelpers.Quotes(taskname) & " And [Src Name] = " & DatabaseHelpers.Quotes(SrcServerName) & " And [Option] = " & DatabaseHelpers.Quotes("All"))
                    rDBRecordset.MoveNext()
                End While
                rDBRecordset.Close()
                dBConnectn.Close()
            End If
            ' This second pass also reads the "Selected" rows just inserted, because they no
            ' longer match "All".
            rDBRecordset.Open("Select * from tblSchedules where [Option] <> " & DatabaseHelpers.Quotes("All"), eDBConnectn, 0, 1)
            Dim RLevel As String
            Dim SrcServerName1 As String
            Dim TabServerName1 As String
            Dim taskname1 As String
            If (rDBRecordset.State) Then
                While (Not rDBRecordset.EOF)
                    RLevel = Nothing
                    TabServerName1 = Nothing
                    SrcServerName1 = rDBRecordset("Src Name").Value
                    taskname1 = rDBRecordset("TaskName").Value
                    Dim titValue As Object
                    titValue = rDBRecordset("STab").Value
                    ' Nvl turns a null STab into an empty string, so the ISEmpty tests below
                    ' choose exactly one branch.
                    TabServerName1 = DatabaseHelpers.Nvl(titValue, "")

                    ' RLevel is read only when STab is empty and stays Nothing in the swap branch.
                    If (DatabaseHelpers.ISEmpty(TabServerName1)) Then _
                        RLevel = rDBRecordset("RLevel").Value
                    If (Not DatabaseHelpers.ISEmpty(TabServerName1)) Then
                        ' Rows that already carry an STab value get Src Name and STab exchanged;
                        ' option 128 runs the command without returning records.
                        eDBConnectn.execute("Update tblSchedules Set [Src Name] = " & DatabaseHelpers.Quotes(TabServerName1) & ", [STab] = " & DatabaseHelpers.Quotes(SrcServerName1) & " Where [TaskName] = " & DatabaseHelpers.Quotes(taskname1) & " And [Src Name] = " & DatabaseHelpers.Quotes(SrcServerName1) & "And [STab] = " & DatabaseHelpers.Quotes(TabServerName1), , 128S)
                    Else
                        Dim ObjReps As New Reports
                        Dim IsDomainReport As Boolean = False
                        ' For a domain-only report, the source becomes the domain held in RLevel,
                        ' and the old source moves into STab.
                        IsDomainReport = ObjReps.IsOnlyDomainReport(SrcServerName1)
                        If (IsDomainReport) Then
                            eDBConnectn.execute("Update tblSchedules Set [Src Name] = " & DatabaseHelpers.Quotes(RLevel) & ", [STab] = " & DatabaseHelpers.Quotes(SrcServerName1) & " Where [TaskName] = " & DatabaseHelpers.Quotes(taskname1) & " And [Src Name] = " & DatabaseHelpers.Quotes(SrcServerName1) & " And [RLevel] = " & DatabaseHelpers.Quotes(RLevel), , 128S)
                        Else
                            ' The servers for a domain are fetched only if tblServers has none for
                            ' it yet.
                            If (Not DatabaseHelpers.HasData("Select * from tblServers where DomainName =" & DatabaseHelpers.Quotes(RLevel), DbName("ServerList"))) Then _
                                LoadDomainServers(RLevel)
                            ' A new ServerList connection is opened for each expanded row and
                            ' closed after that row's delete.
                            dBConnectn1 = CreateObject("ADODB.Connection")
                            dBConnectn1.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source = " & DbName("ServerList"))
                            If (dBConnectn1.State) Then
                                wDBRecordset1 = CreateObject("ADODB.Recordset")
                                wDBRecordset1.Open("Select * from tblServers where DomainName= " & DatabaseHelpers.Quotes(RLevel), dBConnectn1, 0, 1)

                                If (wDBRecordset1.State) Then
                                    While (Not wDBRecordset1.EOF)
                                        ' Each server becomes its own row: domain CORP with host
                                        ' PC1 gives Src Name "DCORP\PC1", RLevel "Reports", and
                                        ' the original source in STab.
                                        eDBConnectn.execute("Insert into tblSchedules ([TaskName],[Src Name],[RLevel],[STab],[Option]) Values (" & DatabaseHelpers.Quotes(taskname1) & "," & DatabaseHelpers.Quotes("D" & wDBRecordset1("DomainName").Value & "\" & wDBRecordset1("Host Name").Value) & "," & DatabaseHelpers.Quotes("Reports") & "," & DatabaseHelpers.Quotes(SrcServerName1) & "," & DatabaseHelpers.Quotes("Selected") & ")")
                                        wDBRecordset1.MoveNext()
                                    End While
                                    wDBRecordset1.Close()
                                End If
                                ' The domain-level row is deleted after its server rows are
                                ' inserted; the new rows have a different RLevel, so this delete
                                ' does not match them.
                                eDBConnectn.execute("Delete from tblSchedules where [TaskName] = " & DatabaseHelpers.Quotes(taskname1) & " And [Src Name] = " & DatabaseHelpers.Quotes(SrcServerName1) & " And [RLevel] = " & DatabaseHelpers.Quotes(RLevel))
                                dBConnectn1.Close()
                            End If
                        End If
                    End If
                    rDBRecordset.MoveNext()
                End While
                rDBRecordset.Close()
            End If
            ' Every row with a non-null Option is set to "Selected" with RLevel "Reports".
            eDBConnectn.execute("Update tblSchedules set [Option] = " & DatabaseHelpers.Quotes("Selected") & " where [Option] is not null", , 128S)
            eDBConnectn.execute("Update tblSchedules Set [Rlevel] = " & DatabaseHelpers.Quotes("Reports") & " Where [Option] is not null", , 128S)
            ' Rows with a null Option outside "Domains" get a "D" prefix, using Jet's & string
            ' concatenation inside the SQL.
            eDBConnectn.execute("Update tblSchedules Set [Src Name] = 'D' & [Src Name] Where [Option] is null and [RLevel] <> 'Domains'", , 128S)
            eDBConnectn.Close()
        End If
' Cleanup runs both on success and after an error, so CloseConnection may receive connections that
' are already closed or were never created.
Exit_Err:
        DatabaseHelpers.CloseConnection(eDBConnectn)
        DatabaseHelpers.CloseConnection(dBConnectn)
        DatabaseHelpers.CloseConnection(dBConnectn1)
        rDBRecordset = Nothing
        wDBRecordset1 = Nothing
        eDBConnectn = Nothing
        dBConnectn1 = Nothing
        Exit Sub
Err_Handler:
        ' The error is shown to the user, and Resume then clears the error state and jumps to
        ' cleanup.
        MsgBox(Err.Description)
        Resume Exit_Err
    End Sub
    ''' <summary>
    ''' For the SQL back end, a recordset with "where 1=2" returns no rows, only the column layout
    ''' of MainDBtblServers, and the helper receives it; the routine exits if it cannot be opened.
    ''' Any BackEndDatabase value other than 0 or 1 leaves IsMDB unset.
    ''' </summary>
    Private Sub LoadDomainServers(ByRef DomainName As String)
        ' acquires computer list from given domain and save in DB
        Dim blnIsMDB As Boolean
        Dim rs As Object
        Dim cn As Object = Nothing
        Dim rs1 As Object = Nothing
        blnIsMDB = False
        Dim blnSaveIP As Boolean = False
        rs = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
        rs.ErrorLogFileName = mGlob.CurrentPath("SELLETOErrorLog.Log", True)
        If (ADConnectionManager.BackEndDatabase = 0) Then
            rs.IsMDB = True
        ElseIf (ADConnectionManager.BackEndDatabase = 1) Then
            rs.IsMDB = False
            If Not mGlob.GetSQLRecordSet(cn, rs1, ADConnectionManager.GetSQLDBName(), "Select * from [MainDBtblServers] where 1=2") Then Exit Sub
            rs.rsSQLConnct = rs1
        End If
        ' The helper receives the domain name and the ServerList path; the SQL recordset and
        ' connection are closed afterwards only in SQL mode.
        rs.GetComputersInDomain(DomainName, DbName("ServerList"))
        If (ADConnectionManager.BackEndDatabase = 1) Then
            mGlob.CloseRecordsetEx(rs1)
            mGlob.CloseDBConnectionEx(cn)
        End If
        rs = Nothing
    End Sub
    ''' <summary>
    ''' With blnDefault set, the domain and server tables are cleared first. In SQL mode the table
    ''' names are built as prefix, "MainDB" and table name.
    ''' </summary>
    Private Sub LoadDomains(Optional ByRef blnDefault As Boolean = False)
        ' ExitLoop resumes at the statement after any failure, so an error never stops the
        ' routine.
        On Error GoTo ExitLoop
        Dim rs As Object
        Dim sData As String = String.Empty
        Dim blnIsMDB As Boolean
        Dim SqlStr As String = String.Empty
        Dim cn As Object = Nothing
        Dim rs1 As Object = Nothing
        blnIsMDB = False
        Dim blnSaveIP As Boolean = False

        If (blnDefault) Then
            If (ADConnectionManager.BackEndDatabase = 0) Then
                DatabaseHelpers.Zap("tblDomains", DbName("DomainList"), "")
                DatabaseHelpers.Zap("tblServers", DbName("DomainList"), "")
            Else
                SqlStr = "MainDB"
                DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & SqlStr & "tblDomains]", SingleSQLDbName("DomainList"), "")
                DatabaseHelpers.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & SqlStr & "tblServers]", SingleSQLDbName("DomainList"), "")
            End If
        End If
        Dim sSelectStatement As String
        Dim sDomainList As String

        ' SqlStr is "MainDB" only when the SQL clearing branch ran; otherwise it is empty and
        ' drops out of the table name.
        sSelectStatement = "Select * from [" & ADConnectionManager.GetSQLTablesName() & SqlStr & "tblDomains]"
        ' IIf evaluates both DbName and SQLDbName before choosing the value to use.
        sDomainList = IIf(ADConnectionManager.BackEndDatabase = 0, DbName("DomainList"), SQLDbName("DomainList"))
        If Not (DatabaseHelpers.HasData(sSelectStatement, sDomainList)) Then
            rs = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
            rs.ErrorLogFileName = mGlob.CurrentPath("SELLETOErrorLog.Log", True)
            If (ADConnectionManager.BackEndDatabase = 0) Then
                rs.IsMDB = True
            Else
                rs.IsMDB = False
                If Not mGlob.GetSQLRecordSet(cn, rs1, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains] where 1=2") Then
                    Exit Sub
                End If
                rs.rsSQLConnct = rs1
            End If
            ' GetDomainList receives the DomainList file path in both modes; in SQL mode the
            ' helper also holds the empty recordset set just above.
            rs.GetDomainList(DbName("DomainList"))
            If (ADConnectionManager.BackEndDatabase = 1) Then
                mGlob.CloseRecordsetEx(rs1)
                mGlob.CloseDBConnectionEx(cn)
            End If
            rs = Nothing
        End If
        Exit Sub
ExitLoop:
        Resume Next
    End Sub
End Class
