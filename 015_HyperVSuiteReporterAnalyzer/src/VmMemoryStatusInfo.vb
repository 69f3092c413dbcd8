' Supplies the memory-status report: it builds SELECT text over the memory status table for the
' current tab and resource scope, and refreshes that table's rows by driving a collector from the
' DataCom library. A caller sets GObj_DataHandler first, because every query property and Collect
' read the tab, domain, host, VM, path and table timestamp from it. The connection object,
' credentials, EnumMode and schedule list only pass through to the collector. Collect checks the
' saved report status, may clear old rows and the status entry, runs collection, then rereads the
' status.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.mVariables
Imports Hyper_V_Suite_Common.mGlob

Imports Hyper_V_Suite_Reporter_DataCom


<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VmCurrentStatusInfo")> _
Public Class VMMemoryStatusInfo

    Const cstrModule As String = "VmMemoryStatusInfo"
    ''' <summary>
    ''' Each query property and Collect reads from this directly, so it must be assigned through
    ''' GObj_DataHandler before any of them is used.
    ''' </summary>
    Dim m_DHndlr As DataHandler
    ''' <summary>
    ''' Held only to hand to the collector in Collect as its ConnectionMGRObject.
    ''' </summary>
    Dim mobjManagementScope As Object
    Dim mstrConnectAsUserName As String
    Dim mstrConnectAsUserPassword As String
    ''' <summary>
    ''' Passed unchanged to the collector's ScheduleVMCollection, and stays Nothing unless a caller
    ''' sets it.
    ''' </summary>
    Dim mstrScheduleVMCollection As List(Of String)
    Dim mintEnumMode As Integer

    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            mstrScheduleVMCollection = value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            Return mintEnumMode
        End Get
        Set(ByVal value As Integer)
            mintEnumMode = value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            Return mstrConnectAsUserName
        End Get
        Set(ByVal value As String)
            mstrConnectAsUserName = value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            Return mstrConnectAsUserPassword
        End Get
        Set(ByVal value As String)
            mstrConnectAsUserPassword = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mobjManagementScope = Value
        End Set
    End Property
    ''' <summary>
    ''' Takes an Object but stores it in a DataHandler field, so the value is converted on
    ''' assignment and anything that is not a DataHandler fails here.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            m_DHndlr = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds only the category Summary, which is the only tab name the query properties recognise.
    ''' A copy of the array is returned, so callers cannot change it.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim strInfo(0) As String
            strInfo(0) = "Summary"
            Return strInfo.Clone()
        End Get
    End Property
    ''' <summary>
    ''' Builds the FROM and WHERE text that Query, QueryWithoutFilter and DefaultQuery append after
    ''' the field list.
    ''' </summary>
    Private ReadOnly Property SQLStatement() As String
        Get
            On Error GoTo ErrorHandler
            Dim strSQLStatement As String = ""

            Dim strInfo As String
            ' Takes the text after the first hyphen of the tab name, so "Memory-Summary" gives
            ' "Summary". With no hyphen, InStr returns 0 and Mid starts at 1, so the whole name is
            ' used.
            strInfo = Mid(m_DHndlr.GStr_Tab, InStr(m_DHndlr.GStr_Tab, "-") + 1)

            Select Case strInfo.Trim()
                Case "Summary"
                    ' The Excel back end uses the plain table name. SQL Server needs the full
                    ' [database].dbo.[prefix+table] path, with a prefix built from "Memory" and
                    ' the table timestamp, the same prefix that Tables and Collect use.
                    If BackEndDatabase = EXCEL_DB Then
                        strSQLStatement = "From tblMemoryStatus Where DomainName=" & Quotes(m_DHndlr.GStr_Domain)
                    Else
                        strSQLStatement = " From " & "[" & ADConnectionManager.GetSQLDBName & "]" & ".dbo" & "." & "[" & GetSQLTablesPrefixName("Memory", m_DHndlr.Gstr_TableTimeStamp) & "tblMemoryStatus]" & " Where DomainName=" & Quotes(m_DHndlr.GStr_Domain)
                    End If
            End Select

            ' Any tab other than Summary returns the empty string. The label below is reached only
            ' through On Error, which logs the error and returns Nothing.
            Return strSQLStatement
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, cstrModule, "From")
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrorHandler
            Dim strFields As String = ""

            Dim strInfo As String
            strInfo = Mid(m_DHndlr.GStr_Tab, InStr(m_DHndlr.GStr_Tab, "-") + 1)

            Select Case strInfo.Trim()
                Case "Summary"
                    ' Column names are bracketed because they contain spaces and symbols. These
                    ' are the default columns, which Query replaces when a custom field list
                    ' exists.
                    strFields = "[Host Name], [VM Name], [State], [Startup Memory (MB)], [Dynamic Memory Enabled], [Minimum Memory (MB)], [Maximum Memory (MB)], [Assigned Memory (MB)], [Memory Demand (MB)], [Status], [Memory Buffer (%)], [Memory Weight], [Status Recorded as on]"
            End Select

            Return strFields
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, cstrModule, "Fields")
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrorHandler
            Dim strTables As String() = Nothing

            Dim strInfo As String
            strInfo = Mid(m_DHndlr.GStr_Tab, InStr(m_DHndlr.GStr_Tab, "-") + 1)

            Select Case strInfo.Trim()
                Case "Summary"
                    ' The timestamp prefix is applied whatever the back end is, and Collect passes
                    ' these names to both Zap and ZapSQLTable.
                    strTables = New String(0) {"[" & GetSQLTablesPrefixName("Memory", m_DHndlr.Gstr_TableTimeStamp) & "tblMemoryStatus" & "]"}
            End Select

            ' For a tab other than Summary, strTables is still Nothing, so Clone raises an error;
            ' the handler below logs it and returns Nothing.
            Return strTables.Clone()
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, cstrModule, "Tables")
            Return strTables
        End Get
    End Property
    Private ReadOnly Property strSetCustomFields() As String
        Get
            ' Returns the user's custom field list from the shared helper; an empty string means
            ' Fields is used instead.
            strSetCustomFields = GetCustom(m_DHndlr)
        End Get
    End Property
    Private ReadOnly Property FilterCriteria() As String
        Get
            ' Returns the saved filter expression without a leading And; Query adds that joiner
            ' itself.
            FilterCriteria = GetFilter(m_DHndlr)
        End Get
    End Property
    ''' <summary>
    ''' Returns only the default fields and the FROM/WHERE text: no custom fields, no filter and no
    ''' host or VM restriction, even at host or VM scope.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            Dim SelectStatement As String
            SelectStatement = "Select  " & Fields & SQLStatement
            Return SelectStatement
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get
            Dim tempFilter As String
            Dim strFlds As String
            Dim tmpStrCustom As String

            ' Stored in CustomizeFields as a side effect, so a caller reading that property after
            ' Query sees the field list that was applied.
            tmpStrCustom = strSetCustomFields()
            CustomizeFields = tmpStrCustom

            If Len(tmpStrCustom) = 0 Then
                strFlds = Fields
            Else
                strFlds = tmpStrCustom
            End If

            tempFilter = FilterCriteria()

            ' SQLStatement already ends with a WHERE on DomainName, so the filter is joined with
            ' And; for example, "[State]='Running'" becomes " And [State]='Running'".
            If Len(tempFilter) <> 0 Then
                tempFilter = " And " & tempFilter
            End If

            ' Domain scope needs no condition beyond DomainName, while host and VM scope add an
            ' equality on the name from the data handler. Host is tested before VM, so if both
            ' flags are set the host restriction wins.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & strFlds & SQLStatement & tempFilter
            ElseIf IS_RESOURCE_HOST Then
                Query = "Select  " & strFlds & SQLStatement & tempFilter & "And [Host Name]=" & Quotes(m_DHndlr.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & strFlds & SQLStatement & tempFilter & "And [VM Name]=" & Quotes(m_DHndlr.GstrVM)
            Else
                Query = "Select  " & strFlds & SQLStatement & tempFilter
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same scope handling as Query, but always with the default Fields and no saved
    ''' filter, and it leaves CustomizeFields untouched.
    ''' </summary>
    Public ReadOnly Property QueryWithoutFilter() As String
        Get
            Dim strFlds As String
            Dim tempFilter As String

            strFlds = Fields
            tempFilter = ""

            If Len(tempFilter) <> 0 Then
                tempFilter = " And " & tempFilter
            End If

            If IS_RESOURCE_DOMAIN Then
                QueryWithoutFilter = "Select  " & strFlds & SQLStatement & tempFilter
            ElseIf IS_RESOURCE_HOST Then
                QueryWithoutFilter = "Select  " & strFlds & SQLStatement & tempFilter & "And [Host Name]=" & Quotes(m_DHndlr.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                QueryWithoutFilter = "Select  " & strFlds & SQLStatement & tempFilter & "And [VM Name]=" & Quotes(m_DHndlr.GstrVM)
            Else
                QueryWithoutFilter = "Select  " & strFlds & SQLStatement & tempFilter
            End If
        End Get
    End Property
    ''' <summary>
    ''' A filter made only of whitespace counts as no filter, because the text is trimmed before its
    ''' length is tested.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim tempFilter As String
            tempFilter = GetFilter(m_DHndlr)
            If Len(Trim(tempFilter)) <> 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim tmpStrCustom As String
            tmpStrCustom = GetCustom(m_DHndlr)
            If Len(Trim(tmpStrCustom)) <> 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Dim _CustomizeFields As String
    ''' <summary>
    ''' Holds whatever Query last computed from GetCustom; it is empty until Query runs, unless a
    ''' caller sets it.
    ''' </summary>
    Public Property CustomizeFields() As String
        Get
            CustomizeFields = _CustomizeFields
        End Get
        Set(ByVal value As String)
            _CustomizeFields = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True when existing data is kept or collection runs. It returns False when the user
    ''' cancels the prompt, or when an error occurs before the result is first set. strStatus and
    ''' GeneratedDate are ByRef values filled through GetReportStatus.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean

        On Error GoTo ErrorHandler
        Dim blnInteractive As Boolean
        ' A positive window handle marks an interactive run. That allows the message box below and
        ' is passed on to the status lookup and the collector.
        If lngWndHandle > 0 Then blnInteractive = True Else blnInteractive = False

        Dim i As Short
        Dim objMemoryStatusInfo As Hyper_V_Suite_Reporter_DataCom.VMMemoryStatusInfo


        Dim intRes As MsgBoxResult
        Dim strResName As String
        Dim grkey As String
        Dim strDbName As String


        With m_DHndlr
            strResName = .GStr_Resource
            grkey = .CollectionKey
            ' IIf evaluates both branches, so DbName and SingleSQLDbName are both called before
            ' one result is chosen.
            strDbName = IIf(BackEndDatabase = EXCEL_DB, .DbName(strResName), .SingleSQLDbName(strResName))

            ' The result defaults to success. When blnRefreshData is True, the status check is
            ' skipped and the old rows are deleted before collecting again.
            Collect = True
            ' Refresh Status.
            If blnRefreshData = True Then
            Else            'Resource Status
                ' Only host and VM scope look up the saved status here. At domain scope, strStatus
                ' keeps the value the caller passed in, and that value drives the checks below.
                If IS_RESOURCE_HOST Then
                    strStatus = GetReportStatus(.GStr_Host, grkey, strDbName, blnInteractive, .GetTableResName(strResName), GeneratedDate, m_DHndlr.Gstr_TableTimeStamp)
                ElseIf IS_RESOURCE_VM Then
                    strStatus = GetReportStatus(.Gstr_VM, grkey, strDbName, blnInteractive, .GetTableResName(strResName), GeneratedDate, m_DHndlr.Gstr_TableTimeStamp)
                End If
                ' Done means a finished collection already exists, so it is reused without
                ' collecting again.
                If strStatus = "Done" Then
                    Exit Function
                ElseIf strStatus = "Canceled" Then
                    If blnInteractive = False Then
                        Exit Function
                    Else
                        ' OkCancel Or AbortRetryIgnore gives 1 Or 2 = 3, the YesNoCancel button
                        ' set. Cancel returns False, No keeps the cancelled data and returns True,
                        ' and Yes falls through to delete and recollect.
                        intRes = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, GStr_MsgCap)
                        If intRes = MsgBoxResult.Cancel Then
                            Collect = False
                            Exit Function
                        ElseIf intRes = MsgBoxResult.No Then
                            Exit Function
                        ElseIf intRes = MsgBoxResult.Yes Then
                            'else continue
                        Else
                            ' Any other answer collects without deleting first.
                            GoTo StartCollection
                        End If
                    End If
                Else
                    ' Any other status starts collection without deleting the existing rows or the
                    ' status entry.
                    GoTo StartCollection
                End If
            End If

            ' Reached only on a refresh or a Yes answer. Each access to Tables rebuilds the array.
            ' Rows are deleted only where the domain, host or VM name matches the current scope.
            For i = 0 To UBound(Tables)
                If BackEndDatabase = EXCEL_DB Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap(Tables(i), .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        Zap(Tables(i), .DbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        Zap(Tables(i), .DbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(Tables(i), .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                    End If
                End If
            Next i

            ' Also removes the status row keyed by source name and CollectionKey. Under SQL
            ' Server, the status table carries the same Memory timestamp prefix as the data table.
            If BackEndDatabase = EXCEL_DB Then
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And " & "ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Host) & " And " & "ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.Gstr_VM) & " And " & "ReportName=" & Quotes(.CollectionKey))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(GetSQLTablesPrefixName("Memory", m_DHndlr.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And " & "ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(GetSQLTablesPrefixName("Memory", m_DHndlr.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Host) & " And " & "ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(GetSQLTablesPrefixName("Memory", m_DHndlr.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.Gstr_VM) & " And " & "ReportName=" & Quotes(.CollectionKey))
                End If
            End If

StartCollection:
            ' A new collector is built on each call and given the scope names, credentials,
            ' connection object, enum mode, timestamp and schedule list. The log path is GStr_Path
            ' joined to a file name by plain concatenation.
            objMemoryStatusInfo = New Hyper_V_Suite_Reporter_DataCom.VMMemoryStatusInfo
            objMemoryStatusInfo.AppPath = m_DHndlr.GStr_Path
            objMemoryStatusInfo.DomainName = m_DHndlr.GStr_Domain
            objMemoryStatusInfo.HostName = m_DHndlr.GStr_Host
            objMemoryStatusInfo.VMName = m_DHndlr.Gstr_VM
            objMemoryStatusInfo.ConnectAsUser = ConnectAsUserName
            objMemoryStatusInfo.ConnectAsPassword = ConnectAsUserPassword
            objMemoryStatusInfo.ConnectionMGRObject = mobjManagementScope
            objMemoryStatusInfo.ErrorLogFileName = m_DHndlr.GStr_Path & "SELLETOHyperVErrorLog.Log"
            objMemoryStatusInfo.EnumMode = EnumMode
            objMemoryStatusInfo.TimeStamp = m_DHndlr.Gstr_TableTimeStamp
            objMemoryStatusInfo.ScheduleVMCollection = mstrScheduleVMCollection
            ' The collection key is passed as both the first and the third argument. The outcome
            ' reaches the caller through the status table read after this call, not through a
            ' return value.
            objMemoryStatusInfo.CollectData(grkey, strResName, grkey, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With

Exit_Collect:
        ' Reached after normal completion and after errors, since the handler resumes here. From
        ' this point any error is ignored, so a failing status lookup cannot re-enter the handler.
        On Error Resume Next
        objMemoryStatusInfo = Nothing

        ' Unlike the earlier check, domain scope is included here, so strStatus is reread at every
        ' scope after collection.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus((m_DHndlr.GStr_Domain), grkey, strDbName, blnInteractive, m_DHndlr.GetTableResName(strResName), GeneratedDate, m_DHndlr.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus((m_DHndlr.GStr_Host), grkey, strDbName, blnInteractive, m_DHndlr.GetTableResName(strResName), GeneratedDate, m_DHndlr.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus((m_DHndlr.Gstr_VM), grkey, strDbName, blnInteractive, m_DHndlr.GetTableResName(strResName), GeneratedDate, m_DHndlr.Gstr_TableTimeStamp)
        End If
        Exit Function
ErrorHandler:
        ' Logs under the name Collect and resumes at Exit_Collect, so the status is still reread
        ' after a failure.
        WriteToLog(Err.Number, Err.Description, cstrModule, "Collect")
        Resume Exit_Collect
    End Function
End Class
