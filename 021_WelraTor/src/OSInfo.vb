' Builds the SQL text that reads collected operating system configuration and hot fix rows for one
' domain, and runs the collection that fills those tables. The query properties read the current
' tab, domain and table time stamp from the data handler, so it must be set before any of them or
' Collect is used. Collect checks the saved report status, may ask the user whether to refresh,
' clears earlier rows for the domain when refreshing, and then hands the settings held here to an
' IxtaVik.OSInfo collector. It ends by reading the report status again into the caller's status
' argument.
Imports System.Windows.Forms
Imports ARKWECommon
Imports Utilities

<System.Runtime.InteropServices.ProgId("OSInfo_NET.OSInfo")> _
Public Class OSInfo
    Const MODULE_NAME As String = "OSInfo"
    ''' <summary>
    ''' Supplies the tab name, domain, paths, collection key and table time stamp that every query
    ''' property and Collect read.
    ''' </summary>
    Private mDataHandler As DataHandler
    Private mConnectionMgr As Object
    Private mUserName As String
    Private mUserPassword As String
    ''' <summary>
    ''' The enumeration mode and the three target flags below are only stored here and copied onto
    ''' the collector in Collect.
    ''' </summary>
    Private mEnumMode As Integer
    Private mDomainControllers As Boolean
    Private mServers As Boolean
    Private mComputers As Boolean

    Property EnumMode() As Integer
        Get
            EnumMode = mEnumMode
        End Get
        Set(ByVal Value As Integer)
            mEnumMode = Value
        End Set
    End Property
    Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mUserName
        End Get
        Set(ByVal Value As String)
            mUserName = Value
        End Set
    End Property
    Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mUserPassword
        End Get
        Set(ByVal Value As String)
            mUserPassword = Value
        End Set
    End Property
    WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mConnectionMgr = Value
        End Set
    End Property
    ''' <summary>
    ''' The value is stored in a DataHandler field, so the object passed in must convert to
    ''' DataHandler or the assignment fails.
    ''' </summary>
    WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mDataHandler = Value
        End Set
    End Property
    Property DomainControllers() As Boolean
        Get
            DomainControllers = mDomainControllers
        End Get
        Set(ByVal Value As Boolean)
            mDomainControllers = Value
        End Set
    End Property
    Property Servers() As Boolean
        Get
            Servers = mServers
        End Get
        Set(ByVal Value As Boolean)
            mServers = Value
        End Set
    End Property
    Property Computers() As Boolean
        Get
            Computers = mComputers
        End Get
        Set(ByVal Value As Boolean)
            mComputers = Value
        End Set
    End Property
    ReadOnly Property Categories() As String()
        Get
            Dim arr(1) As String
            arr(0) = "Operating System Configuration"
            arr(1) = "Hot Fixes"
            ' A copy is returned, so changing the caller's array does not change the names
            ' returned to later callers.
            Categories = arr.Clone
        End Get
    End Property
    Private ReadOnly Property sqlFrom() As String
        Get
            On Error GoTo err_
            Dim strTabName As String
            ' The tab name is the text after the first "-", so "OSInfos-Hot Fixes" gives "Hot
            ' Fixes"; with no "-", InStr gives 0 and Mid keeps the whole string.
            strTabName = Mid$(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)
            Dim strFrom As String
            Select Case strTabName
                Case "Operating System Configuration"
                    ' Backend 0 uses the bare table name; any other backend names the table with
                    ' the SQL database name and the prefix built from the table time stamp.
                    If ADConnectionManager.BackEndDatabase = 0 Then _
                        strFrom = " From [tblOperatingSystemConfiguration]" Else _
                        strFrom = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & mGlob.GetSQLTablesPrefixName("OSInfos", mDataHandler.Gstr_TableTimeStamp) & "tblOperatingSystemConfiguration]"
                    ' The clause always ends with a Where on the domain, so Query can add a filter
                    ' with " And ".
                    strFrom = strFrom & " Where DomainName=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)
                    Return strFrom
                Case "Hot Fixes"
                    If ADConnectionManager.BackEndDatabase = 0 Then _
                        strFrom = " From [tblHotFixes]" Else _
                        strFrom = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & mGlob.GetSQLTablesPrefixName("OSInfos", mDataHandler.Gstr_TableTimeStamp) & "tblHotFixes]"
                    strFrom = strFrom & " Where DomainName=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)
                    Return strFrom
                ' An unknown tab yields an empty From part, so the query text has no table.
                Case Else
                    Return ""
            End Select
            Exit Property
err_:
            ' After a logged error the property returns Nothing, the default for String.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "From")
        End Get
    End Property
    ReadOnly Property Fields() As String
        Get
            On Error GoTo err_
            Dim strTabName As String
            strTabName = Mid$(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)
            Select Case strTabName
                Case "Operating System Configuration"
                    ' The column list must match the From table picked for the same tab in
                    ' sqlFrom.
                    Fields = "[Host Name], [Operating System], [Service Pack], [Version], [Product ID], [Build Type], [Total Virtual Memory (MB)], [Installed Date], [Time Zone], [Page File Location(s)]"
                Case "Hot Fixes"
                    Fields = "[Host Name], [Hot Fix], [Description], [Installed By], [Installed Date],[Fix Comments],[Service Pack] "
                Case Else
                    Fields = ""
            End Select
            Exit Property
err_:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Fields")
        End Get
    End Property
    ReadOnly Property Tables() As String()
        Get
            On Error GoTo err_
            Dim strTabName As String
            Dim arr() As String = Nothing
            strTabName = Mid$(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)
            Select Case strTabName
                Case "Operating System Configuration"
                    ' Each known tab has exactly one table, so Collect's clearing loop runs once.
                    ReDim arr(0)
                    arr(0) = "[" & mGlob.GetSQLTablesPrefixName("OSInfos", mDataHandler.Gstr_TableTimeStamp) & "tblOperatingSystemConfiguration]"
                Case "Hot Fixes"
                    ReDim arr(0)
                    arr(0) = "[" & mGlob.GetSQLTablesPrefixName("OSInfos", mDataHandler.Gstr_TableTimeStamp) & "tblHotFixes]"
            End Select
            ' For an unknown tab arr is still Nothing, so Clone raises an error that is logged,
            ' and the property returns Nothing.
            Tables = arr.Clone
            Exit Property
err_:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Tables")
        End Get
    End Property
    Private ReadOnly Property sqlCustom() As String
        Get
            sqlCustom = DatabaseHelpers.GetCustom(mDataHandler)
        End Get
    End Property
    Private ReadOnly Property sqlFilter() As String
        Get
            sqlFilter = DatabaseHelpers.GetFilter(mDataHandler)
        End Get
    End Property
    ReadOnly Property DefaultQuery() As String
        Get
            ' Unlike Query, this uses the full column list, no custom columns, no filter and no
            ' distinct.
            DefaultQuery = "Select " & " " & Fields & sqlFrom
        End Get
    End Property
    ReadOnly Property Query() As String
        Get
            Dim sql1 As String
            Dim sql2 As String
            sql1 = sqlCustom
            ' A custom column list replaces the default columns only when it holds more than
            ' blanks.
            If Len(Trim(sql1)) = 0 Then sql1 = Fields
            sql2 = sqlFilter
            ' With a filter "X" the result ends in "Where DomainName=<quoted domain> And X"; an
            ' empty filter adds nothing.
            If Len(sql2) Then sql2 = " And " & sql2
            Query = "Select distinct " & sql1 & sqlFrom & sql2
        End Get
    End Property
    ReadOnly Property IsFiltered() As Boolean
        Get
            Dim sqlWhere As String
            sqlWhere = DatabaseHelpers.GetFilter(mDataHandler)
            ' Blank text, spaces only, counts as unfiltered.
            If Len(Trim(sqlWhere)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    ReadOnly Property IsCustomized() As Boolean
        Get
            Dim sql1 As String
            sql1 = DatabaseHelpers.GetCustom(mDataHandler)
            If Len(Trim(sql1)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByRef iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo err_
        Dim blnHasWindow As Boolean
        ' Only a positive window handle counts as an open window; this decides below whether the
        ' user may be asked anything.
        If lngWndHandle > 0 Then
            blnHasWindow = True
        Else
            blnHasWindow = False
        End If
        Dim intTableIndex As Short
        Dim ans As MsgBoxResult
        Dim objManaged As Object
        Dim dbName As String
        Dim Key As String
        Dim tName As String
        Dim blnFinalStatus As Boolean
        With mDataHandler
            tName = mDataHandler.GStr_Resource
            Key = mDataHandler.CollectionKey
            ' The Access style database path is used for backend 0, and the single SQL database
            ' name otherwise.
            dbName = IIf(ADConnectionManager.BackEndDatabase = 0, _
                mDataHandler.DbName(tName), mDataHandler.SingleSQLDbName(tName))
            ' True is returned unless the user cancels the prompt, including when no new data is
            ' collected.
            Collect = True    'Successful return stat
            ' A forced refresh skips the status check and always clears old rows before
            ' collecting.
            If blnRefreshData Then
                GoTo LoadData
            End If
            strStatus = DatabaseHelpers.GetReportStatus(.GStr_Domain, Key, dbName, blnHasWindow, .GetTableResName("OSInfos"), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
            Select Case strStatus
                Case "Error"
                    Exit Function
                ' A finished report is kept as it is, and nothing is collected.
                Case "Done"
                    Exit Function
                Case "Cancelled"
                    ' Without a window the user cannot be asked, so the cancelled run is left
                    ' alone and True is returned.
                    If Not blnHasWindow Then Exit Function
                    ans = MsgBox("The previous data collection was canceled." & vbNewLine & _
                                 "Do you want to refresh data?", vbQuestion + vbYesNoCancel, "SELLETO")
                    ' Cancel returns False; No keeps the old rows and returns True; Yes falls
                    ' through to clear the rows and collect again.
                    If ans = vbCancel Then
                        Collect = False
                        Exit Function
                    ElseIf ans = vbNo Then
                        Exit Function
                    ElseIf ans <> vbYes Then
                        GoTo CreateCollector
                    End If
                ' Any other status starts collecting without first clearing rows.
                Case Else
                    GoTo CreateCollector
            End Select
LoadData:
            ' Only rows of the current domain are deleted, so data for other domains stays in the
            ' same tables.
            For intTableIndex = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    DatabaseHelpers.Zap(Tables(intTableIndex), .DbName("."), "DomainName=" & DatabaseHelpers.Quotes(.GStr_Domain))
                Else
                    DatabaseHelpers.ZapSQLTable(Tables(intTableIndex), .SingleSQLDbName("."), "DomainName=" & DatabaseHelpers.Quotes(.GStr_Domain))
                End If
            Next intTableIndex
            ' The status row for this domain and collection key is removed too, so the status read
            ' at the end comes from the new run.
            If ADConnectionManager.BackEndDatabase = 0 Then
                DatabaseHelpers.Zap("tblStatus", .DbName("."), "Src=" & DatabaseHelpers.Quotes(.GStr_Domain) & " And ReportName=" & DatabaseHelpers.Quotes(.CollectionKey))
            Else
                DatabaseHelpers.ZapSQLTable(mGlob.GetSQLTablesPrefixName("OSInfos", mDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & DatabaseHelpers.Quotes(.GStr_Domain) & " And ReportName=" & DatabaseHelpers.Quotes(.CollectionKey))
            End If
CreateCollector:
            ' The collector gets the domain, credentials, connection manager, time stamp and
            ' target flags held by this object.
            objManaged = New IxtaVik.OSInfo
            With objManaged
                .Apppath = mDataHandler.GStr_Path
                .DomainName = mDataHandler.GStr_Domain
                .ConnectAsUser = ConnectAsUserName
                .ConnectAsPassword = ConnectAsUserPassword
                .ConnectionMGRObject = mConnectionMgr
                .TimeStamp = mDataHandler.Gstr_TableTimeStamp
                .ErrorLogFileName = mDataHandler.GStr_Path & "SELLETOErrorLog.Log"
                .EnumMode = EnumMode
                .DC = DomainControllers
                .Servers = Servers
                .Computers = Computers

                ' The wait cursor shows while CollectData runs; errors restore it in the handler.
                Cursor.Current = Cursors.WaitCursor
                .CollectData(Key, tName, Key, dbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
                Cursor.Current = Cursors.Default

            End With
        End With
LoadDatafromDB:
        objManaged = Nothing
        ' Set before the final status read, so an error in that read exits instead of resuming
        ' here again.
        blnFinalStatus = True
        ' The caller's status argument is overwritten with the status after collection.
        strStatus = DatabaseHelpers.GetReportStatus((mDataHandler.GStr_Domain), Key, dbName, blnHasWindow, mDataHandler.GetTableResName("OSInfos"), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
        Cursor.Current = Cursors.Default
        Exit Function
err_:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Collect")
        ' An error before the final status read ends at LoadDatafromDB, so the status is refreshed even after a failure.
        If blnFinalStatus Then
            Cursor.Current = Cursors.Default
            Exit Function
        End If
        Resume LoadDatafromDB
    End Function
End Class
