' Builds the SELECT text for a domain's environment-settings report and drives a fresh collection
' of that data. Every query property reads the current tab, domain, table timestamp and back-end
' type from the shared DataHandler set through GObj_DataHandler, so it must be assigned before any
' of them or Collect is used. Collect first checks the stored report status. When a refresh goes
' ahead, it clears the domain's old rows and status entry. It then copies this object's scan
' settings onto an IxtaVik.Environmentinfo instance that gathers the data, and finally reads the
' status again for the caller.
Imports System.Windows.Forms
Imports ARKWECommon
Imports Utilities.DatabaseHelpers

''' <summary>
''' Builds the report queries for the environment settings of a domain and runs their collection
''' through IxtaVik.Environmentinfo. Rows are keyed by DomainName.
''' </summary>
Public Class EnvironmentInfo
    ''' <summary>
    ''' Source name passed to WriteToLog so that log entries can be traced back to this class.
    ''' </summary>
    Private Const msSrcName = "EnvironmentInfo"
    ''' <summary>
    ''' Shared report context: the tab, domain, resource, paths, timestamp and database names all
    ''' come from here, and nothing in this class works until it is assigned.
    ''' </summary>
    Private m_objDH As DataHandler
    ''' <summary>
    ''' Untyped connection-manager object; it is only stored here and passed unchanged to the
    ''' collector in Collect.
    ''' </summary>
    Private m_objConMgr
    Private m_strUserName As String
    Private m_strUserPassword As String
    ''' <summary>
    ''' This field and the three Boolean fields below are scan options; they are only stored here
    ''' and copied onto the collector in Collect.
    ''' </summary>
    Private m_iEnumMode As Integer
    Private m_bDC As Boolean
    Private m_bServers As Boolean
    Private m_bComputers As Boolean

    Public Sub New()
        MyBase.New()
    End Sub
    Public Property ScanDomainControllers() As Boolean
        Get
            ScanDomainControllers = m_bDC
        End Get
        Set(ByVal Value As Boolean)
            m_bDC = Value
        End Set
    End Property
    Public Property Servers() As Boolean
        Get
            Servers = m_bServers
        End Get
        Set(ByVal Value As Boolean)
            m_bServers = Value
        End Set
    End Property
    Public Property Computers() As Boolean
        Get
            Computers = m_bComputers
        End Get
        Set(ByVal Value As Boolean)
            m_bComputers = Value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            EnumMode = m_iEnumMode
        End Get
        Set(ByVal Value As Integer)
            m_iEnumMode = Value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = m_strUserName
        End Get
        Set(ByVal Value As String)
            m_strUserName = Value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = m_strUserPassword
        End Get
        Set(ByVal Value As String)
            m_strUserPassword = Value
        End Set
    End Property
    '-----------------------------------------------------------------------------------------------------
    'Purpose    : User object returned from Connection UserName and password Dialog, then set in report module
    '-----------------------------------------------------------------------------------------------------
    Public WriteOnly Property ConnectionMGRObject()
        Set(ByVal Value)
            m_objConMgr = Value
        End Set
    End Property
    '-----------------------------------------------------------------------------------------------------
    'Purpose    : The data handler object that is set from the user control
    '-----------------------------------------------------------------------------------------------------
    Public WriteOnly Property GObj_DataHandler()
        Set(ByVal Value)
            m_objDH = Value
        End Set
    End Property
    Public ReadOnly Property Categories() As String()
        Get
            ' The single entry "Summary" matches the tab suffix that FROMClause, Fields and Tables
            ' test for.
            Dim astr_Cats(0) As String
            astr_Cats(0) = "Summary"
            Categories = astr_Cats.Clone
        End Get
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Purpose   : Builds the From clause SQLStatement.
    '-----------------------------------------------------------------------------------------------------
    Private ReadOnly Property FROMClause() As String
        Get
            On Error GoTo Err_FX
            Dim strTab As String
            ' The tab name is taken from after the first dash. For example, "Environment-Summary"
            ' has its dash at position 12, so Mid starts at 13 and gives "Summary". With no dash,
            ' InStr returns 0, Mid starts at 1 and the whole string is compared.
            strTab = Mid(m_objDH.GStr_Tab, InStr(m_objDH.GStr_Tab, "-") + 1)
            Select Case strTab
                Case "Summary"
                    ' BackEndDatabase 0 reads the plain table name. Any other value builds
                    ' [database].dbo.[prefix+table], where the prefix depends on the table
                    ' timestamp, so each timestamped set of tables is queried separately.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' The clause already ends in a Where on DomainName, which is why Query
                        ' joins any user filter with " And " instead of "Where".
                        FROMClause = " From [tblEnvironmentInfo]" & " Where DomainName=" & Quotes(m_objDH.GStr_Domain)
                    Else
                        FROMClause = " From [" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & mGlob.GetSQLTablesPrefixName("EnvironmentInfos", m_objDH.Gstr_TableTimeStamp) & "tblEnvironmentInfo]" & " Where DomainName=" & Quotes(m_objDH.GStr_Domain)
                    End If
                ' An unrecognised tab gives an empty clause, and GoTo Exit_Fx skips the log call
                ' because no error occurred.
                Case Else
                    FROMClause = ""
                    GoTo Exit_Fx
            End Select
            Exit Property
Err_FX:
            ' On error the failure is logged and the property returns its default empty string
            ' instead of raising.
            WriteToLog(Err.Number, Err.Description, msSrcName, "From")
Exit_Fx:
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo Err_FX
            Dim strTab As String
            strTab = Mid(m_objDH.GStr_Tab, InStr(m_objDH.GStr_Tab, "-") + 1)
            Select Case strTab
                Case "Summary"
                    ' Default column list, used by DefaultQuery and by Query whenever no custom
                    ' column set is defined.
                    Fields = "[Host Name],[OS],[System Drive],[System Root],[Temp(System)]," & "[Tmp(System)],[Path Extension],[Path],[Default User Domain] ,[User DNS Domain]," & "[Common Program Files],[Program Files],[All Users APP Data],[All User Profile],[Command Prompt Location]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
Err_FX:
            WriteToLog(Err.Number, Err.Description, msSrcName, "Fields")
        End Get
    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo Err_FX
            Dim arrTables() As String = Nothing, strTab As String
            strTab = Mid(m_objDH.GStr_Tab, InStr(m_objDH.GStr_Tab, "-") + 1)
            Select Case strTab
                Case "Summary"
                    ReDim arrTables(0)
                    ' The table name carries the same timestamp prefix as the SQL FROM clause, and
                    ' Collect uses it for both back ends when clearing old rows.
                    arrTables(0) = "[" & mGlob.GetSQLTablesPrefixName("EnvironmentInfos", m_objDH.Gstr_TableTimeStamp) & "tblEnvironmentInfo]"
            End Select
            ' For any tab other than Summary, arrTables stays Nothing, so Clone raises; the
            ' handler then logs it and the property returns Nothing.
            Tables = arrTables.Clone
            Exit Property
Err_FX:
            WriteToLog(Err.Number, Err.Description, msSrcName, "Tables")
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------------
    'Purpose     : 2) Get the query
    '-----------------------------------------------------------------------------------------------------
    Private ReadOnly Property mstrGetCustom() As String
        Get
            ' GetCustom and GetFilter read the user-defined column list and filter from the
            ' DataHandler; an empty result means none is defined.
            mstrGetCustom = GetCustom(m_objDH)
        End Get
    End Property

    Private ReadOnly Property mstrGetFilter() As String
        Get
            mstrGetFilter = GetFilter(m_objDH)
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Plain form: no distinct and no user filter.
            DefaultQuery = "Select  " & Fields & FROMClause
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            ' A custom column list replaces the default list entirely rather than adding to it.
            Dim strFlds As String = mstrGetCustom
            If Len(strFlds) = 0 Then strFlds = Me.Fields
            Dim strFilter As String = mstrGetFilter()
            ' Len serves as a truth value, so any non-empty filter is appended. For example, a
            ' filter [OS]=x turns "... Where DomainName=... " into "... Where DomainName=... And
            ' [OS]=x".
            If Len(strFilter) Then strFilter = " And " & strFilter
            ' distinct drops duplicate rows from the combined result.
            Query = "Select distinct " & strFlds & FROMClause() & strFilter
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim Tmpstr As String
            Tmpstr = GetFilter(m_objDH)
            ' Trim makes a filter of only spaces count as not filtered, whereas Query would still
            ' append it as it stands.
            If Len(Trim(Tmpstr)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim Tmpstr As String
            Tmpstr = GetCustom(m_objDH)
            If Len(Trim(Tmpstr)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Purpose   : Collect the Required Env.Info:
    'Input     : ByRef strStatus             - To get the Collection Status
    '            blnRefreshData        - True - to Collect the data
    '                                     - False - Not to collect data
    '           lngWndHandle - windows handle to bring its Parent window in front when MSG is
    '                            displayed
    '-----------------------------------------------------------------------------------------------------
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByRef iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo Err_Fx

        Dim objEnv As Object
        Dim iCount As Short
        Dim strResource As String
        Dim strTab As String
        Dim strDBEntities As String
        Dim bIsInteractive As Boolean
        Dim iResp As MsgBoxResult
        ' Only a positive window handle counts as interactive. Zero or a negative value means no
        ' prompt is shown, and a cancelled status simply returns.
        If lngWndHandle > 0 Then
            bIsInteractive = True
        Else
            bIsInteractive = False
        End If
        With m_objDH
            strResource = m_objDH.GStr_Resource
            strTab = m_objDH.CollectionKey
            ' IIf is an ordinary function, so both DbName and SingleSQLDbName are evaluated before
            ' one result is chosen.
            strDBEntities = IIf(ADConnectionManager.BackEndDatabase = 0, m_objDH.DbName(strResource), m_objDH.SingleSQLDbName("."))
            ' The result stays True except when the user picks Cancel at the prompt, or when an
            ' error occurs before this line.
            Collect = True
            ' On a refresh the status is not read here, so strStatus only gets its value at
            ' ExitProcedure.
            If blnRefreshData = True Then
                'Do not check status. Just collect the data
            Else 'Check Status
                strStatus = GetReportStatus(.GStr_Domain, strTab, strDBEntities, bIsInteractive, .GetTableResName(strResource), GeneratedDate, m_objDH.Gstr_TableTimeStamp)
                ' Error or Done returns True at once; Exit Function bypasses ExitProcedure, so
                ' strStatus keeps the value just read.
                If strStatus = "Error" Then Exit Function
                If strStatus = "Done" Then Exit Function
                If strStatus = "Cancelled" Then
                    'Status may be Cancelled or not available
                    If bIsInteractive = False Then Exit Function
                    iResp = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", CType(MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question + MsgBoxStyle.OkCancel, MsgBoxStyle), "SELLETO")
                    ' Cancel returns False, and No returns True without collecting. Yes falls
                    ' through to clearing old rows and then collecting, while any other response
                    ' collects without clearing.
                    If iResp = MsgBoxResult.Cancel Then
                        Collect = False
                        Exit Function
                    ElseIf iResp = MsgBoxResult.No Then
                        Exit Function
                    ElseIf iResp = MsgBoxResult.Yes Then
                    Else
                        GoTo ExitFunction
                    End If
                Else
                    ' Any other status, including no stored entry, skips the clearing and goes
                    ' straight to collecting.
                    GoTo ExitFunction
                End If
            End If
            ' The domain's earlier rows are deleted from each report table before a new run, so
            ' old and new results are not mixed.
            For iCount = 0 To UBound(Me.Tables)
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Zap(Me.Tables(iCount), .DbName("."), "DomainName=" & Quotes(m_objDH.GStr_Domain))
                Else
                    ZapSQLTable(Me.Tables(iCount), .SingleSQLDbName("."), "DomainName=" & Quotes(m_objDH.GStr_Domain))
                End If
            Next
            'Set status
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The status entry keyed by Src=domain and ReportName=collection key is cleared
                ' together with the data rows.
                Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            Else
                ' On the SQL back end the status table name carries the timestamp prefix, while
                ' the other path uses plain tblStatus.
                ZapSQLTable(mGlob.GetSQLTablesPrefixName("EnvironmentInfos", m_objDH.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            End If
ExitFunction:
            ' Late-bound object, so its properties and CollectData are resolved only at run time.
            objEnv = New IxtaVik.Environmentinfo
            With objEnv
                .Apppath = m_objDH.GStr_Path
                .DomainName = m_objDH.GStr_Domain
                .ConnectAsUser = ConnectAsUserName
                ' IsInteractive takes the DataHandler's flag, not the window-handle test made
                ' above.
                .IsInteractive = m_objDH.GStr_Interactive
                .ConnectAsPassword = ConnectAsUserPassword
                .ConnectionMGRObject = m_objConMgr
                .ErrorLogFileName = m_objDH.GStr_Path & "SELLETOErrorLog.Log"
                .EnumMode = EnumMode
                .DC = ScanDomainControllers
                .Servers = Servers
                .Computers = Computers
                .TimeStamp = m_objDH.Gstr_TableTimeStamp
                ' The wait cursor shows while CollectData blocks. It is reset afterwards and again
                ' at ExitProcedure, so the error path also restores it.
                Cursor.Current = Cursors.WaitCursor
                ' strTab holds the collection key here and is passed as both the first and the
                ' third argument.
                .CollectData(strTab, strResource, strTab, strDBEntities, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
                Cursor.Current = Cursors.Default
            End With
        End With
ExitProcedure:
        ' Resume Next keeps a failure during cleanup or the final status read from re-entering the
        ' error handler.
        On Error Resume Next
        objEnv = Nothing
        ' The status returned through strStatus is whatever is stored after the collector has run,
        ' or after an error.
        strStatus = GetReportStatus(m_objDH.GStr_Domain, strTab, strDBEntities, bIsInteractive, m_objDH.GetTableResName(strResource), GeneratedDate, m_objDH.Gstr_TableTimeStamp)
        Cursor.Current = Cursors.Default
        Exit Function
Err_Fx:
        ' Any error in Collect is logged and then resumes at ExitProcedure, so the caller still
        ' receives a fresh status instead of an exception.
        WriteToLog(Err.Number, Err.Description, msSrcName, "Collect")
        Resume ExitProcedure
    End Function
End Class
