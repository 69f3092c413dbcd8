' Builds the SQL text for the processor report tabs Summary, NUMA Topology and Configuration, and
' starts VM data collection through the data-layer Hyper_V_Suite_Monitor_DataCom.VMMonitor. From,
' Fields and Tables each read the current tab name from the shared data handler and switch on it,
' so all three agree for a given tab. DefaultQuery and Query join them with the custom fields, the
' filter and a host or VM scope. Collect and CollectDataofPerformanceCounter pick file-based or
' SQL-based schedule storage from ADConnectionManager.BackEndDatabase and hand everything to the
' data layer. GObj_DataHandler must be set before any of these members is used.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Monitor_DataCom

<System.Runtime.InteropServices.ProgId("VmMonitor_NET.VmMonitorInfo")> Public Class VMMonitor
    Const MODULE_NAME As String = "VMMonitor"
    Dim MObj_DataHandler As DataHandler
    Dim objConnectionMGR As Object
    Dim strConnectAsUserName As String
    Dim strConnectAsUserPassword As String
    Dim lstScheduleVMCollection As List(Of String)
    Dim iEnumMode As Integer
    Dim strReportName As String
    Private _reportGenerated As DateTime
    Dim lstSelectedReport As New List(Of String)
    ''' <summary>
    ''' Both collection methods pass this to the data-layer object and to WriteToLogFile; if it was
    ''' never set, Nothing is passed on.
    ''' </summary>
    Private _strErrorLogFilePath As String
    'Variable to track if object has been disposed
    Private disposed As Boolean = False

    Public WriteOnly Property SelectedReport() As List(Of String)
        Set(value As List(Of String))
            lstSelectedReport = value
        End Set
    End Property

    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            lstScheduleVMCollection = value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            Return iEnumMode
        End Get
        Set(ByVal value As Integer)
            iEnumMode = value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            Return strConnectAsUserName
        End Get
        Set(ByVal value As String)
            strConnectAsUserName = value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            Return strConnectAsUserPassword
        End Get
        Set(ByVal value As String)
            strConnectAsUserPassword = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            objConnectionMGR = value
        End Set
    End Property
    ''' <summary>
    ''' Untyped, so the setter takes Object and converts it to DataHandler when it is stored. Every
    ''' query property and both collection methods dereference this handler.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler()
        Set(ByVal value)
            MObj_DataHandler = value
        End Set
    End Property
    Public Property ReportName() As String
        Get
            Return strReportName
        End Get
        Set(ByVal value As String)
            strReportName = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a fresh clone on each read, so a caller that changes the returned array does not
    ''' affect later reads; Summary is the only category.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim strCategories() As String
            strCategories = {"Summary"}
            Categories = strCategories.Clone
        End Get
    End Property
    Public Property ReportGenerated() As DateTime
        Get
            Return _reportGenerated
        End Get
        Set(ByVal value As DateTime)
            _reportGenerated = value
        End Set
    End Property
    Private ReadOnly Property From() As String
        Get
            On Error GoTo ErrHandler
            Dim strSelectedTabName As String
            ' Takes the text after the first hyphen in GStr_Tab and trims it. For "Processor -
            ' NUMA Topology" the hyphen is at position 11, Mid from 12 gives " NUMA Topology", and
            ' Trim leaves "NUMA Topology". With no hyphen InStr returns 0, so Mid starts at 1 and
            ' the whole trimmed tab name is matched.
            strSelectedTabName = Trim(Mid(MObj_DataHandler.GStr_Tab, InStr(MObj_DataHandler.GStr_Tab, "-") + 1))
            Select Case strSelectedTabName
                Case "Summary"
                    ' Backend 0 uses the bare table name; any other backend qualifies the table
                    ' with the SQL database name and the timestamp prefix from
                    ' GetSQLTablesPrefixName. Each known tab ends with a Where on the domain,
                    ' which Query relies on when it appends further conditions with And.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        From = "From tblProcessorInfo" & " Where [Domain Name]=" & Quotes(MObj_DataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Processor", MObj_DataHandler.Gstr_TableTimeStamp) & "tblProcessorInfo]" & " Where [Domain Name]=" & Quotes(MObj_DataHandler.GStr_Domain)
                    End If
                Case "NUMA Topology"
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        From = "From tblNUMATopology" & " Where [Domain Name]=" & Quotes(MObj_DataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Processor", MObj_DataHandler.Gstr_TableTimeStamp) & "tblNUMATopology]" & " Where [Domain Name]=" & Quotes(MObj_DataHandler.GStr_Domain)
                    End If
                Case "Configuration"
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        From = "From tblConfiguration" & " Where [Domain Name]=" & Quotes(MObj_DataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("Processor", MObj_DataHandler.Gstr_TableTimeStamp) & "tblConfiguration]" & " Where [Domain Name]=" & Quotes(MObj_DataHandler.GStr_Domain)
                    End If
                ' An unrecognised tab yields an empty clause, so DefaultQuery and Query then build
                ' a select with no From.
                Case Else
                    From = ""
            End Select
            Exit Property
' On error the failure is logged and the property returns whatever was assigned so far, which is
' Nothing if the error came before any assignment.
ErrHandler:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "From")
            Exit Property
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrHandler
            Dim strSelectedTabName As String
            strSelectedTabName = Trim(Mid(MObj_DataHandler.GStr_Tab, InStr(MObj_DataHandler.GStr_Tab, "-") + 1))
            Select Case strSelectedTabName

                ' Each column list must match the table that From selects for the same tab name.
                Case "Summary"
                    Fields = "[Host Name], [VM Name], [State], [Number of Processors], " & _
                        " [Characteristics], [Status], [LoadPercentage], " & _
                        " [Virtual machine reserve (Percentage)], [Virtual machine limit (Percentage)], [Relative weight], [Status Recorded as on]"
                Case "NUMA Topology"
                    Fields = "[Host Name], [VM Name], [State], [MaxProcessorsPerNumaNode], " & _
                        "[MaxMemoryPerNumaNode], [MaxNumaNodesPerSocket], [Status Recorded as on]"
                Case "Configuration"
                    Fields = "[Host Name] , [VM Name] , [State] , [Number of Processors] , " & _
                    "[Number of NUMA nodes] , [Number of Sockets] , [Processor Compatibility] , [Status Recorded as on]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
ErrHandler:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Fields")
            Exit Property
        End Get
    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrHandler
            Dim strTempTables() As String = Nothing
            Dim strSelectedTabName As String
            strSelectedTabName = Trim(Mid(MObj_DataHandler.GStr_Tab, InStr(MObj_DataHandler.GStr_Tab, "-") + 1))
            ' Always uses the timestamp-prefixed table name, whatever the backend, and gives a
            ' one-element array for a known tab.
            Select Case strSelectedTabName
                Case "Summary"
                    ReDim strTempTables(0)
                    strTempTables(0) = "[" & mGlob.GetSQLTablesPrefixName("Processor", MObj_DataHandler.Gstr_TableTimeStamp) & "tblProcessorInfo]"
                Case "NUMA Topology"
                    ReDim strTempTables(0)
                    strTempTables(0) = "[" & mGlob.GetSQLTablesPrefixName("Processor", MObj_DataHandler.Gstr_TableTimeStamp) & "tblNUMATopology]"
                Case "Configuration"
                    ReDim strTempTables(0)
                    strTempTables(0) = "[" & mGlob.GetSQLTablesPrefixName("Processor", MObj_DataHandler.Gstr_TableTimeStamp) & "tblConfiguration]"
            End Select
            ' For an unknown tab strTempTables is still Nothing, so Clone throws; the handler logs
            ' this and the property returns Nothing.
            Tables = strTempTables.Clone
            Exit Property
ErrHandler:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Tables")
            Exit Property
        End Get
    End Property
    Private ReadOnly Property CustomFields() As String
        Get
            CustomFields = GetCustom(MObj_DataHandler)
        End Get
    End Property
    Private ReadOnly Property Filter() As String
        Get
            Filter = GetFilter(MObj_DataHandler)
        End Get
    End Property
    Public ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & From
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get
            Dim strCustomFields As String
            Dim strFiltr As String
            strCustomFields = CustomFields
            ' Custom fields from the handler replace the default column list only when they are
            ' non-empty.
            If Len(strCustomFields) = 0 Then strCustomFields = Fields
            strFiltr = Filter
            ' Len gives an Integer that VB treats as True when it is non-zero, so any non-empty
            ' filter, even whitespace alone, is joined after From's Where clause with " And ".
            If Len(strFiltr) Then strFiltr = " And " & strFiltr
            ' Scope flags are tested in order. Domain scope adds nothing, host scope adds a Host
            ' Name condition from GStrHost, and VM scope adds a VM Name condition from GstrVM.
            ' When no flag is set, the result is the same as domain scope.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & strCustomFields & From & strFiltr
            ElseIf IS_RESOURCE_HOST Then
                Query = "Select  " & strCustomFields & From & strFiltr & "And [Host Name]=" & Quotes(MObj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & strCustomFields & From & strFiltr & "And [VM Name]=" & Quotes(MObj_DataHandler.GstrVM)
            Else
                Query = "Select  " & strCustomFields & From & strFiltr
            End If
        End Get
    End Property
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strFilter As String
            strFilter = GetFilter(MObj_DataHandler)
            ' Trims before testing, so unlike Query a filter of whitespace alone counts as not
            ' filtered.
            If Len(Trim(strFilter)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strCustom As String
            strCustom = GetCustom(MObj_DataHandler)
            ' The same trimmed test as IsFiltered, applied to the custom field list.
            If Len(Trim(strCustom)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property
    Public Property ErrorLogFilePath() As String
        Get
            Return _strErrorLogFilePath
        End Get
        Set(ByVal Value As String)
            _strErrorLogFilePath = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns True once execution reaches the data-layer call; a later error is logged but does
    ''' not change that result. Only an error before that point leaves the default False.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, _
          ByRef lngWndHandle As Integer, ByVal strHostName As String, ByVal strDomainName As String, _
          ByVal strReportName As String, ByRef blnFormClosed As Boolean, ByVal strUserName As String, _
          ByVal strPassWord As String, ByVal lstVM As List(Of String), ByVal blnHostResources As Boolean, ByVal strTaskName As String, _
          Optional ByVal iScanOption As Int16 = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean

        Dim objDataCom As Hyper_V_Suite_Monitor_DataCom.VMMonitor
        Dim blnHasWindowHandle As Boolean
        Dim strDefDatabase As String = ""
        Dim strScheduleTable As String = ""
        Dim strDatabase As String = ""
        Dim strScheduleMonitor As String = ""
        On Error GoTo ErrHandler
        If lngWndHandle > 0 Then
            blnHasWindowHandle = True
        Else
            blnHasWindowHandle = False
        End If
        With MObj_DataHandler
            ' The handler's resource name selects the collection database, which defaults to
            ' DataCollector when the name is empty or Nothing.
            strDatabase = MObj_DataHandler.GStr_Resource
            If String.IsNullOrEmpty(strDatabase) Then
                strDatabase = "DataCollector"
            End If
            ' The collection key is passed to CollectData twice, in the first and third positions.
            strScheduleTable = MObj_DataHandler.CollectionKey
            ' Backend 0 keeps the schedule in ScheduleMonitor.lst under the current path and
            ' leaves the default database empty. Backend 1 resolves both to SQL database names.
            ' Any other value leaves both strings empty.
            If ADConnectionManager.BackEndDatabase = 0 Then
                strScheduleMonitor = mGlob.CurrentPath("ScheduleMonitor.lst", True)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strDefDatabase = MObj_DataHandler.SingleSQLDbName(strDatabase)
                strScheduleMonitor = MObj_DataHandler.SingleSQLDbName("MonitorSchedule")
            End If
            Collect = True
            objDataCom = New Hyper_V_Suite_Monitor_DataCom.VMMonitor
            objDataCom.ErrorLogFilePath = ErrorLogFilePath
            objDataCom.CollectData(strScheduleTable, strDatabase, strScheduleTable, strDefDatabase, _
                        iScanOption, blnRefreshData, lngWndHandle, strHostName, strDomainName, _
                        strReportName, blnFormClosed, strUserName, strPassWord, _
                        strScheduleMonitor, blnHostResources, lstVM, strTaskName, strScanProfileName)
            objDataCom = Nothing
        End With
CleanUp:
        objDataCom = Nothing
        Exit Function
' Logs to the configured error file and resumes at CleanUp, so the data-layer reference is
' released on both the success and failure paths.
ErrHandler:
        WriteToLogFile(ErrorLogFilePath, Err.Number, Err.Description, MODULE_NAME, "Collect", "")
        Resume CleanUp
    End Function

    ''' <summary>
    ''' Unlike Collect, always targets the DataCollector database, ignores the handler's resource
    ''' name and returns nothing to the caller; failures are only logged.
    ''' </summary>
    Public Sub CollectDataofPerformanceCounter(ByVal strTaskName As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, _
                                               ByVal lstVM As List(Of String), ByVal lstCounterPath As List(Of String), ByVal lstCounterInstance As List(Of CounterInstance), _
                                               ByVal CounterCategory As Dictionary(Of String, String), ByVal lstVMSummaryCounter As List(Of String))
        Dim objDataCom As Hyper_V_Suite_Monitor_DataCom.VMMonitor = Nothing
        Dim strDefDatabase As String = ""
        Dim strDatabase As String = ""
        Dim strScheduleMonitor As String = ""

        Try
            strDatabase = "DataCollector"
            If ADConnectionManager.BackEndDatabase = 0 Then
                strScheduleMonitor = mGlob.CurrentPath("ScheduleMonitor.lst", True)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strDefDatabase = MObj_DataHandler.SingleSQLDbName(strDatabase)
                strScheduleMonitor = MObj_DataHandler.SingleSQLDbName("MonitorSchedule")
            End If
            objDataCom = New Hyper_V_Suite_Monitor_DataCom.VMMonitor
            objDataCom.ErrorLogFilePath = ErrorLogFilePath

            ' strDatabase itself is not passed here; only its resolved SQL name reaches the data
            ' layer, and that name is empty under backend 0.
            objDataCom.CollectPerformanceCounterforHost(strTaskName, strDomainName, strDefDatabase, strHostName, strUserName, strPassword, lstVM, lstCounterPath, lstCounterInstance, CounterCategory, lstVMSummaryCounter)
            objDataCom = Nothing
        Catch ex As Exception
            ' Logged under the method name Collect, so log entries from both collection methods
            ' carry the same label.
            WriteToLogFile(ErrorLogFilePath, Err.Number, ex.Message, MODULE_NAME, "Collect", "")
        Finally
            If Not IsNothing(objDataCom) Then objDataCom = Nothing
        End Try
    End Sub
End Class
