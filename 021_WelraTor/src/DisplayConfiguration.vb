' Builds the SQL for a domain's monitor and video adapter reports and drives their data
' collection. The active tab name held by the data handler picks which of two tables From, Fields
' and Tables use. The back-end database type decides between plain Access table names and fully
' qualified SQL Server names with a timestamped prefix. Query adds the saved custom column list
' and filter to these, while DefaultQuery uses only the fixed column list. Collect checks the
' stored report status, may clear the domain's old rows and status entry, then hands this object's
' settings to a collector from IxtaVik and re-reads the status. GObj_DataHandler must be assigned
' before any of these members is used.
Imports IxtaVik
Imports ARKWECommon
Imports Utilities
Imports Utilities.DatabaseHelpers

Public Class DisplayConfiguration
    Private Const SubClassName As String = "DisplayConfiguration"

    ''' <summary>
    ''' Supplies the path, domain, active tab, resource, table timestamp and collection key that
    ''' every query and collection member reads.
    ''' </summary>
    Dim mDataHandler As DataHandler
    Dim mConnectionMGRObject As Object
    Dim mConnectAsUserName As String
    Dim mConnectAsUserPassword As String
    Dim EnumerationMode As Integer
    Dim DCServers As Boolean
    Dim IsServers As Boolean
    Dim IsComputers As Boolean

    Public Property DomainControllers() As Boolean
        Get
            DomainControllers = DCServers
        End Get
        Set(ByVal Value As Boolean)
            DCServers = Value
        End Set
    End Property

    Public Property Servers() As Boolean
        Get
            Servers = IsServers
        End Get
        Set(ByVal Value As Boolean)
            IsServers = Value
        End Set
    End Property

    Public Property Computers() As Boolean
        Get
            Computers = IsComputers
        End Get
        Set(ByVal Value As Boolean)
            IsComputers = Value
        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            EnumMode = EnumerationMode
        End Get
        Set(ByVal Value As Integer)
            EnumerationMode = Value
        End Set
    End Property

    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mConnectAsUserName
        End Get
        Set(ByVal Value As String)
            mConnectAsUserName = Value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mConnectAsUserPassword
        End Get
        Set(ByVal Value As String)
            mConnectAsUserPassword = Value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mConnectionMGRObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed Object but stored into a DataHandler field, so the assigned value must be a
    ''' DataHandler.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mDataHandler = Value
        End Set
    End Property

    Public ReadOnly Property Categories() As String()
        Get
            ' These names match the tab suffixes recognised by From, Fields and Tables.
            Dim CategoryList(1) As String
            CategoryList(0) = "Monitor Info"
            CategoryList(1) = "Video Adapter Info"
            Categories = CategoryList.Clone()
        End Get
    End Property

    Private ReadOnly Property [From]() As String
        Get
            On Error GoTo ErrorHandler
            Dim GStr_Tab As String
            ' Takes the text after the first hyphen of the tab name, e.g. "Display-Monitor Info"
            ' gives "Monitor Info". With no hyphen, InStr returns 0 and Mid starts at 1, so the
            ' whole name is used.
            GStr_Tab = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)

            Select Case GStr_Tab
                Case "Monitor Info"
                    ' Access uses the bare table name. SQL Server needs the database, the dbo
                    ' schema and the table name prefixed by GetSQLTablesPrefixName for the current
                    ' timestamp. Both branches end with a WHERE on DomainName, which Query relies
                    ' on when it joins filters with And.
                    If (ADConnectionManager.BackEndDatabase = DatabaseType.AccessDB) Then
                        [From] = " From [tblMonitorInfo]" & " Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        [From] = " From [" & ADConnectionManager.GetSQLDBName & "]" & ".dbo." & "[" & mGlob.GetSQLTablesPrefixName("DisplayConfigurations", mDataHandler.Gstr_TableTimeStamp) & "tblMonitorInfo]" & " Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Video Adapter Info"
                    If (ADConnectionManager.BackEndDatabase = DatabaseType.AccessDB) Then
                        [From] = " From [tblVideoAdapterInfo]" & " Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        [From] = " From [" & ADConnectionManager.GetSQLDBName & "]" & ".dbo." & "[" & mGlob.GetSQLTablesPrefixName("DisplayConfigurations", mDataHandler.Gstr_TableTimeStamp) & "tblVideoAdapterInfo]" & " Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                ' Unknown tabs give an empty clause. If an error occurs, it is logged and the
                ' property returns Nothing.
                Case Else
                    [From] = ""
            End Select

            Exit Property
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, "DisplayConfiguration", "From")
        End Get
    End Property

    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrorHandler
            Dim GStr_Tab As String
            GStr_Tab = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)

            Select Case GStr_Tab
                Case "Monitor Info"
                    ' Column names are bracketed because they contain spaces and parentheses. This
                    ' list is also the fallback column list in Query.
                    Fields = "[Host Name], [Monitor Name], [DPI Setting], [Screen Refresh Rate], [Screen Resolution], [Manufacturer]"
                Case "Video Adapter Info"
                    Fields = "[Host Name], [Adapter Name], [Video Mode], [Color Quality], [Memory Size (MB)],  [Driver Date], [Driver Version], [DAC Type]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, "DisplayConfiguration", "Fields")
        End Get
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrorHandler
            Dim TableList() As String = Nothing
            Dim GStr_Tab As String
            GStr_Tab = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)

            Select Case GStr_Tab
                Case "Monitor Info"
                    ReDim TableList(0)
                    ' Holds one entry for each known tab. Collect walks this array to clear the
                    ' domain's rows before recollecting.
                    TableList(0) = "[" & mGlob.GetSQLTablesPrefixName("DisplayConfigurations", mDataHandler.Gstr_TableTimeStamp) & "tblMonitorInfo]"
                Case "Video Adapter Info"
                    ReDim TableList(0)
                    TableList(0) = "[" & mGlob.GetSQLTablesPrefixName("DisplayConfigurations", mDataHandler.Gstr_TableTimeStamp) & "tblVideoAdapterInfo]"
            End Select
            Tables = TableList.Clone()
            Exit Property
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, "DisplayConfiguration", "Tables")
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Unlike Query, this applies no DISTINCT, no custom columns and no saved filter.
            DefaultQuery = "Select" & "  " & Fields & [From]
        End Get
    End Property

    Private ReadOnly Property Sort() As String
        Get
            Sort = GetCustom(mDataHandler)
        End Get
    End Property

    Private ReadOnly Property Filt() As String
        Get
            Filt = GetFilter(mDataHandler)
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Dim tmpSort As String
            Dim tmpFilter As String
            Dim strFrom As String
            tmpSort = Sort
            ' Len is zero when no custom column list is saved, so the fixed Fields list is
            ' selected instead.
            If Len(tmpSort) = 0 Then tmpSort = Fields
            tmpFilter = Filt
            ' A nonzero length converts to True. From already ends in a WHERE on DomainName, so
            ' the filter is joined with And, e.g. "... Where DomainName=<quoted domain> And
            ' <filter>".
            If Len(tmpFilter) Then tmpFilter = " And " & tmpFilter
            strFrom = [From]
            Query = "Select distinct " & tmpSort & strFrom & tmpFilter
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim tmpFilter As String
            tmpFilter = GetFilter(mDataHandler)
            ' Whitespace-only filters are trimmed away and count as not filtered.
            If Len(Trim(tmpFilter)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim tmpCustom As String
            tmpCustom = GetCustom(mDataHandler)
            If Len(Trim(tmpCustom)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Collect is set True before any status check, and the Cancel answer to the refresh prompt is
    ''' the only branch that sets it False. strStatus receives the report status, and GeneratedDate
    ''' is passed by reference into GetReportStatus.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByRef iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        Dim blnHasWindow As Boolean
        On Error GoTo ErrorHandler
        Dim iTable As Short
        Dim response As MsgBoxResult
        Dim objCollector As Object
        Dim sCollectKey As String
        Dim sResource As String
        Dim sTmpFileName As String
        ' A positive window handle means the cancel prompt may
        ' be shown.
        If lngWndHandle > 0 Then
            blnHasWindow = True
        Else
            blnHasWindow = False
        End If
        With mDataHandler
            sResource = mDataHandler.GStr_Resource
            sCollectKey = mDataHandler.CollectionKey
            ' Access back ends name a database file, SQL Server back ends a database from
            ' SingleSQLDbName. The same name is used for the status lookups and handed to the
            ' collector.
            sTmpFileName = IIf(ADConnectionManager.BackEndDatabase = DatabaseType.AccessDB, mDataHandler.DbName(sResource), mDataHandler.SingleSQLDbName(sResource))
            Collect = True
            If blnRefreshData = True Then
                GoTo ReCollect
            Else
                ' Error and Done return at once with this status, and so does Cancelled when there
                ' is no window to ask in. Any other status starts collection without clearing old
                ' data.
                strStatus = GetReportStatus(.GStr_Domain, sCollectKey, sTmpFileName, blnHasWindow, mDataHandler.GetTableResName(sResource), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
                If strStatus = "Error" Then
                    Exit Function
                ElseIf strStatus = "Done" Then
                    Exit Function
                ElseIf strStatus = "Cancelled" Then
                    If blnHasWindow = 0 Then
                        Exit Function
                    End If
                    ' Cancel makes Collect return False, No keeps the existing data, Yes clears
                    ' and recollects, and any other answer collects without clearing first.
                    response = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.OkOnly + MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, "SELLETO")
                    If response = vbCancel Then
                        Collect = False
                        Exit Function
                    ElseIf response = vbNo Then
                        Exit Function
                    ElseIf response = vbYes Then
                        GoTo ReCollect
                    Else
                        GoTo StartCollect
                    End If
                Else
                    GoTo StartCollect
                End If
            End If

ReCollect:
            ' Deletes only this domain's rows from each report table, leaving other domains' data
            ' in place.
            For iTable = 0 To UBound(Me.Tables)
                If (ADConnectionManager.BackEndDatabase = DatabaseType.AccessDB) Then
                    Zap(Tables(iTable), .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                Else
                    ZapSQLTable(Tables(iTable), .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                End If
            Next iTable
            ' Also removes the status row for this domain and collection key. Execution then falls
            ' through into StartCollect.
            If (ADConnectionManager.BackEndDatabase = DatabaseType.AccessDB) Then
                Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            Else
                ZapSQLTable(mGlob.GetSQLTablesPrefixName("DisplayConfigurations", mDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            End If

StartCollect:
            ' The collector is late-bound through an Object variable, so its members are resolved
            ' at run time.
            objCollector = New IxtaVik.DisplayConfiguration
            objCollector.Apppath = mDataHandler.GStr_Path
            objCollector.DomainName = mDataHandler.GStr_Domain
            objCollector.ConnectAsUser = Me.ConnectAsUserName
            objCollector.ConnectAsPassword = Me.ConnectAsUserPassword
            objCollector.ConnectionMGRObject = mConnectionMGRObject
            objCollector.ErrorLogFileName = mDataHandler.GStr_Path & "SELLETOErrorLog.Log"
            objCollector.EnumMode = EnumMode
            objCollector.DC = DomainControllers
            objCollector.Servers = Servers
            objCollector.Computers = Computers
            objCollector.TimeStamp = mDataHandler.Gstr_TableTimeStamp
            ' sCollectKey is passed in both the first and third positions.
            objCollector.CollectData(sCollectKey, sResource, sCollectKey, sTmpFileName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
CleanUp:
        ' Resume Next keeps a failure while re-reading the status from jumping back into
        ' ErrorHandler, which would loop through CleanUp again.
        On Error Resume Next
        objCollector = Nothing
        ' Re-reads the status after collection or after an error, so strStatus reflects the
        ' collector's outcome. The early Exit Function branches above skip this step.
        strStatus = GetReportStatus((mDataHandler.GStr_Domain), sCollectKey, sTmpFileName, blnHasWindow, mDataHandler.GetTableResName(sResource), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "DisplayConfiguration", "Collect")
        ' After logging, control resumes at CleanUp, so the collector is released and the status
        ' is still refreshed. Collect keeps whatever value it had when the error occurred.
        Resume CleanUp

    End Function

End Class
