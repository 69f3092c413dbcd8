' Builds the SQL text for a per-host virtual machine settings report and runs the data collection
' that fills the table it reads. Callers set the data handler, credentials, connection manager
' object, enum mode and schedule list, then call Collect. Collect checks or resets stored report
' status, clears the old rows when a refresh is needed, and drives a collector object. The
' collector's field list and settings table are copied back into this instance. The query
' properties depend on the host name captured by Collect, so they are meant to be read after it
' runs.
Option Strict Off
Option Explicit On

Imports System.Data
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_DataCom
<System.Runtime.InteropServices.ProgId("VMSettingsInfo_NET.VMSettingsInfo")> Public Class VMSettingsInfo
    Const CLASS_NAME As String = "VMSettingsInfo"
    ''' <summary>
    ''' Shared by every query property and by Collect; it is assigned through GObj_DataHandler as
    ''' Object, which Option Strict Off allows, so it must be set before any property or Collect is
    ''' used.
    ''' </summary>
    Private mDataHandler As DataHandler

    ''' <summary>
    ''' Never used here except to be handed to the collector in Collect.
    ''' </summary>
    Private mConnectionMGRObject As Object
    Private CUserName As String
    Private CPassword As String

    Private mEnumMode As Integer
    ''' <summary>
    ''' Host name captured in Collect and used only by FromClause to build the per-host table name.
    ''' </summary>
    Private strHost As String
    Private mTable As DataTable
    ''' <summary>
    ''' Passed unchanged to the collector's ScheduleVMCollection.
    ''' </summary>
    Private mVMSchedule As List(Of String)
    Public Property AllSettingTable() As DataTable
        Get
            AllSettingTable = mTable
        End Get
        Set(value As DataTable)
            mTable = value
        End Set
    End Property
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(value As List(Of String))
            mVMSchedule = value
        End Set
    End Property


    Private strField As String
    Public Property VMField() As String
        Get
            VMField = strField
        End Get
        Set(value As String)
            strField = value
        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            EnumMode = mEnumMode
        End Get
        Set(value As Integer)
            mEnumMode = value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = CUserName
        End Get
        Set(value As String)
            CUserName = value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = CPassword
        End Get
        Set(value As String)
            CPassword = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(value As Object)
            mConnectionMGRObject = value
        End Set
    End Property
    ''' <summary>
    ''' Reports a single category, "Summary".
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Categories = New String() {"Summary"}


        End Get
    End Property
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(value As Object)
            mDataHandler = value
        End Set
    End Property
    Private ReadOnly Property FromClause() As String
        Get
            On Error GoTo ErrorHandler

            Dim strTab As String, strTmp As String, strTableName As String
            ' Takes the text after the first dash of the tab name. For example, "Host-VMSettings"
            ' gives "VMSettings". With no dash, InStr returns 0 and Mid starts at 1, so the whole
            ' name is kept.
            strTab = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)

            Select Case strTab.Trim()

                Case "VMSettings"
                    ' Both tab names build the same table name, host plus "-tblAllSettingInfo".
                    ' For host "HV01" on Access, the clause is "From [HV01-tblAllSettingInfo]". On
                    ' SQL Server the table is fully qualified as [db].dbo.[prefix + name] and the
                    ' clause starts with a space.
                    If ADConnectionManager.BackEndDatabase = DataBaseType.Access Then
                        strTableName = strHost & "-tblAllSettingInfo"
                        Return "From [" & strTableName & "]"
                    Else
                        strTableName = strHost & "-tblAllSettingInfo"
                        ' The VMSettings tab takes its prefix from the table timestamp, while the
                        ' "All Settings" tab below takes it from GetSQLTablesName.
                        Return " From [" & ADConnectionManager.GetSQLDBName() & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("VMSettings", mDataHandler.Gstr_TableTimeStamp) & strTableName & "]"
                    End If

                Case "All Settings"
                    If ADConnectionManager.BackEndDatabase = DataBaseType.Access Then
                        strTableName = strHost & "-tblAllSettingInfo"
                        Return "From [" & strTableName & "]"
                    Else
                        strTableName = strHost & "-tblAllSettingInfo"
                        Return " From [" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & ADConnectionManager.GetSQLTablesName() & strTableName & "]"
                    End If
            End Select
            ' Any other tab name falls out of the Select with no value assigned, so the property
            ' returns Nothing. The same happens after an error is logged.
            Exit Property
ErrorHandler:
            Call mGlob.WriteToLog(Err.Number, Err.Description, CLASS_NAME, "From")


        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrorHandler

            Dim strTab As String, strTmp As String

            strTab = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)

            Select Case strTab.Trim()

                Case "VMSettings"
                    ' "*" is the only non-empty field list; every other tab gives an empty string.
                    Fields = "*"

                Case Else
                    Fields = ""
            End Select
            Exit Property
ErrorHandler:
            Call mGlob.WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Fields")


        End Get
    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrorHandler

            Dim strTableName As String, strTab As String, strHost As String, strTableNames As String
            Dim strTmp() As String, strTables() As String = Nothing

            strTab = Mid(mDataHandler.GStr_Tab, InStr(mDataHandler.GStr_Tab, "-") + 1)

            Select Case strTab.Trim()

                Case "VMSettings"
                    ' Both branches yield the same one-element array, so Collect's Zap loop always
                    ' runs exactly once on the prefixed tblVMAllSettingInfo table.
                    ReDim strTables(0)
                    ' This is the same timestamp prefix that FromClause uses for the VMSettings
                    ' tab.
                    strTables(0) = "[" & mGlob.GetSQLTablesPrefixName("VMSettings", mDataHandler.Gstr_TableTimeStamp) & "tblVMAllSettingInfo" & "]"
                Case Else
                    ReDim strTables(0)
                    strTables(0) = "[" & mGlob.GetSQLTablesPrefixName("VMSettings", mDataHandler.Gstr_TableTimeStamp) & "tblVMAllSettingInfo" & "]"
            End Select
            ' A clone is returned, so each read of Tables rebuilds the array and callers cannot
            ' change a shared copy.
            Tables = strTables.Clone()
            Exit Property
ErrorHandler:
            Call mGlob.WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Tables")


        End Get
    End Property
    Private ReadOnly Property CustomFields() As String
        Get
            CustomFields = GetCustom(mDataHandler)
        End Get
    End Property

    Private ReadOnly Property FilterClause() As String
        Get
            FilterClause = GetFilter(mDataHandler)
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Fields and FromClause are joined with no separator, so FromClause's own wording must
            ' supply the space before "From".
            DefaultQuery = "Select  " & Fields & FromClause
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get
            Dim strFields As String, strFilter As String
            strFields = CustomFields
            If Len(strFields) = 0 Then
                strFields = Fields
            End If
            strFilter = FilterClause
            ' A non-empty filter is treated as True by Len and gets " Where " in front. An empty
            ' filter adds nothing.
            If Len(strFilter) Then strFilter = " Where " & strFilter
            ' The select list is VMField, which Collect copies from the collector's Field after
            ' CollectData, so this query reflects the last collection run.
            Query = "Select  " & VMField & FromClause & strFilter & "ORDER BY [S No]"
        End Get
    End Property
    Public ReadOnly Property QueryWithoutFilter() As String
        Get


            Dim strFields As String, strFilter As String
            strFields = Fields

            strFilter = ""
            If Len(strFilter) Then strFilter = " And " & strFilter
            ' The row restriction follows the resource scope. Host and VM scope filter on [Host
            ' Name] or [VM Name] from the data handler, while domain scope or no scope returns
            ' every row in the table.
            If IS_RESOURCE_DOMAIN Then
                QueryWithoutFilter = "Select  " & strFields & FromClause & strFilter
            ElseIf IS_RESOURCE_HOST Then
                QueryWithoutFilter = "Select  " & strFields & FromClause & strFilter & " Where [Host Name]=" & Quotes(mDataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                QueryWithoutFilter = "Select  " & strFields & FromClause & strFilter & " Where [VM Name]=" & Quotes(mDataHandler.GstrVM)
            Else
                QueryWithoutFilter = "Select  " & strFields & FromClause & strFilter
            End If
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strFilter As String
            strFilter = GetFilter(mDataHandler)
            ' Whitespace-only filters count as unfiltered because the text is trimmed before its
            ' length is tested.
            If Len(Trim(strFilter)) Then IsFiltered = True Else IsFiltered = False
        End Get
    End Property
    ''' <summary>
    ''' Returns True unless the user picks Cancel at the canceled-collection prompt or an error
    ''' occurs before gvar is set. strStatus and GeneratedDate are returned through ByRef.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean


        Dim objSettingsInfo As Hyper_V_Suite_Reporter_DataCom.VMSettingsInfo, vQuery As Object, vFilter As Object
        Dim strCollectionKey As String, strDbName As String, strMachineName As String
        Dim blnInteractive As Boolean
        Dim gvar As Boolean

        On Error GoTo ErrorHandler


        ' A positive window handle marks the run as interactive, which allows the prompt and is
        ' passed on to status lookups and the collector.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If

        With mDataHandler
            strMachineName = mDataHandler.GStr_Resource
            strCollectionKey = mDataHandler.CollectionKey

            ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called
            ' whichever back end is active.
            strDbName = IIf(ADConnectionManager.BackEndDatabase = DataBaseType.Access, mDataHandler.DbName(strMachineName), mDataHandler.SingleSQLDbName(strMachineName))
            gvar = True
            Dim varResult As MsgBoxResult
            Dim result As Boolean
            ' Without a refresh request, the stored status decides the path. "Done" returns at
            ' once. "Canceled" returns at once when not interactive, or asks the user. Any other
            ' status skips the clearing below and collects directly. Domain scope has no status
            ' lookup here, so strStatus keeps its incoming value.
            If blnRefreshData = False Then

                If IS_RESOURCE_HOST Then

                    strStatus = GetReportStatus(.GStr_Host, strCollectionKey, strDbName, blnInteractive, .GetTableResName(strMachineName), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
                ElseIf IS_RESOURCE_VM Then
                    strStatus = GetReportStatus(.Gstr_VM, strCollectionKey, strDbName, blnInteractive, .GetTableResName(strMachineName), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
                End If
                If strStatus = "Done" Then
                    Return gvar

                ElseIf strStatus = "Canceled" Then
                    If blnInteractive = False Then
                        Return gvar
                    End If

                    ' AbortRetryIgnore (2) Or OkCancel (1) equals the YesNoCancel value 3, so the
                    ' dialog offers Yes, No and Cancel. Question (32) adds the icon.
                    varResult = MsgBox("The previous data collection was canceled." & vbCrLf & _
                    "Do you want to refresh data?", MsgBoxStyle.AbortRetryIgnore Or _
                    MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, mVariables.GStr_MsgCap)

                    Select Case varResult
                        Case MsgBoxResult.Cancel
                            gvar = False
                            Return gvar

                        Case MsgBoxResult.No
                            Return gvar

                        ' Yes matches this empty case and so leaves the Select without a jump.
                        ' Control then falls through to the clearing steps below before
                        ' collecting. Other results, which Yes/No/Cancel buttons do not produce,
                        ' go straight to StartCollection.
                        Case MsgBoxResult.Yes

                        Case Else
                            GoTo StartCollection
                    End Select
                Else
                    GoTo StartCollection
                End If

            End If
            'Zap Table
            Dim i As Short
            ' Refresh and "Yes" paths clear old data for the current scope only: by DomainName,
            ' [Host Name] or [VM Name]. The database name comes from the handler's "." form for
            ' the active back end.
            For i = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = DataBaseType.Access Then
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
            Next
            'Zap Status
            If ADConnectionManager.BackEndDatabase = DataBaseType.Access Then
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("VMSettings", mDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("VMSettings", mDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("VMSettings", mDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey))
                End If

            End If
StartCollection:
            ' A new collector is created for each call and released in PostProcessing.
            objSettingsInfo = New Hyper_V_Suite_Reporter_DataCom.VMSettingsInfo
            With objSettingsInfo
                .AppPath = mDataHandler.GStr_Path
                .DomainName = mDataHandler.GStr_Domain
                .ConnectAsUser = ConnectAsUserName
                .HostName = mDataHandler.GStr_Host
                .VMName = mDataHandler.Gstr_VM
                ' FromClause reads this value, so it must be set before any query property is
                ' read.
                strHost = mDataHandler.GStr_Host

                .ConnectAsPassword = ConnectAsUserPassword
                .ConnectionMGRObject = mConnectionMGRObject
                ' The log file name is appended directly to GStr_Path without adding a separator.
                .ErrorLogFileName = mDataHandler.GStr_Path & "SELLETOHyperVErrorLog.Log"
                .EnumMode = Me.EnumMode
                .TimeStamp = mDataHandler.Gstr_TableTimeStamp
                .ScheduleVMCollection = mVMSchedule
                ' strCollectionKey is passed as both the first and third arguments.
                .CollectData(strCollectionKey, strMachineName, strCollectionKey, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
                ' Copying Field and AllSettingTable back after CollectData is what makes Query and
                ' AllSettingTable reflect this run.
                Me.VMField = .Field
                Me.AllSettingTable = .AllSettingTable
            End With

        End With
PostProcessing:
        ' Errors are ignored from here on, so a failing status lookup cannot re-enter ErrorHandler
        ' and loop.
        On Error Resume Next
        objSettingsInfo = Nothing
        ' Status is read again after collection so the caller gets the result of this run. The VM
        ' branch has no Return of its own and falls through to the final Return.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus(CType(mDataHandler.GStr_Domain, String), strCollectionKey, strDbName, blnInteractive, mDataHandler.GetTableResName(strMachineName), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
            Return gvar
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus(CType(mDataHandler.GStr_Host, String), strCollectionKey, strDbName, blnInteractive, mDataHandler.GetTableResName(strMachineName), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
            Return gvar
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus(CType(mDataHandler.Gstr_VM, String), strCollectionKey, strDbName, blnInteractive, mDataHandler.GetTableResName(strMachineName), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
        End If
        Return gvar
ErrorHandler:
        Call mGlob.WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Collect")
        ' After logging, control resumes at PostProcessing, so the status is still refreshed and
        ' gvar is returned. If the error came before gvar was set, that value is False.
        Resume PostProcessing


    End Function
End Class
