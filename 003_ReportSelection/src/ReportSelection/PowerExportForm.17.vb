' Reads the host names stored for one report and enumeration object type from the
' tblHostsListForObjectEnum table in the TempScheduleInfo store, and uses them to fill a text
' control, test whether the list has rows, check each host against tblStatus, or prepare
' enumeration. Every method first picks a back end by ADConnectionManager.BackEndDatabase: 0 opens
' an ADODB connection by file name, 1 opens through mGlob with a table resource prefix, and any
' other value opens nothing, so the method keeps its default result. Each method strips any
' "DOMAIN\" part from a host name and closes the recordset and connection through the helpers that
' match the back end that opened them.
Imports WelraTor
Imports SELLETOCommon

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills targetControl.Text with the report's host names joined by commas, in recordset order.
    ''' The text is cleared first, so a failed connection, a failed query or no rows leaves it
    ''' empty. The wait cursor and the window lock are set before any database work and released at
    ''' the end outside every If, so they are restored on every path that returns normally.
    ''' </summary>
    Private Sub LoadHostNames(ByRef targetControl As Object, ByRef reportName As String, ByRef objectType As String)
        Dim isEmptySet As Boolean
        Dim connOpened As Boolean
        Dim separatorPos As Short
        Dim conn As Object = Nothing
        Dim rs As Object = Nothing
        Dim rsOpened As Boolean
        Dim sql As String
        Dim tablePrefix As String = String.Empty
        Dim hostName As String
        connOpened = False
        rsOpened = False
        Cursor.Current = Cursors.WaitCursor
        ' Suspends redraw of the target while its text is rebuilt one host at a time; the call
        ' with 0 near the end releases it.
        DomainTreeBuilder.LockWindowUpdate(targetControl.Handle.ToInt32())
        targetControl.Text = String.Empty
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            connOpened = OpenConnection(conn, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            ' The SQL back end also needs the resource-specific prefix, which is placed between
            ' GetSQLTablesName and the table name in the query below.
            connOpened = mGlob.OpenDBConnectionEx(conn, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            tablePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        ' Both values go through mGlob.Quotes before being concatenated into the WHERE clause.
        sql = "Select * from [" & ADConnectionManager.GetSQLTablesName & tablePrefix & "tblHostsListForObjectEnum]" & " where [Report Name] = " & mGlob.Quotes(reportName) & " And [Enum Object Type] = " & mGlob.Quotes(objectType)
        If connOpened Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                ' The forward-only, read-only, client-side recordset is enough because the rows
                ' are read once, front to back.
                rsOpened = OpenRecordSet(rs, sql, conn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                rsOpened = SELLETOCommon.mGlob.OpenRecordsetEx(conn, rs, sql)
            End If
            If rsOpened Then
                isEmptySet = rs.EOF
                While Not rs.EOF
                    hostName = rs("Host Name").Value
                    ' InStr returns 0 when there is no backslash, so a bare name is kept; for
                    ' "CORP\HOST1" it returns 5 and Mid from 6 gives "HOST1".
                    separatorPos = InStr(hostName, "\")
                    If separatorPos Then
                        hostName = Mid(hostName, separatorPos + 1)
                    End If
                    ' Adds the comma only between names: after "A" and "B" the text is "A,B", with
                    ' no leading or trailing separator.
                    If Len(targetControl.Text) > 0 Then
                        targetControl.Text = targetControl.Text & ","
                    End If
                    targetControl.Text = targetControl.Text & hostName
                    rs.MoveNext()
                End While
                ' The close helpers must match the back end that opened the recordset.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rs, True)
                Else
                    mGlob.CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(conn)
            Else
                mGlob.CloseDBConnectionEx(conn)
            End If
        End If
        DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Counts the matching rows with a single COUNT(*) query. The result starts as True and becomes
    ''' False only when the count is read and equals 0, so a connection that fails to open, or a
    ''' recordset that is not open, also gives True. The recordset is not closed separately; only
    ''' the connection is closed.
    ''' </summary>
    Private Function HasNoHostEntries(ByRef reportName As String, ByRef objectType As String) As Boolean
        Dim hasEntries As Boolean
        Dim connOpened As Boolean
        Dim conn As Object = Nothing
        Dim rs As Object = Nothing
        connOpened = False
        Cursor.Current = Cursors.WaitCursor
        Dim tablePrefix As String = String.Empty
        hasEntries = True

        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            connOpened = OpenConnection(conn, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            connOpened = mGlob.OpenDBConnectionEx(conn, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            tablePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        If connOpened = True Then
            rs = CreateObject("ADODB.Recordset")
            ' The recordset created on the line above is replaced by the one that conn.Execute
            ' returns.
            rs = conn.Execute("Select count(*) as FldCount from [" & ADConnectionManager.GetSQLTablesName & tablePrefix & "tblHostsListForObjectEnum]" & " where [Report Name] = " & mGlob.Quotes(reportName) & " And [Enum Object Type] = " & mGlob.Quotes(objectType))
            ' A nonzero State means the Execute result is open, so FldCount can be read.
            If rs.state Then
                If rs("FldCount").Value = 0 Then
                    hasEntries = False
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(conn)
            Else
                mGlob.CloseDBConnectionEx(conn)
            End If
        End If
        HasNoHostEntries = hasEntries
        Cursor.Current = Cursors.Default
    End Function

    ''' <summary>
    ''' Returns True as soon as one listed host has no tblStatus row for this report, and False when
    ''' every host has one or the list is empty. The status lookup goes through mGlob.HasData with
    ''' statusSource instead of the connection opened here.
    ''' </summary>
    Private Function HasUnreportedHosts(ByRef reportName As String, ByRef objectType As String, ByRef statusSource As String, ByVal statusTablePrefix As String) As Boolean
        Dim foundUnreported As Boolean, connOpened As Boolean
        Dim conn As Object = Nothing
        Dim rs As Object = Nothing
        connOpened = False
        Dim rsOpened As Boolean
        rsOpened = False
        foundUnreported = False
        Dim tablePrefix As String = String.Empty
        Dim hostName As String, statusSql As String
        Dim reportShortName As String
        ' Keeps the text after the first hyphen: "Reports-Enumeration-UserGroups" gives
        ' "Enumeration-UserGroups". With no hyphen, InStr gives 0 and Mid from 1 keeps the whole
        ' string.
        reportShortName = Mid(objectType, InStr(objectType, "-") + 1)
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            connOpened = OpenConnection(conn, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            connOpened = mGlob.OpenDBConnectionEx(conn, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            tablePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        If connOpened Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                ' On the file back end, neither table name gets a prefix, so statusTablePrefix is
                ' cleared on the next line and the caller's value is used only with the SQL back
                ' end.
                rsOpened = OpenRecordSet(rs, "Select * from [tblHostsListForObjectEnum]" & " where [Report Name] = " & mGlob.Quotes(reportName) & " And [Enum Object Type] = " & mGlob.Quotes(objectType), conn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                statusTablePrefix = ""
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                rsOpened = SELLETOCommon.mGlob.OpenRecordsetEx(conn, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName & tablePrefix & "tblHostsListForObjectEnum]" & " where [Report Name] = " & mGlob.Quotes(reportName) & " And [Enum Object Type] = " & mGlob.Quotes(objectType))
            End If
            If rsOpened Then
                While Not rs.EOF
                    hostName = rs("Host Name").Value
                    If InStr(hostName, "\") Then
                        hostName = Mid(hostName, InStr(hostName, "\") + 1)
                    End If
                    ' Status rows store the source in UNC form, so the stripped host name is given
                    ' a "\\" prefix before it is compared with Src.
                    statusSql = "Select * from [" & ADConnectionManager.GetSQLTablesName & statusTablePrefix & "tblStatus]" & " where [Src] = " & mGlob.Quotes("\\" & hostName) & "  And [ReportName] = " & mGlob.Quotes(reportShortName)
                    If mGlob.HasData(statusSql, statusSource) = False Then
                        foundUnreported = True
                        ' Leaving the loop early still reaches the close calls below.
                        Exit While
                    End If
                    rs.MoveNext()
                End While
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rs, True)
                Else
                    mGlob.CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(conn)
            Else
                mGlob.CloseDBConnectionEx(conn)
            End If
        End If
        HasUnreportedHosts = foundUnreported
    End Function

    ''' <summary>
    ''' Sizes a string array to the row count and copies the stripped host names into it. When rows
    ''' exist, it first sets the data handler's resource and tab, gives the handler to a new
    ''' WelraTor.Enumerator, and checks the Enumerator tables for the active back end.
    ''' </summary>
    Private Sub LoadHostList(ByRef reportName As String, ByRef objectType As String)
        Dim hostIndex As Short
        Dim isEmptySet As Boolean
        Dim conn As Object, rs As Object
        Dim connOpened As Boolean
        Dim rsOpened As Boolean, tablePrefix As String
        Dim hostEnumerator As WelraTor.Enumerator
        Dim hostName As String

        Dim hostNames As String()
        hostNames = Nothing
        conn = Nothing
        rs = Nothing
        connOpened = False
        rsOpened = False
        tablePrefix = String.Empty
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            connOpened = OpenConnection(conn, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            connOpened = mGlob.OpenDBConnectionEx(conn, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            tablePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        hostEnumerator = New WelraTor.Enumerator
        If connOpened Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                rs.CursorLocation = 3
                rsOpened = OpenRecordSet(rs, "Select * from [tblHostsListForObjectEnum]" & " where [Report Name] = " & mGlob.Quotes(reportName) & " And [Enum Object Type] = " & mGlob.Quotes(objectType), conn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                ' The SQL back end uses the DomainTreeBuilder helper because it accepts a cursor
                ' location, so RecordCount is valid here too.
                rsOpened = DomainTreeBuilder.OpenRecordsetEx_WithLocation(conn, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName & tablePrefix & "tblHostsListForObjectEnum]" & " where [Report Name] = " & mGlob.Quotes(reportName) & " And [Enum Object Type] = " & mGlob.Quotes(objectType), DomainTreeBuilder.CursorLocation.adUseClient)
            End If
            If rsOpened = True Then
                isEmptySet = rs.EOF
                ' The array is sized only when rows exist. The loop below runs only on rows, so an
                ' empty set never indexes a Nothing array.
                If Not isEmptySet Then
                    GObj_DataHandler.GStr_Resource = "Reports"
                    GObj_DataHandler.GStr_Tab = "Reports-Enumeration-UserGroups"
                    hostEnumerator.GObj_DataHandler = GObj_DataHandler
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        GObj_DataHandler.CheckDb("Enumerator")
                    ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                        GObj_DataHandler.CheckSQLDBTables("Enumerator")
                    End If
                    ' RecordCount of 3 gives bounds 0 to 2. hostIndex starts at its default 0 and
                    ' increases once per row, so it fills each slot.
                    ReDim hostNames(CInt(rs.recordcount - 1))
                End If
                While Not rs.EOF
                    hostName = rs("Host Name").Value
                    If InStr(hostName, "\") Then
                        hostName = Mid(hostName, InStr(hostName, "\") + 1)
                    End If
                    hostNames(hostIndex) = hostName
                    hostIndex = hostIndex + 1
                    rs.MoveNext()
                End While
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rs, True)
                Else
                    mGlob.CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(conn)
            Else
                mGlob.CloseDBConnectionEx(conn)
            End If
        End If
        hostEnumerator = Nothing
        hostNames = Nothing
    End Sub

    ''' <summary>
    ''' Builds a filter from the three check boxes, then reads the hosts stored for the fixed object
    ''' type "Reports-Enumeration-UserGroups"; the objectType argument is not used in either query.
    ''' On Error Resume Next makes any failing statement fall through to the next, so
    ''' UpdateRemoveButtonState is reached even after a database error.
    ''' </summary>
    Private Sub PopulateHostListView(ByRef hostListView As ListView, ByRef reportName As String, ByRef objectType As String)
        On Error Resume Next
        Dim connOpened As Boolean
        Dim conn As Object, rs As Object
        Dim rsOpened As Boolean
        Dim groupFilter As String = String.Empty
        Dim tablePrefix As String
        Dim hostName As String = String.Empty
        conn = Nothing
        rs = Nothing
        connOpened = False
        rsOpened = False
        tablePrefix = String.Empty
        If chkUser.CheckState = CheckState.Checked Then
            ' Each checked box adds a quoted name and a comma: User plus the local group gives
            ' "'User','<local text>',".
            groupFilter = groupFilter & "'User'" & ","
        End If
        If chkGlobalGroup.CheckState = CheckState.Checked Then
            groupFilter = groupFilter & "'" & chkGlobalGroup.Text & "'" & ","
        End If
        If chkLocalGroup.CheckState = CheckState.Checked Then
            groupFilter = groupFilter & "'" & chkLocalGroup.Text & "'" & ","
        End If
        ' Removes the last trailing comma, so the example becomes "'User','<local text>'". When no
        ' box is checked, the string stays empty and nothing is trimmed.
        If Not mGlob.ISEmpty(groupFilter) Then
            groupFilter = Strings.Left(groupFilter, Len(groupFilter) - 1)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection")
            connOpened = OpenConnection(conn, GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
            connOpened = mGlob.OpenDBConnectionEx(conn, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            tablePrefix = GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If
        If connOpened Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                rsOpened = OpenRecordSet(rs, "Select * from [tblHostsListForObjectEnum]" & " where [Report Name] = " & mGlob.Quotes(reportName) & " And [Enum Object Type] = " & mGlob.Quotes("Reports-Enumeration-UserGroups"), conn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                rsOpened = SELLETOCommon.mGlob.OpenRecordsetEx(conn, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName & tablePrefix & "tblHostsListForObjectEnum]" & " where [Report Name] = " & mGlob.Quotes(reportName) & " And [Enum Object Type] = " & mGlob.Quotes("Reports-Enumeration-UserGroups"))
            End If
            If rsOpened Then
                While Not rs.EOF
                    hostName = rs("Host Name").Value
                    ' Applies the same "DOMAIN\" stripping as the other readers, and each row
                    ' overwrites hostName.
                    If InStr(hostName, "\") Then
                        hostName = Mid(hostName, InStr(hostName, "\") + 1)
                    End If
                    rs.MoveNext()
                End While
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rs, True)
                Else
                    mGlob.CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(conn)
            Else
                mGlob.CloseDBConnectionEx(conn)
            End If
        End If
        ' Runs after the connection is closed, so the button state is set once the database work
        ' is done.
        UpdateRemoveButtonState()
    End Sub
End Class
End Namespace
