' Builds the SQL text for a four-category network configuration report and runs its data
' collection for one domain, reading the current tab, domain, path and table timestamp from a
' shared DataHandler. The category is taken from the DataHandler tab text, and each query property
' switches on it to choose columns and a table. A second switch on the backend value chooses
' between plain table names and SQL names that carry a database name and a prefix. Collect checks
' the stored report status and may prompt the user. It may then call the Zap helpers on the old
' rows before passing all settings to a late-bound collector object. The DataHandler must be
' assigned through GObj_DataHandler before any query property or Collect is used.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

''' <summary>
''' The ProgId attribute fixes the name under which COM clients create this class.
''' </summary>
<ProgId("NetworkConfiguration_NET.NetworkConfiguration")> Public Class NetworkConfiguration

    Private Const MODULE_NAME As String = "NetworkConfiguration"

    ''' <summary>
    ''' Assigned only through GObj_DataHandler; every query property and Collect read it, so it must
    ''' be set first or those members fail into their error handlers.
    ''' </summary>
    Private mobjDataHandler As DataHandler
    ''' <summary>
    ''' Kept as an untyped object and handed unchanged to the collector in Collect.
    ''' </summary>
    Private mobjConnectionMgrObj As Object
    Private mstrConnectAsUserName As String
    Private mstrConnectAsUserPassword As String
    ''' <summary>
    ''' EnumMode and the three flags below are stored here and copied to the collector's properties
    ''' of the same meaning just before CollectData runs.
    ''' </summary>
    Private mintEnumMode As Integer
    Private mblnDC As Boolean
    Private mblnServers As Boolean
    Private mblnComputers As Boolean

    Public Property EnumMode As Integer
        Get
            EnumMode = mintEnumMode
        End Get
        Set(ByVal Value As Integer)
            mintEnumMode = Value
        End Set
    End Property
    Public Property ConnectAsUserName As String
        Get
            ConnectAsUserName = mstrConnectAsUserName
        End Get
        Set(ByVal Value As String)
            mstrConnectAsUserName = Value
        End Set
    End Property
    Public Property ConnectAsUserPassword As String
        Get
            ConnectAsUserPassword = mstrConnectAsUserPassword
        End Get
        Set(ByVal Value As String)
            mstrConnectAsUserPassword = Value
        End Set
    End Property
    Public Property DomainControllers As Boolean
        Get
            DomainControllers = mblnDC
        End Get
        Set(ByVal Value As Boolean)
            mblnDC = Value
        End Set
    End Property
    Public Property Servers As Boolean
        Get
            Servers = mblnServers
        End Get
        Set(ByVal Value As Boolean)
            mblnServers = Value
        End Set
    End Property
    Public Property Computers As Boolean
        Get
            Computers = mblnComputers
        End Get
        Set(ByVal Value As Boolean)
            mblnComputers = Value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject As Object
        Set(ByVal Value As Object)
            mobjConnectionMgrObj = Value
        End Set
    End Property
    ''' <summary>
    ''' CType raises InvalidCastException if the value is not a DataHandler, so the field is never
    ''' set to another type.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler As Object
        Set(ByVal Value As Object)
            mobjDataHandler = CType(Value, DataHandler)
        End Set
    End Property
    ''' <summary>
    ''' These four strings must match the Case labels in stdFrom, Fields and Tables exactly, because
    ''' those properties compare the tab text against them.
    ''' </summary>
    Public ReadOnly Property Categories As String()

        Get

            Dim strCategories(3) As String

            strCategories(0) = "IP Configuration"
            strCategories(1) = "Login Profiles"
            strCategories(2) = "Network Adapters"
            strCategories(3) = "Network Protocols"

            Categories = CType(strCategories.Clone(), String())

        End Get

    End Property
    ''' <summary>
    ''' Returns the FROM and WHERE part of a query for the current category, always restricted to
    ''' the DataHandler domain; the caller joins it directly after the column list.
    ''' </summary>
    Private ReadOnly Property stdFrom() As String

        Get

            On Error GoTo stdFrom_Error

            Dim sTab As String

            ' Takes the text after the first hyphen, so "Network Configuration-Login Profiles"
            ' yields "Login Profiles"; with no hyphen InStr gives 0 and Mid starts at 1, keeping
            ' the whole string.
            sTab = Mid(mobjDataHandler.GStr_Tab, InStr(mobjDataHandler.GStr_Tab, "-") + 1)

            Select Case sTab
                Case "IP Configuration"
                    ' A backend value of 0 takes the plain bracketed table name; any other value
                    ' takes the branch marked SQL, which adds [database].dbo. and a prefix from
                    ' GetSQLTablesPrefixName keyed on the resource name and table timestamp.
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        stdFrom = " From [tblIPConfiguration] Where DomainName=" & Utilities.DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    Else 'SQL
                        stdFrom = " From [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblIPConfiguration] Where DomainName=" & Utilities.DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    End If
                Case "Login Profiles"
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        stdFrom = " From [tblLoginProfiles] Where DomainName=" & Utilities.DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    Else 'SQL
                        stdFrom = " From [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblLoginProfiles] Where DomainName=" & Utilities.DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    End If
                Case "Network Adapters"
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        stdFrom = " From [tblNetworkAdapter] Where DomainName=" & Utilities.DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    Else 'SQL
                        stdFrom = " From [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblNetworkAdapter] Where DomainName=" & Utilities.DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    End If
                Case "Network Protocols"
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        stdFrom = " From [tblNetworkProtocols] Where DomainName=" & Utilities.DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    Else 'SQL
                        stdFrom = " From [" & SELLETOCommon.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblNetworkProtocols] Where DomainName=" & Utilities.DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    End If
                ' An unknown tab gives an empty string, so DefaultQuery and Query would end right
                ' after the column list.
                Case Else
                    stdFrom = ""
            End Select

            Exit Property

stdFrom_Error:

            ' After logging, the property returns Nothing, which concatenates as empty text in the
            ' query builders.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "From")

        End Get

    End Property
    ''' <summary>
    ''' Column lists differ per category; Query uses this list when no custom column text is set.
    ''' </summary>
    Public ReadOnly Property Fields As String

        Get

            On Error GoTo stdFields_Error

            Dim sTab As String

            sTab = Mid(mobjDataHandler.GStr_Tab, InStr(mobjDataHandler.GStr_Tab, "-") + 1)

            Select Case sTab
                Case "IP Configuration"
                    Fields = "[Host Name], [Network Adapter Name], [IP Address], " & _
                    "[Subnet Mask], [DHCP Enabled], [Default Gateway], [DHCP Server], [DNS Servers]" & _
                    ", [DNS Domain], [DHCP Lease Obtained], [DHCP Lease Expires]"
                Case "Login Profiles"
                    Fields = "[Host Name], [Account Name], [Last Logon to Computer]"
                Case "Network Adapters"
                    Fields = "[Host Name], [Adapter Name], [Adapter Type]," & _
                    "[Adapter ID], [Description], [Physical Address]"
                Case "Network Protocols"
                    Fields = "[Host Name], [Protocol Name], [Description], " & _
                    "[Installed Date]"
                Case Else
                    Fields = ""
            End Select

            Exit Property

stdFields_Error:

            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Fields")

        End Get

    End Property
    ''' <summary>
    ''' Returns a one-element array with the table name for the current category; Collect passes
    ''' each entry to the Zap helpers.
    ''' </summary>
    Public ReadOnly Property Tables As String()

        Get

            On Error GoTo stdTables_Error

            Dim sTab As String
            Dim strTableNames() As String

            sTab = Mid(mobjDataHandler.GStr_Tab, InStr(mobjDataHandler.GStr_Tab, "-") + 1)

            Select Case sTab
                Case "IP Configuration"
                    ReDim strTableNames(0)

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        strTableNames(0) = "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblIPConfiguration]"
                    Else 'SQL
                        strTableNames(0) = "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblIPConfiguration]"
                    End If

                Case "Login Profiles"
                    ReDim strTableNames(0)
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        strTableNames(0) = "[tblLoginProfiles]"
                    Else 'SQL
                        strTableNames(0) = "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblLoginProfiles]"
                    End If
                Case "Network Adapters"
                    ReDim strTableNames(0)
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        strTableNames(0) = "[tblNetworkAdapter]"
                    Else 'SQL
                        strTableNames(0) = "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblNetworkAdapter]"
                    End If
                Case "Network Protocols"
                    ReDim strTableNames(0)
                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                        strTableNames(0) = "[tblNetworkProtocols]"
                    Else 'SQL
                        strTableNames(0) = "[" & SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblNetworkProtocols]"
                    End If
            End Select

            ' When the tab matches no case the array is never allocated, so Clone raises an error;
            ' the handler logs it and the property returns Nothing.
            Tables = CType(strTableNames.Clone(), String())

            Exit Property

stdTables_Error:

            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Tables")

        End Get

    End Property
    ''' <summary>
    ''' Custom column text comes from the DataHandler through the shared helper; an empty result
    ''' means the default Fields list is used.
    ''' </summary>
    Private ReadOnly Property stdCustom() As String
        Get
            stdCustom = Utilities.DatabaseHelpers.GetCustom(mobjDataHandler)
        End Get
    End Property
    Private ReadOnly Property stdFilter() As String
        Get
            stdFilter = Utilities.DatabaseHelpers.GetFilter(mobjDataHandler)
        End Get
    End Property
    ''' <summary>
    ''' Unlike Query, this form has no DISTINCT and ignores any custom columns or filter.
    ''' </summary>
    Public ReadOnly Property DefaultQuery As String
        Get
            DefaultQuery = "Select  " & Fields & stdFrom
        End Get
    End Property
    ''' <summary>
    ''' Builds "Select distinct " + columns + FROM/WHERE + extra filter; for example a filter "X=1"
    ''' turns the tail into "Where DomainName=... And X=1".
    ''' </summary>
    Public ReadOnly Property Query As String
        Get
            Dim sQuery As String
            Dim sCustom As String
            Dim sFilter As String

            sQuery = "Select distinct "

            sCustom = stdCustom

            If Len(sCustom) = 0 Then
                sCustom = Fields
            End If

            sFilter = stdFilter

            ' The filter is joined with And because stdFrom always supplies a WHERE clause with
            ' the domain condition.
            If Len(sFilter) <> 0 Then
                sFilter = " And " & sFilter
            End If

            Query = sQuery & sCustom & stdFrom & sFilter
        End Get
    End Property
    Public ReadOnly Property IsFiltered As Boolean
        Get
            'Detect if the criteria statement is not empty.
            Dim strFilter As String

            strFilter = Utilities.DatabaseHelpers.GetFilter(mobjDataHandler)

            ' Under Option Strict Off the length converts to Boolean, so any nonzero length after
            ' trimming counts as True and blank-only text as False.
            If Len(Trim(strFilter)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized As Boolean
        Get
            'Detect if the criteria statement is not empty.
            Dim strCustom As String

            strCustom = Utilities.DatabaseHelpers.GetCustom(mobjDataHandler)

            If Len(Trim(strCustom)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If

        End Get

    End Property
    ''' <summary>
    ''' Returns False only when the user picks Cancel at the cancelled-collection prompt; every
    ''' other path, including a logged error, returns True. strStatus always ends holding the status
    ''' read after the collection attempt.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, _
    ByVal blnRefreshData As Boolean, _
    ByRef lngWndHandle As Integer, _
    Optional ByRef iScanOption As Short = 0, _
    Optional ByVal strScanProfileName As String = "", _
    Optional ByRef GeneratedDate As String = "") As Boolean

        On Error GoTo stdCollect_Error

        Dim blnHasWindow As Boolean

        ' A handle of 0 or below means no window, which suppresses the prompt and is passed to the
        ' status lookup.
        If lngWndHandle > 0 Then
            blnHasWindow = True
        Else
            blnHasWindow = False
        End If

        Dim blnReturnValue As Boolean
        Dim lngf As Short
        Dim iReturn As MsgBoxResult
        Dim objNetworkConfiguration As Object
        Dim strReportName As String
        Dim strTableTitle As String
        Dim ScanProfilesDBFileName As String
        Dim strResName As String

        Dim objDataHandler As DataHandler = mobjDataHandler

        strResName = mobjDataHandler.GStr_Resource
        strTableTitle = mobjDataHandler.CollectionKey()
        ' IIf evaluates both DbName and SingleSQLDbName before choosing, so both calls run
        ' whichever backend is active.
        ScanProfilesDBFileName = CStr(IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, mobjDataHandler.DbName(strResName), mobjDataHandler.SingleSQLDbName(strResName)))

        blnReturnValue = True

        ' With blnRefreshData set, the status check is skipped and the old rows are always cleared
        ' before collecting.
        If blnRefreshData Then
            'Do nothing. Continue to collect data.
        Else
            strStatus = Utilities.DatabaseHelpers.GetReportStatus(objDataHandler.GStr_Domain, _
            strTableTitle, _
            ScanProfilesDBFileName, _
            blnHasWindow, _
            objDataHandler.GetTableResName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION), _
            GeneratedDate, _
            mobjDataHandler.Gstr_TableTimeStamp)

            ' "Error" and "Done" keep the existing data and return True without collecting.
            Select Case strStatus
                Case "Error", "Done"
                    'Display all information.
                    Collect = blnReturnValue
                    Exit Function
                Case "Cancelled"
                    ' Without a window there is no one to ask, so a cancelled run is left as it
                    ' is.
                    If Not blnHasWindow Then
                        Collect = blnReturnValue
                        Exit Function
                    End If
                    ' Yes falls out of the Select and reaches the clearing steps below. Any other
                    ' result jumps straight to stdCollect_Start. No keeps the data, and Cancel
                    ' returns False.
                    iReturn = MsgBox("The previous data collection was canceled." & vbCrLf _
                    & "Do you want to refresh data?", _
                    CType(MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, MsgBoxStyle), "SELLETO")
                    If iReturn = MsgBoxResult.Cancel Then 'Cancelled
                        blnReturnValue = False
                        Collect = blnReturnValue
                        Exit Function
                    ElseIf iReturn = MsgBoxResult.No Then 'No
                        'Continues to show data.
                        Collect = blnReturnValue
                        Exit Function
                    ElseIf iReturn = MsgBoxResult.Yes Then 'Yes
                        'Continue to collect new data.
                    Else
                        'Continue to collect new data.
                        GoTo stdCollect_Start
                    End If

                ' Any other status skips the clearing steps and starts collection over the
                ' existing rows.
                Case Else
                    'Continue to collect data.
                    GoTo stdCollect_Start
            End Select

        End If

        ' Tables is evaluated again on each iteration, rebuilding the array; each table is passed
        ' to the Zap helper for the current backend with a condition on the current domain.
        For lngf = 0 To CShort(UBound(Tables))
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                Call Utilities.DatabaseHelpers.Zap(Tables(lngf), objDataHandler.DbName("."), "DomainName=" & Utilities.DatabaseHelpers.Quotes(objDataHandler.GStr_Domain))
            Else 'SQL
                Call Utilities.DatabaseHelpers.ZapSQLTable(Tables(lngf), objDataHandler.SingleSQLDbName("."), "DomainName=" & Utilities.DatabaseHelpers.Quotes(objDataHandler.GStr_Domain))
            End If
        Next lngf

        ' The status table is passed to the Zap helper with a condition matching this domain in
        ' Src and this report key in ReportName, so a fresh status is produced by the new run.
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
            Call Utilities.DatabaseHelpers.Zap("tblStatus", objDataHandler.DbName("."), _
            "Src=" & Utilities.DatabaseHelpers.Quotes(objDataHandler.GStr_Domain) & _
            " And ReportName=" & _
            Utilities.DatabaseHelpers.Quotes(objDataHandler.CollectionKey()))
        Else 'SQL
            Call Utilities.DatabaseHelpers.ZapSQLTable(SELLETOCommon.mGlob.GetSQLTablesPrefixName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION, mobjDataHandler.Gstr_TableTimeStamp) & "tblStatus", objDataHandler.SingleSQLDbName("."), _
            "Src=" & Utilities.DatabaseHelpers.Quotes(objDataHandler.GStr_Domain) & _
            " And ReportName=" & _
            Utilities.DatabaseHelpers.Quotes(objDataHandler.CollectionKey()))
        End If

' Reached either after clearing or directly by GoTo from the status checks.
stdCollect_Start:

        ' Declared As Object, so the property sets and the CollectData call below are late-bound,
        ' which Option Strict Off allows.
        objNetworkConfiguration = New IxtaVik.NetworkConfiguration()

        objNetworkConfiguration.Apppath = mobjDataHandler.GStr_Path
        objNetworkConfiguration.DomainName = mobjDataHandler.GStr_Domain
        objNetworkConfiguration.ConnectAsUser = ConnectAsUserName
        objNetworkConfiguration.ConnectAsPassword = ConnectAsUserPassword
        objNetworkConfiguration.ConnectionMGRObject = mobjConnectionMgrObj
        ' The path is concatenated with no separator, so GStr_Path must already end with one.
        objNetworkConfiguration.ErrorLogFileName = mobjDataHandler.GStr_Path & "SELLETOErrorLog.Log"
        objNetworkConfiguration.TimeStamp = mobjDataHandler.Gstr_TableTimeStamp
        objNetworkConfiguration.EnumMode = EnumMode
        objNetworkConfiguration.DC = DomainControllers
        objNetworkConfiguration.Servers = Servers
        objNetworkConfiguration.Computers = Computers

        ' The wait cursor stays on during CollectData; the done section also resets it, so an
        ' error inside CollectData still restores the default cursor.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        objNetworkConfiguration.CollectData(strTableTitle, strResName, strTableTitle, ScanProfilesDBFileName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Only the local reference is cleared; the code below reads the field mobjDataHandler
        ' instead.
        objDataHandler = Nothing

stdCollect_Done:

        ' From here errors are ignored so the status refresh and return value are always reached,
        ' even when arriving from the error handler.
        On Error Resume Next
        objNetworkConfiguration = Nothing

        strStatus = Utilities.DatabaseHelpers.GetReportStatus((mobjDataHandler.GStr_Domain), _
        strTableTitle, _
        ScanProfilesDBFileName, _
        blnHasWindow, _
        mobjDataHandler.GetTableResName(Utilities.ReportConstants.RESOURCE_NAME_NETWORK_CONFIGURATION), _
        GeneratedDate, _
        mobjDataHandler.Gstr_TableTimeStamp)

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Collect = blnReturnValue
        Exit Function

stdCollect_Error:

        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Collect")
        ' Resume returns to the cleanup section, so Collect still re-reads the status and returns
        ' True after an error.
        Resume stdCollect_Done

    End Function

End Class
