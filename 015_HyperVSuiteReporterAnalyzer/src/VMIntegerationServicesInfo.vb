' Builds the SQL text for the integration-services "Summary" report tab and runs data collection
' for it. The caller sets the data handler, connection settings and scheduling list through the
' write-only properties before reading any query or calling Collect. Fields, From and Tables read
' the tab category from the data handler each time. Query and QueryWithoutFilter join those parts
' and narrow the result to the current host or VM. Collect may clear stale rows and then hands the
' work to the DataCom object of the same name. It then re-reads the stored report status.
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mVariables
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ADConnectionManager

<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VMIntegerationServicesInfo")> Public Class VMIntegerationServicesInfo
    Private Const cstrModName As String = "VMIntegerationServicesInfo"

    ''' <summary>
    ''' Every query property and Collect read tab, domain, host, VM and timestamp from this handler,
    ''' so it must be set before any of them is used.
    ''' </summary>
    Dim MGobj_DataHandler As DataHandler

    Dim mGobj_Connectionobject As Object
    Dim mstrConnectAsUserName As String
    Dim mstrConnectAsUserPassword As String
    ''' <summary>
    ''' Passed unchanged to the DataCom collector as its ScheduleVMCollection.
    ''' </summary>
    Dim mvarScheduleVMCollection As List(Of String)
    Dim mEnumerateMode As Int32
    WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal Value As List(Of String))
            mvarScheduleVMCollection = Value
        End Set
    End Property


    Property EnumMode() As Int32
        Get
            EnumMode = mEnumerateMode
        End Get
        Set(ByVal Value As Int32)
            mEnumerateMode = Value
        End Set
    End Property
    Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mstrConnectAsUserName
        End Get
        Set(ByVal Value As String)
            mstrConnectAsUserName = Value
        End Set
    End Property

    Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mstrConnectAsUserPassword
        End Get
        Set(ByVal Value As String)
            mstrConnectAsUserPassword = Value
        End Set
    End Property
    WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mGobj_Connectionobject = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter accepts Object but stores into a DataHandler field, so the value given must be a
    ''' DataHandler at run time.
    ''' </summary>
    WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            MGobj_DataHandler = Value
        End Set
    End Property

    ReadOnly Property Categories() As String()
        Get
            'Reserved Error Numbers from  61584 To 62083
            Dim StrCat(0) As String



            StrCat(0) = "Summary"

            ' Returns a copy of the one-entry array, so a caller changing it does not change later
            ' results.
            Categories = StrCat.Clone()
        End Get

    End Property

    'Supporting Get Methods
    Private ReadOnly Property From() As String
        Get
            'Reserved Error Numbers from  61584 To 62083
            On Error GoTo errHandler

            Dim TabCategory As String

            ' The category is the text after the first hyphen of the tab name, e.g.
            ' "Integration-Summary" gives "Summary"; with no hyphen InStr returns 0 and Mid starts
            ' at 1, so the whole name is used.
            TabCategory = Mid(MGobj_DataHandler.GStr_Tab, InStr(MGobj_DataHandler.GStr_Tab, "-") + 1)
            Select Case TabCategory.Trim()
                Case "Summary"
                    ' Access back ends name the plain table; SQL back ends qualify it with the
                    ' database, dbo and the timestamp-based table prefix. Both end with the domain
                    ' condition, which lets Query append further conditions with "And".
                    If BackEndDatabase = DBTypes.mdbType Then
                        From = "From tblIntegerationServices" & " Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "]" & _
                        ".dbo." & "[" & mGlob.GetSQLTablesPrefixName("IntegrationServices", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblIntegerationServices] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    End If

                Case Else
                    From = ""
              
            End Select

            ' On success this exits before the handler; on error the handler logs the failure and
            ' the property keeps its default value.
            Exit Property
errHandler:
            WriteToLog(Err.Number, Err.Description, cstrModName, "From")
            Exit Property
        End Get
    End Property
   
    ReadOnly Property Fields() As String
        Get
            'Reserved Error Numbers from  61584 To 62083
            On Error GoTo errHandler

            Dim TabCategory As String

            TabCategory = Mid(MGobj_DataHandler.GStr_Tab, InStr(MGobj_DataHandler.GStr_Tab, "-") + 1)
            Select Case TabCategory.Trim()
                Case "Summary"
                    ' The column list is shared by DefaultQuery, Query (when no custom list
                    ' exists) and QueryWithoutFilter.
                    Fields = "[Host Name], [VM Name], [State], [Operating system shutdown], [Time synchronization], [Data Exchange], " & _
                     " [Heartbeat], [Backup (Volume snapshot)], [Status Recorded as on]"

                Case Else
                    Fields = ""
              
            End Select
            Exit Property
errHandler:
            WriteToLog(Err.Number, Err.Description, cstrModName, "Fields")
            Exit Property
        End Get

    End Property
    ReadOnly Property Tables() As String()
        Get
            'Reserved Error Numbers from  61584 To 62083
            On Error GoTo errHandler

            Dim TabCategory As String
            ' Only "Summary" allocates the array; for any other category it stays Nothing, the
            ' Clone call raises, and the error path logs it and leaves the result Nothing.
            Dim StrTables() As String = Nothing

            TabCategory = Mid(MGobj_DataHandler.GStr_Tab, InStr(MGobj_DataHandler.GStr_Tab, "-") + 1)
            Select Case TabCategory.Trim()
                Case "Summary"
                    ReDim StrTables(0)
                    StrTables(0) = "[" & mGlob.GetSQLTablesPrefixName("IntegrationServices", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblIntegerationServices]"


            End Select
            Tables = StrTables.Clone
            Exit Property
errHandler:
            WriteToLog(Err.Number, Err.Description, cstrModName, "Tables")
            Exit Property
        End Get
    End Property
    'end of Supporting Get Methods
    Private ReadOnly Property Custom() As String
        Get
            Custom = GetCustom(MGobj_DataHandler)
        End Get
    End Property
    Private ReadOnly Property filter() As String
        Get
            filter = GetFilter(MGobj_DataHandler)
        End Get
    End Property

    ReadOnly Property DefaultQuery() As String
        Get
            ' Unfiltered query with every column, limited only to the current domain.
            DefaultQuery = "Select  " & Fields() & From()

        End Get
    End Property

    ReadOnly Property Query() As String
        Get
            'to get the datarows filtered and customized
            Dim strSql As String, strcst As String, strflt As String

            ' The raw custom value is also kept in CustomizeFields, even when empty, so reading
            ' Query updates that property as a side effect.
            strcst = Custom()
            CustomizeFields = strcst

            ' An empty custom list falls back to the full column list.
            If Len(strcst) = 0 Then strcst = Fields()
           
            strflt = filter()

            ' Len returns an Integer that VB treats as True when non-zero; the filter is joined
            ' with "And" because From already ends in a Where clause.
            If Len(strflt) Then strflt = " And " & strflt
            ' Domain scope adds no further condition; host and VM scope add the matching name
            ' column compared with the handler's host or VM name.
            If IS_RESOURCE_DOMAIN Then
                strSql = "Select  " & strcst & From() & strflt

            ElseIf IS_RESOURCE_HOST Then
                strSql = "Select  " & strcst & From() & strflt & "And [Host Name]=" & Quotes(MGobj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                strSql = "Select  " & strcst & From() & strflt & "And [VM Name]=" & Quotes(MGobj_DataHandler.GstrVM)

            Else
                strSql = "Select  " & strcst & From() & strflt
            End If

            Query = strSql

        End Get
    End Property

    ReadOnly Property QueryWithoutFilter() As String
        Get
            'to get the datarows filtered and customized
            Dim strSql As String, strcst As String, strflt As String

            strcst = Fields()

            ' The filter is fixed to empty, so the "And" join below never applies and only the
            ' scope condition is added.
            strflt = ""

            If Len(strflt) Then strflt = " And " & strflt
            If IS_RESOURCE_DOMAIN Then
                strSql = "Select  " & strcst & From() & strflt

            ElseIf IS_RESOURCE_HOST Then
                strSql = "Select  " & strcst & From() & strflt & "And [Host Name]=" & Quotes(MGobj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                strSql = "Select  " & strcst & From() & strflt & "And [VM Name]=" & Quotes(MGobj_DataHandler.GstrVM)

            Else
                strSql = "Select  " & strcst & From() & strflt
            End If

            QueryWithoutFilter = strSql

        End Get
    End Property


    ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strflt As String

            strflt = GetFilter(MGobj_DataHandler)

            ' A filter made only of spaces counts as no filter.
            If Len(Trim(strflt)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strcst As String

            strcst = GetCustom(MGobj_DataHandler)

            If Len(Trim(strcst)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Written by Query each time it is read; holds the custom column list or an empty value.
    ''' </summary>
    Public Property CustomizeFields() As String

    ''' <summary>
    ''' Returns False only when the user cancels the refresh prompt; it returns True otherwise,
    ''' including when existing data is kept. strStatus and GeneratedDate are filled from the stored
    ''' report status.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        'Reserved Error Numbers from  61584 To 62083
        On Error GoTo errHandler
        Const cstrFunctionName As String = "Collect"

        Dim MSource As DataHandler
        Dim lngRetval As MsgBoxResult
        Dim blnIsCancelled As Boolean
        Dim blnInteractive As Boolean
        Dim blnClearData As Boolean
        Dim blnInCleanUp As Boolean


        Dim strCollectionSrc As String
        Dim strCollectionKey As String

        Dim strTable As String


        Dim GobjVMIntegerationServicesInfoDC As Hyper_V_Suite_Reporter_DataCom.VMIntegerationServicesInfo
        Dim i As Short


        ' A positive window handle marks an interactive run, which allows message boxes and is
        ' passed on to the status lookup and collector.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If


        MSource = MGobj_DataHandler

        strCollectionSrc = MGobj_DataHandler.GStr_Resource
        strCollectionKey = MGobj_DataHandler.CollectionKey

        ' Access uses the per-resource database name; SQL uses the single shared database name.
        strTable = IIf(BackEndDatabase = DBTypes.mdbType, MGobj_DataHandler.DbName(strCollectionSrc), MGobj_DataHandler.SingleSQLDbName(strCollectionSrc))

        Collect = True

        ' Existing rows are cleared when the caller asks for a refresh, or below when the user
        ' chooses to redo a canceled collection.
        blnClearData = blnRefreshData

        If blnRefreshData = False Then

            ' For a domain resource no status is read here, so the checks below see whatever
            ' strStatus the caller passed in.
            If IS_RESOURCE_HOST Then
                strStatus = GetReportStatus(MSource.GStr_Host, strCollectionKey, strTable, blnInteractive, MSource.GetTableResName(strCollectionSrc), GeneratedDate, MGobj_DataHandler.Gstr_TableTimeStamp)

            ElseIf IS_RESOURCE_VM Then
                strStatus = GetReportStatus(MSource.Gstr_VM, strCollectionKey, strTable, blnInteractive, MSource.GetTableResName(strCollectionSrc), GeneratedDate, MGobj_DataHandler.Gstr_TableTimeStamp)

            End If

            ' Data already collected for this scope is reused without collecting again.
            If strStatus = "Done" Then Exit Function

            ' A canceled earlier run ends silently when not interactive; interactively, Cancel
            ' returns False, No keeps the partial data and returns True, and Yes clears it and
            ' collects again.
            If strStatus = "Canceled" Then
                If Not blnInteractive Then Exit Function
                lngRetval = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, GStr_MsgCap)
                If lngRetval = vbCancel Then
                    Collect = False
                    Exit Function
                ElseIf lngRetval = vbNo Then
                    Exit Function
                ElseIf lngRetval = vbYes Then
                    blnClearData = True
                End If
            End If
        End If

        If blnClearData Then
            ' Deletes only the rows of the current domain, host or VM from each report table, so
            ' data for other scopes stays.
            For i = 0 To UBound(Tables)
                If BackEndDatabase = DBTypes.mdbType Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap(Tables(i), MSource.DbName("."), "DomainName=" & Quotes(MSource.GStr_Domain))

                    ElseIf IS_RESOURCE_HOST Then
                        Zap(Tables(i), MSource.DbName("."), "[Host Name]=" & Quotes(MSource.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        Zap(Tables(i), MSource.DbName("."), "[VM Name]=" & Quotes(MSource.Gstr_VM))
                    End If
                Else

                    If IS_RESOURCE_DOMAIN Then


                        ZapSQLTable(Tables(i), MSource.SingleSQLDbName("."), "DomainName=" & Quotes(MSource.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(Tables(i), MSource.SingleSQLDbName("."), "[Host Name]=" & Quotes(MSource.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(Tables(i), MSource.SingleSQLDbName("."), "[VM Name]=" & Quotes(MSource.Gstr_VM))
                    End If
                End If

            Next

            ' The matching status row, keyed by source name and report name, is removed too, so
            ' the status read after collection reflects the new run only.
            If BackEndDatabase = DBTypes.mdbType Then
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", MSource.DbName("."), "Src=" & Quotes(MSource.GStr_Domain) & " And ReportName=" & Quotes(MSource.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", MSource.DbName("."), "Src=" & Quotes(MSource.GStr_Host) & " And ReportName=" & Quotes(MSource.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", MSource.DbName("."), "Src=" & Quotes(MSource.Gstr_VM) & " And ReportName=" & Quotes(MSource.CollectionKey))
                End If

            Else
                ' On SQL the status table carries the same timestamp-based prefix as the report
                ' tables.
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("IntegrationServices", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", MSource.SingleSQLDbName("."), "Src=" & Quotes(MSource.GStr_Domain) & " And ReportName=" & Quotes(MSource.CollectionKey))

                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("IntegrationServices", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", MSource.SingleSQLDbName("."), "Src=" & Quotes(MSource.GStr_Host) & " And ReportName=" & Quotes(MSource.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("IntegrationServices", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", MSource.SingleSQLDbName("."), "Src=" & Quotes(MSource.Gstr_VM) & " And ReportName=" & Quotes(MSource.CollectionKey))
                End If
            End If
        End If
      
        ' A new collector is built for each call and gets the paths, scope names, credentials,
        ' connection manager, enumeration mode, timestamp and schedule list before CollectData
        ' runs.
        GobjVMIntegerationServicesInfoDC = New Hyper_V_Suite_Reporter_DataCom.VMIntegerationServicesInfo

        With GobjVMIntegerationServicesInfoDC
            .AppPath = MGobj_DataHandler.GStr_Path
            .DomainName = MGobj_DataHandler.GStr_Domain
            .HostName = MGobj_DataHandler.GStr_Host
            .VMName = MGobj_DataHandler.Gstr_VM
            .ConnectAsUser = ConnectAsUserName
            .ConnectAsPassword = ConnectAsUserPassword
            .ConnectionMGRObject = mGobj_Connectionobject
            .ErrorLogFileName = MGobj_DataHandler.GStr_Path & "SELLETOHyperVErrorLog.Log"
            .EnumMode = Me.EnumMode
            .TimeStamp = MGobj_DataHandler.Gstr_TableTimeStamp
            .ScheduleVMCollection = mvarScheduleVMCollection
            ' The collection key is passed both as the first and third argument.
            .CollectData(strCollectionKey, strCollectionSrc, strCollectionKey, strTable, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
            MSource = Nothing

        End With

' Reached after normal collection and also from the error handler, so the collector is always
' released and the status is re-read.
CleanUp:
        ' Marks that cleanup has begun, so an error raised here ends the function instead of
        ' resuming into cleanup again.
        blnInCleanUp = True
        GobjVMIntegerationServicesInfoDC = Nothing

        ' Status is read for the scope that was collected and returned through strStatus and
        ' GeneratedDate.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus((MGobj_DataHandler.GStr_Domain), strCollectionKey, strTable, blnInteractive, MGobj_DataHandler.GetTableResName(strCollectionSrc), GeneratedDate, MGobj_DataHandler.Gstr_TableTimeStamp)

            Exit Function
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus((MGobj_DataHandler.GStr_Host), strCollectionKey, strTable, blnInteractive, MGobj_DataHandler.GetTableResName(strCollectionSrc), GeneratedDate, MGobj_DataHandler.Gstr_TableTimeStamp)

            Exit Function
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus((MGobj_DataHandler.Gstr_VM), strCollectionKey, strTable, blnInteractive, MGobj_DataHandler.GetTableResName(strCollectionSrc), GeneratedDate, MGobj_DataHandler.Gstr_TableTimeStamp)

        End If


        Exit Function
' Errors are logged under this module and function name; the return value keeps whatever was set
' before the error.
errHandler:
        WriteToLog(Err.Number, Err.Description, cstrModName, "Collect")
        If blnInCleanUp Then Exit Function
        ' An error before cleanup still runs cleanup so the collector is released and the status
        ' is refreshed.
        Resume CleanUp
    End Function


End Class
