' Builds the SQL text for a replication status report and drives the collection of its data. Every
' query property reads the current tab, domain, host, VM and table time stamp from the DataHandler
' given through GObj_DataHandler, so that object must be assigned before any of them is read.
' Query and QueryWithoutFilter join a field list, the FROM clause from pStrFromNtVrt and a scope
' condition picked by the IS_RESOURCE_DOMAIN, IS_RESOURCE_HOST and IS_RESOURCE_VM flags. Collect
' checks the stored report status and may first delete the old rows for the current scope. It then
' hands credentials, the connection manager, the schedule list and the time stamp to a collector
' object, and finally reads the status again.
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mVariables
''' <summary>
''' Exposed to COM under this ProgId. The ProgId text differs from the class name, so COM clients
''' must use the ProgId string as written.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VmCurrentStatusInfo")> _
Public Class VMReplicationStatusInfo


    ''' <summary>
    ''' Class name passed to WriteToLog so that logged errors can be traced to this class.
    ''' </summary>
    Private Const CLASS_NAME As String = "VMReplicationStatusInfo"
    ''' <summary>
    ''' Typed as DataHandler but filled through an Object-typed setter, so the conversion happens
    ''' when the value is assigned.
    ''' </summary>
    Private mDataHandler As DataHandler

#Region "Connection Manager Parameters"

    ''' <summary>
    ''' Held without a known type and passed unchanged to the collector in Collect.
    ''' </summary>
    Private mConnMngObj As Object
    ''' <summary>
    ''' Forwarded to the collector as ConnectAsUser. This class does not use it otherwise.
    ''' </summary>
    Private mConnectAsUserName As String
    ''' <summary>
    ''' Forwarded to the collector as ConnectAsPassword.
    ''' </summary>
    Private mConnectAsUserPassword As String

#End Region

    ''' <summary>
    ''' List of VM names forwarded to the collector's ScheduleVMCollection. It is never read in this
    ''' class.
    ''' </summary>
    Private mavarScheduleVMCollection As System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Forwarded as the collector's EnumMode. No values are interpreted here.
    ''' </summary>
    Private mintEnumMode As Integer

    Public WriteOnly Property ScheduleVMCollection() As System.Collections.Generic.List(Of String)
        Set(ByVal Value As System.Collections.Generic.List(Of String))
            mavarScheduleVMCollection = Value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            EnumMode = mintEnumMode
        End Get
        Set(Value As Integer)
            mintEnumMode = Value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mConnectAsUserName
        End Get

        Set(ByVal pValue As String)
            mConnectAsUserName = pValue
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mConnectAsUserPassword
        End Get
        Set(ByVal pValue As String)
            mConnectAsUserPassword = pValue
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal pVal As Object)
            mConnMngObj = pVal
        End Set
    End Property

    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal DataHandler As Object)
            mDataHandler = DataHandler
        End Set
    End Property


    ''' <summary>
    ''' The single category "Summary" matches the only tab name that the query properties handle.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get

            Dim strReturn(0) As String
            strReturn(0) = "Summary"

            ' Clone returns a new array on each read, so a caller that changes it does not affect
            ' later reads.
            Categories = strReturn.Clone
        End Get
    End Property

    ''' <summary>
    ''' Builds the FROM and WHERE part shared by every query, always limited to the current domain.
    ''' </summary>
    Private ReadOnly Property pStrFromNtVrt() As String
        Get
            On Error GoTo ErrHandler
            Dim lngPos As Integer
            Dim strTab As String
            Dim strTmp As String


            ' Takes the text after the first hyphen of the tab name. For "Replication - Summary"
            ' the hyphen is at position 13, so Mid from 14 gives " Summary" and Trim leaves
            ' "Summary". With no hyphen, InStr returns 0 and the whole trimmed name is used.
            lngPos = InStr(mDataHandler.GStr_Tab, "-") + 1
            strTmp = Mid$(mDataHandler.GStr_Tab, lngPos)
            strTab = strTmp.Trim()

            ' Only "Summary" is handled. For any other tab nothing is assigned and the property
            ' returns Nothing.
            Select Case strTab
                Case "Summary"

                    ' Access uses the bare table name. Otherwise the name is qualified with the
                    ' SQL database, the dbo schema and a prefix built from "Replication" and the
                    ' table time stamp, the same prefix that Tables and Collect use.
                    If BackEndDatabase = BackEndTypes.Type_MSAccess Then
                        pStrFromNtVrt = "From tblReplicationInfo Where DomainName=" + Quotes(mDataHandler.GStr_Domain)
                    Else
                        pStrFromNtVrt = " From [" + Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName + "]" + "." + "dbo." +
                                        "[" + Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Replication", mDataHandler.Gstr_TableTimeStamp) +
                                        "tblReplicationInfo]" + _
                                        " Where DomainName=" + Quotes(mDataHandler.GStr_Domain)
                    End If

            End Select

            Exit Property
' On error the message is logged under "From" and the property returns whatever was assigned
' before the failure.
ErrHandler:
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLASS_NAME, "From")

        End Get
    End Property

    ''' <summary>
    ''' Fixed column list for the Summary tab. Query falls back to it when no custom field list
    ''' exists.
    ''' </summary>
    Public ReadOnly Property Fields() As String

        Get
            On Error GoTo ErrHandler
            Dim lngPos As Integer
            Dim strTab As String
            Dim strTmp As String


            lngPos = InStr(mDataHandler.GStr_Tab, "-") + 1
            strTmp = Mid$(mDataHandler.GStr_Tab, lngPos)
            strTab = strTmp.Trim()

            Select Case strTab
                Case "Summary"

                    Fields = "[Host Name], [VM Name], [State], [Replication Type], [Replication State], [Replication Health], " +
                             "[Current Primary Server], [Current Replica Server], [Last synchronized at], [Status Recorded as on]"

            End Select
            Exit Property
ErrHandler:
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Fields")

        End Get
    End Property
    ''' <summary>
    ''' Returns the names of the tables that Collect clears before new data is written, one name per
    ''' element.
    ''' </summary>
    Public ReadOnly Property Tables() As String()

        Get
            On Error GoTo errHandler
            Dim lngPos As Integer, _
                strTmp As String, _
                strTab As String
            Dim strReturn() As String = Nothing

            lngPos = InStr(mDataHandler.GStr_Tab, "-") + 1
            strTmp = Mid$(mDataHandler.GStr_Tab, lngPos)
            strTab = strTmp.Trim()

            Select Case strTab
                Case "Summary"

                    ReDim strReturn(0)

                    ' Only the prefixed, bracketed table name is returned. Collect passes the
                    ' database separately to Zap or ZapSQLTable.
                    strReturn(0) = "[" + Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Replication", mDataHandler.Gstr_TableTimeStamp) + "tblReplicationInfo]"


            End Select
            ' For an unhandled tab strReturn is still Nothing, so Clone raises an error. The error
            ' is logged and Tables returns Nothing.
            Tables = strReturn.Clone
            Exit Property
errHandler:
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Tables")
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' Custom field list for the current report. An empty result makes Query use the default
    ''' Fields.
    ''' </summary>
    Private ReadOnly Property pStrCustom() As String
        Get
            pStrCustom = GetCustom(mDataHandler)
        End Get
    End Property
    ''' <summary>
    ''' User filter for the current report. Query appends it as an extra AND condition when it is
    ''' not empty.
    ''' </summary>
    Private ReadOnly Property pStrFilter() As String
        Get
            pStrFilter = GetFilter(mDataHandler)
        End Get
    End Property


    ''' <summary>
    ''' Always uses the fixed field list and only the domain condition, with no user filter and no
    ''' host or VM condition.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            Dim strReturn As String
            strReturn = "Select " + " " + _
                        Fields + pStrFromNtVrt
            DefaultQuery = strReturn

        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Dim strReturn As String
            Dim strFields As String
            Dim strFilter As String

            strFields = pStrCustom
            ' CustomizeFields is overwritten on every read of Query. It receives the raw custom
            ' value, even when empty, before the fallback below.
            Me.CustomizeFields = strFields

            If Len(strFields) = 0 Then
                strFields = Fields
            End If

            strFilter = pStrFilter
            ' Len is used as a Boolean here, so any non-zero length turns the filter into an AND
            ' condition after the domain clause.
            If Len(strFilter) Then strFilter = " And " + strFilter

            ' The flags are checked in the order domain, host, VM, and the first one set decides.
            ' With none set, the query is the same as for a domain.
            If Hyper_V_Suite_Common.mVariables.IS_RESOURCE_DOMAIN Then
                strReturn = "Select " + " " + _
                            strFields + pStrFromNtVrt + _
                            strFilter
            ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST Then
                ' Host scope puts the host name condition after the filter, giving domain AND
                ' filter AND host.
                strReturn = "Select " + " " + _
                            strFields + pStrFromNtVrt + _
                            strFilter + "And [Host Name]=" + Quotes(mDataHandler.GStrHost)
            ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_VM Then
                ' VM scope works the same way but matches on the VM name.
                strReturn = "Select " + " " + _
                            strFields + pStrFromNtVrt + _
                            strFilter + "And [VM Name]=" + Quotes(mDataHandler.GstrVM)
            Else
                strReturn = "Select " + " " + _
                            strFields + pStrFromNtVrt + _
                            strFilter

            End If
            Query = strReturn

        End Get
    End Property

    ''' <summary>
    ''' The filter is forced to empty. The result holds the fixed Fields, the domain clause and the
    ''' scope condition, and ignores custom fields and the user filter.
    ''' </summary>
    Public ReadOnly Property QueryWithoutFilter() As String
        Get
            Dim strReturn As String
            Dim strFields As String
            Dim strFilter As String


            strFields = Fields

            ' Because strFilter is empty, the Len check on the next line never adds an AND
            ' condition.
            strFilter = ""
            If Len(strFilter) Then strFilter = " And " + strFilter

            If Hyper_V_Suite_Common.mVariables.IS_RESOURCE_DOMAIN Then
                strReturn = "Select " + " " + _
                            strFields + pStrFromNtVrt + _
                            strFilter
            ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST Then
                strReturn = "Select " + " " + _
                            strFields + pStrFromNtVrt + _
                            strFilter + "And [Host Name]=" + Quotes(mDataHandler.GStrHost)
            ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_VM Then
                strReturn = "Select " + " " + _
                            strFields + pStrFromNtVrt + _
                            strFilter + "And [VM Name]=" + Quotes(mDataHandler.GstrVM)
            Else
                strReturn = "Select " + " " + _
                            strFields + pStrFromNtVrt + _
                            strFilter

            End If
            QueryWithoutFilter = strReturn

        End Get
    End Property

    ''' <summary>
    ''' The text is trimmed before its length is checked, so a whitespace-only filter counts as not
    ''' filtered.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strReturn As String
            strReturn = GetFilter(mDataHandler)
            If Len(Trim(strReturn)) <> 0 Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Trimmed the same way, so a whitespace-only custom field list counts as not customized.
    ''' </summary>
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strReturn As String
            strReturn = GetCustom(mDataHandler)
            If Len(Trim(strReturn)) <> 0 Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Auto-implemented property. Query writes the current custom field text here each time it is
    ''' read.
    ''' </summary>
    Public Property CustomizeFields() As String

    ''' <summary>
    ''' Returns False only when the user answers Cancel at the prompt, or when an error happens
    ''' before rValue is set to True. Every other path returns True.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, _
                            ByVal blnRefreshData As Boolean, _
                            ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, _
                            Optional ByVal strScanProfileName As String = "", _
                            Optional ByRef GeneratedDate As String = "") As Boolean

        Dim strReportLongName As String
        Dim strResName As String
        Dim strReportShortName As String
        Dim blnInteractive As Boolean
        Dim rValue As Boolean
        Dim i As Short
        Dim msgResult As MsgBoxResult

        On Error GoTo ErrHandler

        ' A positive window handle marks an interactive run. This enables the prompt below and is
        ' passed on to GetReportStatus.
        If lngWndHandle > 0 Then
            blnInteractive = True

        Else
            blnInteractive = False
        End If
        With mDataHandler
            strResName = .GStr_Resource
            strReportShortName = .CollectionKey
            ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called whatever
            ' the back end is.
            strReportLongName = IIf(BackEndDatabase = BackEndTypes.Type_MSAccess, .DbName(strResName), _
                                    .SingleSQLDbName(strResName))
            rValue = True
            ' Without a refresh request, the stored status decides whether collection runs at all.
            If Not blnRefreshData Then
                ' For a domain scope neither branch runs, so strStatus keeps the value the caller
                ' passed in.
                If IS_RESOURCE_HOST Then
                    strStatus = GetReportStatus(.GStr_Host, strReportShortName, strReportLongName, blnInteractive, mDataHandler.GetTableResName(strResName), _
                                                GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
                ElseIf IS_RESOURCE_VM Then
                    strStatus = GetReportStatus(.Gstr_VM, strReportShortName, strReportLongName, blnInteractive, mDataHandler.GetTableResName(strResName), _
                                                GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
                End If
                ' Done returns True at once, without deleting or collecting anything.
                If strStatus = "Done" Then
                    Return rValue
                ElseIf strStatus = "Canceled" Then
                    ' A non-interactive caller keeps the canceled data rather than being prompted.
                    If Not blnInteractive Then
                        Return rValue
                    End If
                    ' Yes matches none of the branches below and falls through to the deletion
                    ' steps, so it acts like a refresh. No keeps the old data and returns True.
                    ' Cancel returns False.
                    msgResult = MsgBox("The previous data collection was canceled." + vbCrLf + "Do you want to refresh data?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, mVariables.GStr_MsgCap)
                    If msgResult = MsgBoxResult.Cancel Then
                        rValue = False
                        Return rValue
                    ElseIf msgResult = MsgBoxResult.No Then
                        Return rValue
                    ElseIf msgResult <> MsgBoxResult.Yes Then
                        ' Any other answer jumps straight to collection without deleting old rows
                        ' first.
                        GoTo StartCollect
                    End If
                Else
                    ' Any other stored status, including an empty one, collects without deleting
                    ' old rows first.
                    GoTo StartCollect
                End If
            End If
            ' Old rows in each report table are deleted for the current scope. When
            ' BackEndDatabase is 0, Zap runs against DbName("."). Otherwise ZapSQLTable runs
            ' against SingleSQLDbName("."), and the condition column follows the scope flag.
            For i = 0 To UBound(Tables)
                If BackEndDatabase = 0 Then
                    If IS_RESOURCE_DOMAIN = True Then
                        Zap(Tables(i), .DbName("."), "DomainName=" + Quotes(.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST = True Then
                        Zap(Tables(i), .DbName("."), "[Host Name]=" + Quotes(.GStr_Host))
                    ElseIf IS_RESOURCE_VM = True Then
                        Zap(Tables(i), .DbName("."), "[VM Name]=" + Quotes(.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN = True Then
                        ZapSQLTable(Tables(i), .SingleSQLDbName("."), "DomainName=" + Quotes(.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST = True Then
                        ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[Host Name]=" + Quotes(.GStr_Host))
                    ElseIf IS_RESOURCE_VM = True Then
                        ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[VM Name]=" + Quotes(.Gstr_VM))
                    End If
                End If
            Next
            ' The status row for this source and CollectionKey is removed too. On SQL the status
            ' table carries the same Replication prefix as the data tables.
            If BackEndDatabase = 0 Then
                If IS_RESOURCE_DOMAIN = True Then
                    Zap("tblStatus", .DbName("."), "Src=" + Quotes(.GStr_Domain) + " And ReportName=" + Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_HOST = True Then
                    Zap("tblStatus", .DbName("."), "Src=" + Quotes(.GStr_Host) + " And ReportName=" + Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_VM = True Then
                    Zap("tblStatus", .DbName("."), "Src=" + Quotes(.Gstr_VM) + " And ReportName=" + Quotes(.CollectionKey))
                End If
            ElseIf IS_RESOURCE_DOMAIN = True Then
                ZapSQLTable(Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Replication", mDataHandler.Gstr_TableTimeStamp) + "tblStatus", .SingleSQLDbName("."), "Src=" + Quotes(.GStr_Domain) + " And ReportName=" + Quotes(.CollectionKey))
            ElseIf IS_RESOURCE_HOST = True Then
                ZapSQLTable(Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Replication", mDataHandler.Gstr_TableTimeStamp) + "tblStatus", .SingleSQLDbName("."), "Src=" + Quotes(.GStr_Host) + " And ReportName=" + Quotes(.CollectionKey))
            ElseIf IS_RESOURCE_VM = True Then
                ZapSQLTable(Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Replication", mDataHandler.Gstr_TableTimeStamp) + "tblStatus", .SingleSQLDbName("."), "Src=" + Quotes(.Gstr_VM) + " And ReportName=" + Quotes(.CollectionKey))
            End If
        End With

' Reached after the deletions, directly by GoTo to skip them, or when a refresh was requested.
StartCollect:
        ' A new collector is created on each call. It takes its whole configuration from this
        ' object and the DataHandler before CollectData runs.
        Dim objRepDataCom As New Hyper_V_Suite_Reporter_DataCom.VMReplicationStatusInfo
        With objRepDataCom
            .AppPath = mDataHandler.GStr_Path
            .DomainName = mDataHandler.GStr_Domain
            .HostName = mDataHandler.GStr_Host
            .VMName = mDataHandler.Gstr_VM

            .ConnectAsUser = ConnectAsUserName
            .ConnectAsPassword = ConnectAsUserPassword

            .ConnectionMGRObject = mConnMngObj
            ' The fixed file name is appended directly to GStr_Path, with nothing inserted between
            ' them.
            .ErrorLogFileName = mDataHandler.GStr_Path & "SELLETOHyperVErrorLog.Log"
            .EnumMode = EnumMode
            .TimeStamp = mDataHandler.Gstr_TableTimeStamp
            .ScheduleVMCollection = mavarScheduleVMCollection

            ' strReportShortName is passed in both the first and the third position.
            .CollectData(strReportShortName, strResName, strReportShortName, strReportLongName, iScanOption, _
                         blnRefreshData, lngWndHandle, strScanProfileName)
        End With
' Reached after normal collection and also from the error handler through Resume. Errors here are
' ignored, so a failing status read does not stop the method from returning.
CleanUp:
        On Error Resume Next
        objRepDataCom = Nothing
        ' The status is read again for the current scope, so strStatus and GeneratedDate reflect
        ' this run.
        If IS_RESOURCE_DOMAIN = True Then
            strStatus = GetReportStatus(mDataHandler.GStr_Domain, strReportShortName, strReportLongName, blnInteractive, mDataHandler.GetTableResName(strResName), _
                        GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST = True Then
            strStatus = GetReportStatus(mDataHandler.GStr_Host, strReportShortName, strReportLongName, blnInteractive, mDataHandler.GetTableResName(strResName), _
                        GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM = True Then
            strStatus = GetReportStatus(mDataHandler.Gstr_VM, strReportShortName, strReportLongName, blnInteractive, mDataHandler.GetTableResName(strResName), _
                        GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
        End If
        Return rValue
' Errors anywhere above are logged under "Collect" and execution resumes at CleanUp. The collector
' is still released and the status re-read after a failure.
ErrHandler:
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Collect")
        Resume CleanUp

    End Function

    ''' <summary>
    ''' Public parameterless constructor, which creation through the COM ProgId requires.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
End Class
