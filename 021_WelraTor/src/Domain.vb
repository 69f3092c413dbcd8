' Builds the SQL used to report domain data (summary, trusts, shares, applications) and runs the
' collection that fills those tables. Every query property reads the tab name, domain, resource
' and table timestamp from the shared DataHandler, so GObj_DataHandler must be set before any of
' them is read. FromClause, Fields and OrderByClause each switch on the same tab names, and Query
' and DefaultQuery join their outputs into one statement. Collect checks the last report status,
' may delete old rows for the domain using the Tables list, hands the work to a SupportInfo or
' Domains collector, and then reads the status again into AStr_Status.
Option Strict Off
Option Explicit On
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports Utilities
''' <summary>
''' The ProgId lets COM clients create this class by the name Domain_NET.Domain.
''' </summary>
<System.Runtime.InteropServices.ProgId("Domain_NET.Domain")> Public Class Domain
    '************************************************************
    ' Program Name: domain.cls  [Visual Basic Source File]
    '
    ' Version:      Version 4.0
    '
    ' Module Type:  Class
    '
    ' System:       Windows NT 4.0 A.D. Reporting and Migration Environment
    '
    ' Description:  Compile data for a domain file.
    '
    ' Assumptions:  None
    '************************************************************

    Private mDataHandler As New DataHandler
    ''' <summary>
    ''' Never read here; it is passed unchanged to each Domains collector that Collect creates.
    ''' </summary>
    Private pConnectionMGR As Object        'Connection Manager object
    ''' <summary>
    ''' These stored credentials are used only by the Summary1 branch of Collect; the other branches
    ''' use the user name and password passed to Collect.
    ''' </summary>
    Dim pConnectAsUserName As String
    Dim pConnectAsUserPassword As String

    ''' \brief
    ''' Enumerate Mode
    ''' 
    ''' \details
    ''' The Enumerate Mode property indicates whether the computer collection is by WMI/CIM or by netapi32.dll.
    ''' 
    ''' \return
    ''' True   : WMI/CIM Mode
    ''' False  : netapi32.dll Mode
    Dim pEnumMode As Integer
    ''' <summary>
    ''' The value is copied unchanged into every collector that Collect creates.
    ''' </summary>
    Public Property EnumMode() As Integer
        Get
            EnumMode = pEnumMode
        End Get
        Set(ByVal Value As Integer)
            pEnumMode = Value
        End Set
    End Property

    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = pConnectAsUserName
        End Get
        Set(ByVal Value As String)
            pConnectAsUserName = Value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = pConnectAsUserPassword
        End Get
        Set(ByVal Value As String)
            pConnectAsUserPassword = Value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            pConnectionMGR = Value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the DataHandler that every query property and Collect reads. CType raises an
    ''' InvalidCastException if the value is not a DataHandler.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mDataHandler = CType(Value, DataHandler)
        End Set
    End Property
    '- Domain Controllers     (getDomainControllers)

    '- Servers                (EnumServers)
    '- Computers
    Dim pDC As Boolean
    ''' <summary>
    ''' Copied into the Shares collector and into the Applications/Summary/Trust collector, but not
    ''' into the Summary1 collector.
    ''' </summary>
    Public Property DC() As Boolean
        Get
            DC = pDC
        End Get
        Set(ByVal Value As Boolean)
            pDC = Value
        End Set
    End Property

    Dim pServers As Boolean
    Public Property Servers() As Boolean
        Get
            Servers = pServers
        End Get
        Set(ByVal Value As Boolean)
            pServers = Value
        End Set
    End Property

    Dim pComputers As Boolean
    Public Property Computers() As Boolean
        Get
            Computers = pComputers
        End Get
        Set(ByVal Value As Boolean)
            pComputers = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a clone, so callers get a separate four-entry array each time.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get

            Dim arrNames(3) As String
            arrNames(0) = "Summary"
            arrNames(1) = "Trust"
            arrNames(2) = "Shares"
            arrNames(3) = "Applications"

            Categories = arrNames.Clone
        End Get
    End Property

    ''' <summary>
    ''' Only the Trust category is offered here, compared with the four in Categories.
    ''' </summary>
    Public ReadOnly Property CompCategories() As String()
        Get

            Dim arrNames(0) As String
            arrNames(0) = "Trust"

            CompCategories = arrNames.Clone
        End Get
    End Property
    ''' <summary>
    ''' Returns the FROM and WHERE part of the query, always filtered to the current domain. On
    ''' Access it uses bare table names; on SQL Server it uses three-part names
    ''' [db].dbo.[prefix+table].
    ''' </summary>
    Private ReadOnly Property FromClause() As String
        Get
            Dim TblPrefix As String
            TblPrefix = String.Empty

            ' The prefix depends on both resource and timestamp, and only the SQL Server branches
            ' use it.
            TblPrefix = mGlob.GetSQLTablesPrefixName(mDataHandler.GStr_Resource, mDataHandler.Gstr_TableTimeStamp)
            Select Case mDataHandler.GStr_Tab

                Case "Domains-Summary"
                    If BackEndDatabase = BACKENDDB.MSACCESS Then
                        FromClause = " From " & "tblDomainSummary" & " Where " & "DomainName" & "=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From " & "[" & GetSQLDBName() & "]" & ".dbo.[" & TblPrefix & "tblDomainSummary" & "] Where " & "DomainName" & "=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)

                    End If

                Case "Domains-Trust"
                    If BackEndDatabase = BACKENDDB.MSACCESS Then
                        FromClause = " From " & "tblTrust" & " Where " & "DomainName" & "=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From " & "[" & GetSQLDBName() & "]" & ".dbo.[" & TblPrefix & "tblTrust" & "] Where " & "DomainName" & "=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)

                    End If

                    'Case Domain Shares
                Case "Domains-Shares"
                    If BackEndDatabase = BACKENDDB.MSACCESS Then
                        ' Joins disk rows to their security rows on domain, host/server name and
                        ' share name; the domain value filters tblDisk only, and the join carries
                        ' it over to tblDiskSecurity.
                        FromClause = " From " & "tblDisk" & ", " & "tblDiskSecurity" & " Where " & "tblDisk.DomainName" & "=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain) & " And " & "tblDisk.DomainName = tblDiskSecurity.DomainName" & " And [Host Name] = [Server Name]" & " And [Share Name]= [SecShareName]"
                    Else
                        FromClause = " From " & "[" & GetSQLDBName() & "]" & ".dbo.[" & TblPrefix & "tblDisk" & "],[" & GetSQLDBName() & "]" & ".dbo.[" & TblPrefix & "tblDiskSecurity" & "] Where [" & GetSQLDBName() & "]" & ".dbo.[" & TblPrefix & "tblDisk" & "].DomainName" & "=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain) & " And [" & GetSQLDBName() & "]" & ".dbo.[" & TblPrefix & "tblDisk" & "].DomainName =[" & GetSQLDBName() & "]" & ".dbo.[" & TblPrefix & "tblDiskSecurity" & "].DomainName" & " And [Host Name] = [Server Name]" & " And [Share Name]= [SecShareName]"
                    End If

                Case "Domains-Applications"
                    If BackEndDatabase = BACKENDDB.MSACCESS Then
                        FromClause = " From " & "tblApplicationSummary" & " where DomainName=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)
                    Else
                        FromClause = " From " & "[" & GetSQLDBName() & "]" & ".dbo.[" & TblPrefix & "tblApplicationSummary" & "] where DomainName=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)
                    End If
                ' For an unknown tab the clause is empty, so Query and DefaultQuery end up with
                ' only a column list.
                Case Else
                    FromClause = ""
            End Select
        End Get
    End Property
    ''' <summary>
    ''' These column lists must match the tables that FromClause selects for the same tab. For
    ''' example, Domains-Trust yields three columns, all read from tblTrust.
    ''' </summary>
    Public ReadOnly Property Fields() As String
        Get
            Select Case mDataHandler.GStr_Tab
                Case "Domains-Summary"
                    Fields = "[Host Name], [Attribute]"
                Case "Domains-Trust"
                    Fields = "[Domain Names], [Trusted], [Trusting]"
                Case "Domains-Shares"
                    Fields = "[Host Name],[IP Address],[Share Name], [Path], [User Name], [Security], [Maximum Uses], [Comment]"
                Case "Domains-Applications"
                    Fields = "[Host Name],[IP Address],[Application Name], [Version], [Path], [Installed Date],[Publisher],[Readme],[Size (KB)]"
                Case Else
                    Fields = ""
            End Select


        End Get
    End Property
    ''' <summary>
    ''' Lists the tables that Collect clears before a refresh, each wrapped in brackets with the
    ''' current prefix. Shares clears three tables, including tblOther, which FromClause never
    ''' reads.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            Dim TblPrefix As String
            Dim arrNames() As String = Nothing
            TblPrefix = String.Empty

            TblPrefix = mGlob.GetSQLTablesPrefixName(mDataHandler.GStr_Resource, mDataHandler.Gstr_TableTimeStamp)
            Select Case mDataHandler.GStr_Tab
                Case "Domains-Summary"
                    ReDim arrNames(0)
                    arrNames(0) = "[" & TblPrefix & "tblDomainSummary]"
                Case "Domains-Trust"
                    ReDim arrNames(0)
                    arrNames(0) = "[" & TblPrefix & "tblTrust]"
                    'Case Domain Shares
                Case "Domains-Shares"
                    ReDim arrNames(2)
                    arrNames(0) = "[" & TblPrefix & "tblDisk]"
                    arrNames(1) = "[" & TblPrefix & "tblDiskSecurity]"
                    arrNames(2) = "[" & TblPrefix & "tblOther]"

                Case "Domains-Applications"
                    ReDim arrNames(0)
                    arrNames(0) = "[" & TblPrefix & "tblApplicationSummary]"

            End Select
            ' Tables re-evaluates this whole property, including the prefix lookup, each time it
            ' is read.
            Tables = arrNames.Clone
        End Get
    End Property

    Private ReadOnly Property CustomFields() As String
        Get
            CustomFields = DatabaseHelpers.GetCustom(mDataHandler)
        End Get
    End Property
    Private ReadOnly Property FilterClause() As String
        Get
            FilterClause = DatabaseHelpers.GetFilter(mDataHandler)
        End Get
    End Property
    ''' <summary>
    ''' Selects without DISTINCT, filter or ORDER BY, using the default fields rather than any
    ''' custom ones.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & FromClause
        End Get
    End Property
    ''' <summary>
    ''' Builds the full report query. Custom columns replace the default Fields when they are
    ''' present. Example: tab Domains-Summary, no custom columns, filter X, on Access, gives "Select
    ''' distinct [Host Name], [Attribute] From tblDomainSummary Where DomainName=&lt;quoted
    ''' domain&gt; And X order by [Host Name],[Attribute]".
    ''' </summary>
    Public ReadOnly Property Query() As String
        Get
            Dim tmpCustom As String

            tmpCustom = CustomFields
            If Len(tmpCustom) = 0 Then
                tmpCustom = Fields
            End If

            Dim tmpFilter As String
            tmpFilter = FilterClause
            ' FromClause already has a WHERE, so the filter is joined with " And " rather than "
            ' Where ".
            If Len(tmpFilter) <> 0 Then
                tmpFilter = " And " & tmpFilter
            End If

            Query = "Select distinct " & tmpCustom & FromClause & tmpFilter & OrderByClause
        End Get
    End Property
    ''' <summary>
    ''' No case matches Domains-Trust, so for that tab the property returns Nothing, which
    ''' concatenates as an empty string and adds no ordering.
    ''' </summary>
    Private ReadOnly Property OrderByClause() As String
        Get
            Select Case mDataHandler.GStr_Tab
                Case "Domains-Shares"
                    OrderByClause = " order by [Host Name],[Share Name]"
                Case "Domains-Applications"
                    OrderByClause = " order by [Host Name],[Application Name],[Installed Date]"
                Case "Domains-Summary"
                    OrderByClause = " order by [Host Name],[Attribute]"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Calls the same helper as FilterClause, so it is true exactly when Query would append a
    ''' filter.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            IsFiltered = Len(DatabaseHelpers.GetFilter(mDataHandler)) <> 0
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            IsCustomized = Len(DatabaseHelpers.GetCustom(mDataHandler)) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Returns True in every case except when the user picks Cancel at the canceled-collection
    ''' prompt. AStr_Status is overwritten with the status read from the database. AScanOption 1 or
    ''' 2 selects a host-list query for the Shares collector, and strScanProfileName is used only
    ''' with option 2.
    ''' </summary>
    Public Function Collect(ByVal strUserName As String, ByVal strPassword As String, ByRef AStr_Status As String, ByVal ABForced As Boolean, Optional ByRef AScanOption As Short = 0, Optional ByRef strScanProfileName As String = "", Optional ByRef GeneratedDate As String = Nothing) As Boolean
        ' Any runtime error jumps to L1, which shows the message and returns whatever Collect held
        ' at that point. After the default below is set, that value is True.
        On Error GoTo L1

        Dim i As Short
        Dim SupportInfoObj As IxtaVik.SupportInfo
        Dim msg_res As MsgBoxResult
        Dim DCDone As IxtaVik.Domains
        Dim blnDeleteOldData As Boolean

        Dim CollectionKey As String = Nothing
        Dim RprtVersion As String = Nothing
        Dim AStr_REsource As String = Nothing
        Dim TblPrefix As String = String.Empty
        Dim Status As Object
        Dim QueryForComputerList As String = String.Empty
        Dim ScanProfileParamsForComputers() As Object = Nothing

        AStr_REsource = mDataHandler.GStr_Resource
        CollectionKey = mDataHandler.CollectionKey
        Status = Nothing


        ' Worked out before the timestamp may be cleared further down, so the share queries and
        ' the deletes use the prefix built from the original timestamp.
        TblPrefix = mGlob.GetSQLTablesPrefixName(AStr_REsource, mDataHandler.Gstr_TableTimeStamp)

        ' Early exits below, such as an Error status or a No answer, keep this True.
        Collect = True 'Default Status

        ' A forced run skips the status check and always deletes the domain's old rows first.
        If ABForced = True Then
            blnDeleteOldData = True
        Else
            If BackEndDatabase = BACKENDDB.MSACCESS Then
                AStr_Status = DatabaseHelpers.GetReportStatus(mDataHandler.GStr_Domain, mDataHandler.CollectionKey, mDataHandler.DbName("."), mDataHandler.GStr_Interactive = "Y", mDataHandler.GetTableResName("."), GeneratedDate, "")
            ElseIf BackEndDatabase = BACKENDDB.SQLSERVER Then
                ' SQL Server names its status and error tables with the prefix; Access passes the
                ' table resource name instead.
                AStr_Status = DatabaseHelpers.GetReportStatusWithTableName(mDataHandler.GStr_Domain, mDataHandler.CollectionKey, GetSQLDBName(), mDataHandler.GStr_Interactive = "Y", TblPrefix & "tblError", TblPrefix & "tblStatus", GeneratedDate)
            End If
            If AStr_Status = "Error" Then
                Exit Function
            End If

            ' Any status other than Error or Canceled falls through to collection without deleting
            ' old data.
            If AStr_Status = "Canceled" Then
                If mDataHandler.GStr_Interactive = "Y" Then
                    ' Yes deletes and recollects, No stops but still returns True, and Cancel
                    ' stops and returns False.
                    msg_res = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, "SELLETO")
                    If msg_res = MsgBoxResult.Cancel Then
                        Collect = False
                        Exit Function
                    ElseIf msg_res = MsgBoxResult.No Then
                        Exit Function
                    ElseIf msg_res = MsgBoxResult.Yes Then
                        blnDeleteOldData = True
                    End If
                Else
                    ' A non-interactive run never recollects after a canceled collection unless it
                    ' is forced.
                    Exit Function
                End If
            End If
        End If 'forced

        ' Deletes this domain's rows from every table in Tables, then its status row for this
        ' collection key. The next status read then no longer finds the old result.
        If blnDeleteOldData Then
            'first delete from tables
            For i = 0 To UBound(Tables)

                'If the table collection is done by domain
                'delete specific data
                If BackEndDatabase = BACKENDDB.MSACCESS Then
                    DatabaseHelpers.Zap(Tables(i), mDataHandler.DbName("."), "DomainName=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain))
                ElseIf BackEndDatabase = BACKENDDB.SQLSERVER Then
                    DatabaseHelpers.ZapSQLTable(Tables(i), GetSQLDBName(), "DomainName=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain))
                End If
            Next i
            'Then delete from status table
            If BackEndDatabase = BACKENDDB.MSACCESS Then
                DatabaseHelpers.Zap("tblStatus", mDataHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain) & " And ReportName=" & DatabaseHelpers.Quotes(mDataHandler.CollectionKey))
            ElseIf BackEndDatabase = BACKENDDB.SQLSERVER Then
                DatabaseHelpers.ZapSQLTable("[" & TblPrefix & "tblStatus" & "]", GetSQLDBName(), "Src=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain) & " And ReportName=" & DatabaseHelpers.Quotes(mDataHandler.CollectionKey))
            End If
        End If

        ' The Shares branch is chosen by tab name, while the other two branches are chosen by
        ' CollectionKey. A Shares tab therefore wins whatever the key is.
        If mDataHandler.GStr_Tab = "Domains-Shares" Then
            SupportInfoObj = New IxtaVik.SupportInfo

            'set parameters
            SupportInfoObj.IsInteractive = mDataHandler.GStr_Interactive
            ' The path is joined directly to the file name, so GStr_Path needs a trailing
            ' separator for the log to land inside that folder.
            SupportInfoObj.ErrorLogFileName = mDataHandler.GStr_Path & "SELLETOErrorLog.Log"

            If BackEndDatabase <> BACKENDDB.SQLSERVER Then
                ' Clearing the timestamp on the shared DataHandler changes every later prefix
                ' lookup, including the status read at the end of Collect.
                mDataHandler.Gstr_TableTimeStamp = String.Empty
            Else
                SupportInfoObj.SQLResName = mDataHandler.Gstr_TableTimeStamp
            End If
            ' The condition 1=2 matches no rows, so each query yields only the table's column
            ' layout.
            SupportInfoObj.ShareDiskquery = "Select * from " & "[" & TblPrefix & "tblDisk" & "] " & "where 1=2"
            SupportInfoObj.ShareSecurityQuery = "Select * from " & "[" & TblPrefix & "tblDiskSecurity" & "] " & "where 1=2"
            SupportInfoObj.ShareOtherInfoQuery = "Select * from " & "[" & TblPrefix & "tblOther" & "] " & "where 1=2"
            SupportInfoObj.ShareStatusQuery = "Select * from " & "[" & TblPrefix & "tblStatus" & "] " & "where 1=2"
            SupportInfoObj.ShareErrorInfoQuery = "Select * from " & "[" & TblPrefix & "tblError" & "] " & "where 1=2"
            SupportInfoObj.DC = Me.DC
            SupportInfoObj.Servers = Me.Servers
            SupportInfoObj.Computers = Me.Computers
            SupportInfoObj.EnumMode = Me.EnumMode

            ' Option 1 lists the hosts recorded for the domain summary, and option 2 lists a named
            ' scan profile's computers. Any other positive value sends an empty query.
            If AScanOption > 0 Then
                If AScanOption = 1 Then
                    QueryForComputerList = "Select * from " & "[" & TblPrefix & "tblDomainSummaryHostsList" & "] " & "where DomainName=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain)
                ElseIf AScanOption = 2 Then
                    QueryForComputerList = "Select * from " & "[" & TblPrefix & "tblProfileComputerList" & "] " & "where " & "DomainName" & "=" & DatabaseHelpers.Quotes(mDataHandler.GStr_Domain) & " AND " & "[Profile Name]" & "=" & DatabaseHelpers.Quotes(strScanProfileName)
                End If

                SupportInfoObj.ScanProfileQuery = QueryForComputerList
            End If

            ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called even
            ' though only one result is used.
            SupportInfoObj.CollectSharesinDomain(mDataHandler.GStr_Host, mDataHandler.GStr_Domain, strUserName, strPassword, mDataHandler.CollectionKey, IIf(BackEndDatabase = BACKENDDB.MSACCESS, mDataHandler.DbName("."), mDataHandler.SingleSQLDbName(".")), AScanOption, strScanProfileName)

        ElseIf mDataHandler.CollectionKey = "Applications" Or mDataHandler.CollectionKey = "Summary" Or mDataHandler.CollectionKey = "Trust" Then

            ' Handles the Applications, Summary and Trust keys with one collector set up the same
            ' way. The key itself is passed to Collectdata to choose what is gathered.
            DCDone = New IxtaVik.Domains

            'set parameters
            DCDone.AppPath = mDataHandler.GStr_Path
            DCDone.DomainName = mDataHandler.GStr_Domain
            DCDone.HostName = mDataHandler.GStr_Host
            DCDone.ConnectAsUser = strUserName
            DCDone.ConnectAsPassword = strPassword
            DCDone.ConnectionMGRObject = pConnectionMGR
            DCDone.ErrorLogFileName = mDataHandler.GStr_Path & "SELLETOErrorLog.Log"
            DCDone.DC = Me.DC
            DCDone.Servers = Me.Servers
            DCDone.Computers = Me.Computers
            DCDone.EnumMode = Me.EnumMode

            ' This check ignores case, while the status calls above compare GStr_Interactive to
            ' "Y" with a plain equality test.
            If String.Compare(mDataHandler.GStr_Interactive, "Y", True) = 0 Then
                DCDone.IsInteractive = True
            Else
                DCDone.IsInteractive = False
            End If

            If BackEndDatabase <> BACKENDDB.SQLSERVER Then
                mDataHandler.Gstr_TableTimeStamp = String.Empty
            Else
                DCDone.TimeStamp = mDataHandler.Gstr_TableTimeStamp

            End If
            DCDone.Collectdata(mDataHandler.GStr_Domain, mDataHandler.CollectionKey, IIf(BackEndDatabase = BACKENDDB.MSACCESS, mDataHandler.DbName("."), mDataHandler.SingleSQLDbName(".")), AScanOption, strScanProfileName)
            ' Releases the collector once Collectdata returns, before the status is read again.
            DCDone = Nothing
        ElseIf mDataHandler.CollectionKey = "Summary1" Then

            ' Summary1 connects with the stored ConnectAsUserName and ConnectAsUserPassword, not
            ' the arguments. It also leaves the DC, Servers and Computers flags unset on the
            ' collector.
            DCDone = New IxtaVik.Domains

            'set parameters
            DCDone.AppPath = mDataHandler.GStr_Path
            DCDone.DomainName = mDataHandler.GStr_Domain
            DCDone.HostName = mDataHandler.GStr_Host
            DCDone.ConnectAsUser = ConnectAsUserName
            DCDone.ConnectAsPassword = ConnectAsUserPassword
            DCDone.ConnectionMGRObject = pConnectionMGR
            DCDone.EnumMode = Me.EnumMode
            DCDone.ErrorLogFileName = mDataHandler.GStr_Path & "SELLETOErrorLog.Log"

            If String.Compare(mDataHandler.GStr_Interactive, "Y", True) = 0 Then
                DCDone.IsInteractive = True
            Else
                DCDone.IsInteractive = False
            End If
            If BackEndDatabase <> BACKENDDB.SQLSERVER Then
                mDataHandler.Gstr_TableTimeStamp = String.Empty
            Else
                DCDone.TimeStamp = mDataHandler.Gstr_TableTimeStamp
            End If
            DCDone.Collectdata(mDataHandler.GStr_Domain, mDataHandler.CollectionKey, IIf(BackEndDatabase = BACKENDDB.MSACCESS, mDataHandler.DbName("."), mDataHandler.SingleSQLDbName(".")), AScanOption, strScanProfileName)
            DCDone = Nothing
        End If

        ' Reads the status again after collection so that AStr_Status reflects this run. If no
        ' branch above matched, it simply returns the existing status.
        If BackEndDatabase = BACKENDDB.MSACCESS Then
            AStr_Status = DatabaseHelpers.GetReportStatus(mDataHandler.GStr_Domain, mDataHandler.CollectionKey, mDataHandler.DbName("."), mDataHandler.GStr_Interactive = "Y", mDataHandler.GetTableResName("."), GeneratedDate, mDataHandler.Gstr_TableTimeStamp)
        ElseIf BackEndDatabase = BACKENDDB.SQLSERVER Then
            ' The prefix is looked up again here; on SQL Server the timestamp is never cleared, so
            ' it equals TblPrefix.
            AStr_Status = DatabaseHelpers.GetReportStatusWithTableName(mDataHandler.GStr_Domain, mDataHandler.CollectionKey, GetSQLDBName(), mDataHandler.GStr_Interactive = "Y", mGlob.GetSQLTablesPrefixName(mDataHandler.GStr_Resource, mDataHandler.Gstr_TableTimeStamp) & "tblError", mGlob.GetSQLTablesPrefixName(mDataHandler.GStr_Resource, mDataHandler.Gstr_TableTimeStamp) & "tblStatus", GeneratedDate)
        End If

        ' Set to Nothing on every path, including those where no SupportInfo was created.
        SupportInfoObj = Nothing

        Exit Function
' Shows the error in a dialog box even in non-interactive runs, then exits without changing
' AStr_Status further.
L1:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "Domain - Collect")
        Exit Function
    End Function
End Class
