' Builds the SQL text for a "Summary" view of per-VM current status (host, VM, state, CPU, memory,
' up time, replication health, logged-on user) and runs a fresh collection of that data. The tab
' name in the shared DataHandler picks the view. From, Fields and Tables derive the clause, column
' list and table name from the back-end type and the handler's table time stamp. Query and
' QueryWithoutFilter join these with an optional filter and a domain, host or VM scope. Collect
' checks the earlier report status, deletes old rows for the current scope, runs a DataCom
' collector set up from this object's properties, then reads the status again; the data handler
' must be assigned before any of these are used.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mVariables
Imports Hyper_V_Suite_Reporter_Analyzer.mMain
Imports Glb = Hyper_V_Suite_Common.mGlob
Imports mVar = Hyper_V_Suite_Common.mVariables

<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VmCurrentStatusInfo")> _
Public Class VMCurrentStatusInfo
    ''' <summary>
    ''' Class name passed to WriteToLog so each logged error names the class and the member where it
    ''' happened.
    ''' </summary>
    Private Const mClassString As String = "VmCurrentStatusInfo"

    ''' <summary>
    ''' Shared context read by almost every member: tab, domain, host, VM, application path, table
    ''' time stamp and database names.
    ''' </summary>
    Private mObj_DataHandler As DataHandler
    ''' <summary>
    ''' Held untyped and handed unchanged to the collector in Collect; nothing in this class calls
    ''' it.
    ''' </summary>
    Private GObj_ConnectionMGR As Object
    Private Gstr_ConnectAsUserName As String
    Private Gstr_ConnectAsUserPassword As String
    ''' <summary>
    ''' VM list for a scheduled collection, forwarded as is to the collector; stays Nothing if the
    ''' property is never set.
    ''' </summary>
    Private GLst_VM As List(Of String)
    ''' <summary>
    ''' Exposed as EnumMode and copied to the collector before CollectData; no range check is made
    ''' here.
    ''' </summary>
    Private GInt_wbemFlag As Integer

    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal Value As List(Of String))
            GLst_VM = Value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            Return GInt_wbemFlag
        End Get
        Set(ByVal value As Integer)
            GInt_wbemFlag = value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            Dim sReturnValue As String
            sReturnValue = Gstr_ConnectAsUserName
            Return sReturnValue
        End Get
        Set(ByVal value As String)
            Gstr_ConnectAsUserName = value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            Dim sReturnValue As String
            sReturnValue = Gstr_ConnectAsUserPassword
            Return sReturnValue
        End Get
        Set(ByVal value As String)
            Gstr_ConnectAsUserPassword = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            GObj_ConnectionMGR = Value
        End Set
    End Property
    ''' <summary>
    ''' Despite its field-like name, this property is the setter for mObj_DataHandler and must be
    ''' set before the query properties or Collect are used.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mObj_DataHandler = Value
        End Set
    End Property
    ''' <summary>
    ''' A new one-element array on each call; "Summary" is also the only tab suffix that From,
    ''' Fields and Tables recognise.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Return New String() {"Summary"}
        End Get
    End Property
    Private ReadOnly Property [From]() As String
        Get
            On Error GoTo ErrorHandler
            ' The view name is the text after the first dash, trimmed: for "Current Status -
            ' Summary", InStr finds the dash and Mid from the next character gives " Summary",
            ' trimmed to "Summary". With no dash, InStr returns 0, Mid starts at 1 and the whole
            ' tab name is compared.
            Select Case Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1).Trim()
                Case "Summary"
                    ' With no SQL back end the bare table name is used; otherwise the name is
                    ' qualified with the database, the dbo schema and the prefix
                    ' GetSQLTablesPrefixName builds from the table time stamp.
                    If ADConnectionManager.BackEndDatabase = SECEnumBackEndDatabase.None Then
                        ' The clause already ends in a Where condition on the domain, which is why
                        ' Query adds later conditions with " And ".
                        Return "From tblCurrentStatus Where DomainName=" & Quotes(mObj_DataHandler.GStr_Domain)
                    Else
                        Return " From [" & ADConnectionManager.GetSQLDBName & "]" & ".dbo." & "[" & Glb.GetSQLTablesPrefixName("CurrentStatus", mObj_DataHandler.Gstr_TableTimeStamp) & "tblCurrentStatus] Where DomainName=" & Quotes(mObj_DataHandler.GStr_Domain)
                    End If
            End Select
            ' Any tab other than Summary gives an empty clause.
            Return ""
ErrorHandler:
            ' After logging, the getter ends without a Return, so the caller gets Nothing.
            Call Glb.WriteToLog(Err.Number, Err.Description, mClassString, "From")
        End Get
    End Property

    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrorHandler
            Select Case Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1).Trim()
                Case "Summary"
                    ' Column names are bracketed because they contain spaces and symbols; this
                    ' list is the selection used whenever no custom selection exists.
                    Return "[Host Name], [VM Name], [State], [CPU Usage (%)], [Memory Usage (MB)], [Up Time], [Replication Health], [Currently Logged on User], [User Logged on Since], [Status Recorded as on]"
            End Select
            Return ""
ErrorHandler:
            Call Glb.WriteToLog(Err.Number, Err.Description, mClassString, "Fields")
        End Get
    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrorHandler
            ' For an unknown tab the array stays Nothing, Clone then raises, and the handler logs
            ' it and returns Nothing; Collect's UBound call would then jump to its own handler.
            Dim aTables() As String = Nothing
            Select Case Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1).Trim()
                Case "Summary"
                    ' One table name, prefixed the same way From prefixes it for the SQL back end.
                    ReDim aTables(0)
                    aTables(0) = "[" & Glb.GetSQLTablesPrefixName("CurrentStatus", mObj_DataHandler.Gstr_TableTimeStamp) & "tblCurrentStatus]"
            End Select
            Return DirectCast(aTables.Clone, String())
ErrorHandler:
            Call Glb.WriteToLog(Err.Number, Err.Description, mClassString, "Tables")
        End Get
    End Property
    Private ReadOnly Property CustomSelection() As String
        Get
            ' Custom column selection, resolved by the imported GetCustom from the handler; an
            ' empty string means no customisation.
            Return GetCustom(mObj_DataHandler)
        End Get
    End Property
    Private ReadOnly Property FilterText() As String
        Get
            ' User filter from GetFilter; Query joins it after the Where clause that From
            ' supplies.
            Return GetFilter(mObj_DataHandler)
        End Get
    End Property
    Public ReadOnly Property DefaultQuery() As String
        Get
            Return "Select  " & Fields() & [From]()
        End Get
    End Property
    'Added paramter to store varible for ADO records
    Public ReadOnly Property Query() As String
        Get
            Dim strQuery As String
            Dim strFields, strFilter As String
            strFields = CustomSelection()
            ' Stores the raw custom selection, even when empty, before falling back to the default
            ' field list, so CustomizeFields is only current after Query has been read.
            CustomizeFields = strFields
            If Len(strFields) = 0 Then strFields = Fields()
            strFilter = FilterText()
            ' A non-zero length counts as True. Example: filter "[State]='Running'" with host
            ' scope gives "Select <fields> From … Where DomainName=… And [State]='Running' And
            ' [Host Name]=" followed by the quoted host.
            If Len(strFilter) Then strFilter = " And " & strFilter
            ' Domain scope adds no extra condition; host and VM scopes narrow by the matching
            ' column; with no scope flag set the query matches domain scope.
            If (IS_RESOURCE_DOMAIN) Then
                strQuery = "Select  " & strFields & [From]() & strFilter
            Else
                If (IS_RESOURCE_HOST) Then
                    strQuery = "Select  " & strFields & [From]() & strFilter & " And [Host Name]=" & Quotes(mObj_DataHandler.GStrHost)
                ElseIf (IS_RESOURCE_VM) Then
                    strQuery = "Select  " & strFields & [From]() & strFilter & " And [VM Name]=" & Quotes(mObj_DataHandler.GstrVM)
                Else
                    strQuery = "Select  " & strFields & [From]() & strFilter
                End If
            End If
            Return strQuery
        End Get
    End Property
    Public ReadOnly Property QueryWithoutFilter() As String
        Get
            Dim strQuery As String
            Dim strFields, strFilter As String
            ' Ignores any custom selection and filter; strFilter is empty, so the next line never
            ' adds an And clause.
            strFields = Fields()

            strFilter = ""
            If Len(strFilter) Then strFilter = " And " & strFilter
            If (IS_RESOURCE_DOMAIN) Then
                strQuery = "Select  " & strFields & [From]() & strFilter

            Else
                If (IS_RESOURCE_HOST) Then
                    strQuery = "Select  " & strFields & [From]() & strFilter & "And [Host Name]=" & Quotes(mObj_DataHandler.GStrHost)
                ElseIf (IS_RESOURCE_VM) Then
                    strQuery = "Select  " & strFields & [From]() & strFilter & "And [VM Name]=" & Quotes(mObj_DataHandler.GstrVM)
                Else
                    strQuery = "Select  " & strFields & [From]() & strFilter
                End If
            End If
            Return strQuery
        End Get
    End Property
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim sFilter As String
            sFilter = GetFilter(mObj_DataHandler)
            ' Trimming means a filter of only spaces counts as no filter; IsCustomized below
            ' follows the same rule.
            If Len(Trim(sFilter)) = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim sField As String
            sField = GetCustom(mObj_DataHandler)
            If Len(Trim(sField)) = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    Public Property CustomizeFields() As String
    ''' <summary>
    ''' Returns False only when the user cancels the refresh prompt; strStatus receives the status
    ''' read at the end, and a window handle above zero marks the run as interactive.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Int32, Optional iScanOption As Short = 0, Optional strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim blnInteractive As Boolean
        If lngWndHandle > 0 Then blnInteractive = True Else blnInteractive = False
        Dim Ret As Boolean
        Dim blnReadingStatus As Boolean
        Dim i As Short
        Dim mObj_VMCurrentStatusInfo As Hyper_V_Suite_Reporter_DataCom.VMCurrentStatusInfo
        Dim strCollectionKey, strReportName, strDbName As String
        With mObj_DataHandler
            strReportName = .GStr_Resource
            strCollectionKey = .CollectionKey
            ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called whatever
            ' the back end.
            strDbName = IIf(ADConnectionManager.BackEndDatabase = SECEnumBackEndDatabase.None, mObj_DataHandler.DbName(strReportName), mObj_DataHandler.SingleSQLDbName(strReportName))
            Ret = True
            ' Without a refresh request, the earlier status for the host or VM decides whether to
            ' reuse, ask, or collect again.
            If Not blnRefreshData Then
                If IS_RESOURCE_HOST Then
                    strStatus = GetReportStatus(.GStr_Host, strCollectionKey, strDbName, blnInteractive, .GetTableResName(strReportName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
                ElseIf IS_RESOURCE_VM Then
                    strStatus = GetReportStatus(.Gstr_VM, strCollectionKey, strDbName, blnInteractive, .GetTableResName(strReportName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
                End If
                ' "Done" returns at once and keeps the stored data without collecting.
                If strStatus = "Done" Then
                    Return Ret
                ElseIf strStatus = "Canceled" Then
                    Dim Ans As MsgBoxResult
                    ' A canceled run is left as it is when there is no window to ask in.
                    If Not blnInteractive Then

                        Return Ret
                    Else
                        Ans = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, mVar.GStr_MsgCap)
                        ' Cancel returns False, No keeps the old data, Yes falls through to delete
                        ' and recollect, and any other answer collects without deleting first.
                        If Ans = MsgBoxResult.Cancel Then
                            Ret = False
                            Return Ret
                        ElseIf Ans = MsgBoxResult.No Then
                            Return Ret
                        ElseIf Ans = MsgBoxResult.Yes Then
                        Else
                            GoTo ContinueCollection
                        End If
                    End If
                Else
                    ' Any status other than Done or Canceled skips the deletes and goes straight
                    ' to collection.
                    GoTo ContinueCollection
                End If
            End If
            ' Deletes this scope's rows from each report table; Tables() is rebuilt on every pass
            ' through the loop.
            For i = 0 To UBound(Tables())
                If ADConnectionManager.BackEndDatabase = SECEnumBackEndDatabase.None Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap(Tables(i), mObj_DataHandler.DbName("."), "DomainName=" & Quotes(mObj_DataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        Zap(Tables(i), mObj_DataHandler.DbName("."), "[Host Name]=" & Quotes(mObj_DataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        Zap(Tables(i), mObj_DataHandler.DbName("."), "[VM Name]=" & Quotes(mObj_DataHandler.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(Tables(i), mObj_DataHandler.SingleSQLDbName("."), "DomainName=" & Quotes(mObj_DataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(Tables(i), mObj_DataHandler.SingleSQLDbName("."), "[Host Name]=" & Quotes(mObj_DataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(Tables(i), mObj_DataHandler.SingleSQLDbName("."), "[VM Name]=" & Quotes(mObj_DataHandler.Gstr_VM))

                    End If
                End If
            Next
            ' Removes the status row for this source and collection key before the new run, so the
            ' status read at ExitHere describes that run.
            If ADConnectionManager.BackEndDatabase = 0 Then
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & Quotes(mObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & Quotes(mObj_DataHandler.GStr_Host) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & Quotes(mObj_DataHandler.Gstr_VM) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(Glb.GetSQLTablesPrefixName("CurrentStatus", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(Glb.GetSQLTablesPrefixName("CurrentStatus", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mObj_DataHandler.GStr_Host) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(Glb.GetSQLTablesPrefixName("CurrentStatus", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mObj_DataHandler.Gstr_VM) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))

                End If
            End If
ContinueCollection:
            ' A new collector is built on each call and gets all its settings from the handler and
            ' this object's properties.
            mObj_VMCurrentStatusInfo = New Hyper_V_Suite_Reporter_DataCom.VMCurrentStatusInfo
            mObj_VMCurrentStatusInfo.AppPath = mObj_DataHandler.GStr_Path
            mObj_VMCurrentStatusInfo.DomainName = mObj_DataHandler.GStr_Domain
            mObj_VMCurrentStatusInfo.HostName = mObj_DataHandler.GStr_Host
            mObj_VMCurrentStatusInfo.VMName = mObj_DataHandler.Gstr_VM
            mObj_VMCurrentStatusInfo.ConnectAsUser = ConnectAsUserName
            mObj_VMCurrentStatusInfo.ConnectAsPassword = ConnectAsUserPassword
            mObj_VMCurrentStatusInfo.ConnectionMGRObject = GObj_ConnectionMGR
            ' The log name is appended straight to the application path, so GStr_Path must already
            ' end with a separator.
            mObj_VMCurrentStatusInfo.ErrorLogFileName = mObj_DataHandler.GStr_Path & "SELLETOHyperVErrorLog.Log"
            mObj_VMCurrentStatusInfo.EnumMode = EnumMode()
            mObj_VMCurrentStatusInfo.TimeStamp = mObj_DataHandler.Gstr_TableTimeStamp
            mObj_VMCurrentStatusInfo.ScheduleVMCollection = GLst_VM
            ' The collection key fills both the first and third arguments.
            mObj_VMCurrentStatusInfo.CollectData(strCollectionKey, strReportName, strCollectionKey, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
ExitHere:
        ' Set before the final status read, so an error during that read returns instead of
        ' resuming here again in a loop.
        blnReadingStatus = True
        mObj_VMCurrentStatusInfo = Nothing
        ' Reads the status the collection left behind, for whichever scope is active, into the
        ' caller's strStatus.
        If (IS_RESOURCE_DOMAIN) Then
            strStatus = GetReportStatus((mObj_DataHandler.GStr_Domain), strCollectionKey, strDbName, blnInteractive, mObj_DataHandler.GetTableResName(strReportName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        ElseIf (IS_RESOURCE_HOST) Then
            strStatus = GetReportStatus((mObj_DataHandler.GStr_Host), strCollectionKey, strDbName, blnInteractive, mObj_DataHandler.GetTableResName(strReportName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        ElseIf (IS_RESOURCE_VM) Then
            strStatus = GetReportStatus((mObj_DataHandler.Gstr_VM), strCollectionKey, strDbName, blnInteractive, mObj_DataHandler.GetTableResName(strReportName), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        End If


        Return Ret
ErrorHandler:
        Call Glb.WriteToLog(Err.Number, Err.Description, mClassString, "Collect")
        ' Errors raised before the final read are logged and then resumed at ExitHere, so the
        ' status is still reported.
        If blnReadingStatus Then Return Ret
        Resume ExitHere
    End Function

End Class
