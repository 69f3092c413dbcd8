' Builds the SQL used to show Hyper-V snapshot report data, and runs collection of that data for a
' domain, a host or a VM. The text after the hyphen in the data handler's tab name picks one of
' nine categories. Fields, FromClause and Tables each turn that category into a column list, a
' domain-filtered source table for the Access or SQL Server backend, or a table name to clear.
' Query and QueryWithoutFilter join those pieces with custom fields, a filter and a host or VM
' restriction. Collect checks the stored report status, may delete earlier rows and status rows,
' hands the work to the DataCom VMSnapshotsInfo object, and then reads the status again; every
' member reads mDataHandler, so it must be set first.
Imports Hyper_V_Suite_Common

''' <summary>
''' The ProgId attribute gives the class a COM name. Callers set the data handler, connection
''' manager, credentials and EnumMode through properties before they read queries or call Collect.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VmCurrentStatusInfo")> Public Class VMSnapshotsInfo

    ''' <summary>
    ''' Passed to WriteToLog as the class name on every error entry this class writes.
    ''' </summary>
    Const Cls_Id = "VmSnapshotsInfo"
    ''' <summary>
    ''' Supplies the tab name, domain, host, VM, table timestamp, path and database names to every
    ''' query property and to Collect. If it is unset, each of these members raises when it
    ''' dereferences it.
    ''' </summary>
    Private mDataHandler As DataHandler
    ''' <summary>
    ''' Held as Object and passed on unchanged to the collector in Collect.
    ''' </summary>
    Private mConnectionMgr As Object
    Private mUserName As String
    Private mUserPassword As String
    ''' <summary>
    ''' Not used here except to copy it onto the collector object before CollectData runs.
    ''' </summary>
    Private mEnumMode As Integer
    Private mScheduleVMs As List(Of String)
    ''' <summary>
    ''' Backing field for CustomizeFields; each read of Query overwrites it.
    ''' </summary>
    Private _CustomizeFields As String

    Public Property EnumMode() As Integer
        Get
            EnumMode = mEnumMode
        End Get
        Set(ByVal value As Integer)
            mEnumMode = value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mUserName
        End Get
        Set(ByVal Value As String)
            mUserName = Value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mUserPassword
        End Get
        Set(ByVal Value As String)
            mUserPassword = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter is untyped, so any object is accepted and stored for late-bound use by the
    ''' collector.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject()
        Set(Value)
            mConnectionMgr = Value
        End Set
    End Property
    ''' <summary>
    ''' Value is untyped and assigned to a DataHandler field, so an object of another type fails
    ''' with a cast error at run time.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler()
        Set(ByVal Value)
            mDataHandler = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new one-element array on each read, so callers cannot change shared state through
    ''' it.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim lArrstr(0) As String
            lArrstr(0) = "Summary"
            Categories = lArrstr.Clone
        End Get
    End Property
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal Value As List(Of String))
            mScheduleVMs = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the FROM and WHERE part of the statement for the current category, always restricted
    ''' to the handler's domain. The Access branch names the bare table. The SQL branch qualifies it
    ''' as [database].dbo.[prefix + table].
    ''' </summary>
    Private ReadOnly Property FromClause() As String
        Get
            On Error GoTo Err_Handler
            Dim lCollName As String
            ' Takes the text after the first hyphen and trims it; for example "Snapshots - Memory"
            ' gives "Memory". With no hyphen, InStr returns 0, so Mid starts at 1 and the whole
            ' trimmed tab name is used.
            lCollName = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1).Trim()
            Select Case lCollName
                Case "Summary"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotsInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        ' The database name comes from ADConnectionManager, and the table prefix
                        ' comes from the "Snapshots" key plus the handler's table timestamp.
                        ' Prefix P therefore yields [db].dbo.[PtblSnapshotsInfo].
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                            "tblSnapshotsInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Memory"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotMemoryInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                            "tblSnapshotMemoryInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Network"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotNetworkInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                                   "tblSnapshotNetworkInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Processor"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotProcessorInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                                   "tblSnapshotProcessorInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Replication"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotReplicationInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                                   "tblSnapshotReplicationInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Integration Services"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotIntegrationInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                                   "tblSnapshotIntegrationInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Management Actions"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotManagementInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                                   "tblSnapshotManagementInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Show All"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotAllInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                                   "tblSnapshotAllInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                Case "Permissions"
                    If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                        FromClause = "From tblSnapshotsACLInfo Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & _
                                   "tblSnapshotsACLInfo] Where DomainName=" & Quotes(mDataHandler.GStr_Domain)
                    End If
                ' An unknown category gives an empty clause, so callers get a SELECT with no
                ' source table.
                Case Else
                    FromClause = ""
            End Select

            Exit Property
' On error the failure is logged under the name "From" and the property returns Nothing.
Err_Handler:
            WriteToLog(Err.Number, Err.Description, Cls_Id, "From")
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Lists the columns shown for each category. The brackets are needed because the column names
    ''' contain spaces.
    ''' </summary>
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo Err_Handler
            Dim lCollName As String
            lCollName = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1).Trim()
            ' Uses the same category names as FromClause and Tables; a new category must be added
            ' to all three, or its queries and table clearing will not match.
            Select Case lCollName
                Case "Summary"
                    Fields = "[Host Name], [VM Name], [State], [Snapshot Name], [Creation Time], [Snapshot Path], [Status Recorded as on]"
                Case "Memory"
                    Fields = "[Host Name] , [VM Name] , [Snapshot Name] , [Startup Memory] , [Dynamic Memory Enabled] , [Minimum Memory] , [Maximum Memory] , [Memory Buffer] , [Memory Weight] , [Status Recorded as on]"
                Case "Network"
                    Fields = "[Host Name] , [VM Name] ,[Snapshot Name] ,[Adapter] , [Connection] , [Connection Type] , [MAC Address Spoofing] , [DHCP Guard] , [Router Guard] , [Port Mirroring Mode] , [NIC Teaming] , [Status Recorded as on]"
                Case "Processor"
                    Fields = "[Host Name] , [VM Name] , [Snapshot Name] , [Number of Processors] , [Virtual machine reserve (Percentage)] , [Virtual machine limit (Percentage)] , [Relative weight] , [Status Recorded as on] "
                Case "Replication"
                    Fields = "[Host Name] , [VM Name] , [Snapshot Name] ,[Replication Type] , [Replication State] , [Replication Health] , [Current Primary Server] , [Current Replica Server] , " & _
                             "[Last synchronized at] , [Status Recorded as on]"
                Case "Integration Services"
                    Fields = "[Host Name] , [VM Name] , [Snapshot Name] , [Operating system shutdown] , [Time synchronization] , [Data Exchange] , [Heartbeat] , [Backup (Volume snapshot)] , [Status Recorded as on]"
                Case "Management Actions"
                    Fields = "[Host Name]  , [VM Name] , [Snapshot Name] , [Automatic Start Action] , [Automatic Start Delay] , [Automatic Stop Action]  ,  [Status Recorded as on]"
                Case "Show All"
                    Fields = "[Host Name], [VM Name] , [Snapshot Name]  , [Memory] , [Processor], [Integration Services], [Management Actions], [Status Recorded as on]"
                Case "Permissions"
                    Fields = "[Host Name], [VM Name], [State], [Snapshot Name], [Snapshot Path], [User Name], [Access Type], [Permission], [Is Inherited], [Status Recorded as on]"
                ' An unknown category gives no columns, and Query then falls back to this empty
                ' list unless custom fields exist.
                Case Else
                    Fields = ""
            End Select
            Exit Property
Err_Handler:
            WriteToLog(Err.Number, Err.Description, Cls_Id, "Fields")
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Returns the table that Collect clears for the current category. For each known category this
    ''' is a one-element array holding the bracketed, prefixed table name without the database
    ''' qualifier.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo Err_Handler
            Dim lArrstr() As String
            Dim lCollName As String
            ' Stays Nothing for an unknown category, so the Clone below raises, the handler logs
            ' "Tables", and the property returns Nothing.
            Dim strtabs() As String = Nothing
            lCollName = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1).Trim()
            Select Case lCollName
                Case "Summary"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotsInfo]"
                Case "Memory"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotMemoryInfo]"
                Case "Network"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotNetworkInfo]"
                Case "Processor"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotProcessorInfo]"
                Case "Replication"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotReplicationInfo]"
                Case "Integration Services"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotIntegrationInfo]"
                Case "Management Actions"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotManagementInfo]"
                Case "Show All"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotAllInfo]"
                Case "Permissions"
                    ReDim strtabs(0)
                    strtabs(0) = "[" & GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblSnapshotsACLInfo]"
            End Select
            ' Clone gives the caller its own copy of the array.
            lArrstr = strtabs.Clone
            Tables = lArrstr

            Exit Property
Err_Handler:
            WriteToLog(Err.Number, Err.Description, Cls_Id, "Tables")
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Delegates to GetCustom with the current data handler; an empty result means the default
    ''' Fields are used.
    ''' </summary>
    Private ReadOnly Property CustomFieldList() As String
        Get
            CustomFieldList = GetCustom(mDataHandler)
        End Get
    End Property
    ''' <summary>
    ''' Delegates to GetFilter with the current data handler; an empty result means no extra
    ''' condition.
    ''' </summary>
    Private ReadOnly Property FilterClause() As String
        Get
            FilterClause = GetFilter(mDataHandler)
        End Get
    End Property
    ''' <summary>
    ''' Default fields plus the domain-filtered source, with no custom fields, filter or host or VM
    ''' restriction.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & FromClause
        End Get
    End Property
    ''' <summary>
    ''' Builds the displayed query. Custom fields replace the default list, a non-empty filter is
    ''' appended after " And ", and the scope flags add a host or VM condition. For example, filter
    ''' F at host scope yields Select fields From ... Where DomainName=... And F followed by the
    ''' [Host Name] condition.
    ''' </summary>
    Public ReadOnly Property Query() As String
        Get
            Dim strCustomFields As String
            Dim strFields As String
            Dim strFilter As String
            Dim strSQL As String
            strCustomFields = CustomFieldList
            ' Side effect: every read of Query records the custom field list, including an empty
            ' one, in CustomizeFields.
            CustomizeFields = strCustomFields
            strFields = If(Len(strCustomFields) <> 0, strCustomFields, Fields)
            strFilter = FilterClause
            strFilter = If(Len(strFilter) <> 0, " And " & strFilter, "")
            ' IS_RESOURCE_DOMAIN is tested first, so it wins if several flags are set. The domain
            ' and fallback branches produce the same statement, since FromClause already restricts
            ' by domain.
            If IS_RESOURCE_DOMAIN Then
                strSQL = "Select  " & strFields & FromClause & strFilter
            ElseIf IS_RESOURCE_HOST Then
                strSQL = "Select  " & strFields & FromClause & strFilter & "And [Host Name]=" & Quotes(mDataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                strSQL = "Select  " & strFields & FromClause & strFilter & "And [VM Name]=" & Quotes(mDataHandler.GstrVM)
            Else
                strSQL = "Select  " & strFields & FromClause & strFilter
            End If
            Query = strSQL
        End Get
    End Property
    ''' <summary>
    ''' Same shape as Query, but it always uses the default Fields and never adds the user filter,
    ''' because strFilter stays empty. Only the scope condition differs by resource type.
    ''' </summary>
    Public ReadOnly Property QueryWithoutFilter() As String
        Get
            Dim strFields As String
            Dim strFilter As String
            Dim strSQL As String
            strFields = Fields
            strFilter = ""
            strFilter = If(Len(strFilter) <> 0, " And " & strFilter, "")
            If IS_RESOURCE_DOMAIN Then
                strSQL = "Select  " & strFields & FromClause & strFilter
            ElseIf IS_RESOURCE_HOST Then
                strSQL = "Select  " & strFields & FromClause & strFilter & "And [Host Name]=" & Quotes(mDataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                strSQL = "Select  " & strFields & FromClause & strFilter & "And [VM Name]=" & Quotes(mDataHandler.GstrVM)
            Else
                strSQL = "Select  " & strFields & FromClause & strFilter
            End If
            QueryWithoutFilter = strSQL
        End Get
    End Property
    ''' <summary>
    ''' Trims the filter before testing, unlike Query, so a filter made only of spaces counts as
    ''' unfiltered here.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strFilter As String

            strFilter = GetFilter(mDataHandler)
            If Len(Trim(strFilter)) <> 0 Then IsFiltered = True Else IsFiltered = False
        End Get
    End Property
    ''' <summary>
    ''' Also tests the trimmed GetCustom result, so whitespace-only custom fields count as not
    ''' customized.
    ''' </summary>
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strCustomFields As String
            strCustomFields = GetCustom(mDataHandler)
            If Len(Trim(strCustomFields)) <> 0 Then IsCustomized = True Else IsCustomized = False
        End Get
    End Property
    ''' <summary>
    ''' Filled as a side effect of reading Query, so it reflects the custom fields from the most
    ''' recent Query read.
    ''' </summary>
    Public Property CustomizeFields() As String
        Get
            Return _CustomizeFields
        End Get
        Set(ByVal value As String)
            _CustomizeFields = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or refreshes snapshot data for the current scope and reports the resulting status
    ''' through strStatus. Because Collect is set to True early, it returns False only when the user
    ''' picks Cancel at the refresh prompt or an error is raised before that assignment.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, _
                            Optional ByVal strScanProfileName As String = "", _
                             Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo Err_Handler

        Dim lngCount As Short
        Dim VmCurrSt As Hyper_V_Suite_Reporter_DataCom.VMSnapshotsInfo
        Dim blnInteractive As Boolean
        Dim iAns As Microsoft.VisualBasic.MsgBoxResult
        Dim DbName As String
        Dim strReportName As String
        Dim Resource As String
        Dim strhost As String
        Dim StrVM As String
        Dim MgrObj As DataHandler
        ' A positive window handle marks an interactive run. Only interactive runs can show the
        ' prompt, and the flag is passed on to GetReportStatus.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If
        MgrObj = mDataHandler
        Resource = mDataHandler.GStr_Resource
        strReportName = mDataHandler.CollectionKey
        ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called whatever the
        ' backend is.
        DbName = IIf(ADConnectionManager.BackEndDatabase = GDatabase.Access, mDataHandler.DbName(Resource), mDataHandler.SingleSQLDbName(Resource))
        Collect = True

        ' A forced refresh skips the status check and goes straight to deleting the old rows.
        If blnRefreshData = True Then GoTo ExecAgain
        With MgrObj
            ' Only host and VM scope look up the status here. At domain scope strStatus keeps the
            ' value the caller passed in, and that value drives the branches below.
            If IS_RESOURCE_HOST Then
                strStatus = GetReportStatus(.GStr_Host, strReportName, _
                                        DbName, blnInteractive, .GetTableResName(Resource), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
            ElseIf IS_RESOURCE_VM Then
                strStatus = GetReportStatus(.Gstr_VM, strReportName, _
                                        DbName, blnInteractive, .GetTableResName(Resource), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)

            End If
        End With
        ' Data already collected is reused as is, with no new collection.
        If strStatus = "Done" Then
            Collect = True
            Exit Function
        ElseIf strStatus = "Canceled" Then
            ' A canceled earlier run is not repeated when there is no window to prompt from.
            If blnInteractive = False Then
                Collect = True
                Exit Function
            End If

            ' Yes deletes old rows and collects again, No keeps the existing data, and Cancel
            ' makes Collect return False.
            iAns = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, mVariables.GStr_MsgCap)
            Select Case iAns
                Case MsgBoxResult.Cancel
                    Collect = False
                    Exit Function
                Case MsgBoxResult.No
                    Collect = True
                    Exit Function
                Case MsgBoxResult.Yes
                    GoTo ExecAgain
                Case Else
                    GoTo Start
            End Select
        Else
            ' Any status other than "Done" or "Canceled" collects without deleting earlier rows
            ' first.
            GoTo Start
        End If

' Deletes this scope's rows from the category table, and then its status row, so the new
' collection does not sit beside stale data. The filter column is DomainName, [Host Name] or [VM
' Name], following the scope flag.
ExecAgain:
        ' Tables is read again on each pass; for a known category it has one element, so the loop
        ' runs once.
        For lngCount = 0 To UBound(Tables, 1)
            If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
                If IS_RESOURCE_DOMAIN Then
                    ' The deletion passes "." rather than Resource as the database argument,
                    ' unlike the DbName lookup above.
                    Zap(Tables(lngCount), MgrObj.DbName("."), "DomainName=" & Quotes(MgrObj.GStr_Domain))
                ElseIf IS_RESOURCE_HOST Then
                    Zap(Tables(lngCount), MgrObj.DbName("."), "[Host Name]=" & Quotes(MgrObj.GStr_Host))
                ElseIf IS_RESOURCE_VM Then
                    Zap(Tables(lngCount), MgrObj.DbName("."), "[VM Name]=" & Quotes(MgrObj.Gstr_VM))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(Tables(lngCount), MgrObj.SingleSQLDbName("."), "DomainName=" & Quotes(MgrObj.GStr_Domain))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(Tables(lngCount), MgrObj.SingleSQLDbName("."), "[Host Name]=" & Quotes(MgrObj.GStr_Host))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(Tables(lngCount), MgrObj.SingleSQLDbName("."), "[VM Name]=" & Quotes(MgrObj.Gstr_VM))
                End If
            End If
        Next
        ' Status rows are keyed by Src, which is the domain, host or VM name, together with
        ' ReportName, which is the handler's CollectionKey. On SQL Server the status table carries
        ' the same Snapshots prefix as the data tables.
        If ADConnectionManager.BackEndDatabase = GDatabase.Access Then
            If IS_RESOURCE_DOMAIN Then
                Zap("tblStatus", MgrObj.DbName("."), "Src=" & Quotes(MgrObj.GStr_Domain) & " And ReportName=" & Quotes(MgrObj.CollectionKey))
            ElseIf IS_RESOURCE_HOST Then
                Zap("tblStatus", MgrObj.DbName("."), "Src=" & Quotes(MgrObj.GStr_Host) & " And ReportName=" & Quotes(MgrObj.CollectionKey))
            ElseIf IS_RESOURCE_VM Then
                Zap("tblStatus", MgrObj.DbName("."), "Src=" & Quotes(MgrObj.Gstr_VM) & " And ReportName=" & Quotes(MgrObj.CollectionKey))
            End If
        Else
            If IS_RESOURCE_DOMAIN Then
                ZapSQLTable(GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblStatus", MgrObj.SingleSQLDbName("."), "Src=" & Quotes(MgrObj.GStr_Domain) & " And ReportName=" & Quotes(MgrObj.CollectionKey))
            ElseIf IS_RESOURCE_HOST Then
                ZapSQLTable(GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblStatus", MgrObj.SingleSQLDbName("."), "Src=" & Quotes(MgrObj.GStr_Host) & " And ReportName=" & Quotes(MgrObj.CollectionKey))
            ElseIf IS_RESOURCE_VM Then
                ZapSQLTable(GetSQLTablesPrefixName("Snapshots", mDataHandler.Gstr_TableTimeStamp) & "tblStatus", MgrObj.SingleSQLDbName("."), "Src=" & Quotes(MgrObj.Gstr_VM) & " And ReportName=" & Quotes(MgrObj.CollectionKey))
            End If
        End If
' A new collector is made for each run and given the handler's path, scope names, credentials,
' connection manager, EnumMode and timestamp before CollectData is called.
Start:
        VmCurrSt = New Hyper_V_Suite_Reporter_DataCom.VMSnapshotsInfo
        VmCurrSt.AppPath = mDataHandler.GStr_Path
        VmCurrSt.DomainName = mDataHandler.GStr_Domain
        VmCurrSt.HostName = mDataHandler.GStr_Host
        VmCurrSt.VMName = mDataHandler.Gstr_VM
        VmCurrSt.ConnectAsUser = ConnectAsUserName
        VmCurrSt.ConnectAsPassword = ConnectAsUserPassword
        VmCurrSt.ConnectionMGRObject = mConnectionMgr
        ' The log file name is appended directly to GStr_Path, so the path must already end in a
        ' separator.
        VmCurrSt.ErrorLogFileName = mDataHandler.GStr_Path & "SELLETOHyperVErrorLog.Log"
        VmCurrSt.EnumMode = EnumMode
        VmCurrSt.TimeStamp = mDataHandler.Gstr_TableTimeStamp
        ' strReportName is passed both as the first and the third argument, alongside the resolved
        ' database name and the caller's scan options.
        VmCurrSt.CollectData(strReportName, Resource, strReportName, DbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        MgrObj = Nothing
' Reached after collection and also from the error handler. Errors from here on are ignored, so
' the status is always re-read for the caller when possible.
CleanUp:
        On Error Resume Next
        VmCurrSt = Nothing
        ' This re-read also covers domain scope, unlike the earlier check, so strStatus reflects
        ' the run that has just finished.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus((mDataHandler.GStr_Domain), strReportName, DbName, blnInteractive, mDataHandler.GetTableResName(Resource), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
            Exit Function
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus((mDataHandler.GStr_Host), strReportName, DbName, blnInteractive, mDataHandler.GetTableResName(Resource), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
            Exit Function
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus((mDataHandler.Gstr_VM), strReportName, DbName, blnInteractive, mDataHandler.GetTableResName(Resource), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
' The error is logged under "Collect", and execution resumes at CleanUp so the collector is
' released and the status refreshed. The return value keeps whatever was set before the error.
Err_Handler:
        WriteToLog(Err.Number, Err.Description, Cls_Id, "Collect")
        Resume CleanUp
    End Function
End Class
