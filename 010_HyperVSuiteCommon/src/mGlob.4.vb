Imports System.IO
Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Drawing
Imports System.Environment
Imports System.Security.Permissions
Imports System.Security
Imports Pelvera.Win32
Imports System.Management
Imports System.Runtime.Serialization.Formatters.Soap
Imports Pelvera.Common.Logging
Imports DirectoryServices
Imports System.DirectoryServices.AccountManagement

Partial Public Module mGlob
#Region "Declarations"

#End Region

#Region "SQL Functions"


    ''' <summary>
    ''' Creates and Opens a new SQLConnection
    ''' </summary>
    ''' <param name="objConnectionObject">ByRef objConnectionObject As SqlClient.SqlConnection: connection object</param>
    ''' <param name="strDatabaseName">ByVal strDatabaseName As String: name of the database to open</param>
    ''' <remarks></remarks>
    Public Function OpenSQLConnection(ByRef objConnectionObject As SqlClient.SqlConnection, Optional ByVal strDatabaseName As String = "Master") As Boolean
        Dim blnOpenSQLConnection As Boolean = False 'Flag to determine if this function successfully completed

        Dim strConnectionString As String = String.Empty
        Dim ex As Exception

        Try
            ' Only the SQL Server backend is handled. For any other backend this returns False and
            ' leaves the connection argument untouched. An auth mode other than SQL or NTAuth
            ' leaves the string empty, so Open fails and False is returned.
            If ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then 'SQL DB Selected
                If ADConnectionManager.CurrentAuthMode = ServerAuthMode.SQL Then

                    'Set a SQL Server user name and password
                    Dim objBuilder As New SqlConnectionStringBuilder("Data Source=" + ADConnectionManager.SQLServerName + ";" + _
                                                "Initial Catalog=" + strDatabaseName)
                    objBuilder.UserID = If(ADConnectionManager.SQLServerUserName, "")
                    objBuilder.Password = If(ADConnectionManager.SQLServerUserPassword, "")
                    strConnectionString = objBuilder.ConnectionString
                ElseIf ADConnectionManager.CurrentAuthMode = ServerAuthMode.WindowsAuth Then

                    'Set a Windows NT Integrated Security login
                    strConnectionString = "Data Source=" + ADConnectionManager.SQLServerName + ";" + _
                                                "Initial Catalog=" + strDatabaseName + ";" + _
                                                "Integrated Security=SSPI"
                End If

                'Open a new SQLConnection and set the connection string
                objConnectionObject = New SqlConnection(strConnectionString)

                'Open a new SQLConnection
                objConnectionObject.Open()

                blnOpenSQLConnection = True 'Successfully completed everything in this Function
            End If
        Catch ex
            ' Errors are logged and not rethrown. After a failed Open the argument can still hold
            ' the unopened connection.
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "OpenSQLConnection")
            blnOpenSQLConnection = False 'Not successfully completed something in this Function
        Finally

        End Try

        'Return the completed status of this Function
        Return blnOpenSQLConnection
    End Function

    ''' <summary>
    ''' Closes the SQLConnection and determines if the connection object should be set to nothing
    ''' </summary>
    ''' <param name="objConnectionObject">ByRef objConnectionObject As SqlClient.SqlConnection: connection object</param>
    ''' <param name="SetNothing">ByVal SetNothing As Boolean: Boolean to determine whether connection object should be set to nothing</param>
    ''' <remarks></remarks>
    Public Function CloseSQLConnection(ByRef objConnectionObject As SqlClient.SqlConnection, Optional ByVal SetNothing As Boolean = False) As Boolean
        Dim blnCloseSQLConnection As Boolean = False 'Flag to determine if this function successfully completed
        Dim ex As Exception

        Try
            ' True is returned only when an open connection was actually closed. A connection that
            ' is Nothing or already closed gives False.
            If Not objConnectionObject Is Nothing Then
                If objConnectionObject.State = ConnectionState.Open Then
                    objConnectionObject.Close()

                    blnCloseSQLConnection = True 'Successfully completed everything in this Function
                End If
            End If
        Catch ex
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CloseSQLConnection")
            blnCloseSQLConnection = False 'Not successfully completed something in this Function
        Finally
            ' This runs in Finally, so the reference is cleared even when Close raised an error.
            If SetNothing = True Then
                objConnectionObject = Nothing
            End If
        End Try

        'Return the completed status of this Function
        Return blnCloseSQLConnection
    End Function

    'Clears the SQLtable of all data
    ''' <summary>
    ''' purges the SQL table of all data
    ''' </summary>
    ''' <param name="Astr_TableName">Actual table name</param>
    ''' <param name="Astr_DbName">Actual DatabaseName</param>
    ''' <param name="astrCondition">Criteria for deletion</param>
    ''' <returns>True if success</returns>
    ''' <remarks></remarks>
    Public Function ZapSQLTable(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean
        Dim blnZapSQLTable As Boolean
        Dim objConnection As Object = Nothing
        Dim ex As Exception
        Dim strConnectionString As String = String.Empty


        Try
            If OpenDBConnectionEx(objConnection, Astr_DbName) Then
                ' CShort(128) is ADO's adExecuteNoRecords, so no recordset is built for the
                ' delete. The condition is appended as given, and an empty condition deletes every
                ' row in the table.
                objConnection.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)
                blnZapSQLTable = True
            End If
        Catch ex
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "ZapSQLTable")
        Finally
            ' CloseDBConnectionEx accepts Nothing, so this is also reached when the open failed.
            CloseDBConnectionEx(objConnection)
        End Try

        Return blnZapSQLTable
    End Function

    'Creates and opens the selected database connection
    Public Function OpenDBConnectionEx(ByRef objCnSrc As Object, ByVal strDestDBId As String) As Boolean
        Dim lngNumber As Integer
        Dim strDescription As String

        Dim DriverName As String = String.Empty
        Dim DBBaseName As String = String.Empty
        Dim DbName As String = String.Empty

        ' The argument is reset first, so callers get Nothing back when the backend is not SQL
        ' Server. After a failed Open it holds the unopened ADO object.
        OpenDBConnectionEx = False
        objCnSrc = Nothing

        Try
            If ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then 'SQL DB Selected


                'create a new ADO connection object
                objCnSrc = CreateObject("ADODB.Connection")

                If ADConnectionManager.CurrentAuthMode = ServerAuthMode.SQL Then

                    'Set a SQL Server user name and password in the connection string
                    Dim objBuilder As New System.Data.Common.DbConnectionStringBuilder()
                    objBuilder.ConnectionString = "Provider=sqloledb;" + _
                                                "Data Source=" + ADConnectionManager.SQLServerName + ";" + _
                                                "Initial Catalog=" + strDestDBId
                    objBuilder("User ID") = ADConnectionManager.SQLServerUserName
                    objBuilder("Password") = ADConnectionManager.SQLServerUserPassword
                    objCnSrc.ConnectionString = objBuilder.ConnectionString
                ElseIf ADConnectionManager.CurrentAuthMode = ServerAuthMode.WindowsAuth Then

                    'Set a Windows NT Integrated Security login in the connection string
                    objCnSrc.ConnectionString = "Provider=sqloledb;" + _
                                                "Data Source=" + ADConnectionManager.SQLServerName + ";" + _
                                                "Initial Catalog=" + strDestDBId + ";" + _
                                                "Integrated Security=SSPI"
                End If


                'open the connection
                objCnSrc.open

                OpenDBConnectionEx = True
            End If
        Catch ex As Exception
            'get the error information
            lngNumber = Err.Number
            strDescription = Err.Description

            OpenDBConnectionEx = False
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "OpenDBConnectionEx")
        End Try

    End Function

    'Closes the db connection on the connection object
    Public Sub CloseDBConnectionEx(ByRef objCnSrc As Object)

        'error-handling section
        On Error GoTo ODBC_Handler

        ' Nothing is closed or released unless SQL Server is the backend. A state of 1 is ADO's
        ' adStateOpen.
        If ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then 'SQL DB Selected

            'clear any error status
            Err.Clear()

            'test for needed closing the connection
            If (Not (objCnSrc Is Nothing)) Then

                'remove any left error status
                Err.Clear()

                'test if it is opened
                If (objCnSrc.state = 1) Then

                    'close the connection
                    objCnSrc.Close()

                End If

                'remove any left error status
                Err.Clear()

                'destroy the object
                objCnSrc = Nothing

            End If
        End If

        'normal exit
        Exit Sub

' Resume Next continues after the failing line, so an error in Close still reaches the line that
' sets the object to Nothing.
ODBC_Handler:

        WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CloseDBConnectionEx")

        'return to the calling procedure
        Resume Next
    End Sub

    'Closes the recordset opened on the recordset object
    Public Sub CloseRecordsetEx(ByRef objRsSrc As Object)

        'error-handling section
        On Error GoTo ODBC_Handler

        If ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then 'SQL DB Selected

            'clear any error status
            Err.Clear()

            'test for needed closing the recordset
            If (Not (objRsSrc Is Nothing)) Then

                'remove any left error status
                Err.Clear()

                'test if it is opened
                If (objRsSrc.state = 1) Then

                    'close the recordset
                    objRsSrc.Close()

                End If

                'remove any left error status
                Err.Clear()

                'destroy the object
                objRsSrc = Nothing

            End If
        End If

        'normal exit
        Exit Sub

ODBC_Handler:

        WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "CloseRecordsetEx")
        'return to the calling procedure
        Resume Next
    End Sub

    'Opens the database table or query specified in the SQL expression by creating a dynaset-type Recordset object in which records can be added, changed, or deleted
    Public Function OpenRecordsetEx(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String) As Boolean
        OpenRecordsetEx = False

        'error-handling section

        Try
            If ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then 'SQL DB Selected
                ' An existing recordset object is reused and closed first if open. The keyset
                ' cursor with optimistic locking gives an updatable recordset.
                If objRsSrc Is Nothing Then
                    'create a new ADO recordset object
                    objRsSrc = CreateObject("ADODB.Recordset")
                End If

                'test if the recordset is opened

                If objRsSrc.state = 1 Then

                    'close the recordset
                    objRsSrc.Close()
                End If

                'remove any error status
                Err.Clear()

                'open the new recordset
                '.Open Source, ActiveCon, CursTypeEnum, LockTypeEnum
                objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

                OpenRecordsetEx = True
            End If
        Catch ex As Exception
            OpenRecordsetEx = False

            ' This one error code is returned as False without being written to the log. Every
            ' other error is logged.
            If Err.Number <> -2147217900 Then
                WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "OpenRecordsetEx")
            End If
        End Try
    End Function

    ''' <summary>Runs strQuery on an open connection with its "?" values bound in order (text), and returns the recordset.</summary>
    Public Function OpenRecordsetWithValues(ByVal objCnSrc As Object, ByVal strQuery As String, ByVal lstValues As List(Of String)) As Object
        Dim objCmd As Object = CreateObject("ADODB.Command")
        objCmd.ActiveConnection = objCnSrc
        objCmd.CommandText = strQuery
        For Each strValue As String In lstValues
            objCmd.Parameters.Append(objCmd.CreateParameter("", 202, 1, Math.Max(1, Len(strValue)), strValue))
        Next
        Return objCmd.Execute()
    End Function

    Public Function OpenRecordsetExWithLocation(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, ByVal Location As mGlob.CursorLocationEnum) As Boolean
        OpenRecordsetExWithLocation = False

        'error-handling section
        Try
            If ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then 'SQL DB Selected
                ' CursorLocation is applied only to a newly created recordset. A recordset object
                ' passed in keeps whatever location it already had.
                If objRsSrc Is Nothing Then
                    'create a new ADO recordset object
                    objRsSrc = CreateObject("ADODB.Recordset")
                    objRsSrc.CursorLocation = Location
                End If

                'test if the recordset is opened
                If objRsSrc.state = 1 Then
                    'close the recordset
                    objRsSrc.Close()
                End If

                'remove any error status
                Err.Clear()

                'open the new recordset
                '.Open Source, ActiveCon, CursTypeEnum, LockTypeEnum
                objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

                OpenRecordsetExWithLocation = True
            End If
        Catch ex As Exception
            OpenRecordsetExWithLocation = False

            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "OpenRecordsetExWithLocation")
        End Try

    End Function

    Public Function GetSQLRecordSet(ByRef objCnSRC As Object, ByRef objSQLRS As Object, ByVal strSQLDatabaseName As String, ByVal strQuery As String) As Boolean
        Dim blnGetSQLRecordSet As Boolean = False
        Dim ex As Exception

        Try
            If OpenDBConnectionEx(objCnSRC, strSQLDatabaseName) Then
                ' True is returned only when the recordset opened. If it did not, the
                ' connection is closed again.
                blnGetSQLRecordSet = OpenRecordsetEx(objCnSRC, objSQLRS, strQuery)
                If Not blnGetSQLRecordSet Then CloseDBConnectionEx(objCnSRC)
            End If

        Catch ex
            WriteToLog(Err.Number, Err.Description, "ARKWEHyper-V-Common-mGlob", "GetSQLRecordSet")
        End Try

        'Return the completed status of this Function
        Return blnGetSQLRecordSet
    End Function

    Public Function GetComputersInDomainOnlyDC(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, _
                                        Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean
        On Error GoTo ErrHandler
        Dim ANode As TreeNode
        Dim Astr_DmName As String
        Dim blComplete As Boolean
        Dim objADOCn As Object = Nothing
        Dim objADORs As Object = Nothing
        Dim lngResult As Short
        Dim objFSO As Object
        Dim strQuery As String = String.Empty

        Dim objSQLConnection As Object = Nothing
        Dim objSQLRecordSet As Object = Nothing

        Dim QueryNew As String

        GetComputersInDomainOnlyDC = False

        ' The domain name comes from the node text only when a root node is used and given.
        ' Otherwise the optional name argument is used.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            Astr_DmName = ANodeDomain.Text
        Else
            Astr_DmName = AStr_DomainName
        End If

        ' blComplete is never changed, so this function returns True on every path, including
        ' after a logged error. The result cannot tell a caller whether the tree was filled.
        blComplete = True
        If ADConnectionManager.BackEndDatabase = BackEndDB.NTFSDB Then
            strQuery = NTFS_MDB_COMPUTER_QUERY   'old style
        ElseIf ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then
            strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
        End If
        ' Single quotes are doubled for the SQL literal; a domain a'b becomes 'a''b'.
        QueryNew = strQuery + " where DomainName='" + Replace(Astr_DmName, "'", "''") + "'"
        ' When the inventory holds no rows for this domain, the servers are collected first
        ' through the COM component. Only then is the DC query run. The data source is the list
        ' file path for the file backend and the database name for SQL Server.
        If Not HasData(QueryNew, IIf(ADConnectionManager.BackEndDatabase = BackEndDB.NTFSDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())) Then
            objFSO = CreateObject("HyperVSuiteSupport.ARKInfo")

            'Set Log File
            objFSO.ErrorLogFileName = CurrentPath("ARKWEHyperVErrorLog.Log", True)
            If ADConnectionManager.BackEndDatabase = BackEndDB.NTFSDB Then 'MDB Selected
                objFSO.IsMDB = True
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then 'SQL DB Selected
                objFSO.IsMDB = False
                ' "where 1=2" returns no rows, so the recordset only carries the table's columns
                ' for the component to add rows to. If this open fails, the function returns
                ' before the tree is touched.
                If Not GetSQLRecordSet(objSQLConnection, objSQLRecordSet, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where 1=2") = True Then Return blComplete
                objFSO.rsSQLConnct = objSQLRecordSet
            End If
            objFSO.GetComputersInDomain(Astr_DmName, CurrentPath("HyperVMain.lst", True), 0)
            If ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then
                ' The empty probe recordset and its connection are closed before the DC query
                ' opens its own.
                CloseRecordsetEx(objSQLRecordSet)
                CloseDBConnectionEx(objSQLConnection)
            End If
            objFSO = Nothing
        End If

        If ADConnectionManager.BackEndDatabase = BackEndDB.NTFSDB Then 'MDB Selected
            objADOCn = CreateObject("ADODB.Connection")
            objADORs = CreateObject("ADODB.Recordset")
            OpenConnection(objADOCn, CurrentPath("HyperVMain.lst", True))
            ' Only rows whose Server Type is DC are loaded into the tree.
            OpenRecordSet(objADORs, "Select * from tblServers where DomainName='" & Replace(Astr_DmName, "'", "''") & "' and [Server Type]='DC'", _
                          objADOCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = BackEndDB.MSSQLDB Then
            If OpenDBConnectionEx(objADOCn, ADConnectionManager.GetSQLDBName()) Then
                OpenRecordsetEx(objADOCn, objADORs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(Astr_DmName, "'", "''") & "' and [Server Type]='DC'")
            End If
        End If

        lngResult = 0
        ' With a root node, the domain node must already have a placeholder first child. FirstNode
        ' is relabelled when no rows come back, and Nodes(0) is removed before the hosts are
        ' added.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            If objADORs.EOF Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else
                ANodeDomain.Nodes(0).Remove()
                While Not objADORs.EOF
                    ' The node key is "D" plus domain plus "\" plus host name, e.g. domain CORP
                    ' and host SRV01 give "DCORP\SRV01".
                    ANode = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & objADORs("Host Name").value, objADORs("Host Name").value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture Then ANode.SelectedImageKey = "greencomputersel"
                    objADORs.MoveNext()
                End While
            End If
        Else
            ' Without a root node the whole tree is cleared, and hosts are added at the top level.
            ATree.Nodes.Clear()
            If objADORs.EOF Then
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                While Not objADORs.EOF
                    ANode = ATree.Nodes.Add("D" & Astr_DmName & "\" & objADORs("Host Name").Value, objADORs("Host Name").Value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture Then ANode.SelectedImageKey = "greencomputersel"
                    objADORs.MoveNext()
                End While
            End If
        End If
lblError:
        ' The file backend is closed with CloseRecordset and CloseConnection. The Ex variants act
        ' only for SQL Server.
        If ADConnectionManager.BackEndDatabase = BackEndDB.NTFSDB Then 'MDB Selected
            Call CloseRecordset(objADORs, True)
            Call CloseConnection(objADOCn)
            Return blComplete
        End If
        Call CloseRecordsetEx(objSQLRecordSet)
        Call CloseDBConnectionEx(objSQLConnection)
        Call CloseRecordsetEx(objADORs)
        Call CloseDBConnectionEx(objADOCn)
        Return blComplete
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainOnlyDC")
        ' Resuming at lblError makes the recordset and connection closing run after any error.
        ' That includes an error from reading EOF on a recordset that never opened.
        Resume lblError
    End Function

    Public Sub AddSelectedRowsToListView(ByRef objlistview As ListView, ByRef row As DataGridViewRow)
        Dim lstviewitm As ListViewItem

        ' Cells 0 to 2 must hold non-null values, since each is read with ToString. Cell 0 is used
        ' as both the item key and the item text.
        lstviewitm = objlistview.Items.Add(row.Cells(0).Value.ToString(), row.Cells(0).Value.ToString, "")
        ' A new item has a single sub-item holding its own text, so the else branch normally runs.
        ' It inserts cell 1 as the second column, with cell 2 in its Tag.
        If lstviewitm.SubItems.Count > 1 Then
            lstviewitm.SubItems(0).Text = row.Cells(1).Value.ToString
            lstviewitm.SubItems(0).Tag = row.Cells(2).Value.ToString
        Else
            Dim lstsubviewitm As New ListViewItem.ListViewSubItem
            lstsubviewitm.Text = row.Cells(1).Value.ToString
            lstsubviewitm.Tag = row.Cells(2).Value.ToString
            lstviewitm.SubItems.Insert(1, lstsubviewitm)
        End If
    End Sub
#End Region

End Module
