' Reads the rows stored for one domain in a source tblADServers table, keeps only those whose
' Server Type is DC, Server or WorkStation as chosen by three flags, and either inserts them into
' a destination tblADServers table or returns them as a host-to-type dictionary. BackEndDatabase
' picks every call path: 0 uses OpenConnection/OpenRecordSet with the source at the ARKMain.lst
' path, and 1 uses the Ex helpers with table names prefixed by GetSQLTablesName or strSqlResName.
' Both methods open their objects in nested order and close them innermost first. The Catch blocks
' log through WriteToLog and close the objects again.
Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Returns True only when both connections and both recordsets open and the copy loop finishes.
    ''' With BackEndDatabase 1, source and destination share strDatabaseName and differ only by
    ''' table name: GetSQLTablesName &amp; "MainDBtblADServers" versus strSqlResName &amp;
    ''' "tblADServers".
    ''' </summary>
    Public Shared Function CopyDatafromTabletoAnotherTable(strDomainName As String, strDatabaseName As String, strSqlResName As String, DC As Boolean, Server As Boolean, Computers As Boolean) As Boolean
        ' The result stays False through every branch that stops early, so a failed open is
        ' reported as False rather than raised.
        CopyDatafromTabletoAnotherTable = False
        Dim cnMain, mySQLConnection As Object
        Dim cnMainRS, mySQLRS As Object
        cnMain = Nothing
        cnMainRS = Nothing
        mySQLConnection = Nothing
        mySQLRS = Nothing
        Dim bConnection, bConnection_MainDB As Boolean
        bConnection = False
        bConnection_MainDB = False
        Dim bMainDBRecordset, bADServiceRecordset As Boolean
        bMainDBRecordset = False
        bADServiceRecordset = False
        ' The objects are created before the Try, so the Catch block has real objects to pass to
        ' the close helpers even if the failure came before any open.
        cnMain = CreateObject("ADODB.Connection")
        cnMainRS = CreateObject("ADODB.Recordset")
        mySQLConnection = CreateObject("ADODB.Connection")
        mySQLRS = CreateObject("ADODB.Recordset")
        Try
            ' Any BackEndDatabase value other than 0 or 1 leaves bConnection False, so nothing is
            ' read and only the final close runs.
            If BackEndDatabase = 0 Then
                bConnection = OpenConnection(cnMain, mGlob.CurrentPath("ARKMain.lst", True))
            ElseIf BackEndDatabase = 1 Then
                bConnection = OpenDBConnectionEx(cnMain, strDatabaseName)
            End If
            If bConnection Then
                If BackEndDatabase = 0 Then
                    ' Single quotes in the domain are doubled before they go into the literal, so
                    ' a domain written a'b is sent as 'a''b'.
                    bMainDBRecordset = OpenRecordSet(cnMainRS, "Select distinct * from tblADServers where DomainName='" & Replace(strDomainName, "'", "''") & "'", cnMain, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    bMainDBRecordset = OpenRecordsetEx(cnMain, cnMainRS, "Select distinct * from [" & GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'")
                End If
                If bMainDBRecordset Then
                    If BackEndDatabase = 0 Then
                        bConnection_MainDB = OpenConnection(mySQLConnection, strDatabaseName)
                    ElseIf BackEndDatabase = 1 Then
                        bConnection_MainDB = OpenDBConnectionEx(mySQLConnection, strDatabaseName)
                    End If
                    If bConnection_MainDB Then
                        If BackEndDatabase = 0 Then
                            ' The 1=2 filter returns no rows. This recordset only confirms that
                            ' the destination table can be queried; rows are written with Execute,
                            ' not through it.
                            bADServiceRecordset = OpenRecordSet(mySQLRS, "Select * from [tblADServers] where 1=2", mySQLConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                        ElseIf BackEndDatabase = 1 Then
                            bADServiceRecordset = OpenRecordsetEx(mySQLConnection, mySQLRS, "Select * from [" & strSqlResName & "tblADServers] where 1=2")
                        End If
                        If bADServiceRecordset Then
                            ' Each source row is tested against all three flags. A row has one
                            ' Server Type, so it is inserted at most once, and a row whose type is
                            ' not selected by its flag is skipped.
                            While Not cnMainRS.EOF
                                If DC And cnMainRS("Server Type").Value = "DC" Then
                                    If BackEndDatabase = 0 Then
                                        ' DomainName, Host Name and Server Type are copied through
                                        ' mGlob.Quotes; the 0 and 1 branches differ only in the
                                        ' table-name prefix.
                                        mySQLConnection.Execute("Insert Into tblADServers (DomainName,[Host Name],[Server Type]) Values (" & mGlob.Quotes(cnMainRS("DomainName").Value) & "," & mGlob.Quotes(cnMainRS("Host Name").Value) & "," & mGlob.Quotes(cnMainRS("Server Type").Value) & ")")
                                    ElseIf BackEndDatabase = 1 Then
                                        mySQLConnection.Execute("Insert Into " & strSqlResName & "tblADServers (DomainName,[Host Name],[Server Type]) Values (" & mGlob.Quotes(cnMainRS("DomainName").Value) & "," & mGlob.Quotes(cnMainRS("Host Name").Value) & "," & mGlob.Quotes(cnMainRS("Server Type").Value) & ")")
                                    End If
                                End If
                                If Server And cnMainRS("Server Type").Value = "Server" Then
                                    If BackEndDatabase = 0 Then
                                        mySQLConnection.Execute("Insert Into tblADServers (DomainName,[Host Name],[Server Type]) Values (" & mGlob.Quotes(cnMainRS("DomainName").Value) & "," & mGlob.Quotes(cnMainRS("Host Name").Value) & "," & mGlob.Quotes(cnMainRS("Server Type").Value) & ")")
                                    ElseIf BackEndDatabase = 1 Then
                                        mySQLConnection.Execute("Insert Into " & strSqlResName & "tblADServers (DomainName,[Host Name],[Server Type]) Values (" & mGlob.Quotes(cnMainRS("DomainName").Value) & "," & mGlob.Quotes(cnMainRS("Host Name").Value) & "," & mGlob.Quotes(cnMainRS("Server Type").Value) & ")")
                                    End If
                                End If
                                If Computers And cnMainRS("Server Type").Value = "WorkStation" Then
                                    If BackEndDatabase = 0 Then
                                        mySQLConnection.Execute("Insert Into tblADServers (DomainName,[Host Name],[Server Type]) Values (" & mGlob.Quotes(cnMainRS("DomainName").Value) & "," & mGlob.Quotes(cnMainRS("Host Name").Value) & "," & mGlob.Quotes(cnMainRS("Server Type").Value) & ")")
                                    ElseIf BackEndDatabase = 1 Then
                                        mySQLConnection.Execute("Insert Into " & strSqlResName & "tblADServers (DomainName,[Host Name],[Server Type]) Values (" & mGlob.Quotes(cnMainRS("DomainName").Value) & "," & mGlob.Quotes(cnMainRS("Host Name").Value) & "," & mGlob.Quotes(cnMainRS("Server Type").Value) & ")")
                                    End If
                                End If
                                ' The cursor is forward-only, so each row is read exactly once in
                                ' this pass.
                                cnMainRS.MoveNext
                            End While
                            ' Set only after the whole loop, so an exception during any insert
                            ' leaves the result False.
                            CopyDatafromTabletoAnotherTable = True
                        End If
                        ' The destination recordset is closed whenever its connection opened, even
                        ' if the recordset itself failed to open.
                        If BackEndDatabase = 0 Then
                            CloseRecordset(mySQLRS, True)
                        Else
                            CloseRecordsetEx(mySQLRS)
                        End If
                    End If
                    ' Closed whenever the source recordset opened, whether or not this
                    ' connection's own open succeeded.
                    If BackEndDatabase = 0 Then
                        CloseConnection(mySQLConnection)
                    Else
                        CloseDBConnectionEx(mySQLConnection)
                    End If
                End If

                If BackEndDatabase = 0 Then
                    CloseRecordset(cnMainRS, True)
                Else
                    CloseRecordsetEx(cnMainRS)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(cnMain)
            Else
                CloseDBConnectionEx(cnMain)
            End If
        Catch ex As Exception
            ' The handler closes all four objects, including any that were never opened. Rows
            ' already inserted before the exception stay in the destination.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CopyDatafromTabletoAnotherTable")
            If BackEndDatabase = 0 Then
                CloseRecordset(mySQLRS, True)
                CloseConnection(mySQLConnection)
                CloseRecordset(cnMainRS, True)
                CloseConnection(cnMain)
            Else
                CloseRecordsetEx(mySQLRS)
                CloseDBConnectionEx(mySQLConnection)
                CloseRecordsetEx(cnMainRS)
                CloseDBConnectionEx(cnMain)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns Host Name mapped to Server Type for the selected types. The dictionary is empty when
    ''' an open fails or no row matches. It may be partly filled when an exception stops the loop,
    ''' because it is still returned after the handler runs.
    ''' </summary>
    Public Shared Function CollectDataFromMainDB(strDomainName As String, strDatabaseName As String, strSqlResName As String, DC As Boolean, Server As Boolean, Computers As Boolean) As Dictionary(Of String, String)
        Dim bConnection, bConnection_MainDB As Boolean
        Dim cnMain, cnMainservice As Object
        Dim cnMainRS, cnMainserviceRS As Object
        cnMain = Nothing
        cnMainservice = Nothing
        cnMainRS = Nothing
        cnMainserviceRS = Nothing
        bConnection = False
        bConnection_MainDB = False
        Dim bMainDBRecordset, bADServiceRecordset As Boolean
        bMainDBRecordset = False
        bADServiceRecordset = False
        Dim tempDictionary As New Dictionary(Of String, String)
        cnMain = CreateObject("ADODB.Connection")
        cnMainRS = CreateObject("ADODB.Recordset")
        cnMainservice = CreateObject("ADODB.Connection")
        cnMainserviceRS = CreateObject("ADODB.Recordset")
        Try
            If BackEndDatabase = 0 Then
                bConnection = OpenConnection(cnMain, mGlob.CurrentPath("ARKMain.lst", True))
            ElseIf BackEndDatabase = 1 Then
                bConnection = OpenDBConnectionEx(cnMain, strDatabaseName)
            End If
            If bConnection Then
                If BackEndDatabase = 0 Then
                    bMainDBRecordset = OpenRecordSet(cnMainRS, "Select distinct * from tblADServers where DomainName='" & Replace(strDomainName, "'", "''") & "'", cnMain, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    bMainDBRecordset = OpenRecordsetEx(cnMain, cnMainRS, "Select distinct * from [" & GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'")
                End If
                If bMainDBRecordset Then
                    If BackEndDatabase = 0 Then
                        ' Nothing below reads this connection, and the loop runs whether or not it
                        ' opened. It is only opened here and closed after the loop.
                        bConnection_MainDB = OpenConnection(cnMainservice, strDatabaseName)
                    ElseIf BackEndDatabase = 1 Then
                        bConnection_MainDB = OpenDBConnectionEx(cnMainservice, strDatabaseName)
                    End If
                    ' For example, rows (h1, DC), (h2, Server) and (h3, WorkStation) with DC=True,
                    ' Server=False and Computers=True give {h1: DC, h3: WorkStation}.
                    While Not cnMainRS.EOF
                        If DC And cnMainRS("Server Type").Value = "DC" Then
                            ' A repeated host name is kept once, with the type of the last row read.
                            tempDictionary(cnMainRS("Host Name").Value) = cnMainRS("Server Type").Value
                        End If
                        If Server And cnMainRS("Server Type").Value = "Server" Then
                            tempDictionary(cnMainRS("Host Name").Value) = cnMainRS("Server Type").Value
                        End If
                        If Computers And cnMainRS("Server Type").Value = "WorkStation" Then
                            tempDictionary(cnMainRS("Host Name").Value) = cnMainRS("Server Type").Value
                        End If
                        cnMainRS.MoveNext
                    End While
                    ' The service connection is closed before the source recordset, matching the
                    ' reverse of the opening order.
                    If BackEndDatabase = 0 Then
                        CloseConnection(cnMainservice)
                    Else
                        CloseDBConnectionEx(cnMainservice)
                    End If
                End If
                If BackEndDatabase = 0 Then
                    CloseRecordset(cnMainRS, True)
                Else
                    CloseRecordsetEx(cnMainRS)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(cnMain)
            Else
                CloseDBConnectionEx(cnMain)
            End If
        Catch ex As Exception
            ' cnMainserviceRS was never opened and is not closed here. Entries added before the
            ' failure stay in the dictionary that is returned below.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectDataFromMainDB")
            If BackEndDatabase = 0 Then
                CloseRecordset(cnMainRS, True)
                CloseConnection(cnMainservice)
                CloseConnection(cnMain)
            Else
                CloseRecordsetEx(cnMainRS)
                CloseDBConnectionEx(cnMainservice)
                CloseDBConnectionEx(cnMain)
            End If
        End Try
        ' Reached on success, on any failed open and after a logged exception; the caller cannot
        ' tell these cases apart.
        Return tempDictionary
    End Function

End Class
