' Builds the report queries for VM networking data and runs its data collection. The text after
' the dash in the data handler's tab name picks one of two layouts, Summary or Advanced Features,
' which Fields, FromClause and Tables each map to their own text. Query and QueryWithoutFilter
' join these with the customized fields, the filter and the current resource scope taken from the
' shared resource flags. GObj_DataHandler must be set before any query property is read. Collect
' also needs the connection object, credentials, mode and VM list, which it copies onto a DataCom
' collector before running it and reading the final status back.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_DataCom

''' <summary>
''' COM clients create this class through the ProgId string, not the class name, so changing that
''' string changes how they find it.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VmCurrentStatusInfo")> Public Class VMNetworkingStatusInfo
    ''' <summary>
    ''' Every error handler in this class passes this to WriteToLog, so logged errors name this
    ''' class.
    ''' </summary>
    Const strClassName As String = "VmNetworkingStatusInfo"
    Private mObj_DataHandler As DataHandler
    Private mConnectionMGRObject As Object
    ''' <summary>
    ''' The two credential fields are only handed to the collector in Collect as ConnectAsUser and
    ''' ConnectAsPassword; no query uses them.
    ''' </summary>
    Private bFtrConnectAsUserName As String
    Private bFtrConnectAsUserPassword As String
    ''' <summary>
    ''' Kept only to pass on to the collector's ScheduleVMCollection; nothing here reads its
    ''' contents.
    ''' </summary>
    Private Vms_Collection As List(Of String)
    ''' <summary>
    ''' Passed unchanged to the collector's EnumMode in Collect.
    ''' </summary>
    Private nMode As Integer
    Private _CustomizeFields As String
    WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            Vms_Collection = value
        End Set
    End Property

    Property EnumMode() As Integer
        Get
            Return nMode
        End Get
        Set(ByVal value As Integer)
            nMode = value
        End Set
    End Property

    Property ConnectAsUserName() As String
        Get
            Return bFtrConnectAsUserName
        End Get
        Set(ByVal Value As String)
            bFtrConnectAsUserName = Value
        End Set
    End Property

    Property ConnectAsUserPassword() As String
        Get
            Return bFtrConnectAsUserPassword
        End Get
        Set(ByVal Value As String)
            bFtrConnectAsUserPassword = Value
        End Set
    End Property

    WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mConnectionMGRObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes Object but stores into a DataHandler field, so the value is converted on assignment;
    ''' nearly every other member reads this field.
    ''' </summary>
    WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mObj_DataHandler = Value
        End Set
    End Property

    ReadOnly Property Categories() As String()
        Get
            ' Always a single category, Summary, even though the query properties also handle
            ' Advanced Features.
            Dim GStr_TempArray(0) As String

            GStr_TempArray(0) = "Summary"

            Categories = GStr_TempArray.Clone()
        End Get
    End Property

    Private ReadOnly Property FromClause() As String
        Get
            On Error GoTo Err_Handler

            ' For a tab of "Networking-Summary" the dash is at position 11, so Mid from 12 gives
            ' "Summary"; with no dash InStr returns 0 and the whole tab name is used.
            Dim GStr_SubCategory As String = Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1) 'Get the Tab name.
            Select Case GStr_SubCategory.Trim
                Case "Summary"
                    ' Access uses the bare table name, while SQL Server needs the name qualified
                    ' by database and dbo schema, with the networking prefix for this table
                    ' timestamp.
                    If ADConnectionManager.BackEndDatabase = BackEnd.MSAccess Then
                        FromClause = "From tblVMNetworkingStatus Where DomainName=" & Quotes(mObj_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo." & "[" & GetSQLTablesPrefixName("Networking", mObj_DataHandler.Gstr_TableTimeStamp) & "tblVMNetworkingStatus] Where DomainName=" & Quotes(mObj_DataHandler.GStr_Domain)
                    End If
                    Exit Property
                Case "Advanced Features"
                    If ADConnectionManager.BackEndDatabase = BackEnd.MSAccess Then
                        FromClause = "From tblAdvancedFeatures Where DomainName=" & Quotes(mObj_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo." & "[" & GetSQLTablesPrefixName("Networking", mObj_DataHandler.Gstr_TableTimeStamp) & "tblAdvancedFeatures] Where DomainName=" & Quotes(mObj_DataHandler.GStr_Domain)
                    End If
                    Exit Property
                Case Else
                    ' An unknown tab gives an empty clause, so any query built from it has no
                    ' table.
                    FromClause = "" 'Default.
                    Exit Property
            End Select
            Exit Property
Err_Handler:
            ' After a logged error the property returns Nothing if the error came before any
            ' assignment.
            WriteToLog(Err.Number, Err.Description, strClassName, "From")
            Exit Property
        End Get
    End Property

    ReadOnly Property Fields() As String
        Get
            On Error GoTo Err_Handler

            ' This collection object includes the names of table fields needs to be displayed in a report.

            Dim GStr_SubCategory As String = Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1) 'Get the Tab name.
            Select Case GStr_SubCategory.Trim
                Case "Summary"
                    ' The names are bracketed because they contain spaces, and their order is the
                    ' column order of the result.
                    Fields = "[Host Name], [VM Name], [State], [Adapter], [Connection], [Connection Type], [IP Addresses], [Status], [Status Recorded as on]"
                    Exit Property
                Case "Advanced Features"
                    Fields = "[Host Name], [VM Name], [MAC address spoofing], [DHCP guard], [Router guard], [Mirroring Mode], [NIC Teaming], [Status Recorded as on]"
                    Exit Property
                Case Else
                    Fields = "" 'Default.
                    Exit Property
            End Select
            Exit Property
Err_Handler:
            WriteToLog(Err.Number, Err.Description, strClassName, "Fields")
            Exit Property
        End Get
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo Err_Handler

            'This collection object returns the list of tables used by this report.
            Dim GStr_TempArray() As String = Nothing
            ' Same tab parsing as FromClause; both must agree on the tab names.
            Dim GStr_SubCategory As String = Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1) 'Get the Tab name.
            Select Case GStr_SubCategory.Trim
                Case "Summary"
                    ReDim GStr_TempArray(0)
                    ' The table name gets the same timestamp prefix for both back ends, unlike
                    ' FromClause, which adds it only for SQL Server.
                    GStr_TempArray(0) = "[" & GetSQLTablesPrefixName("Networking", mObj_DataHandler.Gstr_TableTimeStamp) & "tblVMNetworkingStatus]"
                Case "Advanced Features"
                    ReDim GStr_TempArray(0)
                    GStr_TempArray(0) = "[" & GetSQLTablesPrefixName("Networking", mObj_DataHandler.Gstr_TableTimeStamp) & "tblAdvancedFeatures]"
            End Select

            ' For any other tab the array is still Nothing, so Clone raises an error that is
            ' logged, and the property returns Nothing.
            Tables = GStr_TempArray.Clone()

            Exit Property
Err_Handler:
            WriteToLog(Err.Number, Err.Description, strClassName, "Tables")
            Exit Property
        End Get
    End Property

    Private ReadOnly Property PrepareCustomizeQuery() As String
        Get
            ' An empty result means no customization; Query then falls back to Fields and
            ' IsCustomized reports False.
            PrepareCustomizeQuery = GetCustom(mObj_DataHandler)
        End Get
    End Property

    Private ReadOnly Property CheckFilter() As String
        Get
            CheckFilter = GetFilter(mObj_DataHandler)
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Uses only the tab's fixed fields and domain condition, with no customization, filter
            ' or host or VM condition.
            DefaultQuery = "Select  " & Fields & FromClause
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            'If multiple tables are involved in this report, make sure that the query is a "Join" query to 
            'retrieve records related to current resource.
            Dim strLocalFieldstext As String
            strLocalFieldstext = PrepareCustomizeQuery
            ' Each read of Query also overwrites CustomizeFields, storing an empty string when
            ' there is no customization.
            CustomizeFields = strLocalFieldstext

            If Len(strLocalFieldstext) = 0 Then
                strLocalFieldstext = Fields()
            End If

            Dim localFilterString As String = CheckFilter()

            ' Len is used as a Boolean here, so any non-empty filter, even one of only spaces, is
            ' joined with " And ".
            If Len(localFilterString) Then
                localFilterString = " And " & localFilterString
            End If

            ' The flags are tested in order, domain then host then VM, and the first true one
            ' wins; when none is set the query matches the domain form.
            If IS_RESOURCE_DOMAIN = True Then
                Query = "Select  " & strLocalFieldstext & FromClause() & localFilterString
            ElseIf IS_RESOURCE_HOST = True Then
                ' The host condition is added after the domain condition already in FromClause, so
                ' rows must match both.
                Query = "Select  " & strLocalFieldstext & FromClause() & localFilterString & "And [Host Name]=" & Quotes(mObj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & strLocalFieldstext & FromClause() & localFilterString & "And [VM Name]=" & Quotes(mObj_DataHandler.GstrVM)
            Else
                Query = "Select  " & strLocalFieldstext & FromClause() & localFilterString
            End If
        End Get
    End Property

    Public ReadOnly Property QueryWithoutFilter() As String
        Get
            'If multiple tables are involved in this report, make sure that the query is a "Join" query to 
            'retrieve records related to current resource.
            Dim strLocalFieldstext As String
            ' Always the tab's fixed fields; customization is never applied here.
            strLocalFieldstext = Fields()

            ' The filter is always empty, so the " And " step below never runs and only the scope
            ' conditions remain.
            Dim localFilterString As String = ""

            If Len(localFilterString) Then
                localFilterString = " And " & localFilterString
            End If

            If IS_RESOURCE_DOMAIN = True Then
                QueryWithoutFilter = "Select  " & strLocalFieldstext & FromClause() & localFilterString
            ElseIf IS_RESOURCE_HOST = True Then
                QueryWithoutFilter = "Select  " & strLocalFieldstext & FromClause() & localFilterString & "And [Host Name]=" & Quotes(mObj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                QueryWithoutFilter = "Select  " & strLocalFieldstext & FromClause() & localFilterString & "And [VM Name]=" & Quotes(mObj_DataHandler.GstrVM)
            Else
                QueryWithoutFilter = "Select  " & strLocalFieldstext & FromClause() & localFilterString
            End If
        End Get
    End Property

    ReadOnly Property IsFiltered() As Boolean
        Get
            Dim GStr_Criteria As String = GetFilter(mObj_DataHandler)

            ' Trim makes a filter of only spaces count as not filtered here.
            If Len(Trim(GStr_Criteria)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    ReadOnly Property IsCustomized() As Boolean
        Get
            Dim GStr_Criteria As String = GetCustom(mObj_DataHandler)

            If Len(Trim(GStr_Criteria)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    Public Property CustomizeFields() As String
        Get
            ' Written by Query on each read; it holds the customized field list from the last
            ' query built.
            Return _CustomizeFields
        End Get
        Set(ByVal Value As String)
            _CustomizeFields = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns False only when the user picks Cancel, or when an error occurs before the result is
    ''' first set to True.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String,
                            ByVal blnRefreshData As Boolean,
                            ByRef lngWndHandle As Integer,
                            Optional ByVal iScanOption As Short = 0,
                            Optional ByVal strScanProfileName As String = "",
                            Optional ByRef GeneratedDate As String = "") As Boolean

        On Error GoTo Err_Handler

        Dim blnInteractive As Boolean
        Dim iCnt As Short
        Dim blnFinalRead As Boolean = False

        ' A positive window handle marks the call as interactive, which allows the message box
        ' below.
        If lngWndHandle > 0 Then
            'This part of the code will be executed, when the program is called from scheduler.
            blnInteractive = True
        Else
            blnInteractive = False
        End If

        Dim objDataHandler As DataHandler = mObj_DataHandler
        Dim strResourceName As String = mObj_DataHandler.GStr_Resource
        Dim ReportKey As String = mObj_DataHandler.CollectionKey
        ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called whatever the
        ' back end.
        Dim localDBName As String = IIf(ADConnectionManager.BackEndDatabase = BackEnd.MSAccess, mObj_DataHandler.DbName(strResourceName), mObj_DataHandler.SingleSQLDbName(strResourceName))

        Collect = True

        ' A refresh skips the status check and always clears the old data first.
        If blnRefreshData Then
        Else
            ' For domain scope no status is read here, so strStatus keeps whatever the caller
            ' passed in.
            If IS_RESOURCE_HOST Then
                strStatus = GetReportStatus(objDataHandler.GStr_Host, ReportKey, localDBName, blnInteractive, objDataHandler.GetTableResName(strResourceName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
            ElseIf IS_RESOURCE_VM Then
                strStatus = GetReportStatus(objDataHandler.Gstr_VM, ReportKey, localDBName, blnInteractive, objDataHandler.GetTableResName(strResourceName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
            End If
            ' "Done" returns True and keeps the existing data. Any status other than "Done" or
            ' "Canceled" skips the clearing and collects straight away.
            If strStatus = "Done" Then
                Exit Function
            ElseIf strStatus = "Canceled" Then
                If Not blnInteractive Then
                    'Exit the Function..
                    Exit Function
                Else
                    Dim retButtonClicked As Microsoft.VisualBasic.MsgBoxResult
                    ' OkCancel (1) Or AbortRetryIgnore (2) gives 3, which is YesNoCancel, so the
                    ' box offers exactly the Yes, No and Cancel answers tested below.
                    retButtonClicked = MsgBox("The previous data collection was canceled." & vbCrLf & _
                                        "Do you want to refresh data?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, GStr_MsgCap)

                    ' Cancel is the only answer that makes Collect return False.
                    If retButtonClicked = MsgBoxResult.Cancel Then
                        Collect = False
                        Exit Function
                    ElseIf retButtonClicked = MsgBoxResult.No Then
                        'Exit the Function..
                        Exit Function
                    ElseIf retButtonClicked = MsgBoxResult.Yes Then
                        'Clean up previous collection and start new.
                    Else
                        ' Any other answer skips the clearing and collects at once.
                        GoTo Loop4
                    End If
                End If
            Else
                GoTo Loop4
            End If
        End If

        Dim intCnt As Integer = 0

        ' Tables is read again for each use; if it returns Nothing, UBound raises an error, and
        ' the handler resumes at Loop1, skipping collection.
        For iCnt = 0 To UBound(Tables)
            If ADConnectionManager.BackEndDatabase = BackEnd.MSAccess Then
                If IS_RESOURCE_DOMAIN Then
                    ' Only rows for the current resource scope are deleted, so other domains,
                    ' hosts and VMs keep their data.
                    Zap(Tables(iCnt), objDataHandler.DbName("."), "DomainName=" & Quotes(objDataHandler.GStr_Domain))
                ElseIf IS_RESOURCE_HOST Then
                    Zap(Tables(iCnt), objDataHandler.DbName("."), "[Host Name]=" & Quotes(objDataHandler.GStr_Host))
                ElseIf IS_RESOURCE_VM Then
                    Zap(Tables(iCnt), objDataHandler.DbName("."), "[VM Name]=" & Quotes(objDataHandler.Gstr_VM))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(Tables(iCnt), objDataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(objDataHandler.GStr_Domain))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(Tables(iCnt), objDataHandler.SingleSQLDbName("."), "[Host Name]=" & Quotes(objDataHandler.GStr_Host))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(Tables(iCnt), objDataHandler.SingleSQLDbName("."), "[VM Name]=" & Quotes(objDataHandler.Gstr_VM))
                End If
            End If
        Next

        'Clean report status entries from the database before data collection.
        If ADConnectionManager.BackEndDatabase = BackEnd.MSAccess Then
            If IS_RESOURCE_DOMAIN Then
                ' Removes this report's old status rows for the resource, so the final status read
                ' reflects only the new run.
                Zap("tblStatus", objDataHandler.DbName("."), "Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName=" & Quotes(objDataHandler.CollectionKey))
            ElseIf IS_RESOURCE_HOST Then
                Zap("tblStatus", objDataHandler.DbName("."), "Src=" & Quotes(objDataHandler.GStr_Host) & " And ReportName=" & Quotes(objDataHandler.CollectionKey))
            ElseIf IS_RESOURCE_VM Then
                Zap("tblStatus", objDataHandler.DbName("."), "Src=" & Quotes(objDataHandler.Gstr_VM) & " And ReportName=" & Quotes(objDataHandler.CollectionKey))
            End If
        Else
            If IS_RESOURCE_DOMAIN Then
                ' On SQL Server the status table carries the same networking prefix as the data
                ' tables.
                ZapSQLTable(GetSQLTablesPrefixName("Networking", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(objDataHandler.GStr_Domain) & " And ReportName=" & Quotes(objDataHandler.CollectionKey))
            ElseIf IS_RESOURCE_HOST Then
                ZapSQLTable(GetSQLTablesPrefixName("Networking", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(objDataHandler.GStr_Host) & " And ReportName=" & Quotes(objDataHandler.CollectionKey))
            ElseIf IS_RESOURCE_VM Then
                ZapSQLTable(GetSQLTablesPrefixName("Networking", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", objDataHandler.SingleSQLDbName("."), "Src=" & Quotes(objDataHandler.Gstr_VM) & " And ReportName=" & Quotes(objDataHandler.CollectionKey))
            End If
        End If
Loop4:

        ' Fully qualified because the bare name VMNetworkingStatusInfo would resolve to this
        ' class, not the DataCom collector.
        Dim vmObj As New Hyper_V_Suite_Reporter_DataCom.VMNetworkingStatusInfo

        vmObj.AppPath = mObj_DataHandler.GStr_Path
        vmObj.DomainName = mObj_DataHandler.GStr_Domain
        vmObj.HostName = mObj_DataHandler.GStr_Host
        vmObj.VMName = mObj_DataHandler.Gstr_VM
        vmObj.ConnectAsUser = ConnectAsUserName
        vmObj.ConnectAsPassword = ConnectAsUserPassword
        vmObj.ConnectionMGRObject = mConnectionMGRObject
        ' The path is joined directly, so GStr_Path must already end with a separator.
        vmObj.ErrorLogFileName = mObj_DataHandler.GStr_Path & "SELLETOHyperVErrorLog.Log"
        vmObj.EnumMode = EnumMode
        vmObj.TimeStamp = mObj_DataHandler.Gstr_TableTimeStamp
        vmObj.ScheduleVMCollection = Vms_Collection

        ' The collector receives the scan options, refresh flag and window handle as given, and
        ' the report key in two positions.
        vmObj.CollectData(ReportKey, strResourceName, ReportKey, localDBName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        ' Only the local reference is cleared; mObj_DataHandler is still used for the final status
        ' read.
        objDataHandler = Nothing
Loop1:
        ' The error handler resumes here. After an error before this point the final status is still read, and
        ' Collect keeps the value it held when the error occurred.
        blnFinalRead = True
        vmObj = Nothing

        If IS_RESOURCE_DOMAIN Then
            ' The extra parentheses make the argument an expression, so it is passed by value and
            ' the property is never written back.
            strStatus = GetReportStatus((mObj_DataHandler.GStr_Domain), ReportKey, localDBName, blnInteractive, mObj_DataHandler.GetTableResName(strResourceName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus((mObj_DataHandler.GStr_Host), ReportKey, localDBName, blnInteractive, mObj_DataHandler.GetTableResName(strResourceName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus((mObj_DataHandler.Gstr_VM), ReportKey, localDBName, blnInteractive, mObj_DataHandler.GetTableResName(strResourceName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
Err_Handler:
        WriteToLog(Err.Number, Err.Description, strClassName, "Collect")
        ' An error during the final status read would otherwise resume at Loop1 again and repeat
        ' without end.
        If blnFinalRead Then Exit Function
        ' Resume clears the error and continues with the final status read.
        Resume Loop1
    End Function

End Class
