' Both functions append domain names from a stored domain table to the caller's list, branching on
' ADConnectionManager.BackEndDatabase between a file database (0) and SQL Server (1) at each step.
' A forced call first empties that source's domain and server tables. The browser-service version
' then rebuilds the list through GetDomainList only when its query finds no data, while the AD
' version calls LoadADDomainList on every run. Each then opens a connection and recordset, adds
' every row's DomainName, and closes both objects on normal and error exits alike. Errors are
' logged rather than raised, and both functions always return True.
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder


    ''' <summary>
    ''' Names are appended to Domains without clearing it, so entries already in the list are kept
    ''' and a second call adds them again.
    ''' </summary>
    Public Function GetDomainsForBrowserService(ByRef Domains As List(Of String), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
        Dim LObj_conADOAccess As Object = Nothing
        Dim LObj_rstADOVar As Object = Nothing
        Dim LBln_Opened As Boolean
        Dim LStr_Temp As String = String.Empty
        Dim LObj_con As Object = Nothing
        Dim LObj_rst As Object = Nothing
        Dim LBln_hasData As Boolean = False

        LBln_Opened = False

        ' The result is set before any work and never changed, so a caller cannot tell failure
        ' from success; failures show only in the log.
        GetDomainsForBrowserService = True

        Try
            ' Emptying the tables here means the HasData check below finds no rows, which forces
            ' the domain list to be regenerated.
            If AB_Forced Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Zap("tblDomains", mGlob.CurrentPath("ARKMain.lst", True), "")
                    Zap("tblServers", mGlob.CurrentPath("ARKMain.lst", True), "")
                    LStr_Temp = ARKWE_MDB_DOMAIN_QUERY
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName, "")
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]", ADConnectionManager.GetSQLDBName, "")
                    LStr_Temp = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]"
                End If
            Else
                If ADConnectionManager.BackEndDatabase = 0 Then
                    LStr_Temp = ARKWE_MDB_DOMAIN_QUERY
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    LStr_Temp = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]"
                End If
            End If

            ' IIf evaluates both of its value arguments, so GetSQLDBName and CurrentPath are both
            ' called whichever backend is active.
            If Not HasData(LStr_Temp, CStr(IIf(ADConnectionManager.BackEndDatabase = 1, ADConnectionManager.GetSQLDBName, mGlob.CurrentPath("ARKMain.lst", True)))) Then
                ' The rebuild runs before the connection below is opened, so the read that follows
                ' sees the regenerated rows.
                ARKWECommon.Utilities.GetDomainList(mGlob.CurrentPath("ARKMain.lst", True))
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                LObj_conADOAccess = CreateObject("ADODB.Connection")
                LObj_rstADOVar = CreateObject("ADODB.Recordset")

                ' This opens the database the data handler names for "DomainList", not the
                ' ARKMain.lst path used for the zap and the check above.
                LBln_Opened = mGlob.OpenConnection(LObj_conADOAccess, GObj_DataHandler.DbName("DomainList"))
                ' LBln_hasData records only whether the recordset opened; the EOF test in the loop
                ' handles a table with no rows.
                If LBln_Opened Then LBln_hasData = mGlob.OpenRecordSet(LObj_rstADOVar, ARKWE_MDB_DOMAIN_QUERY, LObj_conADOAccess, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                LBln_Opened = OpenDBConnectionEx(LObj_conADOAccess, GObj_DataHandler.SingleSQLDbName("DomainList"))
                If LBln_Opened Then LBln_hasData = mGlob.OpenRecordsetEx(LObj_conADOAccess, LObj_rstADOVar, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]")
            End If

            If LBln_Opened Then
                If LBln_hasData Then
                    ' Each row adds one entry, so a table with duplicate DomainName values puts
                    ' duplicates in the list.
                    Do While Not LObj_rstADOVar.EOF
                        Domains.Add(LObj_rstADOVar("DomainName").Value)
                        LObj_rstADOVar.MoveNext()
                    Loop
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "GetDomainsForBrowserService")
        Finally
            ' Any backend value other than 0 takes the SQL close helpers, and both objects may
            ' still be Nothing if opening failed.
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseRecordset(LObj_rstADOVar, True)
                mGlob.CloseConnection(LObj_conADOAccess)
            Else
                CloseRecordsetEx(LObj_rstADOVar)
                CloseDBConnectionEx(LObj_conADOAccess)
            End If
        End Try

    End Function

    Public Function GetDomainsAD(ByRef Domains As List(Of String), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
        ' Any runtime error jumps to L1, which logs it and resumes at L0, so the close steps run
        ' after failures as well.
        On Error GoTo L1
        Dim LObj_conADOAccess As Object = Nothing
        Dim LObj_rstADOVar As Object = Nothing
        Dim LObj_NWTree As New TreeNode
        Dim LBln_Opened As Boolean = False
        Dim LBln_Opened1 As Boolean = False
        Dim LStr_Temp As String = String.Empty

        GetDomainsAD = True

        If AB_Forced Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                Zap("tblADDomains", mGlob.CurrentPath("ARKMain.lst", True), "")
                Zap("tblADServers", mGlob.CurrentPath("ARKMain.lst", True), "")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADDomains]", ADConnectionManager.GetSQLDBName, "")
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName, "")
            End If
        End If


        ' On the SQL backend "MainDB" is inserted into the table name, giving the
        ' MainDBtblADDomains table; on backend 0 the string stays empty and is not used.
        If ADConnectionManager.BackEndDatabase = 1 Then
            LStr_Temp = "MainDB"
        End If


        ' Only the "greencomputer" picture stamps TreeLastRefreshed with the current time.
        If AStr_SelPict = "greencomputer" Then TreeLastRefreshed = Now()

        ' Called on every run before the table is read, unlike the browser-service function, which
        ' rebuilds only when its table is empty.
        ADConnectionManager.LoadADDomainList()

        If ADConnectionManager.BackEndDatabase = 0 Then
            LObj_conADOAccess = CreateObject("ADODB.Connection")
            LObj_rstADOVar = CreateObject("ADODB.Recordset")
            LBln_Opened = mGlob.OpenConnection(LObj_conADOAccess, mGlob.CurrentPath("ARKMain.lst", True))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            LBln_Opened = OpenDBConnectionEx(LObj_conADOAccess, ADConnectionManager.GetSQLDBName)
        End If


        If LBln_Opened Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                ' DISTINCT drops rows that match in every column; rows that differ in any column
                ' can still repeat a DomainName.
                LBln_Opened1 = mGlob.OpenRecordSet(LObj_rstADOVar, "Select distinct * from tblADDomains", LObj_conADOAccess, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                LBln_Opened1 = mGlob.OpenRecordsetEx(LObj_conADOAccess, LObj_rstADOVar, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & LStr_Temp & "tblADDomains]")
            End If

            If LBln_Opened1 Then
                Do While Not LObj_rstADOVar.EOF
                    Domains.Add(LObj_rstADOVar("DomainName").Value)
                    LObj_rstADOVar.MoveNext()
                Loop
            End If
        End If

' L0 is reached both after a normal read and through Resume after an error.
L0:
        If ADConnectionManager.BackEndDatabase = 0 Then
            mGlob.CloseRecordset(LObj_rstADOVar, True)
        Else
            CloseRecordsetEx(LObj_rstADOVar)
        End If

        If ADConnectionManager.BackEndDatabase = 0 Then
            mGlob.CloseConnection(LObj_conADOAccess)
        Else
            CloseDBConnectionEx(LObj_conADOAccess)
        End If

        Exit Function
L1:
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetDomainsAD")
        Resume L0
    End Function


End Module
End Namespace
