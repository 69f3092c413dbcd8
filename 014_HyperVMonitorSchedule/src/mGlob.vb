Imports System.IO
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob

Public Class mGlob


    Public Const MODULE_NAME As String = "Monitor-Schedule"

    Private iBackEndDatabase As Integer = 0
    Private strSQLServerName As String = String.Empty
    Private strSQLServerUserName As String = String.Empty
    Private iCurrentAuthMode As Integer = 0
    Private strSQLServerUserPassword As String = String.Empty

    Public Property BackEndDatabase() As Integer
        Get
            Return iBackEndDatabase
        End Get
        Set(ByVal value As Integer)
            iBackEndDatabase = value
        End Set
    End Property

    Public Property SQLServerName() As String
        Get
            Return strSQLServerName
        End Get
        Set(ByVal value As String)
            strSQLServerName = value
        End Set
    End Property

    Public Property SQLServerUserPassword() As String
        Get
            Return strSQLServerUserPassword
        End Get
        Set(ByVal value As String)
            strSQLServerUserPassword = value
        End Set
    End Property

    Public Property SQLServerUserName() As String
        Get
            Return strSQLServerUserName
        End Get
        Set(ByVal value As String)
            strSQLServerUserName = value
        End Set
    End Property

    Public Property CurrentAuthMode() As Integer
        Get
            Return iCurrentAuthMode
        End Get
        Set(ByVal value As Integer)
            iCurrentAuthMode = value
        End Set
    End Property

    Private mstrReportExportPath As String

    Public Property ReportExportPath As String
        Get
            Return mstrReportExportPath
        End Get
        Set(ByVal value As String)
            mstrReportExportPath = value
        End Set
    End Property

    Public Shared Property SQLExportTimeStamp As String


    Public Const adExecuteNoRecords As Short = &H80

    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer

    ''   FUNCTIONS
    ''   --------------------------------------------------------------------------------------------
    Public Sub WriteToLogFile(ByVal strLogFilePathName As String, _
        ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, _
        ByVal strFunctionName As String, Optional strHostName As String = "")

        Dim iFileNumber As Short

        On Error GoTo ErrHandler

        If Not ISEmpty(strLogFilePathName) Then

            InitializeLogFile(strLogFilePathName)


            iFileNumber = FreeFile
            FileOpen(iFileNumber, strLogFilePathName, OpenMode.Append)
            Dim int_gap As Short
            int_gap = 90 - Len(strModuleName & "-" & strFunctionName)

            Print(iFileNumber, Format(Month(Now), "0#") & "-" & Format(DateAndTime.Day(Now), "0#") & "-" & Format(Year(Now), "####"))
            Print(iFileNumber, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))
            PrintLine(iFileNumber, Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & CStr(lngErrorNumber) & vbTab & strErrorMessage)

        End If

Ret:

        If iFileNumber <> 0 Then FileClose(iFileNumber)
        Exit Sub

ErrHandler:

        Resume Ret

    End Sub


    Public Sub InitializeLogFile(ByRef strLogFilePathName As String)

        On Error Resume Next
        Dim iFileNumber As Short
        Dim blnAskForPrint As Boolean

        iFileNumber = FreeFile

        blnAskForPrint = Not CBool(Len(Dir$(strLogFilePathName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)))

        FileOpen(iFileNumber, strLogFilePathName, OpenMode.Append)

        If blnAskForPrint Then
            PrintLine(iFileNumber, (Space(24) & "Admin Report Kit for Windows Enterprise " & "v9.0" & Space(1)))
            PrintLine(iFileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(iFileNumber, "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved.")
            PrintLine(iFileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(iFileNumber, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(iFileNumber, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(iFileNumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(iFileNumber)

        End If
        FileClose(iFileNumber)

    End Sub


    '   --------------------------------------------------------------------------------------------
    Public Function FindDatabase(ByVal FilePath As String, ByRef blnIsWindows As Boolean, _
       ByRef strSQLServerName As String, ByRef strSQlServerUserName As String) As String

        Dim strDatabase As String = String.Empty


        Dim ds As New DataSet("DATABASEPROFILE")
        Try

            If File.Exists(FilePath) Then
                ds.ReadXml(FilePath)
                If ds.Tables.Count > 0 Then
                    Dim arrRows As DataRow()
                    Dim row As DataRow
                    arrRows = ds.Tables("Database Details").Select("[DATABASE]<>" & Quotes(""))
                    For Each row In arrRows
                        strDatabase = row("DATABASE").ToString()
                        blnIsWindows = row("Iswindows").ToString()
                        strSQLServerName = row("SQLServerName").ToString()
                        strSQlServerUserName = row("SQLServerUserName").ToString()
                        Exit For
                    Next

                End If
            End If

        Catch ex As Exception
            WriteToLogFile(ReportExportPath & "\ARKWEHyperVErrorLog.Log", Err.Number, _
                       Err.Description, MODULE_NAME, "FindDatabase")
        End Try

        Return strDatabase

    End Function


    Public Function OpenDBConnectionEx(ByRef objCnSrc As Object, ByVal strDestDBId As String, Optional ByVal CallingFunction As String = "") As Boolean

        Dim lErrorNumber As Integer
        Dim strErrorDescription As String

        Dim ODBCName As String = String.Empty
        Dim DatabaseName As String = String.Empty

        Dim strConnect As String

        Dim blnConnected As Boolean

        strConnect = ""
        blnConnected = False

        objCnSrc = Nothing

        Try
            If BackEndDatabase = DatabaseOption.SQL Then

                objCnSrc = CreateObject("ADODB.Connection")
                If CurrentAuthMode = AuthenticationMode.SQLAuthentication Then
                    Dim objBuilder As New System.Data.Common.DbConnectionStringBuilder()
                    objBuilder.ConnectionString = "Provider=sqloledb;Data Source=" & SQLServerName & ";Initial Catalog=" & strDestDBId
                    objBuilder("User ID") = SQLServerUserName
                    objBuilder("Password") = SQLServerUserPassword
                    objCnSrc.ConnectionString = objBuilder.ConnectionString
                ElseIf CurrentAuthMode = AuthenticationMode.WindowsAuthentication Then
                    objCnSrc.ConnectionString = "Provider=sqloledb;Data Source=" & SQLServerName & ";Initial Catalog=" & strDestDBId & ";Integrated Security=SSPI"
                End If
                objCnSrc.open()
                blnConnected = True

            End If
        Catch ex As Exception
            lErrorNumber = Err.Number
            strErrorDescription = Err.Description
            blnConnected = False
            WriteToLogFile(CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenDBConnectionEx-" & CallingFunction, "")
        End Try

        OpenDBConnectionEx = blnConnected

    End Function

    Public Sub CloseDBConnectionEx(ByRef objCnSrc As Object)
        On Error GoTo PROC_ERR

        If BackEndDatabase = DatabaseOption.SQL Then
            Err.Clear()
            If Not objCnSrc Is Nothing Then
                Err.Clear()
                If objCnSrc.state = 1 Then
                    objCnSrc.Close()
                End If
                Err.Clear()
                objCnSrc = Nothing
            End If

        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:

        WriteToLogFile(CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CloseDBConnectionEx")
        Resume Next

    End Sub

    Public Sub CloseRecordsetEx(ByRef objRsSrc As Object)
        On Error GoTo PROC_ERR

        If BackEndDatabase = DatabaseOption.SQL Then
            Err.Clear()
            If Not objRsSrc Is Nothing Then
                Err.Clear()
                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If
                Err.Clear()
                objRsSrc = Nothing
            End If
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:

        WriteToLogFile(CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CloseRecordsetEx")
        Resume Next

    End Sub

    Public Function OpenRecordsetEx(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String) As Boolean
        OpenRecordsetEx = False
        Try
            If BackEndDatabase = DatabaseOption.SQL Then
                If objRsSrc Is Nothing Then objRsSrc = CreateObject("ADODB.Recordset")

                If objRsSrc.state = 1 Then objRsSrc.Close()
                Err.Clear()

                objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                OpenRecordsetEx = True
            End If

        Catch ex As Exception

            OpenRecordsetEx = False

            WriteToLogFile(CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetEx")


        End Try

    End Function

    Public Function OpenRecordsetEx_WithLocation(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, ByVal Location As CursorLocationEnum) As Boolean
        OpenRecordsetEx_WithLocation = False
        Try
            If BackEndDatabase = DatabaseOption.SQL Then
                If objRsSrc Is Nothing Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                    objRsSrc.CursorLocation = Location
                End If

                If objRsSrc.state = 1 Then objRsSrc.Close()
                Err.Clear()

                objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

                OpenRecordsetEx_WithLocation = True
            End If

        Catch ex As Exception

            OpenRecordsetEx_WithLocation = False

            WriteToLogFile(CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetExWithLocation")


        End Try

    End Function

    Public Sub CheckandCreateDatabaseSettings(ByVal SettingsFileName As String, ByVal Database As String, Optional ByVal IsWindows As Boolean = False, _
     Optional ByVal SQLServerName As String = "", Optional ByVal SQLServerUserName As String = "")
        Dim ds As New DataSet("DATABASEPROFILE")
        Try

            If Not File.Exists(SettingsFileName) Then

                ds.WriteXml(SettingsFileName)

            End If

            CreateDatabaseXMLFile(SettingsFileName, Database, IsWindows, SQLServerName, SQLServerUserName, Nothing, 0, "ShowAll")

        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CheckandCreateDatabaseSettings")
        Finally
            ds = Nothing

        End Try
    End Sub

    Public Function OpenConnectionDX(ByRef objConnection As Object, ByVal strDatabaseName As String, Optional ByVal callingFunction As String = "") As Boolean

        On Error GoTo PROC_ERR

        OpenConnectionDX = False

        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")
        End If

        If Not objConnection Is Nothing Then

            With objConnection
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)
            End With

            OpenConnectionDX = True

        End If

PROC_EXIT:
        Exit Function

PROC_ERR:
        OpenConnectionDX = False
        WriteToLog(Err.Number, Err.Description, "mGlob", "OpenConnectionDX -" & callingFunction)
        Resume PROC_EXIT

    End Function

    '   --------------------------------------------------------------------------------------------
    Public Function CreateFolder(ByVal strFolderPathName As String) As Boolean

        On Error GoTo ErrHandler

        MkDir(strFolderPathName)

        CreateFolder = True
Ret:

        Exit Function

ErrHandler:

        WriteToLogFile(CurrentPath("ARKWEHyperVErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CreateFolder", Nothing)
        CreateFolder = False

        Resume Ret

    End Function

    '   --------------------------------------------------------------------------------------------
    Public Function DeleteFile(ByVal strPathName As String) As Boolean

        On Error GoTo ErrHandler

        Dim isMultiFileDelete As Boolean
        Dim blnKill As Boolean

        blnKill = True

        If InStr(strPathName, "*") > 0 Then
            isMultiFileDelete = True
        Else
            isMultiFileDelete = False
        End If

        If Not isMultiFileDelete Then

            If Len(Dir$(strPathName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Archive)) Then Kill(strPathName)

        Else
            Kill(strPathName)
        End If

Ret:
        DeleteFile = blnKill
        Exit Function

ErrHandler:
        blnKill = False
        Resume Ret

    End Function

    Public Sub GetSelectedHostVMS(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef lstVMs As List(Of String))
        On Error GoTo PROC_ERR
        Dim blnIsConnected As Boolean
        Dim objAccessCon As Object = Nothing
        Dim objAccessRs As Object = Nothing
        blnIsConnected = False
        Dim blnIsTable As Boolean = False
        Dim strQry As String
        Dim TablePrefix As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then TablePrefix = "MonitorInfo"
        Dim TableName As String = "[" & ADConnectionManager.GetSQLTablesName & TablePrefix & "tblScheduleTaskDetails]"
        strQry = " WHERE [TaskName] = " & Quotes(strTaskName)
        If Not ISEmpty(strTaskName) Then
            strQry = strQry & " And [Host Name] = " & Quotes(strHostName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            objAccessCon = CreateObject("ADODB.Connection")
            blnIsConnected = OpenConnectionDX(objAccessCon, strDatabaseName, "GetSelectedHostVMS")
        Else
            blnIsConnected = OpenDBConnectionEx(objAccessCon, strDatabaseName, "GetSelectedHostVMS")
        End If
        If blnIsConnected = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                objAccessRs = CreateObject("ADODB.Recordset")
                blnIsTable = OpenRecordSet(objAccessRs, "SELECT [VM Name] FROM " & TableName & strQry, objAccessCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnIsTable = OpenRecordsetEx(objAccessCon, objAccessRs, "SELECT [VM Name] FROM " & TableName & strQry)
            End If

            If blnIsTable Then
                Do While objAccessRs.EOF = False
                    If (Not String.IsNullOrEmpty(objAccessRs("VM Name").Value)) Then
                        If Not lstVMs.Contains(objAccessRs("VM Name").Value) Then
                            lstVMs.Add(objAccessRs("VM Name").Value)
                        End If
                    End If
                    objAccessRs.MoveNext()

                Loop

                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objAccessRs, True)
                Else
                    ' Empty CloseRecordset object.
                    CloseRecordsetEx(objAccessRs)
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objAccessCon)
            Else
                ' Empty CloseConnection object.
                CloseDBConnectionEx(objAccessCon)
            End If
        End If

PROC_EXIT:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objAccessRs, True)
        Else
            ' Empty CloseRecordset object.
            CloseRecordsetEx(objAccessRs)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            ' Empty CloseConnection object.
            CloseDBConnectionEx(objAccessCon)
        End If
        Exit Sub

PROC_ERR:
        Resume PROC_EXIT
    End Sub

    Public Sub GetSelectedHosts(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByRef lstHosts As Dictionary(Of String, String))
        On Error GoTo PROC_ERR
        Dim strErrorDescription As String
        Dim blnIsConnected As Boolean
        Dim objAccessCon As Object = Nothing
        Dim objAccessRs As Object = Nothing
        Dim strQry As String = ""
        blnIsConnected = False
        Dim blnIsTable As Boolean = False
        Dim TablePrefix As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then TablePrefix = "MonitorInfo"
        Dim TableName As String = "[" & ADConnectionManager.GetSQLTablesName & TablePrefix & "tblScheduleTaskDetails]"
        If Not ISEmpty(strTaskName) Then
            strQry = " WHERE [TaskName] = " & Quotes(strTaskName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            objAccessCon = CreateObject("ADODB.Connection")
            blnIsConnected = OpenConnectionDX(objAccessCon, strDatabaseName, "GetSelectedHosts")
        Else
            blnIsConnected = OpenDBConnectionEx(objAccessCon, strDatabaseName, "GetSelectedHosts")
        End If
        If blnIsConnected = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                objAccessRs = CreateObject("ADODB.Recordset")
                blnIsTable = OpenRecordSet(objAccessRs, "SELECT [Host Name], [IsHostResource] FROM " & TableName & strQry, objAccessCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnIsTable = OpenRecordsetEx(objAccessCon, objAccessRs, "SELECT [Host Name], [IsHostResource] FROM " & TableName & strQry)
            End If

            If blnIsTable Then
                Do While objAccessRs.EOF = False
                    If Not lstHosts.ContainsKey(objAccessRs("Host Name").Value) Then
                        lstHosts.Add(objAccessRs("Host Name").Value, objAccessRs("IsHostResource").Value)
                    End If
                    objAccessRs.MoveNext()
                Loop

                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objAccessRs, True)
                Else
                    ' Empty CloseRecordset object.
                    CloseRecordsetEx(objAccessRs)
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objAccessCon)
            Else
                ' Empty CloseConnection object.
                CloseDBConnectionEx(objAccessCon)
            End If
        End If

PROC_EXIT:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objAccessRs, True)
        Else
            ' Empty CloseRecordset object.
            CloseRecordsetEx(objAccessRs)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            ' Empty CloseConnection object.
            CloseDBConnectionEx(objAccessCon)
        End If
        Exit Sub

PROC_ERR:
        strErrorDescription = Err.Description
        Resume PROC_EXIT
    End Sub

    Public Sub GetHsotDomain(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef strDomainName As String)
        On Error GoTo PROC_ERR

        Dim blnIsConnected As Boolean
        Dim objAccessCon As Object = Nothing
        Dim objAccessRs As Object = Nothing
        blnIsConnected = False
        Dim blnIsTable As Boolean = False
        Dim strQry As String
        Dim TablePrefix As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then TablePrefix = "MonitorInfo"
        Dim TableName As String = "[" & ADConnectionManager.GetSQLTablesName & TablePrefix & "tblScheduleTaskDetails]"
        strQry = " WHERE [TaskName] = " & Quotes(strTaskName)
        If Not ISEmpty(strTaskName) Then
            strQry = strQry & " And [Host Name] = " & Quotes(strHostName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            objAccessCon = CreateObject("ADODB.Connection")
            blnIsConnected = OpenConnectionDX(objAccessCon, strDatabaseName, "GetHostDomain")
        Else
            blnIsConnected = OpenDBConnectionEx(objAccessCon, strDatabaseName, "GetHostDomain")
        End If
        If blnIsConnected = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                objAccessRs = CreateObject("ADODB.Recordset")
                blnIsTable = OpenRecordSet(objAccessRs, "SELECT [Domain Name] FROM " & TableName & strQry, objAccessCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnIsTable = OpenRecordsetEx(objAccessCon, objAccessRs, "SELECT [Domain Name] FROM " & TableName & strQry)
            End If

            If blnIsTable Then
                Do While objAccessRs.EOF = False
                    strDomainName = objAccessRs("Domain Name").Value
                    objAccessRs.MoveNext()
                Loop
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(objAccessRs, True)
            Else
                ' Empty CloseRecordset object.
                CloseRecordsetEx(objAccessRs)
            End If

        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            ' Empty CloseConnection object.
            CloseDBConnectionEx(objAccessCon)
        End If

PROC_EXIT:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objAccessRs, True)
        Else
            ' Empty CloseRecordset object.
            CloseRecordsetEx(objAccessRs)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            ' Empty CloseConnection object.
            CloseDBConnectionEx(objAccessCon)
        End If
        Exit Sub

PROC_ERR:
        Resume PROC_EXIT
    End Sub

    Public Sub GetDomainCredential(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strDomainName As String, ByRef strUserName As String, ByRef strPassword As String)
        On Error GoTo PROC_ERR

        Dim blnIsConnected As Boolean
        Dim objAccessCon As Object = Nothing
        Dim objAccessRs As Object = Nothing
        blnIsConnected = False
        Dim blnIsTable As Boolean = False
        Dim strQry As String
        Dim TablePrefix As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then TablePrefix = "MonitorInfo"
        Dim TableName As String = "[" & ADConnectionManager.GetSQLTablesName & TablePrefix & "tblHostsCredential]"
        strQry = " WHERE [TaskName] = " & Quotes(strTaskName)
        If Not ISEmpty(strTaskName) Then
            strQry = strQry & " And [Domain Name] = " & Quotes(strDomainName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            objAccessCon = CreateObject("ADODB.Connection")
            blnIsConnected = OpenConnectionDX(objAccessCon, strDatabaseName, "GetDomainCredential")
        Else
            blnIsConnected = OpenDBConnectionEx(objAccessCon, strDatabaseName, "GetDomainCredential")
        End If
        If blnIsConnected = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                objAccessRs = CreateObject("ADODB.Recordset")
                blnIsTable = OpenRecordSet(objAccessRs, "SELECT [User Name],[Password], [IsLocal] FROM " & TableName & strQry, objAccessCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnIsTable = OpenRecordsetEx(objAccessCon, objAccessRs, "SELECT [User Name],[Password], [IsLocal] FROM " & TableName & strQry)
            End If

            If blnIsTable Then
                Do While objAccessRs.EOF = False
                    strUserName = objAccessRs("User Name").Value
                    strPassword = objAccessRs("Password").Value

                    objAccessRs.MoveNext()
                Loop
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objAccessRs, True)
                Else
                    ' Empty CloseRecordset object.
                    CloseRecordsetEx(objAccessRs)
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objAccessCon)
            Else
                ' Empty CloseConnection object.
                CloseDBConnectionEx(objAccessCon)
            End If

        End If

PROC_EXIT:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objAccessRs, True)
        Else
            ' Empty CloseRecordset object.
            CloseRecordsetEx(objAccessRs)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            ' Empty CloseConnection object.
            CloseDBConnectionEx(objAccessCon)
        End If
        Exit Sub

PROC_ERR:
        Resume PROC_EXIT
    End Sub

    Public Sub GetSelectedScanProfile(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByRef strProfileName As String)
        On Error GoTo PROC_ERR

        Dim blnIsConnected As Boolean
        Dim objAccessCon As Object = Nothing
        Dim objAccessRs As Object = Nothing
        blnIsConnected = False
        Dim blnIsTable As Boolean = False
        Dim strQry As String

        Dim TablePrefix As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then TablePrefix = "Info"
        Dim TableName As String = "[" & ADConnectionManager.GetSQLTablesName & TablePrefix & "tblScanProfile]"

        strQry = " WHERE [Report Name] = " & Quotes(strReportName)
        If Not ISEmpty(strTaskName) Then
            strQry = strQry & " And [TaskName] = " & Quotes(strTaskName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            objAccessCon = CreateObject("ADODB.Connection")
            blnIsConnected = OpenConnectionDX(objAccessCon, strDatabaseName, "GetSelectedScanProfile")
        Else
            blnIsConnected = OpenDBConnectionEx(objAccessCon, strDatabaseName, "GetSelectedScanProfile")
        End If
        If blnIsConnected = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                objAccessRs = CreateObject("ADODB.Recordset")
                blnIsTable = OpenRecordSet(objAccessRs, "SELECT [ScanProfileName] FROM " & TableName & strQry, objAccessCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnIsTable = OpenRecordsetEx(objAccessCon, objAccessRs, "SELECT [ScanProfileName] FROM " & TableName & strQry)
            End If

            If blnIsTable Then
                If objAccessRs.EOF = False Then
                    strProfileName = objAccessRs("ScanProfileName").Value
                End If
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objAccessRs, True)
                Else
                    ' Empty CloseRecordset object.
                    CloseRecordsetEx(objAccessRs)
                End If
            End If


            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objAccessCon)
            Else
                ' Empty CloseConnection object.
                CloseDBConnectionEx(objAccessCon)
            End If

        End If

PROC_EXIT:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objAccessRs, True)
        Else
            ' Empty CloseRecordset object.
            CloseRecordsetEx(objAccessRs)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            ' Empty CloseConnection object.
            CloseDBConnectionEx(objAccessCon)
        End If
        Exit Sub

PROC_ERR:
        Resume PROC_EXIT
    End Sub

    Public Function ReportExportFolderPath(ByRef strFileName As String) As String
        ReportExportFolderPath = mstrReportExportPath & IIf(Not Right(mstrReportExportPath, 1) = "\", "\", "") & strFileName
    End Function

    Public Sub GetSelectedReports(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strhost As String, _
ByRef lstReports As List(Of String), ByRef intCount As Integer, Optional ByVal frmhost As Boolean = False)
        On Error GoTo PROC_ERR
        Dim strErrorDescription As String
        Dim blnIsConnected As Boolean
        Dim objAccessCon As Object = Nothing
        Dim objAccessRs As Object = Nothing
        Dim strQry As String
        blnIsConnected = False
        Dim blnIsTable As Boolean = False
        Dim TablePrefix As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then TablePrefix = "MonitorInfo"
        Dim TableName As String = "[" & ADConnectionManager.GetSQLTablesName & TablePrefix & "tblScheduleTaskDetails]"
        strQry = " WHERE [TaskName] = " & Quotes(strTaskName)
        If Not ISEmpty(strTaskName) Then
            If frmhost Then
                strQry = strQry & " And [Host Name] = " & Quotes(strhost)
            End If

        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            objAccessCon = CreateObject("ADODB.Connection")
            blnIsConnected = OpenConnectionDX(objAccessCon, strDatabaseName, "GetSelectedReports")
        Else
            blnIsConnected = OpenDBConnectionEx(objAccessCon, strDatabaseName, "GetSelectedReports")
        End If
        If blnIsConnected = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                objAccessRs = CreateObject("ADODB.Recordset")
                blnIsTable = OpenRecordSet(objAccessRs, "SELECT [Report Name] FROM " & TableName & strQry, objAccessCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnIsTable = OpenRecordsetEx(objAccessCon, objAccessRs, "SELECT [Report Name] FROM " & TableName & strQry)
            End If

            If blnIsTable Then
                intCount = objAccessRs.RecordCount
                Do While objAccessRs.EOF = False
                    If Not lstReports.Contains(objAccessRs("Report Name").Value) Then lstReports.Add(objAccessRs("Report Name").Value)
                    objAccessRs.MoveNext()
                Loop
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objAccessRs, True)
                Else
                    ' Empty CloseRecordset object.
                    CloseRecordsetEx(objAccessRs)
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objAccessCon)
            Else
                ' Empty CloseConnection object.
                CloseDBConnectionEx(objAccessCon)
            End If
        End If

PROC_EXIT:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objAccessRs, True)
        Else
            ' Empty CloseRecordset object.
            CloseRecordsetEx(objAccessRs)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            ' Empty CloseConnection object.
            CloseDBConnectionEx(objAccessCon)
        End If
        Exit Sub

PROC_ERR:
        strErrorDescription = Err.Description
        Resume PROC_EXIT
    End Sub


    Public Sub FindScheduleInterval(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef intInterval As Integer, ByRef strUnits As String)

        Dim objCnDatabase As Object = Nothing
        Dim Rst As Object = Nothing
        Dim strQry As String = String.Empty
        Dim blnIsConnected As Boolean = False
        Dim blnIsRS As Boolean
        Dim TablePrefix As String = String.Empty
        Try
            If BackEndDatabase = DatabaseOption.SQL Then TablePrefix = "MonitorInfo"
            Dim TableName As String = "[" & ADConnectionManager.GetSQLTablesName & TablePrefix & "tblScheduleInterval]"
            strQry = " WHERE [TaskName] = " & Quotes(strTaskName)

            If BackEndDatabase = DatabaseOption.MDB Then
                objCnDatabase = CreateObject("ADODB.Connection")
                blnIsConnected = OpenConnectionDX(objCnDatabase, strDatabaseName, "FindScheduleInterval")
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnIsConnected = OpenDBConnectionEx(objCnDatabase, strDatabaseName, "FindScheduleInterval")
            End If


            If blnIsConnected = True Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    Rst = CreateObject("ADODB.Recordset")
                    blnIsRS = OpenRecordSet(Rst, "Select [Interval],[Unit] FROM" & TableName & strQry, objCnDatabase, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnIsRS = OpenRecordsetEx(objCnDatabase, Rst, "Select [Interval],[Unit] FROM" & TableName & strQry)
                End If

                If blnIsRS = True Then
                    Do While Rst.EOF = False
                        intInterval = Rst("Interval").Value
                        strUnits = Rst("Unit").Value

                        Rst.MoveNext()
                    Loop
                    If BackEndDatabase = DatabaseOption.MDB Then
                        CloseRecordset(Rst, True)
                    Else
                        CloseRecordsetEx(Rst)
                    End If
                End If


                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(objCnDatabase)
                Else
                    CloseDBConnectionEx(objCnDatabase)
                End If

            End If

        Catch ex As Exception
            WriteToLogFile(ReportExportPath & "\ARKWEHyperVErrorLog.Log", Err.Number, _
                       ex.Message, MODULE_NAME, "FindScheduleInterval")
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(Rst, True)
            Else
                CloseRecordsetEx(Rst)
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objCnDatabase)
            Else
                CloseDBConnectionEx(objCnDatabase)
            End If
        End Try
    End Sub

    Public Sub GetSelectedCounterForHostAndVM(ByVal strDatabaseName As String, ByVal strTaskName As String,
                                              ByVal strHostName As String, ByRef lstCounterPath As List(Of String),
                                              ByRef lstCounterInstance As List(Of CounterInstance),
                                              ByVal dCounterCategory As Dictionary(Of String, String),
                                              ByRef lstVMSummary As List(Of String))

        On Error GoTo PROC_ERR
        Dim blnIsConnected As Boolean
        Dim objAccessCon As Object = Nothing
        Dim objAccessRs As Object = Nothing
        Dim objCounterInstance As CounterInstance
        blnIsConnected = False
        Dim strQry As String
        Dim blnIsTable As Boolean = False
        Dim TablePrefix As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then TablePrefix = "MonitorInfo"
        Dim TableName As String = "[" & ADConnectionManager.GetSQLTablesName & TablePrefix & "tblSelectedCounters]"
        strQry = " WHERE [Task Name] = " & Quotes(strTaskName)
        If Not ISEmpty(strTaskName) Then
            strQry = strQry & " And [Host Name] = " & Quotes(strHostName)
        End If
        If BackEndDatabase = DatabaseOption.MDB Then
            objAccessCon = CreateObject("ADODB.Connection")
            blnIsConnected = OpenConnectionDX(objAccessCon, strDatabaseName, "GetHostDomain")
        Else
            blnIsConnected = OpenDBConnectionEx(objAccessCon, strDatabaseName, "GetHostDomain")
        End If
        If blnIsConnected = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                objAccessRs = CreateObject("ADODB.Recordset")
                blnIsTable = OpenRecordSet(objAccessRs, "SELECT [Counter Name],[Counter Variable],[Counter Path],[Counters] FROM " & TableName & strQry, objAccessCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnIsTable = OpenRecordsetEx(objAccessCon, objAccessRs, "SELECT [Counter Name],[Counter Variable],[Counter Path],[Counters] FROM " & TableName & strQry)
            End If

            If blnIsTable Then
                Do While objAccessRs.EOF = False

                    If String.Equals(objAccessRs("Counters").Value, "VM Summary ", StringComparison.InvariantCultureIgnoreCase) Then
                        If Not lstVMSummary.Contains(objAccessRs("Counter Variable").Value) Then
                            lstVMSummary.Add(objAccessRs("Counter Variable").Value)
                        End If
                    Else
                        If Not lstCounterPath.Contains(objAccessRs("Counter Path").Value) Then

                            lstCounterPath.Add(objAccessRs("Counter Path").Value)
                            objCounterInstance = New CounterInstance
                            objCounterInstance.CounterPath = objAccessRs("Counter Path").Value
                            objCounterInstance.CounterCategory = objAccessRs("Counters").Value
                            objCounterInstance.CounterVariable = objAccessRs("Counter Variable").Value
                            objCounterInstance.CounterName = objAccessRs("Counter Name").value
                            lstCounterInstance.Add(objCounterInstance)

                            If Not dCounterCategory.ContainsKey(objAccessRs("Counter Name").Value) Then
                                dCounterCategory.Add(objAccessRs("Counter Name").Value, objAccessRs("Counters").Value)
                            End If

                        End If
                    End If

                    objAccessRs.MoveNext()
                Loop
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(objAccessRs, True)
            Else
                CloseRecordsetEx(objAccessRs)
            End If
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            CloseDBConnectionEx(objAccessCon)
        End If

PROC_EXIT:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objAccessRs, True)
        Else
            CloseRecordsetEx(objAccessRs)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objAccessCon)
        Else
            CloseDBConnectionEx(objAccessCon)
        End If
        Exit Sub
PROC_ERR:
        Resume PROC_EXIT
    End Sub

    Public Enum AuthenticationMode As Integer
        WindowsAuthentication = 0
        SQLAuthentication = 1
    End Enum

    Public Enum CursorTypeEnum As Integer
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum DatabaseOption As Integer
        MDB = 0
        SQL = 1
    End Enum

    Public Enum ProfileTypeEnum As Integer
        spUnknownProfile = 0
        spExternalDataSourceProfile = 1
        spBrowsedComputerListProfile = 2
        spOSVersionProfile = 3
    End Enum

End Class
