' Builds the SQL text for five hardware reports and drives their data collection through the
' IxtaVik collector. The caller first supplies a data handler. Its tab string picks the report
' category, and its domain, table time stamp and path feed the queries, the table names and the
' collector. The caller also supplies the connection manager and credentials used for collecting.
' FromClause, Fields and Tables each parse the same category from the tab, so DefaultQuery, Query
' and the tables cleared by Collect stay in step. Collect checks the stored report status, may
' clear the domain's old rows, hands every setting to the collector, then rereads the status.
Imports IxtaVik
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports Utilities.DatabaseHelpers
''' <summary>
''' Given a ProgId so COM clients can create it under that name. Nearly every member reads the data
''' handler, so GObj_DataHandler has to be set before queries are built or Collect runs.
''' </summary>
<System.Runtime.InteropServices.ProgId("HardwareInfo_NET.HardwareInfo")> Public Class HardwareInfo
    '
    Private Const MODULE_NAME = "HardwareInfo"
    '
    Private MGobj_DataHandler As DataHandler
    '
    Private MConnectionMGRObject As Object
''' <summary>
''' The credentials are only stored here and are copied unchanged onto the collector in Collect.
''' </summary>
Private MConnectAsUserName As String
Private MConnectAsUserPassword As String
''' <summary>
''' EnumMode and the DC, Servers and Computers flags are never read by this class except to copy
''' them onto the collector in Collect.
''' </summary>
Private MEnumMode As Integer
    Private MblnDC As Boolean
    Private MblnServers As Boolean
    Private MblnComputers As Boolean
    '
    Public Property EnumMode() As Integer
        Get
            Return MEnumMode
        End Get
        Set(ByVal Value As Integer)
            MEnumMode = Value
        End Set
    End Property

    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = MConnectAsUserName
        End Get
        Set(ByVal Value As String)
            MConnectAsUserName = Value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = MConnectAsUserPassword
        End Get
        Set(ByVal Value As String)
            MConnectAsUserPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as an untyped object and passed straight to the collector, so nothing here checks what
    ''' it holds.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            MConnectionMGRObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared as Object but stored in a DataHandler field, so assigning anything else fails the
    ''' conversion at run time.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            MGobj_DataHandler = Value
        End Set
    End Property
    '
    Public Property DC() As Boolean
        Get
            DC = MblnDC
        End Get
        Set(ByVal Value As Boolean)
            MblnDC = Value
        End Set
    End Property

    Public Property Servers() As Boolean
        Get
            Servers = MblnServers
        End Get
        Set(ByVal Value As Boolean)
            MblnServers = Value
        End Set
    End Property

    Public Property Computers() As Boolean
        Get
            Computers = MblnComputers
        End Get
        Set(ByVal Value As Boolean)
            MblnComputers = Value
        End Set
    End Property

    ''' <summary>
    ''' These five labels must match the Case labels in FromClause, Fields and Tables exactly,
    ''' because those members compare the parsed tab text against them. A clone of a new local array
    ''' is returned on each call.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            'Copy here the hardware categories you used
            Dim Lpa_Categories(4) As String

            Lpa_Categories(0) = "Summary"
            Lpa_Categories(1) = "BIOS Info"
            Lpa_Categories(2) = "Processors"
            Lpa_Categories(3) = "Physical Memory"
            Lpa_Categories(4) = "Disk Drives"
            Categories = Lpa_Categories.Clone
        End Get
    End Property

    ''' <summary>
    ''' Returns the From part already ending in a Where on the current domain, so callers add
    ''' further conditions with And. Access uses bare table names, while other back ends use the
    ''' database name, the dbo schema and a table prefix built from the time stamp. An unknown
    ''' category gives an empty string, and any error is logged and leaves the result empty.
    ''' </summary>
    Private ReadOnly Property FromClause() As String
        Get
            '
            On Error GoTo Cleanup
            '
            Dim Lstr_Option As String

            ' Takes the text after the first dash of the tab name, e.g. "Hw-Processors" yields
            ' "Processors"; with no dash InStr returns 0, so Mid starts at 1 and the whole tab
            ' name is compared.
            Lstr_Option = Mid(MGobj_DataHandler.GStr_Tab, InStr(MGobj_DataHandler.GStr_Tab, "-") + 1)
            '
            Select Case Lstr_Option
                '
                Case "Summary"
                    If BackEndDatabase = DataBaseType.Access Then
                        FromClause = " From [tblHardwareSummary] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & GetSQLDBName() & "]" & ".dbo." & "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblHardwareSummary] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    End If
                    '
                Case "BIOS Info"
                    If BackEndDatabase = DataBaseType.Access Then
                        FromClause = " From [tblBIOSInfo] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & GetSQLDBName() & "]" & ".dbo." & "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblBIOSInfo] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    End If
                    '
                Case "Processors"
                    If BackEndDatabase = DataBaseType.Access Then
                        FromClause = " From [tblProcessors] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & GetSQLDBName() & "]" & ".dbo." & "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblProcessors] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    End If
                    '
                Case "Physical Memory"
                    If BackEndDatabase = DataBaseType.Access Then
                        FromClause = " From [tblPhysicalMemory] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & GetSQLDBName() & "]" & ".dbo." & "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblPhysicalMemory] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    End If
                    '
                Case "Disk Drives"
                    If BackEndDatabase = DataBaseType.Access Then
                        FromClause = " From [tblDiskDrives] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & GetSQLDBName() & "]" & ".dbo." & "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblDiskDrives] Where DomainName=" & Quotes(MGobj_DataHandler.GStr_Domain)
                    End If
                    '
                Case Else
                    FromClause = ""

            End Select
            '
            Exit Property
            '
Cleanup:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "From")
            Exit Property
            '
        End Get
    End Property

    ''' <summary>
    ''' Default column list for each category, in display order. Query uses it only when the user
    ''' has no custom field list, and DefaultQuery always uses it. An unknown category or an error
    ''' gives an empty string.
    ''' </summary>
    Public ReadOnly Property Fields() As String
        Get
            '
            On Error GoTo Cleanup
            '
            Dim Lstr_Option As String

            Lstr_Option = Mid(MGobj_DataHandler.GStr_Tab, InStr(MGobj_DataHandler.GStr_Tab, "-") + 1)
            '
            Select Case Lstr_Option
                '
                Case "Summary"
                    Fields = "[Host Name], [Number of Processor(s)], [System Model], [System Manufacturer], [System Type], [Total Physical Memory (MB)], [BIOS Version], [Boot Device], [Windows Directory], [System Directory], [System Locale], [Processor(s)], [Network Adapter(s)], " + _
                             "[IP Address], [Disk(s)], [Disk Capacity (GB)], [Number of Partitions in Disk]"
                    '
                Case "BIOS Info"
                    Fields = "[Host Name], [BIOS Name], [Version], [Release Date]"
                    '
                Case "Processors"
                    Fields = "[Host Name], [Processor], [Type], [Description], [Version], [Number Of Processors]"
                    '
                Case "Physical Memory"
                    Fields = "[Host Name], [Memory Identifier], [Type], [Capacity (MB)], [Memory Bank]"
                    '
                Case "Disk Drives"
                    Fields = "[Host Name], [Drive], [File System], [Capacity (GB)], [Space Used (GB)], [Space Free (GB)]"
                    '
                Case Else
                    Fields = ""
                    '
            End Select
            '
            Exit Property
            '
Cleanup:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Fields")
            Exit Property
            '
        End Get
    End Property

    ''' <summary>
    ''' Lists the prefixed, bracketed table names that Collect empties for the domain, one per
    ''' category. For an unmatched category the array stays Nothing, so Clone raises an error that
    ''' is logged, and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            '
            On Error GoTo Cleanup
            '
            Dim Lstr_Option As String
            Dim Lpa_Tables() As String = Nothing


            Lstr_Option = Mid(MGobj_DataHandler.GStr_Tab, InStr(MGobj_DataHandler.GStr_Tab, "-") + 1)
            '
            Select Case Lstr_Option
                '
                Case "Summary"
                    ReDim Lpa_Tables(0)
                    Lpa_Tables(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblHardwareSummary]"
                    '
                Case "BIOS Info"
                    ReDim Lpa_Tables(0)
                    Lpa_Tables(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblBIOSInfo]"
                    '
                Case "Processors"
                    ReDim Lpa_Tables(0)
                    Lpa_Tables(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblProcessors]"
                    '
                Case "Physical Memory"
                    ReDim Lpa_Tables(0)
                    Lpa_Tables(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblPhysicalMemory]"
                    '
                Case "Disk Drives"
                    ReDim Lpa_Tables(0)
                    Lpa_Tables(0) = "[" & GetSQLTablesPrefixName("HardwareInfos", MGobj_DataHandler.Gstr_TableTimeStamp) & "tblDiskDrives]"
                    '
            End Select
            '
            Tables = Lpa_Tables.Clone
            Exit Property
            '
Cleanup:
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Tables")
            Exit Property
            '
        End Get
    End Property

    ''' <summary>
    ''' Thin wrappers so Query reads the custom field list and the filter from the shared helpers
    ''' for the current handler.
    ''' </summary>
    Private ReadOnly Property GetCustom() As String
        Get
            '
            GetCustom = Utilities.DatabaseHelpers.GetCustom(MGobj_DataHandler)
            '
        End Get
    End Property

    Private ReadOnly Property GetFilter() As String
        Get
            '
            GetFilter = Utilities.DatabaseHelpers.GetFilter(MGobj_DataHandler)
            '
        End Get
    End Property

    ''' <summary>
    ''' Plain query with the default columns and no Distinct or user filter, e.g. for Disk Drives on
    ''' Access: Select [Host Name], [Drive], ... From [tblDiskDrives] Where
    ''' DomainName=&lt;domain&gt;.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & FromClause
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            '
            Dim Lstr_AnsiSQL As String
            Dim Lstr_where As String
            Dim Lstr_UserFields As String

            Lstr_UserFields = GetCustom() 'We may have empty string here; hence do not save GetCustom() then do Len(GetCustom()), or anything like that.
            ' An empty custom list falls back to the category's default columns, so the Select
            ' never lacks a field list for a known category.
            If Len(Lstr_UserFields) = 0 Then
                Lstr_UserFields = Fields
            End If
            '
            Lstr_where = GetFilter()
            ' The filter is joined with And because FromClause already ends in a Where on the
            ' domain, e.g. a filter x=1 gives ... Where DomainName=<domain> And x=1.
            If Len(Lstr_where) <> 0 Then
                Lstr_where = " And " & Lstr_where
            End If
            '
            Lstr_AnsiSQL = "Select distinct " & Lstr_UserFields & FromClause & Lstr_where
            '
            Query = Lstr_AnsiSQL
            '
        End Get
    End Property

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            '
            Dim Lstr_where As String
            '
            Lstr_where = Utilities.DatabaseHelpers.GetFilter(MGobj_DataHandler)
            ' Unlike Query, this test trims first, so a filter of only spaces counts as not
            ' filtered here while Query still appends it after And.
            If Len(Trim(Lstr_where)) <> 0 Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
            '
        End Get
    End Property

    Public ReadOnly Property IsCustomized() As Boolean
        Get
            '
            Dim Lstr_UserFields As String

            ' Same trimmed test as IsFiltered, applied to the custom field list.
            Lstr_UserFields = Utilities.DatabaseHelpers.GetCustom(MGobj_DataHandler)
            If Len(Trim(Lstr_UserFields)) <> 0 Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
            '
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when the user answers Cancel to the refresh prompt, or when an error
    ''' occurs before the result is first set; later errors are logged and still return True.
    ''' strStatus and GeneratedDate are filled by GetReportStatus, and after a collection strStatus
    ''' is read again.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByRef iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        '
        On Error GoTo ErrorHandler
        '
        Dim Lstr_ResourceName As String
        Dim Lstr_ReportName As String
        Dim Lstr_ReportDB As String
        Dim Lbln_HasWindow As Boolean
        Dim ii As Short
        Dim Lobj_DataCollection As Object
        Dim MKeysStatus As MsgBoxResult

        ' A window handle of zero or less means a run without a window, which never shows the
        ' Cancelled prompt and just returns.
        If lngWndHandle > 0 Then
            Lbln_HasWindow = True
        Else
            Lbln_HasWindow = False
        End If
        '
        With MGobj_DataHandler

            Lstr_ResourceName = .GStr_Resource
            Lstr_ReportName = .CollectionKey
            '
            Lstr_ReportDB = IIf(BackEndDatabase = DataBaseType.Access, .DbName(Lstr_ResourceName), .SingleSQLDbName(Lstr_ResourceName))

            ' Set before the status branches, so every early exit except the Cancel answer reports
            ' success.
            Collect = True
            '
            If blnRefreshData Then
                '
            Else
                ' Collection Status
                strStatus = GetReportStatus(.GStr_Domain, Lstr_ReportName, Lstr_ReportDB, Lbln_HasWindow, .GetTableResName("HardwareInfos"), GeneratedDate, MGobj_DataHandler.Gstr_TableTimeStamp)
                '
                If strStatus = "Error" Then
                    '
                    Exit Function
                    '
                ElseIf strStatus = "Done" Then
                    'data collection was done... so exit...
                    '
                    Exit Function
                    '
                ElseIf strStatus = "Cancelled" Then
                    'We should display message and ask for refresh data.
                    If Not Lbln_HasWindow Then
                        ' Without a window a cancelled run is left as it is, and no new collection
                        ' starts.
                        Exit Function
                    End If
                    '
                    MKeysStatus = MsgBox("The previous data collection was canceled." & Chr(13) & Chr(10) & "Do you want to refresh data?", vbQuestion + vbAbortRetryIgnore + vbOKCancel, "SELLETO")
                    ' Only Cancel turns the result False and No just returns. Yes falls through to
                    ' clearing the old rows, and any other answer collects again without clearing.
                    If MKeysStatus = vbCancel Then
                        Collect = False
                        Exit Function
                    ElseIf MKeysStatus = vbNo Then
                        Exit Function
                    ElseIf MKeysStatus = vbYes Then
                        '
                    Else
                        '
                        GoTo LeaveFast
                        '
                    End If 'MKeysStatus
                Else
                    ' Any status other than Error, Done or Cancelled collects again without
                    ' clearing the old rows first.
                    GoTo LeaveFast
                End If 'ReportStatus
                '
            End If 'blnRefreshData
            '
            For ii = 0 To UBound(Tables)
                ' Reached on a refresh or a Yes answer: deletes this domain's rows from each
                ' report table before collecting, so new data does not mix with old. If Tables
                ' returned Nothing, UBound raises an error and the handler skips the collection.
                If BackEndDatabase = DataBaseType.Access Then
                    Zap(Tables(ii), .DbName("."), "DomainName=" & Quotes(.GStr_Domain))
                Else
                    ZapSQLTable(Tables(ii), .SingleSQLDbName("."), "DomainName=" & Quotes(.GStr_Domain))
                End If
            Next
            '
            If BackEndDatabase = 0 Then
                ' Also removes the status row for this domain and report key, so no earlier status
                ' remains when collecting starts.
                Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            Else
                ZapSQLTable(GetSQLTablesPrefixName("HardwareInfos", .Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
            End If
LeaveFast:
            ' Late-bound collector from IxtaVik; every setting it needs is copied onto it before
            ' CollectData runs.
            Lobj_DataCollection = New IxtaVik.HardwareInfo
            With Lobj_DataCollection
                .Apppath = MGobj_DataHandler.GStr_Path
                .DomainName = MGobj_DataHandler.GStr_Domain
                .ConnectAsUser = ConnectAsUserName
                .ConnectAsPassword = ConnectAsUserPassword
                .ConnectionMGRObject = MConnectionMGRObject
                ' The log name is appended to GStr_Path directly, so that path must end with a
                ' separator for the file to land inside the folder.
                .ErrorLogFileName = MGobj_DataHandler.GStr_Path & "SELLETOErrorLog.Log"
                .TimeStamp = MGobj_DataHandler.Gstr_TableTimeStamp
                .EnumMode = Me.EnumMode
                .DC = Me.DC
                .Servers = Me.Servers
                .Computers = Me.Computers
                ' The wait cursor covers the collection; Cleanup resets it again in case
                ' CollectData raised an error and skipped the next reset.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                ' The refresh flag, window handle, scan option and profile name are passed through
                ' to the collector unchanged.
                .CollectData(Lstr_ReportName, Lstr_ResourceName, Lstr_ReportName, Lstr_ReportDB, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End With
            '
        End With
        '
Cleanup:
        '
        Lobj_DataCollection = Nothing
        '
        On Error Resume Next
        ' Collection Status

        strStatus = GetReportStatus(MGobj_DataHandler.GStr_Domain, Lstr_ReportName, Lstr_ReportDB, Lbln_HasWindow, MGobj_DataHandler.GetTableResName("HardwareInfos"), GeneratedDate, MGobj_DataHandler.Gstr_TableTimeStamp)
        '
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' Keeps the normal path, after Cleanup has dropped the collector, reread the status with
        ' errors ignored and reset the cursor, from falling into the error handler.
        Exit Function
        '
ErrorHandler:
        ' Errors anywhere in Collect are logged and control resumes at Cleanup, so the status is
        ' still reread and Collect keeps whatever value it already had.
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Collect")
        Resume Cleanup
    End Function
End Class
