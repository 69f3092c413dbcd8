' Supplies the report layer with SQL text and a data-collection entry point for the Hyper-V VM
' summary and management reports. The text after the first hyphen in the data handler's tab name
' picks the report. That one choice drives the column list, the FROM/WHERE clause and the table
' list. Query adds the user's custom columns and filter to that base and narrows it to a host or
' VM when the resource scope calls for it. Collect either reuses an earlier collection status or
' clears the scoped rows and status entry, then hands its settings to the data-collection
' component and reads the status back. The data handler must be assigned before the query members
' or Collect are used.
Option Explicit On

Imports Hyper_V_Suite_Common
<System.Runtime.InteropServices.ProgId("VmSummaryInfo_NET.VmSummaryInfo")>  _
Public Class VMSummaryInfo
    Private Const CLASS_NAME As String = "VmSummaryInfo"

    ''' <summary>
    ''' Source of the tab, domain, host, VM, path, table timestamp and database names for the query
    ''' builders and Collect; assigned through GObj_DataHandler.
    ''' </summary>
    Dim p_objDataHandler As DataHandler
    ''' <summary>
    ''' Not read here; Collect passes it unchanged to the data-collection component.
    ''' </summary>
    Dim p_objADConnectionMGR As Object

    ''' <summary>
    ''' The user name and password are only held here and forwarded to the collector as
    ''' ConnectAsUser and ConnectAsPassword.
    ''' </summary>
    Dim p_strConnectAsUser As String
    Dim p_strConnectAsPassword As String
    ''' <summary>
    ''' VM names handed to the collector as its ScheduleVMCollection; stays Nothing if never set.
    ''' </summary>
    Dim m_lstVMs As List(Of String)
    Dim m_intEnumMode As Integer
    ''' <summary>
    ''' Custom column list captured by the last Query call; empty when the user has no
    ''' customization.
    ''' </summary>
    Dim _CustomizeFields As String
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            m_lstVMs = value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            EnumMode = m_intEnumMode
        End Get
        Set(ByVal value As Integer)
            m_intEnumMode = value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = p_strConnectAsUser
        End Get
        Set(ByVal strConnectAsUser As String)
            p_strConnectAsUser = strConnectAsUser
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = p_strConnectAsPassword
        End Get
        Set(ByVal strConnectAsPassword As String)
            p_strConnectAsPassword = strConnectAsPassword
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal vObjectcollection As Object)
            p_objADConnectionMGR = vObjectcollection
        End Set
    End Property
    ''' <summary>
    ''' The value is typed Object but is stored in a DataHandler field, so assigning any other type
    ''' fails at the conversion.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal vObjectcollection As Object)
            p_objDataHandler = vObjectcollection
        End Set
    End Property
    Public ReadOnly Property Categories() As String()
        Get
            Dim strTemp(0) As String

            strTemp(0) = "Summary"
            ' Only one category is offered, and the caller gets a clone, so editing the returned
            ' array cannot change later results.
            Categories = strTemp.Clone
        End Get
    End Property
    Private ReadOnly Property From() As String
        Get
            On Error GoTo ErrHandler
            Dim InstrPos As Integer
            Dim strTabPrefix As String
            ' InStr gives 0 when there is no hyphen, so the +1 makes Mid start at 1 and keep the
            ' whole name. For "VM-Summary", InStr gives 3 and Mid from 4 gives "Summary"; Trim
            ' also accepts "VM - Summary".
            InstrPos = InStr(p_objDataHandler.GStr_Tab, "-") + 1
            strTabPrefix = Mid(p_objDataHandler.GStr_Tab, InstrPos)
            Select Case strTabPrefix.Trim()
                Case "Summary"
                    ' Backend 0 uses bare table names. Any other backend fully qualifies the name
                    ' with the database, the dbo schema and the timestamp prefix, and the
                    ' Management table uses the "Summary" prefix too.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        From = "From tblSummaryInfo Where DomainName=" & Quotes(p_objDataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName() & "]" & "." & "dbo." & "[" & mGlob.GetSQLTablesPrefixName("Summary", p_objDataHandler.Gstr_TableTimeStamp) & "tblSummaryInfo]" & " Where DomainName=" & Quotes(p_objDataHandler.GStr_Domain)
                    End If
                Case "Management"
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        From = "From tblManagementInfo Where DomainName=" & Quotes(p_objDataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName() & "]" & "." & "dbo." & "[" & mGlob.GetSQLTablesPrefixName("Summary", p_objDataHandler.Gstr_TableTimeStamp) & "tblManagementInfo]" & " Where DomainName=" & Quotes(p_objDataHandler.GStr_Domain)
                    End If
                Case Else
                    ' An unrecognised tab gives an empty clause, so queries built from it have no
                    ' source table.
                    From = ""
            End Select
            Exit Property
ErrHandler:
            ' After an error the property returns whatever was assigned before it, normally
            ' Nothing.
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "From")
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrHandler
            Dim InstrPos As Integer
            Dim strTabPrefix As String
            InstrPos = InStr(p_objDataHandler.GStr_Tab, "-") + 1
            strTabPrefix = Mid(p_objDataHandler.GStr_Tab, InstrPos)
            Select Case strTabPrefix.Trim()
                Case "Summary"
                    ' Brackets are needed because the column names contain spaces; this order is
                    ' the column order of the default reports.
                    Fields = "[Host Name], [VM Name], [State], [Created Date], [Notes] ,[Heartbeat] , [Number of Processors], [Guest Operating System] , [DNS Name], [Status Recorded as on]"
                Case "Management"
                    Fields = "[Host Name], [VM Name], [State], [Automatic Start Action], [Automatic Start Delay], [Automatic Stop Action],[Smart Paging File Location],[Snapshot File Location], [Status Recorded as on]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
ErrHandler:
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Fields")
        End Get
    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrHandler
            Dim InstrPos As Integer
            Dim strTabPrefix As String
            ' For a tab other than Summary or Management the array stays Nothing. Clone then
            ' raises an error, which is logged, and the property returns Nothing.
            Dim TableNames() As String = Nothing

            InstrPos = InStr(p_objDataHandler.GStr_Tab, "-") + 1
            strTabPrefix = Mid(p_objDataHandler.GStr_Tab, InstrPos)
            Select Case strTabPrefix.Trim()
                Case "Summary"
                    ReDim TableNames(0)
                    ' The prefixed, bracketed name is returned whatever the backend, and Collect
                    ' passes it as-is to the delete helpers.
                    TableNames(0) = "[" & mGlob.GetSQLTablesPrefixName("Summary", p_objDataHandler.Gstr_TableTimeStamp) & "tblSummaryInfo]"
                Case "Management"
                    ReDim TableNames(0)
                    TableNames(0) = "[" & mGlob.GetSQLTablesPrefixName("Summary", p_objDataHandler.Gstr_TableTimeStamp) & "tblManagementInfo]"
            End Select
            Tables = TableNames.Clone
            Exit Property
ErrHandler:
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Tables")
        End Get
    End Property

    Private ReadOnly Property GetCustomFields() As String
        Get
            ' Delegates to the shared GetCustom helper, which reads the user's column
            ' customization through the data handler.
            GetCustomFields = GetCustom(p_objDataHandler)
        End Get
    End Property

    Private ReadOnly Property GetFilterFields() As String
        Get
            GetFilterFields = GetFilter(p_objDataHandler)
        End Get
    End Property
    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Ignores customization, filter and resource scope, giving the plain domain-wide
            ' report.
            DefaultQuery = "Select  " & Fields & From()
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Dim strCustomFields, strFineTunedFields As String
            strCustomFields = GetCustomFields
            ' The raw custom list is stored before the fallback below, so CustomizeFields stays
            ' empty when the query uses the default columns.
            CustomizeFields = strCustomFields
            If Len(strCustomFields) = 0 Then strCustomFields = Fields
            strFineTunedFields = GetFilterFields
            ' From already ends in a WHERE on DomainName, so a filter such as [State]='Running'
            ' must be joined with And to extend that condition.
            If Len(strFineTunedFields) <> 0 Then
                strFineTunedFields = " And " & strFineTunedFields
            End If
            ' Domain scope, and any scope that is none of the three, keeps only the domain
            ' condition. Host and VM scope add an equality on the host or VM name.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & strCustomFields & From() & strFineTunedFields
            ElseIf IS_RESOURCE_HOST Then
                Query = "Select  " & strCustomFields & From() & strFineTunedFields & "And [Host Name]=" & Quotes(p_objDataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & strCustomFields & From() & strFineTunedFields & "And [VM Name]=" & Quotes(p_objDataHandler.GstrVM)
            Else
                Query = "Select  " & strCustomFields & From() & strFineTunedFields
            End If

        End Get
    End Property

    ''' <summary>
    ''' Always uses the default columns and no user filter, but still applies the same host or VM
    ''' narrowing as Query.
    ''' </summary>
    Public ReadOnly Property QueryWithoutFilter() As String
        Get
            Dim strCustomFields, strFineTunedFields As String
            strCustomFields = Fields
            strFineTunedFields = ""
            If Len(strFineTunedFields) <> 0 Then
                strFineTunedFields = " And " & strFineTunedFields
            End If
            If IS_RESOURCE_DOMAIN Then
                QueryWithoutFilter = "Select  " & strCustomFields & From() & strFineTunedFields
            ElseIf IS_RESOURCE_HOST Then
                QueryWithoutFilter = "Select  " & strCustomFields & From() & strFineTunedFields & "And [Host Name]=" & Quotes(p_objDataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                QueryWithoutFilter = "Select  " & strCustomFields & From() & strFineTunedFields & "And [VM Name]=" & Quotes(p_objDataHandler.GstrVM)
            Else
                QueryWithoutFilter = "Select  " & strCustomFields & From() & strFineTunedFields
            End If

        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strTemp As String
            strTemp = GetFilter(p_objDataHandler)
            ' The nonzero length converts to True, so a filter made only of spaces counts as no
            ' filter.
            If Len(Trim(strTemp)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strTemp As String
            strTemp = GetCustom(p_objDataHandler)
            ' Same test as IsFiltered, applied to the custom column list.
            If Len(Trim(strTemp)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property
    Public Property CustomizeFields() As String
        Get
            CustomizeFields = _CustomizeFields
        End Get
        Set(ByVal value As String)
            _CustomizeFields = value
        End Set
    End Property
    ''' <summary>
    ''' Returns False only when the user cancels the refresh prompt or an error occurs before the
    ''' result is set to True. strStatus receives the status read at the end, or the cached one when
    ''' collection is skipped.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Int16 = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrHandler
        Dim i As Int16
        Dim Retry As MsgBoxResult
        Dim strResource As String
        Dim strCollectionKeys As String
        Dim strDB As String
        Dim DataCollectionVmSummaryInfo As Hyper_V_Suite_Reporter_DataCom.VMSummaryInfo
        Dim blnInteractive As Boolean
        Dim lblnReReadStarted As Boolean

        ' A positive window handle means a user is present to answer prompts; zero or a negative
        ' handle suppresses them.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If
        With p_objDataHandler
            strResource = p_objDataHandler.GStr_Resource
            strCollectionKeys = p_objDataHandler.CollectionKey()
            ' IIf evaluates both arguments, so both DbName and SingleSQLDbName are called
            ' whichever backend is active.
            strDB = IIf(ADConnectionManager.BackEndDatabase = 0, p_objDataHandler.DbName(strResource), p_objDataHandler.SingleSQLDbName(strResource))
            Collect = True
            ' Without a refresh request the earlier status is checked first. Only host and VM
            ' scope read it here; domain scope leaves strStatus as the caller passed it.
            If Not blnRefreshData Then
                If IS_RESOURCE_HOST Then
                    strStatus = GetReportStatus(p_objDataHandler.GStr_Host, strCollectionKeys, strDB, blnInteractive, p_objDataHandler.GetTableResName(strResource), GeneratedDate, p_objDataHandler.Gstr_TableTimeStamp)
                ElseIf IS_RESOURCE_VM Then
                    strStatus = GetReportStatus(p_objDataHandler.Gstr_VM, strCollectionKeys, strDB, blnInteractive, p_objDataHandler.GetTableResName(strResource), GeneratedDate, p_objDataHandler.Gstr_TableTimeStamp)
                End If
                ' Done means the stored data is reused: the function exits with True and nothing
                ' is deleted or collected.
                If strStatus = "Done" Then
                    Exit Function
                ElseIf strStatus = "Canceled" Then
                    If blnInteractive = False Then Exit Function
                    ' The style flags OR together as 1 Or 3 = 3, so the dialog shows Yes, No and
                    ' Cancel with a question icon.
                    Retry = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.Question Or vbOKCancel Or vbYesNoCancel, GStr_MsgCap)
                    ' Cancel returns False and No keeps the old data with True. Yes falls through
                    ' to the deletion below, and any other answer collects without deleting.
                    If Retry = MsgBoxResult.Cancel Then
                        Collect = False
                        Exit Function
                    ElseIf Retry = MsgBoxResult.No Then
                        Exit Function
                    ElseIf Retry <> MsgBoxResult.Yes Then
                        GoTo Proceed_Data_Collection
                    End If
                Else
                    ' Any other status skips the deletion and goes straight to collection.
                    GoTo Proceed_Data_Collection
                End If

            End If
            ' Reached on a refresh request or a Yes answer. Rows are deleted only for the current
            ' domain, host or VM, not the whole table. Tables is evaluated again on each pass, and
            ' a Nothing result makes UBound raise, which sends control to the handler.
            For i = 0 To UBound(Tables)
                'Delete the table
                If ADConnectionManager.BackEndDatabase = 0 Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap(Tables(i), p_objDataHandler.DbName("."), "DomainName=" & Quotes(p_objDataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        Zap(Tables(i), p_objDataHandler.DbName("."), "[Host Name]=" & Quotes(p_objDataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        Zap(Tables(i), p_objDataHandler.DbName("."), "[VM Name]=" & Quotes(p_objDataHandler.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(Tables(i), p_objDataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(p_objDataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(Tables(i), p_objDataHandler.SingleSQLDbName("."), "[Host Name]=" & Quotes(p_objDataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(Tables(i), p_objDataHandler.SingleSQLDbName("."), "[VM Name]=" & Quotes(p_objDataHandler.Gstr_VM))
                    End If
                End If
            Next i
            ' Removing the status row for this source and collection key stops the final status
            ' read from seeing the previous run's result.
            If ADConnectionManager.BackEndDatabase = 0 Then
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", p_objDataHandler.DbName("."), "Src=" & Quotes(p_objDataHandler.GStr_Domain) & " And ReportName=" & Quotes(p_objDataHandler.CollectionKey()))
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", p_objDataHandler.DbName("."), "Src=" & Quotes(p_objDataHandler.GStr_Host) & " And ReportName=" & Quotes(p_objDataHandler.CollectionKey()))
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", p_objDataHandler.DbName("."), "Src=" & Quotes(p_objDataHandler.Gstr_VM) & " And ReportName=" & Quotes(p_objDataHandler.CollectionKey()))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ' On the SQL backend the status table has the same timestamp prefix as the
                    ' data tables.
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("Summary", p_objDataHandler.Gstr_TableTimeStamp) & "tblStatus", p_objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(p_objDataHandler.GStr_Domain) & " And ReportName=" & Quotes(p_objDataHandler.CollectionKey()))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("Summary", p_objDataHandler.Gstr_TableTimeStamp) & "tblStatus", p_objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(p_objDataHandler.GStr_Host) & " And ReportName=" & Quotes(p_objDataHandler.CollectionKey()))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("Summary", p_objDataHandler.Gstr_TableTimeStamp) & "tblStatus", p_objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(p_objDataHandler.Gstr_VM) & " And ReportName=" & Quotes(p_objDataHandler.CollectionKey()))
                End If
            End If
Proceed_Data_Collection:
            ' A new collector is built on every call and given the scope, credentials, VM list,
            ' log path, enumeration mode and timestamp from this object and the data handler.
            DataCollectionVmSummaryInfo = New Hyper_V_Suite_Reporter_DataCom.VMSummaryInfo()
            DataCollectionVmSummaryInfo.AppPath = p_objDataHandler.GStr_Path
            DataCollectionVmSummaryInfo.DomainName = p_objDataHandler.GStr_Domain
            DataCollectionVmSummaryInfo.HostName = p_objDataHandler.GStr_Host
            DataCollectionVmSummaryInfo.VMName = p_objDataHandler.Gstr_VM
            DataCollectionVmSummaryInfo.ConnectAsUser = ConnectAsUserName
            DataCollectionVmSummaryInfo.ConnectAsPassword = ConnectAsUserPassword
            DataCollectionVmSummaryInfo.ConnectionMGRObject = p_objADConnectionMGR
            DataCollectionVmSummaryInfo.ScheduleVMCollection = m_lstVMs
            DataCollectionVmSummaryInfo.ErrorLogFileName = p_objDataHandler.GStr_Path & "SELLETOHyperVErrorLog.Log"
            DataCollectionVmSummaryInfo.EnumMode = EnumMode
            DataCollectionVmSummaryInfo.TimeStamp = p_objDataHandler.Gstr_TableTimeStamp
            ' The collection key is passed in two argument positions. Refresh flag, window handle,
            ' scan option and profile name are forwarded unchanged.
            DataCollectionVmSummaryInfo.CollectData(strCollectionKeys, strResource, strCollectionKeys, strDB, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)

        End With
FatelError:
        ' Reached both after normal collection and, through Resume, after an error. The flag is
        ' set first so an error during this re-read exits instead of looping back here.
        lblnReReadStarted = True
        DataCollectionVmSummaryInfo = Nothing
        If IS_RESOURCE_DOMAIN Then
            ' Unlike the cached-status check, domain scope is read here as well, so strStatus
            ' reflects the run just made.
            strStatus = GetReportStatus(p_objDataHandler.GStr_Domain, strCollectionKeys, strDB, blnInteractive, p_objDataHandler.GetTableResName(strResource), GeneratedDate, p_objDataHandler.Gstr_TableTimeStamp)
            Exit Function
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus(p_objDataHandler.GStr_Host, strCollectionKeys, strDB, blnInteractive, p_objDataHandler.GetTableResName(strResource), GeneratedDate, p_objDataHandler.Gstr_TableTimeStamp)
            Exit Function
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus(p_objDataHandler.Gstr_VM, strCollectionKeys, strDB, blnInteractive, p_objDataHandler.GetTableResName(strResource), GeneratedDate, p_objDataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
ErrHandler:
        ' The error is logged, then the status is still re-read through FatelError unless the
        ' failure happened during that re-read.
        WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Collect")
        If lblnReReadStarted Then Exit Function
        Resume FatelError
    End Function

End Class
