' Builds the SQL text for processor reports in three categories (summary, NUMA topology and
' configuration) and drives their data collection. The category is taken from the data handler's
' tab text, and From, Fields and Tables each map it to table names or column lists. When the back
' end is not 0, table names are qualified by database and carry a timestamp prefix. Query,
' QueryWithoutFilter and DefaultQuery join these pieces with the handler's filter and custom
' fields, and in host or VM mode they add a name condition. Collect either reuses stored results
' or clears old rows and runs a collector object, then reads the status back. The handler must be
' set through GObj_DataHandler before the query, table or collection members are used, since they
' all read it.
Option Explicit On
Imports Hyper_V_Suite_Common

''' <summary>
''' Exposes the class to COM under this ProgId when it is registered for interop.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmSummaryInfo_NET.VmSummaryInfo")> _
Public Class VMProcessorInfo
    Private Const Const_ModuleName As String = "VmProcessorInfo"
    ''' <summary>
    ''' Supplies the tab, domain, host, VM, timestamp, path and database names to every query member
    ''' and to Collect.
    ''' </summary>
    Private mobjclsDataHandler As DataHandler
    ''' <summary>
    ''' Never read here; Collect passes it unchanged to the collector.
    ''' </summary>
    Private mConnectionMGRObject As Object
    Private mConnectAsUserName As String
    Private mConnectAsUserPassword As String
    ''' <summary>
    ''' Only forwarded to the collector's ScheduleVMCollection in Collect.
    ''' </summary>
    Private mscheduleVMCol As List(Of String)
    ''' <summary>
    ''' Copied to the collector's EnumMode in Collect.
    ''' </summary>
    Private miEnumMode As Integer

    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(Value As List(Of String))
            mscheduleVMCol = Value
        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            Return miEnumMode
        End Get
        Set(ByVal Value As Integer)
            miEnumMode = Value
        End Set
    End Property

    Public Property ConnectAsUserName() As String
        Get
            Return mConnectAsUserName
        End Get
        Set(ByVal Value As String)
            mConnectAsUserName = Value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            Return mConnectAsUserPassword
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
    ''' Takes an Object but stores it in a DataHandler field, so the value is converted on
    ''' assignment, and a value of any other type raises a cast error here.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mobjclsDataHandler = Value
        End Set
    End Property

    'Returns the class categories
    Public ReadOnly Property Categories() As String()
        Get
            ' Only one category is listed, although From, Fields and Tables also handle "NUMA
            ' Topology" and "Configuration".
            Dim arrTmp(0) As String
            arrTmp(0) = "Summary"

            'return the result
            Categories = arrTmp.Clone()
        End Get
    End Property

    Private ReadOnly Property From() As String
        Get
            On Error GoTo ErrLabel
            Dim strTmp As String
            ' Keeps the text after the first "-" in the tab name; for example "Processor -
            ' Summary" gives " Summary", which is trimmed to "Summary". With no "-", InStr returns
            ' 0, Mid starts at 1, and the whole tab name is used.
            strTmp = Mid$(mobjclsDataHandler.GStr_Tab, InStr(mobjclsDataHandler.GStr_Tab, "-") + 1)
            Select Case strTmp.Trim
                Case "Summary"
                    ' Back end 0 uses bare table names. Any other back end names the table as
                    ' [database].dbo.[prefix + table], where the prefix comes from the table
                    ' timestamp.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        From = "From tblProcessorInfo Where DomainName=" & Quotes(mobjclsDataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo." & "[" & mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblProcessorInfo] Where DomainName=" & Quotes(mobjclsDataHandler.GStr_Domain)
                    End If
                Case "NUMA Topology"
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        From = "From tblNUMATopology Where DomainName=" & Quotes(mobjclsDataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo." & "[" & mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblNUMATopology] Where DomainName=" & Quotes(mobjclsDataHandler.GStr_Domain)
                    End If
                Case "Configuration"
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        From = "From tblConfiguration Where DomainName=" & Quotes(mobjclsDataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo." & "[" & mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblConfiguration] Where DomainName=" & Quotes(mobjclsDataHandler.GStr_Domain)
                    End If
                ' An unknown category yields an empty clause, which leaves the query with no FROM.
                Case Else
                    From = ""
            End Select
            Exit Property
ErrLabel:
            ' On an error the value is logged and the property returns Nothing, because it was
            ' never assigned.
            mGlob.WriteToLog(Err.Number, Err.Description, Const_ModuleName, "From")
        End Get
    End Property

    'Returns the default fields for a specific category 
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrLabel
            Dim strTmp As String
            strTmp = Mid$(mobjclsDataHandler.GStr_Tab, InStr(mobjclsDataHandler.GStr_Tab, "-") + 1)
            Select Case strTmp.Trim
                Case "Summary"
                    ' Columns are bracketed because most of their names contain spaces; the order
                    ' here becomes the report's column order.
                    Fields = "[Host Name], [VM Name], [State], [Number of Processors],  [Characteristics], [Status], [LoadPercentage],  [Virtual machine reserve (Percentage)], [Virtual machine limit (Percentage)], [Relative weight], [Status Recorded as on]"
                Case "NUMA Topology"
                    Fields = "[Host Name], [VM Name], [State], [MaxProcessorsPerNumaNode], [MaxMemoryPerNumaNode], [MaxNumaNodesPerSocket], [Status Recorded as on]"
                Case "Configuration"
                    Fields = "[Host Name] , [VM Name] , [State] , [Number of Processors] , [Number of NUMA nodes] , [Number of Sockets] , [Processor Compatibility] , [Status Recorded as on]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
ErrLabel:
            mGlob.WriteToLog(Err.Number, Err.Description, Const_ModuleName, "Fields")
        End Get
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrLabel

            ' For an unknown category the array stays Nothing, so the Clone below raises an error.
            ' That error is logged and the property returns Nothing.
            Dim strTmp() As String = Nothing
            Dim strTab As String
            strTab = Mid$(mobjclsDataHandler.GStr_Tab, InStr(mobjclsDataHandler.GStr_Tab, "-") + 1)
            Select Case strTab.Trim
                Case "Summary"
                    ReDim strTmp(0)
                    ' Unlike From, no database qualifier is added here, because Collect passes the
                    ' database name separately to Zap and ZapSQLTable.
                    strTmp(0) = "[" & mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblProcessorInfo]"
                Case "NUMA Topology"
                    ReDim strTmp(0)
                    strTmp(0) = "[" & mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblNUMATopology]"
                Case "Configuration"
                    ReDim strTmp(0)
                    strTmp(0) = "[" & mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblConfiguration]"
            End Select

            Tables = strTmp.Clone

            Exit Property
ErrLabel:
            mGlob.WriteToLog(Err.Number, Err.Description, Const_ModuleName, "Tables")
        End Get
    End Property

    Private ReadOnly Property CustomizeFieldsCollected() As String
        Get
            ' Whatever GetCustom returns for the handler's current state; an empty result means no
            ' custom column list.
            Return GetCustom(mobjclsDataHandler)
        End Get
    End Property

    Private ReadOnly Property Where() As String
        Get
            Return GetFilter(mobjclsDataHandler)
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Always uses the default columns and only the domain condition from From, ignoring
            ' any filter and any host or VM scope.
            DefaultQuery = "Select  " & Fields & From()
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Dim strField As String
            strField = CustomizeFieldsCollected
            ' Records the custom list read for this query, including an empty one, so
            ' CustomizeFields reflects the most recent Query call.
            Me.CustomizeFields = strField
            If Len(strField) = 0 Then strField = Fields
            Dim strFil As String
            strFil = Where()
            ' From already ends in a Where on DomainName, so a user filter is joined with And. For
            ' example, filter "[State]='Running'" becomes " And [State]='Running'".
            If Len(strFil) <> 0 Then
                strFil = " And " & strFil
            End If

            ' Domain mode needs no extra condition because From already restricts by domain. The
            ' final Else branch builds the same text as domain mode.
            If mVariables.IS_RESOURCE_DOMAIN Then
                Query = "Select  " & strField & From() & strFil
            ElseIf mVariables.IS_RESOURCE_HOST Then
                Query = "Select  " & strField & From() & strFil & "And [Host Name]=" & Quotes(mobjclsDataHandler.GStrHost)
            ElseIf mVariables.IS_RESOURCE_VM Then
                Query = "Select  " & strField & From() & strFil & "And [VM Name]=" & Quotes(mobjclsDataHandler.GstrVM)
            Else
                Query = "Select  " & strField & From() & strFil
            End If
        End Get
    End Property

    Public ReadOnly Property QueryWithoutFilter() As String
        Get
            Dim strField As String
            ' Always the category's default columns with no user filter; only the host or VM
            ' restriction from the resource mode is added.
            strField = Fields
            Dim strFil As String
            strFil = ""
            If Len(strFil) <> 0 Then
                strFil = " And " & strFil
            End If

            If mVariables.IS_RESOURCE_DOMAIN Then
                QueryWithoutFilter = "Select  " & strField & From() & strFil
            ElseIf mVariables.IS_RESOURCE_HOST Then
                QueryWithoutFilter = "Select  " & strField & From() & strFil & "And [Host Name]=" & Quotes(mobjclsDataHandler.GStrHost)
            ElseIf mVariables.IS_RESOURCE_VM Then
                QueryWithoutFilter = "Select  " & strField & From() & strFil & "And [VM Name]=" & Quotes(mobjclsDataHandler.GstrVM)
            Else
                QueryWithoutFilter = "Select  " & strField & From() & strFil
            End If
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strFilter As String = GetFilter(mobjclsDataHandler)
            ' A filter made only of spaces counts as no filter.
            If Len(Trim(strFilter)) <> 0 Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strFilter As String = GetCustom(mobjclsDataHandler)
            ' Same test as IsFiltered, but applied to the custom column list.
            If Len(Trim(strFilter)) <> 0 Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Written by every Query call and by outside callers; it holds no state of its own beyond the
    ''' last value set.
    ''' </summary>
    Private _CustomizeFields As String
    Public Property CustomizeFields() As String
        Get
            Return _CustomizeFields
        End Get

        Set(ByVal Value As String)
            _CustomizeFields = Value
        End Set

    End Property

    ''' <summary>
    ''' Returns True unless an interactive user chooses Cancel at the prompt. strStatus is filled
    ''' with the stored report status both before and after any collection.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrLabel2
        Dim blnInteractive As Boolean
        ' A positive window handle marks an interactive call; only then can a prompt be shown.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If
        Dim blnCancel As Boolean
        Dim lngIndex As Short
        Dim iAns As MsgBoxResult
        Dim objDataCollection As Hyper_V_Suite_Reporter_DataCom.VMProcessorInfo
        Dim strTable As String
        Dim strDBName As String
        Dim strResource As String
        With mobjclsDataHandler
            strResource = .GStr_Resource
            strTable = .CollectionKey()
            strDBName = IIf(ADConnectionManager.BackEndDatabase = 0, .DbName(strResource), .SingleSQLDbName(strResource))
            ' Starts as True, and only the Cancel answer below sets it to False.
            blnCancel = True
            If blnRefreshData = False Then
                ' In domain mode no status is read at this point, so strStatus keeps the caller's
                ' value and that value decides the branch below.
                If mVariables.IS_RESOURCE_HOST Then
                    strStatus = GetReportStatus(.GStr_Host, strTable, strDBName, blnInteractive, .GetTableResName(strResource), GeneratedDate, mobjclsDataHandler.Gstr_TableTimeStamp)
                ElseIf mVariables.IS_RESOURCE_VM Then
                    strStatus = GetReportStatus(.Gstr_VM, strTable, strDBName, blnInteractive, .GetTableResName(strResource), GeneratedDate, mobjclsDataHandler.Gstr_TableTimeStamp)
                End If
                ' A finished earlier collection is reused as is, and nothing is cleared or
                ' collected.
                If strStatus = "Done" Then
                    Return blnCancel
                ElseIf strStatus = "Canceled" Then
                    If Not blnInteractive Then
                        Return blnCancel
                    Else
                        ' Yes or any answer other than Cancel or No reaches collection without
                        ' clearing the old rows.
                        iAns = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.Question Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.OkCancel, mVariables.GStr_MsgCap)
                        If iAns = MsgBoxResult.Cancel Then
                            'Canceled
                            blnCancel = False
                            Return blnCancel
                        ElseIf iAns = MsgBoxResult.No Then
                            'Use the existing data
                            Return blnCancel
                        ElseIf iAns <> MsgBoxResult.Yes Then
                            ' Jumps to the collector setup below, skipping the row clearing that
                            ' the refresh path does.
                            GoTo ErrLabel
                        End If
                    End If
                Else
                    ' Any other status, an empty one included, also collects straight away without
                    ' clearing.
                    GoTo ErrLabel
                End If
            End If
            'for refreshing the data
            For lngIndex = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    If mVariables.IS_RESOURCE_DOMAIN Then
                        Zap(Tables(lngIndex), .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                    ElseIf mVariables.IS_RESOURCE_HOST Then
                        Zap(Tables(lngIndex), .DbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                    ElseIf mVariables.IS_RESOURCE_VM Then
                        Zap(Tables(lngIndex), .DbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                    End If
                Else
                    If mVariables.IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(Tables(lngIndex), .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                    ElseIf mVariables.IS_RESOURCE_HOST Then
                        ZapSQLTable(Tables(lngIndex), .SingleSQLDbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                    ElseIf mVariables.IS_RESOURCE_VM Then
                        ZapSQLTable(Tables(lngIndex), .SingleSQLDbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                    End If
                End If
            Next
            ' Also removes this source's status row for the current report key, matched on Src and
            ' ReportName, so that GetReportStatus at the end reads only what the new run records.
            If ADConnectionManager.BackEndDatabase = 0 Then
                If mVariables.IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                ElseIf mVariables.IS_RESOURCE_HOST Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
                ElseIf mVariables.IS_RESOURCE_VM Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey))
                End If
            Else
                If mVariables.IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                ElseIf mVariables.IS_RESOURCE_HOST Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
                ElseIf mVariables.IS_RESOURCE_VM Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("Processor", mobjclsDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey))
                End If
            End If
' Reached by falling through after clearing or by GoTo from the status checks, not only after an
' error.
ErrLabel:
            objDataCollection = New Hyper_V_Suite_Reporter_DataCom.VMProcessorInfo()
            objDataCollection.AppPath = mobjclsDataHandler.GStr_Path
            objDataCollection.DomainName = mobjclsDataHandler.GStr_Domain
            objDataCollection.HostName = mobjclsDataHandler.GStr_Host
            objDataCollection.VMName = mobjclsDataHandler.Gstr_VM
            objDataCollection.ConnectAsUser = ConnectAsUserName
            objDataCollection.ConnectAsPassword = ConnectAsUserPassword
            objDataCollection.ConnectionMGRObject = mConnectionMGRObject
            ' The error log file sits in the application path held by the handler.
            objDataCollection.ErrorLogFileName = mobjclsDataHandler.GStr_Path & "SELLETOHyperVErrorLog.Log"
            objDataCollection.EnumMode = EnumMode
            objDataCollection.TimeStamp = mobjclsDataHandler.Gstr_TableTimeStamp
            objDataCollection.ScheduleVMCollection = mscheduleVMCol
            ' strTable is passed as both the first and the third argument, and the refresh flag
            ' and window handle are forwarded.
            objDataCollection.CollectData(strTable, strResource, strTable, strDBName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
' Reached after collection, or from ErrLabel2 through Resume. Resume Next here keeps a failing
' status read from stopping the return.
ErrLabel1:
        On Error Resume Next
        objDataCollection = Nothing
        ' Reads the status stored after collection for the scope's source name. Each mode exits
        ' with blnCancel, which is True on every path that reaches collection.
        If mVariables.IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus((mobjclsDataHandler.GStr_Domain), strTable, strDBName, blnInteractive, mobjclsDataHandler.GetTableResName(strResource), GeneratedDate, mobjclsDataHandler.Gstr_TableTimeStamp)
            Collect = blnCancel
            Exit Function
        End If
        If mVariables.IS_RESOURCE_HOST Then
            strStatus = GetReportStatus((mobjclsDataHandler.GStr_Host), strTable, strDBName, blnInteractive, mobjclsDataHandler.GetTableResName(strResource), GeneratedDate, mobjclsDataHandler.Gstr_TableTimeStamp)
            Collect = blnCancel
            Exit Function
        End If
        If mVariables.IS_RESOURCE_VM Then
            strStatus = GetReportStatus((mobjclsDataHandler.Gstr_VM), strTable, strDBName, blnInteractive, mobjclsDataHandler.GetTableResName(strResource), GeneratedDate, mobjclsDataHandler.Gstr_TableTimeStamp)
        End If
        Collect = blnCancel
        Exit Function
ErrLabel2:
        ' Logs the error, then Resume clears it and continues at ErrLabel1 so the status is still
        ' read back and a value returned.
        mGlob.WriteToLog(Err.Number, Err.Description, Const_ModuleName, "Collect")
        Resume ErrLabel1
    End Function

End Class
