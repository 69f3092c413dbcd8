' Shares host, domain, VM and export settings with COM callers through public fields and wrapper
' properties, and upgrades an Access (Jet) database schema in place. ChangeTable acts only when
' the common connection manager reports an Access back end. Depending on the list name it gets, it
' adds IsHost columns, creates tblHosts or alters the Notes column. Before each change it asks
' DoesTableExist, which walks the ADOX catalog, and DoesColumnExist, which probes by selecting the
' column. Each helper opens its own connection to the same file path while ChangeTable still holds
' one open.
Imports System.Runtime.InteropServices

Imports Hyper_V_Suite_Common

<ProgId("DataHandler_NET.DataHandler")> Partial Public Class DataHandler

#Region "Public Global Variables"
    Public GStrDomain As String
    Public GStrHost As String
    Public GstrVM As String
    Public GStr_FileName As String
    Public GFrm As Object
    Public Gstr_ExportFormat As String
    Public Gstr_ExportPath As String
    Public GStr_Interactive As String
    Public GGrid As Object
    Public IsComparison As Boolean
    Public Processing As Boolean
    Public GstrCustomDomainName As String
    Public Gstr_TableTimeStamp As String
    ''' <summary>
    ''' Created with the instance, so callers can add to it without first assigning a list.
    ''' </summary>
    Public WithEvents Gstr_SelectedAccount As New List(Of String)
#End Region

#Region " Private Global Variables"
    Private bDebug As Boolean
    Private sLogPath As String
    Private Const DEFAULT_COUNT As Short = 10
    Private iEnumMode As Integer
#End Region

#Region "Public Constants"
#End Region

#Region "Public Properties"
    Public Property GStr_Host() As String
        Get
            GStr_Host = GStrHost
        End Get
        Set(ByVal Value As String)
            GStrHost = Value
        End Set
    End Property

    Public Property GStr_Domain() As String
        Get
            GStr_Domain = GStrDomain
        End Get
        Set(ByVal Value As String)
            GStrDomain = Value
        End Set
    End Property

    Public Property Gstr_VM() As String
        Get
            Gstr_VM = GstrVM
        End Get
        Set(ByVal Value As String)
            GstrVM = Value
        End Set
    End Property

    ''' <summary>
    ''' Has no field of its own; it reads and writes GStr_AppPath directly.
    ''' </summary>
    Public Property GStr_Path() As String
        Get
            GStr_Path = GStr_AppPath
        End Get
        Set(ByVal Value As String)
            GStr_AppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Likewise forwards straight to GStr_ResourceName.
    ''' </summary>
    Public Property GStr_Resource() As String
        Get
            GStr_Resource = GStr_ResourceName
        End Get
        Set(ByVal Value As String)
            GStr_ResourceName = Value
        End Set
    End Property


    Public Property EnumMode() As Integer
        Get
            EnumMode = iEnumMode
        End Get
        Set(ByVal value As Integer)
            iEnumMode = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' "DomainList" and "ServerList" run identical steps; "Summary" resizes Notes; any other name
    ''' only opens the connection. The ByRef arguments are never modified.
    ''' </summary>
    Private Sub ChangeTable(ByRef sDBPath As String, ByRef sTable As String)
        Dim objConn As Object = Nothing
        Try
            ' For any back end other than Access the method does nothing at all.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADBACKEND.ACCESS Then
                objConn = CreateObject("ADODB.Connection")
                objConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDBPath)
                If sTable = "DomainList" Then
                    ' Each ALTER is guarded so that running again on an upgraded file changes
                    ' nothing; an ALTER that failed would jump to Catch and skip every later step.
                    If DoesTableExist(sDBPath, "tblADDomains") Then
                        If Not (DoesColumnExist(sDBPath, "tblADDomains", "IsHost")) Then
                            objConn.execute("ALTER TABLE [tblADDomains] ADD COLUMN  [IsHost] Text(5)", , adExecuteNoRecords)
                        End If
                    End If
                    If DoesTableExist(sDBPath, "tblADServers") Then
                        If Not (DoesColumnExist(sDBPath, "tblADServers", "IsHost")) Then
                            objConn.execute("ALTER TABLE [tblADServers] ADD COLUMN  [IsHost] Text(5)", , adExecuteNoRecords)
                        End If
                    End If
                    ' Creates the host table only when absent, with the column name bracketed
                    ' because it contains a space.
                    If Not DoesTableExist(sDBPath, "tblHosts") Then
                        objConn.execute("Create Table [tblHosts] ([Host Name] Text(255),DomainName Text(255))", , adExecuteNoRecords)
                    End If
                    objConn.Close()
                    objConn = Nothing
                ElseIf sTable = "ServerList" Then
                    If DoesTableExist(sDBPath, "tblADDomains") Then
                        If Not (DoesColumnExist(sDBPath, "tblADDomains", "IsHost")) Then
                            objConn.execute("ALTER TABLE [tblADDomains] ADD COLUMN  [IsHost] Text(5)", , adExecuteNoRecords)
                        End If
                    End If
                    If DoesTableExist(sDBPath, "tblADServers") Then
                        If Not (DoesColumnExist(sDBPath, "tblADServers", "IsHost")) Then
                            objConn.execute("ALTER TABLE [tblADServers] ADD COLUMN  [IsHost] Text(5)", , adExecuteNoRecords)
                        End If
                    End If
                    If Not DoesTableExist(sDBPath, "tblHosts") Then
                        objConn.execute("Create Table [tblHosts] ([Host Name] Text(255),DomainName Text(255))", , adExecuteNoRecords)
                    End If
                    objConn.Close()
                    objConn = Nothing
                ElseIf sTable = "Summary" Then
                    If DoesTableExist(sDBPath, "tblSummaryInfo") Then
                        ' The column is passed bracketed because DoesColumnExist splices it
                        ' unescaped into a SELECT.
                        If DoesColumnExist(sDBPath, "tblSummaryInfo", "[Notes]") Then
                            objConn.execute("alter Table [tblSummaryInfo] ALTER COLUMN [Notes] Text(255)", , adExecuteNoRecords)
                        End If
                    End If
                    objConn.Close()
                    objConn = Nothing
                End If
            End If
        Catch ex As Exception
            ' Logs through the legacy Err object, which holds the caught exception's number and
            ' text, under the procedure name "CheckNewTables".
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckNewTables")
            If objConn IsNot Nothing Then
                ' State 0 is ADO's closed state, so only an open connection is closed.
                If objConn.State <> 0 Then
                    objConn.Close()
                End If
                objConn = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns False for an empty path without opening anything; otherwise it opens a separate
    ''' connection and scans the catalog.
    ''' </summary>
    Private Function DoesTableExist(ByVal sDBName As String, ByRef sTable As String) As Boolean
        Dim cat As Object
        Dim tbl As Object
        Dim objConn As Object = Nothing
        Dim table As Object
        DoesTableExist = False
        If Len(sDBName) = 0 Then
            Exit Function
        End If
        cat = CreateObject("ADOX.Catalog")
        tbl = CreateObject("ADOX.Table")
        objConn = CreateObject("ADODB.Connection")
        objConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDBName)
        cat.ActiveConnection = objConn
        ' Only entries of type "TABLE" count, so views and system tables never match; the loop
        ' keeps going after a hit.
        For Each table In cat.Tables
            If table.Type = "TABLE" Then
                If table.Name = sTable Then
                    DoesTableExist = True
                End If
            End If
        Next
        cat = Nothing
        tbl = Nothing
        Call CloseConnection(objConn)
        objConn = Nothing
    End Function

    ''' <summary>
    ''' Starts at True and changes to False only for two specific error codes. A successful SELECT,
    ''' or any other failure, such as an unopenable file, leaves it True.
    ''' </summary>
    Private Function DoesColumnExist(ByVal strDBName As String, ByRef sTable As String, ByRef sColumn As String) As Boolean
        On Error GoTo Read_err
        Dim MyConn As Object = Nothing
        Dim objRs As Object = Nothing

        DoesColumnExist = True
        ' The empty-path shortcut applies only to Access and returns True. On other back ends an
        ' empty path goes on to Open and, on failure, to the handler.
        If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase) = ADBACKEND.ACCESS Then
            If Len(strDBName) = 0 Then
                Exit Function
            End If
        End If

        MyConn = CreateObject("ADODB.Connection")
        objRs = CreateObject("ADODB.Recordset")
        MyConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBName)

        ' Cursor type 3 and lock type 2 are ADO's static cursor and pessimistic lock; the names
        ' are concatenated as given, so spaced names need brackets.
        objRs.Open("Select " & sColumn & " from " & sTable, MyConn, 3, 2)
        Call CloseRecordset(objRs, True)
        Call CloseConnection(MyConn)
        MyConn = Nothing
        objRs = Nothing

        Exit Function

Read_err:
        ' Only these two codes are taken to mean the column or query is invalid.
        If (Err.Number = &H80040E10) Or (Err.Number = &H80040E14) Then
            DoesColumnExist = False
        End If

        ' Cleanup runs whatever the error code was, closing only objects still open.
        If objRs Is Nothing = False Then
            If objRs.State <> 0 Then
                objRs.Close()
            End If
            objRs = Nothing
        End If

        If MyConn Is Nothing = False Then
            If MyConn.State <> 0 Then
                MyConn.Close()
            End If
            MyConn = Nothing
        End If

    End Function


End Class
