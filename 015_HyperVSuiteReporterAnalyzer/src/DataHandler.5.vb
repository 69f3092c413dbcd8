' Maps resource names to the table name fragments and SQL Server database names they are stored
' under, creates and seeds per-resource tables, and checks whether database objects exist. Table
' names are built as ADConnectionManager.GetSQLTablesName() & resource prefix & a fixed suffix, so
' creating, seeding and querying a table must all use the same prefix. All database work goes
' through late-bound ADO connection objects passed in by the caller. Failures in table creation
' and in the prefix lookup are written to the log, not raised.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_DataCom


Partial Public Class DataHandler

#Region " Declaration "

#End Region

#Region " Resource SQL Storage functions "

#Region " Resource Tables - Single SQL DB for different Resources "

    ''' <summary>
    ''' Resolves a resource name to the table name fragment it is stored under. Several resources
    ''' share one fragment: the five user-setting resources and TempScheduleInfo all give "Info",
    ''' and DomainList and ServerList both give "MainDB". Any name not listed gives an empty string.
    ''' </summary>
    Public Function GetTableResName(ByVal AStr_Resource As String) As String
        ' A single dot stands for the current resource in GStr_Resource. For example,
        ' GetTableResName(".") with GStr_Resource = "Memory" returns "VMMemConfig".
        If AStr_Resource = "." Then
            AStr_Resource = GStr_Resource
        End If
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                Return "Info"
            Case "DomainList", "ServerList"
                Return "MainDB"
            Case "Domains"
                Return "StandardDom"
            Case "TempScheduleInfo"
                Return "Info"
            Case "Enumerator"
                Return ("Enumeration")
            Case "EvalSettings"
                Return ("Eval")
            Case "Archive"
                Return ("Archive")
            Case "SavedProfiles"
                Return ("SavedProfiles")
            Case "NetworkConfigurations"
                Return ("VMNetConfig")
            Case "Memory"
                Return ("VMMemConfig")
            Case "Summary"
                Return ("VMSummaryInfo")
            Case "Processor"
                Return ("VMProcessorInfo")
            Case "CurrentStatus"
                Return ("VMCurrentStatus")
            Case "DVDDrive"
                Return ("VMDVDDriveInfo")
            Case "IntegrationServices"
                Return ("VMIntegerationServicesInfo")
            Case "HardDisk"
                Return ("VMHardDiskInfo")
            Case "Snapshots"
                Return ("VMSnapshotsInfo")
            Case "Replication"
                Return ("VMReplicationInfo")
            Case "Networking"
                Return ("VMNetworkingStatus")
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Creates the error, status and comparison tables for one resource. For example, a prefix of
    ''' "Memory" gives tables ending in "MemorytblError", "MemorytblStatus" and
    ''' "MemorytblComparison".
    ''' </summary>
    Public Sub MakeDefaultSQLTablesWithRes(ByRef ObjSqlConnection As Object, ByVal stDBName As String, ByVal strResourceName As String)
        Dim exx As Exception
        Try
            ' Create Table fails if the table already exists. Each statement has its own Catch,
            ' so if tblError exists, tblStatus and tblComparison are still attempted. 128 is ADO's
            ' adExecuteNoRecords option, since these statements return no rows.
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strResourceName & "tblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber bigint, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
        Catch exx
            ' The VB Err object is filled when the exception is caught, so its number and
            ' description are logged before the next table is attempted.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
        Try
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strResourceName & "tblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , adExecuteNoRecords)
        Catch exx
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
        Try
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strResourceName & "tblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)

        Catch exx
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the SQL database name for a resource. Every listed resource shares the configured
    ''' virtualization database, falling back to "SELLETOHyperV" when none is configured. Resources
    ''' not in the list, such as "Archive" or "TempScheduleInfo", get an empty string. The "."
    ''' shorthand resolves through GStr_Resource, as in GetTableResName.
    ''' </summary>
    Public Function SingleSQLDbName(ByVal AStr_Resource As String) As String
        Dim stDB As String = ""
        If AStr_Resource = "." Then
            AStr_Resource = GStr_Resource
        End If
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", "Domains", "Enumerator", "EvalSettings", "SavedProfiles", "NetworkConfigurations", "Replication", "Memory", "CurrentStatus", "DVDDrive", "IntegrationServices", "Summary", "Processor", "Networking", "Snapshots", "HardDisk", "VMSettings"
                stDB = mGlob.VIRTUALIZATIONSQLDBNAME
                If ISEmpty(stDB) Then
                    stDB = "SELLETOHyperV"
                End If
        End Select
        ' In server-wise mode each machine gets its own database. For example, "SELLETOHyperV" on
        ' a machine named HOST1 becomes "SELLETOHyperV-HOST1". An empty name gets no suffix.
        If Not String.IsNullOrEmpty(stDB) AndAlso ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB Then
            stDB = stDB & "-" & My.Computer.Name
        End If
        Return stDB
    End Function

#End Region

    ''' <summary>
    ''' Reports whether any object in sys.objects has a name that starts with stResourceName,
    ''' because the trailing % makes this a prefix match. For example, "Memory" also matches
    ''' "MemorytblError". Any error is logged under the name ResourceTableExistsSQL, and the result
    ''' stays False.
    ''' </summary>
    Private Function TblExists(ByVal rs As Object, ByRef stResourceName As String) As Boolean
        Dim objRs As Object = Nothing
        Dim boolReturn As Boolean = False
        Dim stQuery As String
        Dim ex As Exception
        Try
            boolReturn = False
            objRs = CreateObject("ADODB.Recordset")
            stQuery = "Select count(*) as FldCount from sys.objects where name like " & Quotes(stResourceName & "%")
            ' The recordset returned by Execute replaces the one just created. State is nonzero
            ' only while that recordset is open, so a closed result leaves boolReturn False.
            objRs = rs.Execute(stQuery)
            If objRs.state Then
                If objRs("FldCount").Value = 0 Then
                    boolReturn = False
                ElseIf objRs("FldCount").Value > 0 Then
                    boolReturn = True
                End If
            End If
            mGlob.CloseRecordsetEx(objRs)
        Catch ex
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ResourceTableExistsSQL")
        End Try
        Return boolReturn
    End Function

    ''' <summary>
    ''' Seeds default rows into a resource's tip setting and custom property settings tables, but
    ''' only when a table is empty. The Access branch opens the recordset directly on the
    ''' connection, while the other branch goes through mGlob.OpenRecordsetEx.
    ''' </summary>
    Private Sub KillTableRes(ByRef rs As Object, ByVal stResourceName As String)
        Dim objrs As Object = Nothing
        If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
            objrs = CreateObject("ADODB.Recordset")
            With objrs
                .Open("Select * from [" & stResourceName & "tblTipSetting]", rs, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)
            End With
        Else
            mGlob.OpenRecordsetEx(rs, objrs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblTipSetting]")
        End If
        ' EOF and BOF both being true means the select returned no rows, so the single 'Y' row is
        ' inserted only into an empty tip setting table.
        If objrs.EOF And objrs.bof Then
            rs.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblTipSetting] values ('Y')", , adExecuteNoRecords)
        End If
        ' The recordset is closed so the same object can be opened again on the custom property
        ' settings table.
        objrs.Close()
        If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
            With objrs
                .Open("Select * from [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblCustomPropertySettings]", rs, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)
            End With
        Else
            mGlob.OpenRecordsetEx(rs, objrs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblCustomPropertySettings]")
        End If
        If objrs.EOF And objrs.bof Then
            rs.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblCustomPropertySettings] values ('ShowActionPane','Y')", , adExecuteNoRecords)
        End If
        ' The recordset is not requeried after each insert, so EOF and BOF stay true. A table that
        ' starts empty therefore receives all five default settings, and a table with any existing
        ' row receives none.
        If objrs.EOF And objrs.bof Then
            rs.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblCustomPropertySettings] values ('AutoHideMode','Y')", , adExecuteNoRecords)
        End If
        If objrs.EOF And objrs.bof Then
            rs.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblCustomPropertySettings] values ('ActionPaneAlertMSG','Y')", , adExecuteNoRecords)
        End If
        If objrs.EOF And objrs.bof Then
            rs.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblCustomPropertySettings] values ('ShowConfigPane','Y')", , adExecuteNoRecords)
        End If
        If objrs.EOF And objrs.bof Then
            rs.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & stResourceName & "tblCustomPropertySettings] values ('Startup','Y')", , adExecuteNoRecords)
        End If
        objrs.Close()
        objrs = Nothing
    End Sub

    ''' <summary>
    ''' Checks sys.objects for an object whose name exactly equals stProcName, which covers tables,
    ''' procedures and other object types alike. Unlike TblExists, this has no error handling, so a
    ''' failed query raises to the caller.
    ''' </summary>
    Private Function SQLTableExists(ByVal rs As Object, ByRef stProcName As String) As Boolean
        Dim objRs As Object = Nothing
        Dim boolReturn As Boolean = False
        Dim stQuery As String
        objRs = CreateObject("ADODB.Recordset")
        stQuery = "Select count(*) as FldCount from sys.objects where name = " & Quotes(stProcName)
        objRs = rs.Execute(stQuery)
        ' A closed result recordset leaves the answer False, and a count above zero makes it True.
        If objRs.state Then
            If objRs("FldCount").Value = 0 Then
                boolReturn = False
            ElseIf objRs("FldCount").Value > 0 Then
                boolReturn = True
            End If
        End If
        mGlob.CloseRecordsetEx(objRs)
        Return boolReturn
    End Function

#End Region
End Class
