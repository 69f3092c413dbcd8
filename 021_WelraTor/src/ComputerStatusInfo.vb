' Builds the SQL text for a computer-status report and runs its data collection. The shared
' DataHandler supplies the tab name, domain, table timestamp and paths. The tab suffix after the
' first hyphen picks the fields and table, and "Summary" is the only suffix handled. Query
' combines custom or default fields with the FROM clause and any filter. Collect either keeps an
' existing report or clears this domain's rows and status, then passes credentials and enumeration
' flags to an external collector and reads back the status. The DataHandler must be set before the
' query and collection members are used, since they all dereference it.
Imports ARKWECommon, ARKWECommon.mGlob, IxtaVik, Utilities
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")> Public Class ComputerStatusInfo
#Region "Declarations"
    Private Const C_Name As String = "ComputerStatusInfo"

    ''' <summary>
    ''' Assigned through GObj_DataHandler, whose setter takes Object and converts it to DataHandler
    ''' on assignment.
    ''' </summary>
    Private mvarGObj_DataHand As DataHandler
    ''' <summary>
    ''' Never read here except to hand it unchanged to the collector in Collect.
    ''' </summary>
    Private mvarObj_CMG As Object
    Private mStr_ConnectAsUsr As String
    Private mStr_ConnectAsPwd As String
    ''' <summary>
    ''' EnumMode and the DC, Servers and Computers flags are only stored here and copied onto the
    ''' collector just before CollectData runs.
    ''' </summary>
    Private mvarEnumMode As Integer
    Private mblnDC As Boolean
    Private mblnServers As Boolean
    Private mblnComputers As Boolean
#End Region

    Public Property EnumMode() As Integer
        Get
            EnumMode = mvarEnumMode
        End Get
        Set(ByVal Val As Integer)
            mvarEnumMode = Val
        End Set
    End Property

    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mStr_ConnectAsUsr
        End Get
        Set(ByVal Val As String)
            mStr_ConnectAsUsr = Val
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mStr_ConnectAsPwd
        End Get
        Set(ByVal Val As String)
            mStr_ConnectAsPwd = Val
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Val As Object)
            mvarObj_CMG = Val
        End Set
    End Property

    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Val As Object)
            mvarGObj_DataHand = Val
        End Set
    End Property

    Public Property DC() As Boolean
        Get
            DC = mblnDC
        End Get
        Set(ByVal Val As Boolean)
            mblnDC = Val
        End Set
    End Property
    Public Property Servers() As Boolean
        Get
            Servers = mblnServers
        End Get
        Set(ByVal Val As Boolean)
            mblnServers = Val
        End Set
    End Property
    Public Property Computers() As Boolean
        Get
            Computers = mblnComputers
        End Get
        Set(ByVal Val As Boolean)
            mblnComputers = Val
        End Set
    End Property

    Public ReadOnly Property Categories() As String()
        Get
            Dim ary_Categories(0) As String

            ary_Categories(0) = "Summary"

            ' Returns a new one-element array on every call.
            Categories = CType(ary_Categories.Clone, String())

        End Get
    End Property

    Private ReadOnly Property GetFromQuery() As String
        Get
            On Error GoTo GetFromQuery_Err

            Dim Tab As String

            ' Takes everything after the first hyphen, so "Status-Summary" gives "Summary"; with
            ' no hyphen InStr returns 0, Mid starts at 1 and the whole tab name is used.
            Tab = Mid$(mvarGObj_DataHand.GStr_Tab, InStr(mvarGObj_DataHand.GStr_Tab, "-") + 1)
            Select Case Tab
                Case "Summary"
                    ' Backend 0 uses the bare table name; any other backend gets a fully qualified
                    ' name built from the SQL database, the dbo schema and a prefix derived from
                    ' the table timestamp.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        GetFromQuery = "From " & "tblCurrentStatus Where DomainName=" & Quotes(mvarGObj_DataHand.GStr_Domain)
                    Else
                        GetFromQuery = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & GetSQLTablesPrefixName("ComputerStatusInfos", mvarGObj_DataHand.Gstr_TableTimeStamp) & "tblCurrentStatus] Where DomainName=" & Quotes(mvarGObj_DataHand.GStr_Domain)
                    End If
                Case Else
                    ' Unknown tabs give an empty FROM clause, so Query and DefaultQuery produce a
                    ' statement with no source.
                    GetFromQuery = ""
            End Select

            Exit Property

' After logging, the property returns without assigning a value, and string concatenation in Query
' treats that as empty.
GetFromQuery_Err:
            WriteToLog(Err.Number, Err.Description, C_Name, "From")
        End Get
    End Property

    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo Fields_Err

            Dim Tab As String

            Tab = Mid$(mvarGObj_DataHand.GStr_Tab, InStr(mvarGObj_DataHand.GStr_Tab, "-") + 1)
            Select Case Tab
                Case "Summary"
                    ' Every column name is bracketed because it contains spaces or parentheses.
                    Fields = "[Host Name], [Current Local Time], [Last Boot Up Time], [System Uptime], [Percentage of Memory Used], [CPU Busy (in percentage)], [Currently Logged on User], [User Logged on Since], [Time Elapsed Since Logon], [Status Recorded as on]"
                Case Else
                    Fields = ""
            End Select

            Exit Property

Fields_Err:
            WriteToLog(Err.Number, Err.Description, C_Name, "Fields")
        End Get
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo Tables_Err

            Dim ary_Tables() As String

            Dim Tab As String

            Tab = Mid$(mvarGObj_DataHand.GStr_Tab, InStr(mvarGObj_DataHand.GStr_Tab, "-") + 1)
            Select Case Tab
                Case "Summary"
                    ReDim ary_Tables(0)
                    ' Only the prefixed table name is stored; Collect passes the database to the
                    ' delete helpers as a separate argument.
                    ary_Tables(0) = "[" & GetSQLTablesPrefixName("ComputerStatusInfos", mvarGObj_DataHand.Gstr_TableTimeStamp) & "tblCurrentStatus]"
            End Select

            Tables = CType(ary_Tables.Clone, String())

            Exit Property

Tables_Err:
            WriteToLog(Err.Number, Err.Description, C_Name, "Tables")
        End Get
    End Property

    Private ReadOnly Property GetCustomCrit() As String
        Get
            GetCustomCrit = GetCustom(mvarGObj_DataHand)
        End Get
    End Property

    Private ReadOnly Property GetWhereCls() As String
        Get
            GetWhereCls = GetFilter(mvarGObj_DataHand)
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Unlike Query, this ignores custom fields and filters and does not use DISTINCT.
            DefaultQuery = "Select  " & Fields & GetFromQuery
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Dim Flds As String
            Dim strWhereCls As String

            ' A non-empty custom field list replaces the default Fields list completely.
            Flds = GetCustomCrit
            If Len(Flds) = 0 Then
                Flds = Fields
            End If
            strWhereCls = GetWhereCls
            ' The filter is joined with " And " because GetFromQuery already ends in a WHERE
            ' clause on DomainName; a non-zero Len converts to True.
            If Len(strWhereCls) Then strWhereCls = " And " & strWhereCls
            Query = "Select distinct " & Flds & GetFromQuery & strWhereCls
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            ' Trim makes a whitespace-only filter count as not filtered; IsCustomized below
            ' applies the same rule to the custom field list.
            If Len(Trim(GetFilter(mvarGObj_DataHand))) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            If Len(Trim(GetCustom(mvarGObj_DataHand))) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns True unless the user chooses Cancel or an error is raised before the return value is
    ''' first set; the report status comes back through strStatus and GeneratedDate.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        'This function checks the existance of a report and according to the value of blnRefreshData calls a DCom to collect runtime data
        On Error GoTo Collect_Err

        Dim objCollector As IxtaVik.ComputerStatusInfo
        Dim ResName As String, CollKey As String, SQLDbName As String

        Dim lngIndx As Short
        Dim response As MsgBoxResult
        Dim blnHasWindow As Boolean
        Dim WindowParentHdl As Integer

        WindowParentHdl = lngWndHandle
        ' A positive handle marks an interactive caller, and only then can the
        ' cancelled-collection prompt appear.
        If WindowParentHdl > 0 Then blnHasWindow = True

        With mvarGObj_DataHand
            '1b. Define Resource name, Collection key and table names
            ResName = .GStr_Resource 'Actually, this is the report name and not a resource name
            CollKey = .CollectionKey
            ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called whatever
            ' the backend.
            SQLDbName = IIf(ADConnectionManager.BackEndDatabase = 0, .DbName(ResName), .SingleSQLDbName(ResName))
            ' Set early so every early exit below reports success.
            Collect = True

            '2. Check report existance
            If blnRefreshData Then
                '3. If true, Attempt to collect data
            Else
                'If report already exists, notify existance and return
                strStatus = GetReportStatus(.GStr_Domain, CollKey, SQLDbName, blnHasWindow, .GetTableResName(ResName), GeneratedDate, mvarGObj_DataHand.Gstr_TableTimeStamp)

                ' For Error or Done, strStatus already holds that status and nothing is collected
                ' or deleted.
                If strStatus = "Error" Then
                    Exit Function
                ElseIf strStatus = "Done" Then
                    Exit Function
                ElseIf strStatus = "Cancelled" Then

                    'when the windows user has running with no credentials
                    If blnHasWindow = False Then Exit Function

                    response = MsgBox("The previous data collection was canceled." & vbCrLf & _
                    "Do you want to refresh data?", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "SELLETO")
                    ' Cancel returns False; No keeps the old data and returns True; Yes falls
                    ' through to delete the old rows and collect again.
                    If response = MsgBoxResult.Cancel Then
                        Collect = False
                        Exit Function
                    ElseIf response = MsgBoxResult.No Then
                        Exit Function
                    ElseIf response = MsgBoxResult.Yes Then
                        'Re-collect
                    Else
                        GoTo StartCollect
                    End If
                Else
                    ' Any other status goes straight to collection without deleting earlier rows.
                    GoTo StartCollect
                End If
            End If

            'Delete previous occurence of this report for this db
            For lngIndx = 0 To UBound(Tables)
                'Just checked whether the file is MDB file or not
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Only rows for the current domain are removed, so data collected for other
                    ' domains in the same tables stays.
                    Zap(Tables(CInt(lngIndx)), .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                Else
                    ZapSQLTable(Tables(CInt(lngIndx)), .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                End If
            Next
            'Delete the status information
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' Removes the earlier status row, which is keyed by domain (Src) and collection
                ' key (ReportName).
                Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            Else
                ZapSQLTable(GetSQLTablesPrefixName("ComputerStatusInfos", mvarGObj_DataHand.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            End If

        End With

StartCollect:
        '3. Data collection logic
        objCollector = New IxtaVik.ComputerStatusInfo

        ' All settings must be copied onto the collector before CollectData is called.
        With objCollector
            .AppPath = mvarGObj_DataHand.GStr_Path
            .DomainName = mvarGObj_DataHand.GStr_Domain
            .ConnectAsUser = ConnectAsUserName
            .ConnectAsPassword = ConnectAsUserPassword
            .ConnectionMGRObject = mvarObj_CMG
            .ErrorLogFileName = mvarGObj_DataHand.GStr_Path & "SELLETOErrorLog.Log"

            .EnumMode = EnumMode
            .DC = DC
            .Servers = Servers
            .Computers = Computers
            .TimeStamp = mvarGObj_DataHand.Gstr_TableTimeStamp

            .CollectData(CollKey, ResName, CollKey, SQLDbName, iScanOption, blnRefreshData, CInt(lngWndHandle), strScanProfileName)
        End With

' Reached both after normal collection and through Resume from the error handler; Resume Next
' keeps failures during cleanup from stopping the status read.
CleanUp:
        On Error Resume Next
        objCollector = Nothing

        ' Reads the status again after collection so the caller sees the result of this run, along
        ' with its generated date.
        strStatus = GetReportStatus(mvarGObj_DataHand.GStr_Domain, CollKey, SQLDbName, blnHasWindow, mvarGObj_DataHand.GetTableResName(ResName), GeneratedDate, mvarGObj_DataHand.Gstr_TableTimeStamp)


        Exit Function

Collect_Err:
        WriteToLog(Err.Number, Err.Description, C_Name, "Collect")
        ' Resuming at CleanUp still refreshes strStatus after an error; Collect keeps whatever
        ' value it had when the error was raised.
        Resume CleanUp
    End Function
End Class
