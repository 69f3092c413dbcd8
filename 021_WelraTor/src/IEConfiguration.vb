' Builds SQL text for a per-host summary report (version, cipher strength, content advisor,
' location and similar columns) and drives its data collection for one domain. Every query and
' collection step reads the tab, domain, path and table time stamp from the data handler, so the
' host must set GObj_DataHandler, the connection manager and the option properties before use.
' Queries target either a bracketed local table or a prefixed table in a named SQL database,
' depending on whether BackEndDatabase is 0. Collect checks the stored report status, may delete
' old rows, hands the settings to a separate collector object, then reads the status again.
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports Utilities.DatabaseHelpers
Imports System.Data.OleDb
<System.Runtime.InteropServices.ProgId("IEConfiguration_NET.IEConfiguration")> Public Class IEConfiguration
    Private Const Const_Name = "IEConfiguration"
#Region " Variables Declaration"
    Private GObj_DataHandler1 As DataHandler
    ''' <summary>
    ''' Untyped handle that is never used here; Collect passes it to the collector unchanged.
    ''' </summary>
    Private GObj_ConnectionMGR
    Private Gstr_ConnectAsUser As String
    Private Gstr_ConnectAsPassword As String
    ''' <summary>
    ''' Backing value for EnumMode, forwarded to the collector as is.
    ''' </summary>
    Private enumMode1 As Integer
    ''' <summary>
    ''' These three flags are only read when Collect copies them onto the collector.
    ''' </summary>
    Private GblnDC As Boolean    'Includes DCs -
    Private GblnServers As Boolean 'Include servers -
    Private GblnComputers As Boolean ' Include Computers
#End Region
#Region " Properties "
    Public Property EnumMode() As Integer
        Get
            enumMode = enumMode1
        End Get
        Set(ByVal Value As Integer)
            enumMode1 = Value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = Gstr_ConnectAsUser
        End Get
        Set(ByVal Value As String)
            Gstr_ConnectAsUser = Value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = Gstr_ConnectAsPassword
        End Get
        Set(ByVal Value As String)
            Gstr_ConnectAsPassword = Value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject()
        Set(ByVal Value)
            GObj_ConnectionMGR = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only setter; every reporting member and Collect dereference this handler, so it must
    ''' be assigned first.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler()
        Set(ByVal Value)
            Me.GObj_DataHandler1 = Value
        End Set
    End Property
    Public Property IncludeDomainControllers() As Boolean
        Get
            Return GblnDC
        End Get
        Set(ByVal value As Boolean)
            GblnDC = value
        End Set
    End Property
    Public Property Servers() As Boolean
        Get
            Servers = GblnServers
        End Get
        Set(ByVal Value As Boolean)
            GblnServers = Value
        End Set
    End Property
    Public Property Computers() As Boolean
        Get
            Computers = GblnComputers
        End Get
        Set(ByVal Value As Boolean)
            GblnComputers = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns a single "Summary" category, the only tab value the reporting members recognise.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim Arr(0) As String
            Arr(0) = "Summary"
            Return Arr.Clone
        End Get
    End Property
#Region " Reporting Members "
    Private ReadOnly Property From() As String
        Get
            On Error GoTo ErrorHandler
            Dim Tab As String
            ' Keeps the text after the first "-": "Report-Summary" gives "Summary". With no "-",
            ' InStr returns 0 and Mid starts at 1, so the whole tab text is kept.
            Tab = Mid(GObj_DataHandler1.GStr_Tab, InStr(GObj_DataHandler1.GStr_Tab, "-") + 1)
            Select Case Tab
                Case "Summary"
                    ' BackEndDatabase 0 means a local table name; otherwise the name is
                    ' database.dbo.[prefix + table], with the prefix built from the table time
                    ' stamp.
                    If BackEndDatabase = 0 Then
                        From = " From " & "[tblIESummary]" & " Where DomainName=" & Quotes(GObj_DataHandler1.GStr_Domain)
                    Else
                        From = " From [" & "" & GetSQLDBName() & "]" & "." & "dbo." & "[" & GetSQLTablesPrefixName("IEConfigurations", GObj_DataHandler1.Gstr_TableTimeStamp) & "tblIESummary]" & " Where DomainName=" & Quotes(GObj_DataHandler1.GStr_Domain)
                    End If
                ' Any other tab leaves From empty, so the query text ends up with no From clause.
                Case Else
                End Select
            Exit Property

' Errors are only logged; the property then returns whatever was assigned so far, possibly
' nothing.
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "From")
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrorHandler
            Dim Tab As String
            Tab = Mid(GObj_DataHandler1.GStr_Tab, InStr(GObj_DataHandler1.GStr_Tab, "-") + 1)
            Select Case Tab
                Case "Summary"
                    ' Default column list, used by DefaultQuery and by Query when no custom field
                    ' list is set.
                    Fields = "[Host Name], [Version], [Cipher Strength], [Product ID], [Build Number], [Content Advisor], [Location], [Language]"
                Case Else
            End Select
            Exit Property
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "Fields")
        End Get
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrorHandler
            Dim Arr() As String = Nothing
            Dim Tab As String
            Tab = Mid(GObj_DataHandler1.GStr_Tab, InStr(GObj_DataHandler1.GStr_Tab, "-") + 1)
            Select Case Tab
                Case "Summary"
                    ' For any other tab Arr stays Nothing, so Clone raises, the handler logs it
                    ' and the property returns Nothing.
                    ReDim Arr(0)
                    Arr(0) = "[" & GetSQLTablesPrefixName("IEConfigurations", GObj_DataHandler1.Gstr_TableTimeStamp) & "tblIESummary]"
                Case Else
            End Select
            Return Arr.Clone
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "Tables")
        End Get
    End Property

    Private ReadOnly Property Custom() As String
        Get
            Return GetCustom(GObj_DataHandler1)
        End Get
    End Property
    Private ReadOnly Property Filter() As String
        Get
            Return GetFilter(GObj_DataHandler1)
        End Get
    End Property
#End Region
#Region " SQL Queries "
    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Unlike Query, this ignores custom fields and filters and does not use distinct.
            Return "Select  " & Fields & From
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get
            Dim CustomFields As String
            CustomFields = Custom
            ' A non-empty custom field list replaces the default columns entirely.
            If Len(CustomFields) = 0 Then
                CustomFields = Fields
            End If
            Dim Filter As String
            Filter = Me.Filter
            ' From already ends with a Where on DomainName, so a filter is joined with And, giving
            ' "... Where DomainName=<quoted domain> And <filter>".
            If Len(Filter) Then
                Filter = " And " & Filter
            End If
            Query = "Select distinct " & CustomFields & From & Filter
        End Get
    End Property
#End Region

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim FiltersCriteria As String
            FiltersCriteria = GetFilter(GObj_DataHandler1)
            ' A filter of only spaces counts as not filtered.
            If Len(Trim$(FiltersCriteria)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim Custom As String
            Custom = GetCustom(GObj_DataHandler1)
            If Len(Trim$(Custom)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when the user cancels at the prompt; strStatus and GeneratedDate are
    ''' written back through ByRef.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByRef iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrorHandler

        Dim blnHasWindow As Boolean
        Dim shtAnswer As MsgBoxResult
        Dim oLogicObject As Object
        Dim strCollectionKey As String
        Dim CurrReportname As String
        Dim StrDBName As String

        ' A positive window handle means prompts may be shown; without one a cancelled collection
        ' is left as it is.
        If lngWndHandle > 0 Then
            blnHasWindow = True
        Else
            blnHasWindow = False
        End If
        With GObj_DataHandler1
            CurrReportname = GObj_DataHandler1.GStr_Resource
            strCollectionKey = GObj_DataHandler1.CollectionKey
            ' The database name comes from DbName for the local back end and from SingleSQLDbName
            ' otherwise.
            StrDBName = IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler1.DbName(CurrReportname), GObj_DataHandler1.SingleSQLDbName(CurrReportname))
            Collect = True 'OK by defaultE
            ' A refresh skips the status check and always deletes the existing rows before
            ' collecting.
            If blnRefreshData Then
                GoTo ZapData
            End If
CheckStatus:
            strStatus = GetReportStatus(.GStr_Domain, strCollectionKey, StrDBName, blnHasWindow, .GetTableResName("IEConfigurations"), GeneratedDate, GObj_DataHandler1.Gstr_TableTimeStamp)
            ' "Error" and "Done" return at once with the status just read, leaving the stored data
            ' untouched.
            Select Case strStatus
                Case "Error"
                    Exit Function
                Case "Done"
                    Exit Function
                Case "Cancelled"
                    If blnHasWindow = True Then
                        shtAnswer = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.Question + vbAbortRetryIgnore + MsgBoxStyle.OkCancel, "SELLETO")
                        Select Case shtAnswer
                            Case MsgBoxResult.Cancel
                                Collect = False 'Do  nothing
                                Exit Function
                            Case MsgBoxResult.No
                                Exit Function 'Continue with the data loaded`
                            ' Yes falls out of both Select blocks into ZapData, so the old rows
                            ' are deleted before collecting; answers other than Cancel, No and Yes
                            ' collect without deleting.
                            Case MsgBoxResult.Yes
                            Case Else
                                GoTo CollectData
                        End Select
                    Else
                        Exit Function
                    End If
                ' Any other status, such as none stored yet, goes straight to collection without
                ' deleting rows.
                Case Else
                    GoTo CollectData
            End Select
ZapData:
            Dim Index As Short
            ' Deletes only this domain's rows from each report table, so other domains' data in
            ' the same tables is kept.
            For Index = 0 To UBound(Tables)
                If BackEndDatabase = 0 Then
                    Zap(Tables(Index), .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                Else
                    ZapSQLTable(Tables(Index), .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                End If
            Next
            ' Also removes this domain's status row for the collection key, so the next status
            ' read reflects the new run only.
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            Else
                Call ZapSQLTable(GetSQLTablesPrefixName("IEConfigurations", GObj_DataHandler1.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            End If
CollectData:
            ' Looks up the credentials stored for the domain, passing the two credential
            ' properties as arguments.
            ADConnectionManager.GetUserNamePasswordForDomain(GObj_DataHandler1.GStr_Domain, ConnectAsUserName, ConnectAsUserPassword)
            ' The collector receives every option held by this object plus the handler's path,
            ' domain, interactive setting and time stamp.
            oLogicObject = New IxtaVik.IEConfiguration()
            oLogicObject.Apppath = .GStr_Path
            oLogicObject.DomainName = .GStr_Domain
            oLogicObject.ConnectAsUser = ConnectAsUserName
            oLogicObject.ConnectAsPassword = ConnectAsUserPassword
            oLogicObject.ConnectionMGRObject = GObj_ConnectionMGR
            oLogicObject.EnumMode = EnumMode
            oLogicObject.DC = IncludeDomainControllers
            oLogicObject.Servers = Servers
            oLogicObject.Computers = Computers
            oLogicObject.IsInteractive = .GStr_Interactive
            ' Errors from the collector go to a log file in the application path.
            oLogicObject.ErrorLogFileName = .GStr_Path & "SELLETOErrorLog.Log"
            oLogicObject.TimeStamp = .Gstr_TableTimeStamp
            Call oLogicObject.CollectData(strCollectionKey, CurrReportname, strCollectionKey, StrDBName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
' Reached after collection or after an error; the early returns above skip this second status
' read.
Exit_Label:
        On Error Resume Next
        oLogicObject = Nothing
        strStatus = GetReportStatus(GObj_DataHandler1.GStr_Domain, strCollectionKey, StrDBName, blnHasWindow, GObj_DataHandler1.GetTableResName("IEConfigurations"), GeneratedDate, GObj_DataHandler1.Gstr_TableTimeStamp)
        Exit Function

ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "IEConfiguration", "Collect")
        ' After logging, control still reaches Exit_Label, so the collector is released and the
        ' status is read again.
        Resume Exit_Label
    End Function


End Class
