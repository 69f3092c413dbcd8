' Builds the SQL text and table list for a report on the DVD drives of Hyper-V virtual machines,
' and drives the collection of that data. The caller first sets the data handler, connection
' manager, credentials, enum mode and VM list; the query properties then read the current tab,
' domain, host and VM from that handler. FromClause, Fields and Tables all key off the text after
' the first "-" in the tab name, and only the "Summary" suffix is handled. Query and
' QueryWithoutFilter combine these with custom fields, filter text and the current resource scope.
' Collect checks or resets the stored report status, then hands the settings to the
' data-collection object.
Imports Hyper_V_Suite_Common
Imports System.Data.SqlClient

''' <summary>
''' Registers the class for COM under this ProgID, so COM clients create it by that name rather than
''' by its .NET type name.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VMDVDDriveInfo")> _
Public Class VMDVDDriveInfo
    ''' <summary>
    ''' Module name passed to WriteToLog so logged errors can be traced to this class.
    ''' </summary>
    Const C_Module = "VMDVDDriveInfo"

    ''' <summary>
    ''' Shared by every query property and by Collect; it must be set through GObj_DataHandler
    ''' before any of them run.
    ''' </summary>
    Dim mobjConnection As DataHandler
    ''' <summary>
    ''' Held only to be passed on to the collection object in Collect.
    ''' </summary>
    Dim mobjConnectionMGR As Object

    Dim mstrUserName As String
    Dim mstrPassword As String

    ''' <summary>
    ''' VM names given to the collection object in Collect; this class never reads them itself.
    ''' </summary>
    Dim mobjVMCollection As List(Of String)

    ''' <summary>
    ''' Passed to the collection object unchanged.
    ''' </summary>
    Dim mintEnumMode As Integer

    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(vmList As List(Of String))
            mobjVMCollection = vmList
        End Set
    End Property

    Public Property EnumMode As Integer
        Get
            Return mintEnumMode
        End Get
        Set(value As Integer)
            mintEnumMode = value
        End Set
    End Property

    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mstrUserName
        End Get
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mstrPassword
        End Get
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mobjConnectionMGR = value
        End Set
    End Property

    ''' <summary>
    ''' Takes Object but stores it in a DataHandler field, so the value is converted to DataHandler
    ''' at this assignment.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mobjConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' The one category here, "Summary", is also the only tab suffix that FromClause, Fields and
    ''' Tables handle.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim StrArr(0) As String

            StrArr(0) = "Summary"

            Categories = StrArr.Clone
        End Get
    End Property

    ''' <summary>
    ''' The clause ends with a DomainName condition, so everything appended later must begin with
    ''' And; for a suffix other than "Summary", nothing is assigned and the property returns
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property FromClause() As String
        Get
            On Error GoTo gErr

            Dim strState As String

            ' Takes the text after the first "-" and trims it; for example "DVD Drives - Summary"
            ' gives "Summary". With no "-", InStr returns 0 and Mid starts at position 1, so the
            ' whole trimmed tab name is compared.
            strState = Trim(Mid(mobjConnection.GStr_Tab, _
                                 InStr(mobjConnection.GStr_Tab, "-") + 1))

            Select Case strState
                Case "Summary"

                    ' A backend value of 0 reads the unprefixed table directly. Any other value
                    ' names the SQL database explicitly and uses a table name built from the
                    ' "DVDDrive" prefix and the table timestamp.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        '---------------------------------------------------------------------------
                        FromClause = "From tblVMDVDDriveInfo" & _
                                     " Where DomainName=" & Quotes(mobjConnection.GStr_Domain)
                        '---------------------------------------------------------------------------
                    Else
                        ' Here the table name matches the one Tables returns, so both name the
                        ' same timestamped table.
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName & "].dbo." & _
                                      "[" & GetSQLTablesPrefixName("DVDDrive", mobjConnection.Gstr_TableTimeStamp) & "tblVMDVDDriveInfo]" & _
                                      " Where DomainName=" & Quotes(mobjConnection.GStr_Domain)
                    End If
            End Select

            ' Exit Property keeps the normal path from running into the error handler below.
            Exit Property
gErr:
            WriteToLog(Err.Number, Err.Description, C_Module, "From")
        End Get
    End Property

    ''' <summary>
    ''' These column names are the default select list, used whenever no custom field list has been
    ''' saved.
    ''' </summary>
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo gErr

            Dim strState As String

            strState = Trim(Mid(mobjConnection.GStr_Tab, InStr(mobjConnection.GStr_Tab, "-") + 1))

            Select Case strState
                Case "Summary"
                    Fields = "[Host Name], [VM Name], [State], [Mounted Media], [Controller], [Location], [Status Recorded as on]"
            End Select

            Exit Property
gErr:
            WriteToLog(Err.Number, Err.Description, C_Module, "Fields")
        End Get
    End Property

    ''' <summary>
    ''' For "Summary" the array has one element, so Collect's loop over it runs once.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo gErr

            Dim StrArr() As String
            Dim strState As String

            strState = Trim(Mid(mobjConnection.GStr_Tab, InStr(mobjConnection.GStr_Tab, "-") + 1))

            Select Case strState
                Case "Summary"
                    ReDim StrArr(0)
                    StrArr(0) = "[" & GetSQLTablesPrefixName("DVDDrive", mobjConnection.Gstr_TableTimeStamp) & "tblVMDVDDriveInfo]"
            End Select

            ' For any other suffix StrArr is never dimensioned, so Clone raises an error that the
            ' handler below logs.
            Tables = StrArr.Clone

            Exit Property
gErr:
            WriteToLog(Err.Number, Err.Description, C_Module, "Tables")
        End Get
    End Property

    Private ReadOnly Property CustomQuery() As String
        Get
            CustomQuery = GetCustom(mobjConnection)
        End Get
    End Property
    Private ReadOnly Property FilterCriteria() As String
        Get
            FilterCriteria = GetFilter(mobjConnection)
        End Get
    End Property

    ''' <summary>
    ''' Ignores custom fields, filter and resource scope; only the columns and the domain condition
    ''' are used.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & FromClause
        End Get
    End Property

    ''' <summary>
    ''' Chooses the select list in this order: saved custom fields, then the default Fields. The
    ''' saved filter is appended as an extra And condition, and then a host or VM condition is added
    ''' for the current resource scope.
    ''' </summary>
    Public ReadOnly Property Query() As String
        Get
            Dim strCustom As String
            Dim strQuery As String

            strCustom = CustomQuery
            ' CustomizeFields gets the raw custom text before the fallback below, so it stays
            ' empty when no custom fields exist.
            CustomizeFields = strCustom

            If Len(strCustom) = 0 Then
                strCustom = Fields
            End If

            strQuery = FilterCriteria
            ' The filter is joined with " And " because FromClause already ends with a Where
            ' condition; an empty filter adds nothing.
            If Len(strQuery) <> 0 Then
                strQuery = " And " & strQuery
            End If

            ' Domain scope needs nothing beyond the DomainName condition in FromClause, and so
            ' does the final Else branch.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & strCustom & FromClause & strQuery
            ElseIf IS_RESOURCE_HOST Then
                ' Host scope narrows the result further to rows whose [Host Name] matches the
                ' handler's current host.
                Query = "Select  " & strCustom & FromClause & strQuery & _
                        "And [Host Name]=" & Quotes(mobjConnection.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & strCustom & FromClause & strQuery & _
                        "And [VM Name]=" & Quotes(mobjConnection.GstrVM)
            Else
                Query = "Select  " & strCustom & FromClause & strQuery
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same scoping as Query, but always with the default Fields and no saved filter or custom
    ''' columns.
    ''' </summary>
    Public ReadOnly Property QueryWithoutFilter() As String
        Get
            Dim strCustom As String
            Dim strQuery As String

            strCustom = Fields
            strQuery = ""
            If Len(strQuery) <> 0 Then
                strQuery = " And " & strQuery
            End If

            If IS_RESOURCE_DOMAIN Then
                QueryWithoutFilter = "Select  " & strCustom & FromClause & strQuery
            ElseIf IS_RESOURCE_HOST Then
                QueryWithoutFilter = "Select  " & strCustom & FromClause & strQuery & _
                                     "And [Host Name]=" & Quotes(mobjConnection.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                QueryWithoutFilter = "Select  " & strCustom & FromClause & strQuery & _
                                     "And [VM Name]=" & Quotes(mobjConnection.GstrVM)
            Else
                QueryWithoutFilter = "Select  " & strCustom & FromClause & strQuery
            End If
        End Get
    End Property

    ''' <summary>
    ''' GetFilter is called again here, not cached; any non-blank filter text counts as filtered.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strQuery As String
            strQuery = GetFilter(mobjConnection)
            ' Len returns an integer, and any non-zero length converts to True.
            If Len(Trim(strQuery)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strQuery As String
            strQuery = GetCustom(mobjConnection)
            If Len(Trim(strQuery)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set as a side effect of reading Query; it holds the last custom field text fetched there.
    ''' </summary>
    Public Property CustomizeFields() As String

    ''' <summary>
    ''' Returns False only when the user cancels the prompt, or when an error occurs before the
    ''' result is first set. Otherwise it returns True, and strStatus is refreshed on exit from the
    ''' stored report status.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, _
                           ByRef lngWndHandle As Integer, _
                           Optional ByVal iScanOption As Int16 = 0, _
                           Optional ByVal strScanProfileName As String = "", _
                           Optional ByRef GeneratedDate As String = "") As Boolean

        On Error GoTo gErr

        Const C_SubModule = "Collect"

        Dim blnInteractive As Boolean

        ' A positive window handle marks an interactive run; only interactive runs can show the
        ' refresh prompt below.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If

        Dim strKey As String
        Dim strDbName As String
        Dim strResource As String

        With mobjConnection
            strResource = .GStr_Resource
            strKey = .CollectionKey
            ' IIf evaluates both arguments, so both DbName and SingleSQLDbName are called before
            ' one result is picked.
            strDbName = IIf(ADConnectionManager.BackEndDatabase = DatabaseType.Access, .DbName(strResource), .SingleSQLDbName(strResource))
        End With

        Dim lngIndex As Short

        ' The result is set to True early, so an error after this point still returns True after
        ' logging.
        Collect = True

        ' A forced refresh skips the status check and goes straight to the reset of stored rows.
        If blnRefreshData Then
            GoTo JMP_Refresh_Data
        End If

        ' Only host and VM scopes read the earlier status here; for domain scope, strStatus keeps
        ' the value the caller passed in.
        If IS_RESOURCE_HOST Then
            strStatus = GetReportStatus(mobjConnection.GStr_Host, strKey, strDbName, blnInteractive, mobjConnection.GetTableResName(strResource), GeneratedDate, mobjConnection.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus(mobjConnection.Gstr_VM, strKey, strDbName, blnInteractive, mobjConnection.GetTableResName(strResource), GeneratedDate, mobjConnection.Gstr_TableTimeStamp)
        End If

        ' "Done" means data already exists for this key, so the function returns True without
        ' collecting again.
        If strStatus = "Done" Then
            Exit Function
        End If

        ' A canceled earlier run is reported as success without collecting when non-interactive;
        ' in an interactive run the user is asked.
        If strStatus = "Canceled" Then
            If blnInteractive = False Then
                Exit Function
            End If
            ' Yes resets and recollects, No keeps the partial data and returns True, and Cancel
            ' returns False.
            Select Case MsgBox("The previous data collection was canceled." & vbCrLf & _
                    "Do you want to refresh data?", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, mVariables.GStr_MsgCap)
                Case MsgBoxResult.Cancel
                    Collect = False
                    Exit Function
                Case MsgBoxResult.No
                    Exit Function
                Case MsgBoxResult.Yes
                    GoTo JMP_Refresh_Data
            End Select
        Else
            ' Any other status collects without resetting the existing rows.
            GoTo JMP_Bypass_Delete
        End If

        GoTo JMP_Bypass_Delete
' Both labels fall through into the reset loop below; this part runs only on refresh or after a
' Yes answer.
JMP_Refresh_Data:

JMP_Extract_Data:

        ' Tables is re-read on each pass; every table gets a criterion limited to the current
        ' domain, host or VM.
        For lngIndex = 0 To UBound(Tables)
            '---------------------------------------------------------------------------
            With mobjConnection

                ' Access uses the plain table names with DbName; the SQL backend uses
                ' SingleSQLDbName, and both are given ".".
                If ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap(Tables(lngIndex), _
                           .DbName("."), _
                           "DomainName=" & Quotes(.GStr_Domain))
                        '---------------------------------------------------------------------------
                    ElseIf IS_RESOURCE_HOST Then
                        Zap(Tables(lngIndex), _
                           .DbName("."), _
                           "[Host Name]=" & Quotes(.GStr_Host))
                        '---------------------------------------------------------------------------
                    ElseIf IS_RESOURCE_VM Then
                        Zap(Tables(lngIndex), _
                           .DbName("."), _
                           "[VM Name]=" & Quotes(.Gstr_VM))
                    End If
                    '---------------------------------------------------------------------------
                Else
                    If IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(Tables(lngIndex), _
                           .SingleSQLDbName("."), _
                           "DomainName=" & Quotes(.GStr_Domain))
                        '---------------------------------------------------------------------------
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(Tables(lngIndex), _
                           .SingleSQLDbName("."), _
                           "[Host Name]=" & Quotes(.GStr_Host))
                        '---------------------------------------------------------------------------
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(Tables(lngIndex), _
                           .SingleSQLDbName("."), _
                           "[VM Name]=" & Quotes(.Gstr_VM))
                    End If
                End If
                '---------------------------------------------------------------------------
            End With
        Next

        ' The status row for this collection key and source is handled next, so a later
        ' GetReportStatus call does not report the previous run.
        If ADConnectionManager.BackEndDatabase = DatabaseType.Access Then
            '---------------------------------------------------------------------------
            With mobjConnection
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & _
                       " And ReportName=" & Quotes(.CollectionKey))
                    '---------------------------------------------------------------------------
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Host) & _
                       " And ReportName=" & Quotes(.CollectionKey))
                    '---------------------------------------------------------------------------
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.Gstr_VM) & _
                       " And ReportName=" & Quotes(.CollectionKey))
                End If
            End With
            '---------------------------------------------------------------------------
        Else
            With mobjConnection
                If IS_RESOURCE_DOMAIN Then
                    ' On SQL, the status table carries the same "DVDDrive" timestamp prefix as the
                    ' data table.
                    ZapSQLTable(GetSQLTablesPrefixName("DVDDrive", mobjConnection.Gstr_TableTimeStamp) & "tblStatus", _
                               .SingleSQLDbName("."), _
                               "Src=" & Quotes(.GStr_Domain) & _
                               " And ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(GetSQLTablesPrefixName("DVDDrive", mobjConnection.Gstr_TableTimeStamp) & "tblStatus", _
                               .SingleSQLDbName("."), _
                               "Src=" & Quotes(.GStr_Host) & _
                               " And ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(GetSQLTablesPrefixName("DVDDrive", mobjConnection.Gstr_TableTimeStamp) & "tblStatus", _
                               .SingleSQLDbName("."), _
                               "Src=" & Quotes(.Gstr_VM) & _
                               " And ReportName=" & Quotes(.CollectionKey))

                End If
            End With
        End If

' Every path that continues reaches this label, with or without the reset above.
JMP_Bypass_Delete:
        Dim objColHostInfo As Hyper_V_Suite_Reporter_DataCom.VMDVDDriveInfo
        objColHostInfo = New Hyper_V_Suite_Reporter_DataCom.VMDVDDriveInfo

        With objColHostInfo
            .AppPath = mobjConnection.GStr_Path
            .DomainName = mobjConnection.GStr_Domain
            .HostName = mobjConnection.GStr_Host
            .VMName = mobjConnection.Gstr_VM
            .ConnectAsUser = ConnectAsUserName
            .ConnectAsPassword = ConnectAsUserPassword
            .ConnectionMGRObject = mobjConnectionMGR
            ' The path is concatenated directly, so GStr_Path needs its trailing separator for the
            ' log to land inside that folder.
            .ErrorLogFileName = mobjConnection.GStr_Path & "SELLETOHyperVErrorLog.Log"
            .EnumMode = EnumMode
            .TimeStamp = mobjConnection.Gstr_TableTimeStamp
            .ScheduleVMCollection = mobjVMCollection
            ' The same collection key and database name used for the status check go to the
            ' collector, so the status read afterwards refers to this run.
            .CollectData(strKey, strResource, strKey, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With

' Reached on success and also from the error handler, so the status is refreshed either way.
Exit_SuccessExit:
        ' An error while reading status is ignored here instead of jumping back to gErr again.
        On Error Resume Next
        objColHostInfo = Nothing
        ' The parentheses pass each value as an expression, so a ByRef parameter cannot write back
        ' into the handler's property.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus((mobjConnection.GStr_Domain), strKey, strDbName, blnInteractive, mobjConnection.GetTableResName(strResource), GeneratedDate, mobjConnection.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus((mobjConnection.GStr_Host), strKey, strDbName, blnInteractive, mobjConnection.GetTableResName(strResource), GeneratedDate, mobjConnection.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus((mobjConnection.Gstr_VM), strKey, strDbName, blnInteractive, mobjConnection.GetTableResName(strResource), GeneratedDate, mobjConnection.Gstr_TableTimeStamp)
        End If
        Exit Function
gErr:
        WriteToLog(Err.Number, Err.Description, C_Module, C_SubModule)
        ' Resume goes to the exit block, so the error is logged and the final status is still
        ' read.
        Resume Exit_SuccessExit
    End Function
End Class
