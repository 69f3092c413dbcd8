' Collects enumeration data from remote servers for COM callers and records progress in a status
' table, on either of two back ends chosen by BackEndDatabase. The Collect methods share one order
' of steps. When forced, they first delete the server's existing rows and its status row. They
' then query the status table for each server, queue only servers with no status data, run the
' external collector on each queued server, and finally report status through
' GetReportStatusWithTableName. LoopThroughTabs chooses which data tables to clear, based on the
' data handler's current tab, and every method reads the handler, connection manager and window
' handle that callers set through the properties.
Option Explicit On


Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon
Imports Utilities.DatabaseHelpers
''' <summary>
''' COM clients create this class by the ProgId below. Set GObj_DataHandler before calling any
''' Collect method, because they all read from mobjDataHandler.
''' </summary>
<System.Runtime.InteropServices.ProgId("Enumerator_NET.Enumerator")> Public Class Enumerator
    ''' <summary>
    ''' Section key passed to DbName and SingleSQLDbName to pick the database used by every query
    ''' and delete in this class.
    ''' </summary>
    Const GSTR_SECTION As String = "Enumerator"
    '
    'Constants
    '
    Private Const CStr_ENUM_TAB_SHARES As String = "Enumeration-Shares"
    ''' <summary>
    ''' Matched against the handler's tab name in LoopThroughTabs to select the accounts table.
    ''' </summary>
    Private Const CStr_ENUM_TAB_USERGROUPS As String = "Enumeration-UserGroups"
    ''' <summary>
    ''' Report name used by CollectUsersAndGroups in place of the handler's CollectionKey, both when
    ''' deleting the status row and when looking it up.
    ''' </summary>
    Private Const CStr_ENUM_TAB_USERGROUPS_DC As String = "Enumeration-UserGroupsDC"
    '
    'Local variables
    '
    Private mobjDataHandler As DataHandler
    ''' <summary>
    ''' Not used by this class itself; it is only handed to ADObjectEnumeration in
    ''' CollectUsersAndGroups.
    ''' </summary>
    Private mobjConnectionManager As Object
    ''' <summary>
    ''' Backs PermissionsReportFolderNameWindowHandle, which CollectUsersAndGroups passes to the
    ''' collector as MainWindowHandle.
    ''' </summary>
    Private mRptHWND As Integer
    '
    'Private functions
    Private ReadOnly Property LoopThroughTabs() As String()
        Get
            Dim tmpArr() As String, strTmpTab As String
            '
            With mobjDataHandler
                '
                strTmpTab = Replace(.GStr_Tab, "Reports-", "", 1, -1, CompareMethod.Binary)
                '
                Select Case strTmpTab
                    Case CStr_ENUM_TAB_USERGROUPS
                        ReDim tmpArr(0)
                        If BackEndDatabase = 1 Then
                            tmpArr(0) = "[" & GetSQLTablesName() & "EnumerationtblAllAccounts]"
                        Else
                            tmpArr(0) = "[tblAllAccounts]"
                        End If
                    Case CStr_ENUM_TAB_SHARES
                        ReDim tmpArr(0)
                        If BackEndDatabase = 1 Then
                            tmpArr(0) = "[" & GetSQLTablesName() & "EnumerationtblShares]"
                        Else
                            tmpArr(0) = "[tblShares]"
                        End If
                        '
                End Select
                '
            End With
            ' The getter rebuilds the array on every access, and callers read it once for the loop
            ' bound and again for each index.
            LoopThroughTabs = tmpArr.Clone
        End Get
    End Property
    '
    Property PermissionsReportFolderNameWindowHandle() As Integer
        Get
            PermissionsReportFolderNameWindowHandle = mRptHWND
        End Get
        Set(ByVal Value As Integer)
            mRptHWND = Value
        End Set
    End Property
    '
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mobjConnectionManager = Value
        End Set
    End Property
    '
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(Value As Object)
            ' CType raises InvalidCastException when the value passed is not a DataHandler.
            mobjDataHandler = CType(Value, DataHandler)
        End Set
    End Property
    '
    Public Function Collect(ByRef varServers As Object, _
            ByRef varServerUserNames As Object, _
            ByRef varServersPasswords As Object, _
            ByVal ABForced As Boolean) As Boolean
        ' Takes three arrays indexed alike: server names without leading backslashes, the user
        ' names, and the passwords. Loop counters are Short, so CShort caps array upper bounds at
        ' 32767.
        Dim lStr_Collectonkey As String
        Dim lInt_LastIndex As Short
        Dim j As Short, LoopIndex As Short
        Dim tmp As Object
        Dim lstrServerNames() As String
        Dim lstrUserName() As String
        Dim lstrPassword() As String
        Dim adCollect As IxtaVik.Enumerator
        Dim lStr_TabName As String
        Dim lStr_DBName As String
        Dim strSQL As String
        Dim strReportStatus As String
        Dim varServersTmp As Object
        Dim varUserNamesTmp As Object
        Dim varPasswordsTmp As Object
        Dim StrServerNames() As String
        '
        '
        Erase lstrServerNames
        Erase lstrUserName
        Erase lstrPassword
        adCollect = Nothing
        lStr_DBName = String.Empty
        strSQL = String.Empty
        varServersTmp = Nothing
        varUserNamesTmp = Nothing
        varPasswordsTmp = Nothing
        StrServerNames = Nothing
        strReportStatus = String.Empty
        lStr_Collectonkey = String.Empty
        With mobjDataHandler
            ' The result is set to True up front, and no later line changes it.
            Collect = True
            lInt_LastIndex = -1
            '
            '
            If ABForced Then
                ' Forcing deletes each server's rows from the tab tables and its status row for
                ' the current CollectionKey. The status query below then finds nothing, so the
                ' server is collected again.
                For j = 0 To CShort(UBound(varServers))
                    '
                    For LoopIndex = 0 To CShort(UBound(LoopThroughTabs))
                        '
                        If BackEndDatabase = 0 Then
                            ' Server names are stored with a leading "\\", so "SRV1" is matched as
                            ' "\\SRV1". Back end 0 deletes through Zap with DbName; any other
                            ' value uses ZapSQLTable with SingleSQLDbName.
                            Call Zap(LoopThroughTabs(LoopIndex), .DbName(GSTR_SECTION), _
                                "[Server Name]=" & Quotes("\\" & varServers(j)))
                        Else
                            Call ZapSQLTable(LoopThroughTabs(LoopIndex), .SingleSQLDbName(GSTR_SECTION), _
                                "[Server Name]=" & Quotes("\\" & varServers(j)))
                        End If
                    Next
                    If BackEndDatabase = 0 Then
                        Call Zap("tblStatus", .DbName(GSTR_SECTION), _
                                   "Src=" & Quotes("\\" & varServers(j)) & _
                                   " And ReportName=" & Quotes(.CollectionKey))
                    Else
                        Call ZapSQLTable("[" & GetSQLTablesName() & "EnumerationtblStatus]", .SingleSQLDbName(GSTR_SECTION), _
                                   "Src=" & Quotes("\\" & varServers(j)) & _
                                   " And ReportName=" & Quotes(.CollectionKey))
                    End If
                Next
                '
            End If
            ' A server whose status row for this CollectionKey already holds data is skipped; only
            ' the rest are queued. lStr_DBName keeps the value from the last pass and is reused
            ' for every collection below.
            For j = 0 To CShort(UBound(varServers))
                If BackEndDatabase = 0 Then
                    strSQL = "Select [ReportStatus] from tblstatus " & _
                    "where [Src] = " & Quotes("\\" & varServers(j)) & _
                    " And [ReportName] = " & Quotes(.CollectionKey)
                    lStr_DBName = .DbName(GSTR_SECTION)
                ElseIf BackEndDatabase = 1 Then
                    strSQL = "Select [ReportStatus] from " & _
                    "[" & GetSQLTablesName() & "Enumerationtblstatus] " & _
                    "where [Src] = " & Quotes("\\" & varServers(j)) & _
                    " And [ReportName] = " & Quotes(.CollectionKey)
                    lStr_DBName = .SingleSQLDbName(GSTR_SECTION)
                End If
                If Not HasData(strSQL, lStr_DBName) Then
                    lInt_LastIndex = lInt_LastIndex + 1S
                    ' lInt_LastIndex is the last filled index, not a flag. A value of -1 means none
                    ' are queued, and 2 means three are queued. The three arrays grow together and
                    ' stay aligned by index.
                    ReDim Preserve lstrServerNames(lInt_LastIndex)
                    ReDim Preserve lstrUserName(lInt_LastIndex)
                    ReDim Preserve lstrPassword(lInt_LastIndex)
                    ' The Object arrays are late-bound, so each element is converted to String as
                    ' it is copied into the queue.
                    lstrServerNames(lInt_LastIndex) = CType(varServers(j), String)
                    lstrUserName(lInt_LastIndex) = CType(varServerUserNames(j), String)
                    lstrPassword(lInt_LastIndex) = CType(varServersPasswords(j), String)
                End If
            Next
            ' With nothing queued, no collector is created and no status is reported.
            If lInt_LastIndex <> -1 Then
                ' One collector instance serves all queued servers, and its credentials are
                ' reassigned before each CollectData call. Example: with servers A, B and C where
                ' only B lacks status, the queue is just B with B's user name and password.
                adCollect = New IxtaVik.Enumerator
                For j = 0 To CShort(UBound(lstrServerNames))
                    '
                    adCollect.ConnectAsUser = lstrUserName(j)
                    adCollect.ConnectAsPassword = lstrPassword(j)
                    '
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                    adCollect.CollectData(lstrServerNames(j), .CollectionKey, lStr_DBName)
                    '
                Next j
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                adCollect = Nothing
                ' Status is read for the first queued server only. Here the status table name is
                ' passed without the GetSQLTablesName() prefix that the error table name carries.
                Call GetReportStatusWithTableName("\\" & lstrServerNames(0), .CollectionKey, _
                                                  lStr_DBName, _
                                                  (mobjDataHandler.GStr_Interactive = "Y"), _
                                                  GetSQLTablesName() & "EnumerationtblError", _
                                                  "EnumerationtblStatus", strReportStatus)
                lstrServerNames = Nothing
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End If
        End With
    End Function
    ''' <summary>
    ''' Follows the same steps as Collect, but each list entry carries its own server name, user
    ''' name, password and domain name. After each collection, the shares rows for that server are
    ''' updated with the entry's domain name. Any exception is caught and written to the log instead
    ''' of being raised.
    ''' </summary>
    Public Function CollectFolderWithDictionary(ByRef varServers As List(Of SELLETOCommon.DomainUserNameandPasswordInfo), _
        ByVal ABForced As Boolean) As Boolean
        Dim lStr_Collectonkey As String
        Dim lInt_LastIndex As Short
        Dim j As Short, LoopIndex As Short
        Dim tmp As Object
        Dim lstrServerNames() As String
        ' Declared as Object, so the collector's members are bound at run time.
        Dim adCollect As Object
        Dim lStr_TabName As String
        Dim lStr_DBName As String
        Dim strSQL As String
        Dim strReportStatus As String
        Dim strServerName As String
        '
        '
        Erase lstrServerNames
        adCollect = Nothing
        strReportStatus = String.Empty
        strSQL = String.Empty
        lStr_DBName = String.Empty
        lStr_Collectonkey = String.Empty
        '
        Try
            '
            With mobjDataHandler
                ' The result is set to True before any work, and no later line changes it,
                ' including the Catch path.
                CollectFolderWithDictionary = True
                lInt_LastIndex = -1
                If ABForced Then
                    For Each csub As SELLETOCommon.DomainUserNameandPasswordInfo In varServers
                        strServerName = String.Empty
                        strServerName = csub.ServerName
                        '
                        For LoopIndex = 0 To CShort(UBound(LoopThroughTabs))
                            '
                            If BackEndDatabase = 0 Then
                                Call Zap(LoopThroughTabs(LoopIndex), .DbName(GSTR_SECTION), _
                                    "[Server Name]=" & Quotes("\\" & strServerName))
                            Else
                                Call ZapSQLTable(LoopThroughTabs(LoopIndex), .SingleSQLDbName(GSTR_SECTION), _
                                    "[Server Name]=" & Quotes("\\" & strServerName))
                            End If
                        Next
                        If BackEndDatabase = 0 Then
                            Call Zap("tblStatus", .DbName(GSTR_SECTION), _
                                       "Src=" & Quotes("\\" & strServerName) & _
                                       " And ReportName=" & Quotes(.CollectionKey))
                        Else
                            Call ZapSQLTable("[" & GetSQLTablesName() & "EnumerationtblStatus]", .SingleSQLDbName(GSTR_SECTION), _
                                       "Src=" & Quotes("\\" & strServerName) & _
                                       " And ReportName=" & Quotes(.CollectionKey))
                        End If
                    Next
                    '
                End If
                For Each csub2 As SELLETOCommon.DomainUserNameandPasswordInfo In varServers
                    Dim strServerName2 As String = String.Empty
                    '
                    strServerName2 = csub2.ServerName
                    If BackEndDatabase = 0 Then
                        strSQL = "Select [ReportStatus] from tblstatus " & _
                        "where [Src] = " & Quotes("\\" & strServerName2) & _
                        " And [ReportName] = " & Quotes(.CollectionKey)
                        lStr_DBName = .DbName(GSTR_SECTION)
                    ElseIf BackEndDatabase = 1 Then
                        strSQL = "Select [ReportStatus] from " & _
                        "[" & GetSQLTablesName() & "Enumerationtblstatus] " & _
                        "where [Src] = " & Quotes("\\" & strServerName2) & _
                        " And [ReportName] = " & Quotes(.CollectionKey)
                        lStr_DBName = .SingleSQLDbName(GSTR_SECTION)
                    End If
                    If Not HasData(strSQL, lStr_DBName) Then
                        lInt_LastIndex = lInt_LastIndex + 1S
                        ReDim Preserve lstrServerNames(lInt_LastIndex)
                        ' Only names are queued here; credentials are read from the list entries
                        ' again in the collection loop.
                        lstrServerNames(lInt_LastIndex) = (strServerName2)
                    End If
                Next
                If lInt_LastIndex <> -1 Then
                    adCollect = New IxtaVik.Enumerator
                    ' Walks the whole list again and skips entries whose name was not queued.
                    ' Array.IndexOf matches strings with case-sensitive equality, and an entry
                    ' repeated in the list is collected once per occurrence.
                    For Each csub3 As SELLETOCommon.DomainUserNameandPasswordInfo In varServers
                        If Array.IndexOf(lstrServerNames, csub3.ServerName) < 0 Then Continue For
                        '
                        Dim strServerName3 As String = csub3.ServerName
                        adCollect.ConnectAsUser = csub3.UserName
                        adCollect.ConnectAsPassword = csub3.Password
                        '
                        adCollect.CollectData(strServerName3, .CollectionKey, lStr_DBName)
                        'UpdateSharesWithDomainInfo takes domainname for update since we are using connections with local system accounts and we dont query the net domain info
                        'hence dont have the domain name attched to the server withuser and passwords
                        UpdateSharesWithDomainInfo(strServerName3, .CollectionKey, CStr(IIf(BackEndDatabase = 0, .DbName(GSTR_SECTION), .SingleSQLDbName(GSTR_SECTION))), csub3.DomainName, "Enumeration")
                        '
                    Next
                    '
                    adCollect = Nothing
                    ' Status is reported for the first queued server, with both the error and
                    ' status table names carrying the GetSQLTablesName() prefix.
                    Call GetReportStatusWithTableName("\\" & lstrServerNames(0), .CollectionKey, _
                                                      lStr_DBName, _
                                                      (mobjDataHandler.GStr_Interactive = "Y"), _
                                                      GetSQLTablesName() & "EnumerationtblError", _
                                                      GetSQLTablesName() & "EnumerationtblStatus", strReportStatus)
                    lstrServerNames = Nothing
                    '
                End If
            End With
        Catch ex As System.Exception
            ' Err.Number and Err.Description describe the caught exception, because Visual Basic
            ' loads the Err object on entry to a Catch block.
            Call WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "CollectFolderWithDictionary")
        End Try
    End Function
    '
    Public Function CollectUsersAndGroups(ByRef strServerName As String, ByVal strDomainName As String, _
    ByVal strUserName As String, ByVal strPassword As String, _
            ByVal ABForced As Boolean) As Boolean
        ' Handles a single server with one set of credentials and the domain name. It uses the
        ' fixed report name Enumeration-UserGroupsDC instead of CollectionKey, and when forced it
        ' clears tblDcAllAccounts rather than the tab tables.
        Dim lInt_LastIndex As Short
        Dim AdObjectEnumerationCollectObj As IxtaVik.ADObjectEnumeration
        Dim lStr_DBName As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim strReportStatus As String = String.Empty
        '
        '
        With mobjDataHandler
            CollectUsersAndGroups = True
            lInt_LastIndex = -1
            '
            '
            If ABForced Then
                If BackEndDatabase = 0 Then
                    Call Zap("tblDcAllAccounts", .DbName(GSTR_SECTION), _
                                    "[Server Name]=" & Quotes("\\" & strServerName))
                    Call Zap("tblStatus", .DbName(GSTR_SECTION), _
                               "Src=" & Quotes("\\" & strServerName) & _
                               " And ReportName=" & Quotes(CStr_ENUM_TAB_USERGROUPS_DC))
                Else
                    Call ZapSQLTable("[" & GetSQLTablesName() & "EnumerationtblDcAllAccounts]", .SingleSQLDbName(GSTR_SECTION), _
                                   "[Server Name]=" & Quotes("\\" & strServerName))
                    Call ZapSQLTable("[" & GetSQLTablesName() & "EnumerationtblStatus]", .SingleSQLDbName(GSTR_SECTION), _
                               "Src=" & Quotes("\\" & strServerName) & _
                               " And ReportName=" & Quotes(CStr_ENUM_TAB_USERGROUPS_DC))
                End If
                '
            End If
            '
            '
            If BackEndDatabase = 0 Then
                strSQL = "Select [ReportStatus] from tblstatus " & _
                        "where [Src] = " & Quotes("\\" & strServerName) & _
                        " And [ReportName] = " & Quotes(CStr_ENUM_TAB_USERGROUPS_DC)
                lStr_DBName = .DbName(GSTR_SECTION)
            ElseIf BackEndDatabase = 1 Then
                strSQL = "Select [ReportStatus] from " & _
                        "[" & GetSQLTablesName() & "Enumerationtblstatus] " & _
                        "where [Src] = " & Quotes("\\" & strServerName) & _
                        " And [ReportName] = " & Quotes(CStr_ENUM_TAB_USERGROUPS_DC)
                lStr_DBName = .SingleSQLDbName(GSTR_SECTION)
            End If
            ' Collection runs only when no status data exists for this server, but the status
            ' report below runs either way.
            If Not HasData(strSQL, lStr_DBName) Then
                ' The collector takes its settings from the shared state: the interactive flag as
                ' its raw string, a log file name appended directly to GStr_Path, the connection
                ' manager, and the window handle set through this class's properties.
                AdObjectEnumerationCollectObj = New IxtaVik.ADObjectEnumeration
                AdObjectEnumerationCollectObj.IsInteractive = mobjDataHandler.GStr_Interactive
                AdObjectEnumerationCollectObj.ErrorLogFileName = mobjDataHandler.GStr_Path & "SELLETOErrorLog.Log"
                AdObjectEnumerationCollectObj.AppPath = mobjDataHandler.GStr_Path
                AdObjectEnumerationCollectObj.ConnectionMGRObject = mobjConnectionManager
                AdObjectEnumerationCollectObj.MainWindowHandle = PermissionsReportFolderNameWindowHandle
                Call AdObjectEnumerationCollectObj.CollectObjects(strServerName, strDomainName, strUserName, strPassword)
                AdObjectEnumerationCollectObj = Nothing
            End If
            ' The status table name is passed without the GetSQLTablesName() prefix, while the
            ' error table name carries it.
            Call GetReportStatusWithTableName("\\" & strServerName, CStr_ENUM_TAB_USERGROUPS_DC, _
                                              lStr_DBName, _
                                              (mobjDataHandler.GStr_Interactive = "Y"), _
                                              GetSQLTablesName() & "EnumerationtblError", _
                                              "EnumerationtblStatus", strReportStatus)
        End With
    End Function
    '
    Public Function EnumerateObjects(ByVal serverName As String, ByVal tabName As String, ByVal dbName As String, _
            ByVal userName As String, ByVal password As String, _
            Optional ByVal isDC As Boolean = False) As Object
        ' Runs one collection directly with the caller's tab name and database name, skipping the
        ' forced delete and the status check. isDC is passed to the collector as IsDc, and
        ' failures are logged instead of raised.
        Dim adCollect As IxtaVik.Enumerator = Nothing
        '
        Try
            adCollect = New IxtaVik.Enumerator
            adCollect.IsDc = isDC
            adCollect.ConnectAsPassword = password
            adCollect.ConnectAsUser = userName
            adCollect.CollectData(serverName, tabName, dbName)
        Catch ex As System.Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETO-Manager-modglob", "EnumerateObjects")
        Finally
            ' Clears the reference whether or not CollectData threw.
            adCollect = Nothing
        End Try
    End Function
    '

End Class
