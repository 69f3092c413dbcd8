' Fills a ComboBox with the host names of a domain's member computers and saves one task's
' account-enumeration server choices, against either an Access list file
' (ADConnectionManager.BackEndDatabase = 0) or SQL Server (= 1).
' FillComboWithComputersOnlyWOrkstations is the entry point and picks a reader by EnumerationMode.
' GetComputersInDomainComboOnlyWorkStations reads the servers table, first asking the ARKInfo COM
' component to load it when the domain has no rows. AddNodesComboOnlyWorkStations reads the AD
' servers table as it stands. Both readers keep only rows whose Server Type is Member and skip
' host names the combo already holds. The module-level Processing flag and the credential fields
' on ADConnectionManager are the state shared across calls.
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "Fill All nodes "
    ''' <summary>
    ''' The result is set to True before any database work, so an empty domain, a failed load or a
    ''' handled error all still return True; only an error before that point leaves it False.
    ''' </summary>
    Public Function GetComputersInDomainComboOnlyWorkStations(ByRef cboReference As ComboBox, ByRef ANodeDomain As String, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, _
            Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean
        ' Gets the member computers of a particular domain node

        On Error GoTo Oops
        Dim my_ADOConn = Nothing            'variable for connection to the database
        Dim my_Rs_server = Nothing

        Dim g_ADOConn = Nothing
        Dim g_Rs_server = Nothing

        Dim my_LocalPath As String

        Dim my_ARKInfo As Object
        Dim CurrentPathDB As String = String.Empty
        g_ADOConn = Nothing
        g_Rs_server = Nothing
        GetComputersInDomainComboOnlyWorkStations = False
        Dim IsConnectionEstablished As Boolean = False
        Dim cDomainName As String

        ' The domain comes from ANodeDomain only when ABWithRoot is set and ANodeDomain is not
        ' Nothing; for example, ABWithRoot = False with ANodeDomain = "CORP" and AStr_DomainName =
        ' "LAB" gives "LAB".
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            cDomainName = ANodeDomain
        Else
            cDomainName = AStr_DomainName
        End If

        GetComputersInDomainComboOnlyWorkStations = True

        If ADConnectionManager.BackEndDatabase = 0 Then
            CurrentPathDB = ARKWE_MDB_COMPUTER_QUERY
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            CurrentPathDB = "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
        End If

        ' Doubling single quotes keeps the name inside the SQL literal, so O'Neil becomes
        ' 'O''Neil'.
        Dim ComputerQuery = CurrentPathDB & " where DomainName='" & Replace(cDomainName, "'", "''") & "'"

        ' For backend 0 this is the path of the Access list file; for backend 1 it is the SQL
        ' database name, and HasData checks the domain's rows there.
        Dim mdb As String = IIf(ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())

        ' The ARKInfo component is created and run only when the domain has no rows yet, so later
        ' calls for the same domain read straight from the table.
        If Not HasData(ComputerQuery, mdb) Then
            my_ARKInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
            my_ARKInfo.ErrorLogFileName = ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True)
            If ADConnectionManager.BackEndDatabase = 0 Then
                my_ARKInfo.IsMDB = True
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                my_ARKInfo.IsMDB = False
                ' The 1=2 filter returns no rows but gives an open recordset on the servers table,
                ' which is handed to ARKInfo as rsSQLConnct; if it cannot be opened the function
                ' exits here, skipping the cleanup at EmptyRecord.
                If Not GetSQLRecordSet(g_ADOConn, g_Rs_server, ADConnectionManager.GetSQLDBName(), "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where 1=2") Then
                    Exit Function
                End If
                my_ARKInfo.rsSQLConnct = g_Rs_server
            End If

            my_ARKInfo.GetComputersInDomain(cDomainName, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), 0)

            ' The SQL objects used for loading are closed and set to Nothing here, so the cleanup
            ' at EmptyRecord finds nothing left to close on the normal path.
            If ADConnectionManager.BackEndDatabase = 1 Then
                CloseRecordsetEx(g_Rs_server)
                CloseDBConnectionEx(g_ADOConn)
                g_Rs_server = Nothing
                g_ADOConn = Nothing
            End If
            my_ARKInfo = Nothing

        End If

        If ADConnectionManager.BackEndDatabase = 0 Then

            my_ADOConn = CreateObject("ADODB.Connection")
            my_Rs_server = CreateObject("ADODB.Recordset")

            OpenConnection(my_ADOConn, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
            Call OpenRecordSet(my_Rs_server, "Select * from tblServers where DomainName='" & Replace(cDomainName, "'", "''") & "' and [Server Type]='Member'", my_ADOConn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            ' If this connection fails, my_Rs_server stays Nothing and reading EOF below raises an
            ' error, which Oops logs before jumping to cleanup.
            If OpenDBConnectionEx(my_ADOConn, ADConnectionManager.GetSQLDBName()) Then
                OpenRecordsetEx(my_ADOConn, my_Rs_server, "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(cDomainName, "'", "''") & "' and [Server Type]='Member'")
            End If

        End If

        Dim temp_index As Short
        temp_index = 0

        ' Both branches add the same rows; the jump to EmptyRecord on an empty recordset reaches
        ' the same cleanup the loop falls through to.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            If Not my_Rs_server.EOF Then

                While Not my_Rs_server.EOF
                    ' The Contains check stops duplicates when the same combo is filled again or
                    ' for several domains.
                    If Not cboReference.Items.Contains(my_Rs_server("Host Name").value) Then
                        cboReference.Items.Add(my_Rs_server("Host Name").value)
                    End If

                    my_Rs_server.MoveNext()

                End While
            End If
        Else
            If my_Rs_server.EOF Then
                GoTo EmptyRecord
            End If

            While Not my_Rs_server.EOF
                If Not cboReference.Items.Contains(my_Rs_server("Host Name").value) Then
                    cboReference.Items.Add(my_Rs_server("Host Name").value)
                End If
                my_Rs_server.MoveNext()
            End While
        End If

EmptyRecord:

        ' On the SQL path the g_ pair is also released, covering an error raised after it was
        ' opened but before it was closed during loading.
        If ADConnectionManager.BackEndDatabase = 0 Then
            Call CloseRecordset(my_Rs_server, True)
            Call CloseConnection(my_ADOConn)
        Else
            If g_Rs_server IsNot Nothing Then CloseRecordsetEx(g_Rs_server)
            If g_ADOConn IsNot Nothing Then CloseDBConnectionEx(g_ADOConn)
            g_Rs_server = Nothing
            g_ADOConn = Nothing
            CloseRecordsetEx(my_Rs_server)
            CloseDBConnectionEx(my_ADOConn)
        End If

        Exit Function

Oops:
        ' Resume EmptyRecord sends every handled error through the same cleanup, so connections
        ' opened so far are closed.
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomain_OnlyWorkStations")
        Resume EmptyRecord


    End Function

    ''' <summary>
    ''' The wait cursor and Processing stay set for the whole load and are restored only after the
    ''' chosen reader returns.
    ''' </summary>
    Public Sub FillComboWithComputersOnlyWOrkstations(ByRef cboReference As ComboBox, ByRef ANodeDomain As String, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)

        ' Enumeration mode for member servers
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Processing = True
        ' Mode 0 reads the stored servers table, mode 1 first runs AD enumeration with binding
        ' credentials, and any other value reads the AD servers table as it stands.
        If ADConnectionManager.EnumerationMode = 0 Then

            GetComputersInDomainComboOnlyWorkStations(cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

        ElseIf ADConnectionManager.EnumerationMode = 1 Then

            Dim cDomainName As String = String.Empty
            Dim sAuthorisedError As String = String.Empty
            cDomainName = String.Empty
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                cDomainName = ANodeDomain
            Else
                cDomainName = AStr_DomainName
            End If


            Dim str_Table As String = String.Empty
            ' "MainDB" is used only for SQL, giving the table name prefix + "MainDBtblADServers",
            ' the same table AddNodesComboOnlyWorkStations reads.
            If ADConnectionManager.BackEndDatabase = 1 Then
                str_Table = "MainDB"
            End If
            If ADConnectionManager.GetBindingOptions(cDomainName, sAuthorisedError, Nothing) Then


                ' The enumeration credentials are cleared first so values from an earlier domain
                ' do not carry over if GetBindingCredentials leaves them unset.
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty
                Dim bisLocalBind As Boolean = False


                ADConnectionManager.GetBindingCredentials(cDomainName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bisLocalBind)
                ADConnectionManager.IsLocalBinding = bisLocalBind
                ' ShowStatusEnumerationCombo gets the "enumerateCombo" mode and all the combo
                ' arguments; the AD servers table is read afterwards by the next line.
                ADConnectionManager.ShowStatusEnumerationCombo(sAuthorisedError, "enumerateCombo", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                AddNodesComboOnlyWorkStations(cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            Else
                ' When binding options are not obtained, Zap or ZapSQLTable is run on the AD
                ' servers table with this domain's DomainName filter before the combo is read.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Zap("tblADServers", ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(cDomainName))
                Else
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & str_Table & "tblADServers]", ADConnectionManager.GetSQLDBName(), "DomainName=" & Quotes(cDomainName))
                End If
                AddNodesComboOnlyWorkStations(cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            End If
        Else
            AddNodesComboOnlyWorkStations(cboReference, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
        End If

        Processing = False

        ' LockWindowUpdate(0) is the Win32 call that releases any window-update lock, so the combo
        ' can repaint.
        LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

    End Sub

    ''' <summary>
    ''' Reads the AD servers table only; unlike GetComputersInDomainComboOnlyWorkStations it never
    ''' loads rows when the domain has none.
    ''' </summary>
    Public Sub AddNodesComboOnlyWorkStations(ByRef cboReference As ComboBox, ByRef ANodeDomain As String, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        Dim my_ADOCmd = New Object : Dim my_ADOConn = Nothing : Dim my_Rs_server = Nothing : Dim my_LocalPath As String : Dim cDomainName As String = String.Empty
        Dim IsConnectionEstablished As Boolean = False
        Dim temp_index As Short : Dim i_domain_count As Short
        Try
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                cDomainName = ANodeDomain
            Else
                cDomainName = AStr_DomainName
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                my_ADOConn = CreateObject("ADODB.Connection")
                my_Rs_server = CreateObject("ADODB.Recordset")

                IsConnectionEstablished = OpenConnection(my_ADOConn, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
            Else
                IsConnectionEstablished = OpenDBConnectionEx(my_ADOConn, ADConnectionManager.GetSQLDBName())
            End If
            ' The recordset is opened and closed only inside an established connection, while the
            ' connection close below runs either way.
            If IsConnectionEstablished Then
                Dim Computerenum As Boolean
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Computerenum = OpenRecordSet(my_Rs_server, "Select * from tblADServers where DomainName='" & Replace(cDomainName, "'", "''") & "' and [Server Type]='Member'", my_ADOConn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                Else
                    Computerenum = OpenRecordsetEx(my_ADOConn, my_Rs_server, "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(cDomainName, "'", "''") & "' and [Server Type]='member'")
                End If

                If Computerenum = True Then
                    With my_Rs_server
                        i_domain_count = 0

                        ' Both branches add the same rows in recordset order, skipping host names
                        ' already in the combo.
                        If ABWithRoot And Not ANodeDomain Is Nothing Then
                            If Not .EOF Then

                                While Not .EOF
                                    If Not cboReference.Items.Contains(my_Rs_server("Host Name").value) Then
                                        cboReference.Items.Add(my_Rs_server("Host Name").value)
                                    End If

                                    .MoveNext()

                                End While
                            End If
                        Else
                            If Not .EOF Then
                                While Not .EOF
                                    If Not cboReference.Items.Contains(my_Rs_server("Host Name").value) Then
                                        cboReference.Items.Add(my_Rs_server("Host Name").value)
                                    End If
                                    .MoveNext()
                                End While
                            End If
                        End If

                    End With
                End If


                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call CloseRecordset(my_Rs_server, True)
                Else
                    CloseRecordsetEx(my_Rs_server)
                End If

            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseConnection(my_ADOConn)
            Else
                CloseDBConnectionEx(my_ADOConn)
            End If

        Catch ex As Exception
            ' For Access the connection is closed only if it was opened, while for SQL it is
            ' closed whenever the object exists; both references are then cleared.
            WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesComboOnlyWorkStations")
            If ADConnectionManager.BackEndDatabase = 0 Then
                If my_Rs_server IsNot Nothing Then Call CloseRecordset(my_Rs_server, True)
                If my_ADOConn IsNot Nothing And IsConnectionEstablished Then Call CloseConnection(my_ADOConn)
            Else
                If my_Rs_server IsNot Nothing Then CloseRecordsetEx(my_Rs_server)
                If my_ADOConn IsNot Nothing Then CloseDBConnectionEx(my_ADOConn)
            End If
            If my_ADOConn IsNot Nothing Then
                my_ADOConn = Nothing
            End If
            If my_Rs_server IsNot Nothing Then
                my_Rs_server = Nothing
            End If
        Finally

        End Try

    End Sub
    ' Saves the servers selected for account enumeration
    Public Sub SaveSelectedServerForAccountEnumeration(ByRef strTaskName As String, ByRef strDBName As String, ByVal strResName As String, ByVal strDCServerName As String, ByVal strDCDomainName As String, ByVal DCOptionSlected As Integer, ByVal strWkServerName As String, ByVal strWkDomainName As String)
        Dim my_ADOConn As Object
        Dim myRs_Log As Object
        Dim bConn, bRS As Boolean
        bConn = False
        bRS = False

        my_ADOConn = Nothing
        myRs_Log = Nothing

        ' Zap or ZapSQLTable runs with a TaskName filter before any connection is opened here;
        ' strDBName is the Access file path for backend 0 or the SQL database name for backend 1.
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                my_ADOConn = CreateObject("ADODB.Connection")
                Zap("tblAccountEnumerationInfo", strDBName, "[TaskName] = " & Quotes(strTaskName))
                bConn = OpenConnection(my_ADOConn, strDBName)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ' The SQL table name is prefix + strResName + "tblAccountEnumerationInfo", so
                ' strResName "MainDB" gives prefix + "MainDBtblAccountEnumerationInfo".
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & strResName & "tblAccountEnumerationInfo]", strDBName, "[TaskName] = " & Quotes(strTaskName))
                bConn = OpenDBConnectionEx(my_ADOConn, strDBName)
            End If


            If bConn = True Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    myRs_Log = CreateObject("ADODB.Recordset")
                    ' The 1=2 filter gives an empty, updatable recordset whose only use is AddNew;
                    ' Access opens it with optimistic locking.
                    bRS = OpenRecordSet(myRs_Log, "Select * from [tblAccountEnumerationInfo] where 1=2", my_ADOConn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    bRS = OpenRecordsetEx(my_ADOConn, myRs_Log, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblAccountEnumerationInfo] where 1=2")
                End If
                If bRS = True Then
                    ' Each call writes exactly one row holding the task name, the DC server,
                    ' domain and option, and the workstation server and domain.
                    myRs_Log.AddNew()
                    myRs_Log("TaskName").Value = strTaskName
                    myRs_Log("DCServerName").Value = strDCServerName
                    myRs_Log("DCDomainName").Value = strDCDomainName
                    myRs_Log("DCOption").Value = DCOptionSlected
                    myRs_Log("WkServerName").Value = strWkServerName ' default
                    myRs_Log("WkDomainName").Value = strWkDomainName ' default
                    myRs_Log.Update()

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        Call CloseRecordset(myRs_Log, True)
                    Else
                        CloseRecordsetEx(myRs_Log)
                    End If
                    ' bRS is reset after the close, so if closing the connection then fails the
                    ' Catch does not close the recordset a second time.
                    bRS = False

                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call CloseConnection(my_ADOConn)
                Else
                    CloseDBConnectionEx(my_ADOConn)
                End If


            End If

        Catch ex As Exception
            ' The Catch closes only what bConn and bRS mark as still open, for whichever backend
            ' is in use.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "SaveSelectedServerForAccountEnumeration")
            If ADConnectionManager.BackEndDatabase = 0 Then
                If bRS Then Call CloseRecordset(myRs_Log, True)
                If bConn Then Call CloseConnection(my_ADOConn)
            Else
                If bRS Then CloseRecordsetEx(myRs_Log)
                If bConn Then CloseDBConnectionEx(my_ADOConn)
            End If
        End Try


    End Sub

#End Region ' Fill All nodes 


End Module
End Namespace
