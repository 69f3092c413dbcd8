Imports ARKWECommon
Imports Utilities

Public Class InventoryReport
    'This file contains the implementation of the interface of the class InventoryReport.
    Private mobjDataHandler As New DataHandler
    Private GObj_Connection As Object
    Private mstrUserName As String 'Username to connect to the domain
    Private mstrPassword As String 'Password to connect to the domain
    Private mintEnumMode As Integer
    Private mblnDomainControllers As Boolean
    Private mblnServers As Boolean
    Private mblnComputers As Boolean
    Public Property EnumMode() As Integer
        Get
            Return mintEnumMode
        End Get
        Set(ByVal value As Integer)
            mintEnumMode = value
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            Return mstrUserName
        End Get
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            Return mstrPassword
        End Get
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            GObj_Connection = value
        End Set
    End Property
    ''' <summary>
    ''' CType fails for any value that is not a DataHandler. The setter replaces the default
    ''' instance created with the field.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            mobjDataHandler = CType(value, DataHandler)
        End Set
    End Property

    Public Property DomainControllers() As Boolean
        Get
            Return mblnDomainControllers
        End Get
        Set(ByVal value As Boolean)
            mblnDomainControllers = value
        End Set
    End Property
    Public Property Servers() As Boolean
        Get
            Return mblnServers
        End Get
        Set(ByVal value As Boolean)
            mblnServers = value
        End Set
    End Property
    Public Property Computers() As Boolean
        Get
            Return mblnComputers
        End Get
        Set(ByVal value As Boolean)
            mblnComputers = value
        End Set
    End Property
    ''' <summary>
    ''' These strings match the text after "Inventory Summary-" in the tab names tested by the
    ''' Select Case blocks below.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Return New String() {"System software info", _
                               "System hardware info"}
        End Get
    End Property

    ''' <summary>
    ''' Builds the tail of the query, starting with a space: " From &lt;table&gt; Where
    ''' DomainName=&lt;quoted domain&gt;". Access uses the bare table name, while SQL Server uses
    ''' [database].dbo.[prefix + table]. Any tab not listed gets an empty tail.
    ''' </summary>
    Private ReadOnly Property mstrTimeStampSQL() As String
        Get
            'Purpose : This Property gets the time stamp if any
            Dim strTimeStamp As String

            strTimeStamp = String.Empty
            ' The prefix comes from the resource and the table time stamp. It is used only in the
            ' SQL Server branches.
            strTimeStamp = CStr(mGlob.GetSQLTablesPrefixName(mobjDataHandler.GStr_Resource, mobjDataHandler.Gstr_TableTimeStamp))

            Select Case mobjDataHandler.GStr_Tab
                Case "Inventory Summary-System software info"
                    If ADConnectionManager.BackEndDatabase = BackEndDatabase.AccessDB Then
                        mstrTimeStampSQL = " From tblInventorySoftwareReports Where DomainName=" & DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    Else
                        mstrTimeStampSQL = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & strTimeStamp & _
                                            "tblInventorySoftwareReports] Where DomainName=" & DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    End If
                Case "Inventory Summary-System hardware info"
                    If ADConnectionManager.BackEndDatabase = BackEndDatabase.AccessDB Then
                        mstrTimeStampSQL = " From tblHardwareSummary Where DomainName=" & DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    Else
                        mstrTimeStampSQL = " From [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & strTimeStamp & _
                                            "tblHardwareSummary] Where DomainName=" & DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain)
                    End If
                Case Else
                    mstrTimeStampSQL = ""
            End Select

        End Get
    End Property

    ''' <summary>
    ''' The column names are bracketed because they contain spaces and parentheses. Any tab not
    ''' listed gets an empty field list.
    ''' </summary>
    Public ReadOnly Property Fields() As String
        Get
            'Purpose : This property gets the fields that need to be selected
            'Return Value and Description: Fields
            Select Case mobjDataHandler.GStr_Tab
                Case "Inventory Summary-System software info"
                    Return "[Host Name], [Operating System information], " & _
                               "[Internet Explorer information], " & _
                               "[MS Office information]"
                Case "Inventory Summary-System hardware info"
                    Return "[Host Name], [Number of Processor(s)], " & _
                            "[System Model], [System Manufacturer], " & _
                            "[System Type], [Total Physical Memory (MB)], " & _
                            "[BIOS Version], [Boot Device], " & _
                            "[Windows Directory], [System Directory], " & _
                            "[System Locale], [Processor(s)], " & _
                            "[Network Adapter(s)], [IP Address], [Disk(s)], " & _
                            "[Disk Capacity (GB)], [Number of Partitions in Disk]"
                Case Else
                    Return ""
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Returns one bracketed, prefixed table name per tab, with no database part. Collect uses this
    ''' list to clear the domain's old rows before a new scan.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            'Purpose : Get the tables used for a particular query
            'Return Value and Description: Source table name
            Dim strTables() As String = Nothing
            Dim strTimeStamp As String

            strTimeStamp = String.Empty
            strTimeStamp = CStr(mGlob.GetSQLTablesPrefixName(mobjDataHandler.GStr_Resource, mobjDataHandler.Gstr_TableTimeStamp))

            Select Case mobjDataHandler.GStr_Tab
                Case "Inventory Summary-System software info"
                    ReDim strTables(0)
                    '.....Table containing the software information
                    strTables(0) = "[" & strTimeStamp & "tblInventorySoftwareReports]"
                Case "Inventory Summary-System hardware info"
                    ReDim strTables(0)
                    '.....Table containing the hardware information
                    strTables(0) = "[" & strTimeStamp & "tblHardwareSummary]"
            End Select
            Return strTables.Clone
        End Get
    End Property

    Private ReadOnly Property GetCustom() As String
        Get
            'Purpose : This Property gets the custom fields if any
            'Return Value and Description: Custom fields if any applied
            Return DatabaseHelpers.GetCustom(mobjDataHandler)
        End Get
    End Property

    Private ReadOnly Property GetFilter() As String
        Get
            'Purpose : This Property gets the filter if any
            'Return Value and Description: Filter if any
            Return DatabaseHelpers.GetFilter(mobjDataHandler)
        End Get
    End Property

    Public ReadOnly Property DefaultQuery() As String
        Get
            'Purpose : This property returns the default query
            'Return Value and Description: Default Query
            Return "Select  " & Fields & mstrTimeStampSQL

        End Get
    End Property

    ''' <summary>
    ''' Custom fields replace the default field list when any are set. The filter is joined with "
    ''' And " because the tail already holds a Where clause, giving for example "Select [Host Name],
    ''' ... From tblHardwareSummary Where DomainName=&lt;quoted domain&gt; And &lt;filter&gt;".
    ''' </summary>
    Public ReadOnly Property Query() As String
        Get
            'Purpose : Returns the query, used in SaveAs function
            'Return Value and Description: Query to display the records
            Dim mstrCustom As String
            Dim mstrFilter As String
            Dim mstrGroupby As String
            Dim strFullQuery As String

            mstrCustom = GetCustom
            If Len(mstrCustom) = 0 Then
                mstrCustom = Fields
            End If

            mstrFilter = GetFilter
            ' Any non-zero length converts to True, so every non-empty filter is appended.
            If Len(mstrFilter) Then
                mstrFilter = " And " & mstrFilter
            End If

            mstrGroupby = GroupBy

            strFullQuery = "Select " & mstrCustom & mstrTimeStampSQL & mstrFilter & mstrGroupby
            Return strFullQuery

        End Get
    End Property

    ''' <summary>
    ''' Both known tabs return an empty string, and any other tab returns Nothing. In VB string
    ''' concatenation Nothing adds nothing, so Query gains no GROUP BY either way.
    ''' </summary>
    Private ReadOnly Property GroupBy() As String
        Get
            'Purpose : Appends the select query with the group by option
            'Return Value and Description: Empty String
            Dim mstrGroupby As String = Nothing

            Select Case mobjDataHandler.GStr_Tab
                Case "Inventory Summary-System software info"
                    mstrGroupby = ""
                Case "Inventory Summary-System hardware info"
                    mstrGroupby = ""
            End Select
            Return mstrGroupby
        End Get
    End Property

    ''' <summary>
    ''' Len converts to Boolean, so any non-empty filter makes this True.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            'Purpose :  This Property indicates whether the control is filtered or not
            'Return Value and Description: Returns TRUE if the Control is filtered else FALSE
            Return (Len(DatabaseHelpers.GetFilter(mobjDataHandler)))
        End Get
    End Property

    ''' <summary>
    ''' Any non-empty custom field list makes this True.
    ''' </summary>
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            'Purpose :  This Property indicates whether the control is customized or not
            'Return Value and Description: Returns TRUE if the Control is customized else FALSE
            Return (Len(DatabaseHelpers.GetCustom(mobjDataHandler)))
        End Get
    End Property

    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, _
                            ByRef lngWndHandle As Integer, Optional ByRef iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        'Purpose : This is the Function that collects the inventory Reports
        'parameters('strStatus' is the output status of this Function 
        'and it determines whether the report is generated or canceled or finished successfully or 
        'encountered any error.;'blnRefreshData' indicates whether the data in the database should be refreshed 
        'or not;'lngWndHandle' is the handle of the window invoking this Function.
        'Return Value and Description: Returns a Boolean value indicating the success completion of the Function
        Const mconSect As String = "Inventory Report - Collect"
        Dim lngSQLDb As Boolean
        Dim strReportID As String
        Dim objAPGen As Object
        Dim mstrReportName As String
        Dim strSQLDb As String
        On Error GoTo errhand1
        Dim i As Short
        ' A positive window handle means the call came from the GUI. Only then is the user asked
        ' about a cancelled run, and the flag is also passed to GetReportStatus.
        If (lngWndHandle > 0) Then
            'invoked from GUI
            lngSQLDb = True
        Else
            lngSQLDb = False
        End If
        ' The default result is success. Only the user choosing Cancel on the prompt returns
        ' False, and errors still return True.
        Collect = True
        ' The grid's columns are cleared on every call, including when only the previous result is
        ' shown.
        mobjDataHandler.GGrid.ColumnCount = 0
        mstrReportName = mobjDataHandler.GStr_Resource
        strReportID = mobjDataHandler.CollectionKey()
        ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called before one
        ' result is picked.
        strSQLDb = CStr(IIf(ADConnectionManager.BackEndDatabase = BackEndDatabase.AccessDB, mobjDataHandler.DbName(mstrReportName), mobjDataHandler.SingleSQLDbName(mstrReportName)))
        ' A refresh skips the status check and goes straight to clearing the old data. Otherwise
        ' the previous run decides what happens.
        If blnRefreshData = True Then
        Else
            'Purpose : To show the results view of the previous run
            strStatus = DatabaseHelpers.GetReportStatus(mobjDataHandler.GStr_Domain, strReportID, strSQLDb, lngSQLDb, mobjDataHandler.GetTableResName("Inventory Summary"), GeneratedDate, mobjDataHandler.Gstr_TableTimeStamp)
            ' "Error" and "Done" return the stored status without collecting. An unrecognised
            ' status jumps to RefreshData, which collects without deleting anything first.
            Select Case strStatus
                Case "Error"
                    Exit Function
                Case "Done"
                    Exit Function
                Case "Cancelled"
                    If lngSQLDb Then
                        Dim lngUserResponse As MsgBoxResult
                        'Purpose : Ask user whether to go for New Scan or not
                        lngUserResponse = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, "SELLETO")

                        ' Yes leaves the Select, so the old rows are cleared before collecting. No
                        ' keeps the cancelled result.
                        Select Case lngUserResponse
                            Case MsgBoxResult.Cancel
                                '............Signifies that the user does not want to proceed with the new data collection
                                '.............. Hence aborts
                                Collect = False
                                Exit Function
                            Case MsgBoxResult.No
                                Exit Function
                            Case MsgBoxResult.Yes
                            Case Else
                                GoTo RefreshData
                        End Select
                    Else
                        ' Outside the GUI a cancelled run is reported as it stands, with no new
                        ' scan.
                        Exit Function
                    End If
                Case Else
                    GoTo RefreshData
            End Select
        End If
        ' Only rows for this domain are deleted, so results for other domains in the same tables
        ' are kept.
        For i = 0 To UBound(Tables)
            If ADConnectionManager.BackEndDatabase = BackEndDatabase.AccessDB Then
                DatabaseHelpers.Zap(Tables(i), mobjDataHandler.DbName("."), "DomainName=" & DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain))
            Else

                DatabaseHelpers.ZapSQLTable(Tables(i), mobjDataHandler.SingleSQLDbName("."), "DomainName=" & DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain))

            End If
        Next
        ' The old status row is removed so that the GetReportStatus call after collection reads
        ' this run's status.
        If ADConnectionManager.BackEndDatabase = BackEndDatabase.AccessDB Then
            'Purpose : Delete the old report record from the database management
            DatabaseHelpers.Zap("tblStatus", mobjDataHandler.DbName("."), "Src=" & DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain) & _
                " And ReportName=" & DatabaseHelpers.Quotes(mobjDataHandler.CollectionKey()))
        Else
            ' The status table prefix is built from "Inventory Summary" rather than from
            ' GStr_Resource.
            DatabaseHelpers.ZapSQLTable(mGlob.GetSQLTablesPrefixName("Inventory Summary", mobjDataHandler.Gstr_TableTimeStamp) & "tblStatus", mobjDataHandler.SingleSQLDbName("."), _
                        "Src=" & DatabaseHelpers.Quotes(mobjDataHandler.GStr_Domain) & " And ReportName=" & DatabaseHelpers.Quotes(mobjDataHandler.CollectionKey()))
        End If
' This label is reached after clearing the old data, or directly when a scan must run without
' clearing.
RefreshData:
        ' A new collector is created on every call and released at errHand.
        objAPGen = New IxtaVik.InventoryReports
        objAPGen.Apppath = mobjDataHandler.GStr_Path
        objAPGen.DomainName = mobjDataHandler.GStr_Domain
        objAPGen.ConnectAsUser = ConnectAsUserName
        objAPGen.ConnectAsPassword = ConnectAsUserPassword
        objAPGen.ConnectionMGRObject = GObj_Connection
        objAPGen.ErrorLogFileName = mobjDataHandler.GStr_Path & "SELLETOErrorLog.Log"
        objAPGen.TimeStamp = mobjDataHandler.Gstr_TableTimeStamp
        objAPGen.EnumMode = EnumMode
        objAPGen.DC = DomainControllers
        objAPGen.Servers = Servers
        objAPGen.Computers = Computers
        'Purpose : Change the mouse cursor to wait state
        Cursor.Current = Cursors.WaitCursor
        'Purpose : Collect the data
        '          The return value can be ignored as the GetReportStatus function will be invoked
        '          after the CollectData function returns to determine if the function
        '          executed successfully or not
        objAPGen.CollectData(strReportID, mstrReportName, strReportID, strSQLDb, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        Cursor.Current = Cursors.Default
' This label is reached both after a normal collection and through Resume from errhand1. Either
' way the status is re-read and the cursor is reset.
errHand:
        On Error Resume Next
        'Purpose : Set the object to Nothing
        objAPGen = Nothing
        'Purpose : Get the status of the collection and set it to strStatus
        strStatus = DatabaseHelpers.GetReportStatus(mobjDataHandler.GStr_Domain, strReportID, strSQLDb, lngSQLDb, mobjDataHandler.GetTableResName("Inventory Summary"), GeneratedDate, mobjDataHandler.Gstr_TableTimeStamp)
        'Purpose : Change the mouse cursor to the default system state
        Cursor.Current = Cursors.Default

        Exit Function
' The error is logged, and execution then resumes at errHand so that strStatus still receives the
' stored status.
errhand1:
        mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", mconSect)
        Resume errHand

    End Function


End Class
