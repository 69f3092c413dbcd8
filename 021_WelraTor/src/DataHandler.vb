' Holds the settings shared by scan and export code (host, domain, tab, export format and path),
' returns fixed category and registry root lists, and turns tab keys into display text. Path and
' resource values live in DatabaseHelpers rather than in the instance. Two private routines use
' ADO to copy scan-setting rows from an old table into a new one in a Jet database. They check the
' schedule tables so that a row keeps its TaskName only when the task still exists there.
' DisplayTab and the domain copy log errors through WriteToLog.
Option Strict Off
Option Explicit On

Imports ARKWECommon
Imports Utilities

<System.Runtime.InteropServices.ProgId("DataHandler_NET.DataHandler")>
Partial Public Class DataHandler
    Public GStrDomain As String
    Public GStrHost As String
    Public GStr_Tab As String
    Public GStr_FileName As String
    Public ParentForm As Object
    Public Gstr_ExportFormat As String
    Public Gstr_ExportPath As String
    Public GStr_Interactive As String
    Public GGrid As Object
    Public IsComparison As Boolean
    Public Processing As Boolean
    Public GstrCustomDomainName As String
    Public Gstr_TableTimeStamp As String
    Private DataCollected As Boolean
    Private ExportMessage As String
    Private Const DefaultRetryLimit As Short = 10

    Public Const MODULE_NAME As String = "SELLETO-Manager-DataHandler"   'DatahandlerClass for SELLETO

#Region "Private Enumeration Declaration"
    'General Private enumeration members
    Private _exportMode As Integer
#End Region

    Public Property EnumMode() As Integer
        Get
            EnumMode = _exportMode
        End Get
        Set(ByVal Value As Integer)
            _exportMode = Value
        End Set
    End Property
#Region "Property declaration Part"
    Public Property GStr_Host() As String
        Get
            GStr_Host = GStrHost
        End Get
        Set(ByVal Value As String)
            GStrHost = Value
        End Set
    End Property
    Public Property GStr_Domain() As String
        Get
            GStr_Domain = GStrDomain
        End Get
        Set(ByVal Value As String)
            GStrDomain = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new five-element array on every read. Clone returns Object, which converts to
    ''' String() without a cast only because Option Strict is Off.
    ''' </summary>
    Public ReadOnly Property CompCategories() As String()
        Get
            Dim SysInfoCategories(4) As String
            SysInfoCategories(0) = "Users"
            SysInfoCategories(1) = "Policies"
            SysInfoCategories(2) = "Services"
            SysInfoCategories(3) = "SystemInfos"
            SysInfoCategories(4) = "Resources"
            CompCategories = SysInfoCategories.Clone
        End Get
    End Property
    Public ReadOnly Property RegRootKeys() As String()
        Get
            Dim RootKeys(3) As String
            RootKeys(0) = "HKEY_LOCAL_MACHINE"
            RootKeys(1) = "HKEY_USERS"
            RootKeys(2) = "HKEY_CLASSES_ROOT"
            RootKeys(3) = "HKEY_CURRENT_USER"
            RegRootKeys = RootKeys.Clone
        End Get
    End Property
    ''' <summary>
    ''' Reads and writes DatabaseHelpers.GStr_AppPath directly, so every DataHandler instance sees
    ''' and changes the same value. GStr_Resource below works the same way.
    ''' </summary>
    Public Property GStr_Path() As String
        Get
            GStr_Path = DatabaseHelpers.GStr_AppPath
        End Get
        Set(ByVal Value As String)
            DatabaseHelpers.GStr_AppPath = Value
        End Set
    End Property
    Public Property GStr_Resource() As String
        Get
            GStr_Resource = DatabaseHelpers.GStr_ResourceName
        End Get
        Set(ByVal Value As String)
            DatabaseHelpers.GStr_ResourceName = Value
        End Set
    End Property
    ''' <summary>
    ''' Because this is the default property, an instance indexed by a Boolean returns a list: True
    ''' gives the ten domain inventory categories and False gives the five host categories.
    ''' </summary>
    Default Public ReadOnly Property ExportPlusCategories(ByVal blnForDomain As Boolean) As String()
        Get
            Dim strExportPlusCategories As String()
            Dim SysInfoCategories(9) As String

            If blnForDomain = True Then

                SysInfoCategories(0) = "Domains"
                SysInfoCategories(1) = "NetworkConfigurations"
                SysInfoCategories(2) = "OSInfos"
                SysInfoCategories(3) = "PrinterInfos"
                SysInfoCategories(4) = "HardwareInfos"
                SysInfoCategories(5) = "DisplayConfigurations"
                SysInfoCategories(6) = "IEConfigurations"
                SysInfoCategories(7) = "ComputerStatusInfos"
                SysInfoCategories(8) = "EnvironmentInfos"
                SysInfoCategories(9) = "Inventory Summary"

            Else

                ' ReDim without Preserve drops the ten-slot array and makes a new empty one with
                ' indices 0 to 4, so no domain names remain in the host list.
                ReDim SysInfoCategories(4)
                SysInfoCategories(0) = "Users and Groups"
                SysInfoCategories(1) = "Policies"
                SysInfoCategories(2) = "Events"
                SysInfoCategories(3) = "Services"
                SysInfoCategories(4) = "Shares and Resources"

            End If

            strExportPlusCategories = SysInfoCategories.Clone

            ExportPlusCategories = strExportPlusCategories

        End Get

    End Property
    ''' <summary>
    ''' Only a tab key whose part before the first hyphen is SystemInfos is rewritten. For example,
    ''' "SystemInfos-Memory" becomes "System Info-Memory", and "SystemInfos-A-B" becomes "System
    ''' Info-A-B". "Users-Local" and keys with no hyphen come back unchanged. On an error the
    ''' property returns Nothing.
    ''' </summary>
    Public ReadOnly Property DisplayTab() As Object
        Get
            On Error GoTo ErrHandler
            Dim strTab As String = Nothing

            ' InStr returns 0 when there is no hyphen or when GStr_Tab is Nothing, so both cases
            ' take the Else branch.
            If InStr(GStr_Tab, "-") > 0 Then
                Dim strTabMain As String = Mid(GStr_Tab, 1, (InStr(GStr_Tab, "-") - 1))
                Dim strTabSub As String = Mid(GStr_Tab, (InStr(GStr_Tab, "-") + 1))
                If strTabMain = "SystemInfos" Then
                    strTab = "System Info" & "-" & strTabSub
                Else
                    strTab = GStr_Tab
                End If
            Else
                strTab = GStr_Tab
            End If

            DisplayTab = strTab

            Exit Property
ErrHandler:
            WriteToLog(Err.Number, Err.Description, "DataHandler", "DisplayTab")
            Exit Property

        End Get
    End Property
#End Region

    ''' <summary>
    ''' Copies domain scan settings in three passes, and each new row gets the report name
    ''' Domains-Summary. Pass one copies summary rows with option 0 and no TaskName. Pass two
    ''' handles summary rows with option 1 and decides per domain from the host list. Pass three
    ''' copies non-summary rows, with their TaskName and option, only when that task exists in
    ''' tblScheduleMain.
    ''' </summary>
    Private Sub MoveDomainScanSettingsToNewTable(ByRef strDbPath As String, ByRef strOldTable As String, ByRef strNewTable As String)
        ' With Resume Next in the handler, any failing statement is logged and execution goes on
        ' with the next one, so a bad insert loses only that row and does not stop the copy.
        On Error GoTo ErrHandler
        Dim blnHostsListed As Boolean, blnSummaryTaskExists As Boolean
        Dim intOption As Short
        Dim objConn As Object, objRs As Object
        Dim strInsert As String = "Insert into " & strNewTable & "(DomainName, [Scan Option], [Report Name]"
        Dim strSql As String
        Dim strCheck As String

        objConn = CreateObject("ADODB.Connection")
        objConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDbPath)
        ' A nonzero State means the connection opened. Otherwise the copy is skipped entirely.
        If objConn.State Then
            objRs = CreateObject("ADODB.Recordset")
            ' Client-side cursor (3). The same Recordset object is opened and closed three times
            ' below, and each Open passes 0, 1 for a forward-only, read-only cursor.
            objRs.CursorLocation = 3
            intOption = 0
            objRs.Open("Select [TaskName], DomainName, [Option Number] from " & strOldTable & " Where [TaskName] = " & DatabaseHelpers.Quotes("summary") & " And [Option Number] = " & intOption, objConn, 0, 1)
            While Not objRs.EOF
                strSql = strInsert & ") Values(" & DatabaseHelpers.Quotes(objRs("DomainName").Value) & ", " & intOption & ", " & DatabaseHelpers.Quotes("Domains-Summary") & ")"
                ' Option 128 tells ADO the command returns no records.
                objConn.execute(strSql, , 128S)
                objRs.MoveNext()
            End While
            objRs.Close()

            strCheck = "Select [TaskName] from tblScheduleMain where [TaskName] = " & DatabaseHelpers.Quotes("summary") & " And [TaskType] = " & DatabaseHelpers.Quotes("Standard")
            ' Does not depend on the current row, so it is checked once before the option-1 loop
            ' and not once per domain.
            blnSummaryTaskExists = DatabaseHelpers.HasData(strCheck, strDbPath)
            intOption = 1
            objRs.Open("Select [TaskName], DomainName, [Option Number] from " & strOldTable & " Where [TaskName] = " & DatabaseHelpers.Quotes("summary") & " And [Option Number] = " & intOption, objConn, 0, 1)
            While Not objRs.EOF
                strCheck = "Select [TaskName] from tblDomSummaryHostsList  where [TaskName] = " & DatabaseHelpers.Quotes("summary") & " and DomainName = " & DatabaseHelpers.Quotes(objRs("DomainName").Value)
                blnHostsListed = DatabaseHelpers.HasData(strCheck, strDbPath)
                ' Clearing strSql matters. When a domain has listed hosts but no Standard summary
                ' task exists, nothing is assigned, and the Len check skips the insert instead of
                ' repeating the previous row's SQL.
                strSql = Nothing
                If blnHostsListed Then
                    If blnSummaryTaskExists Then
                        strSql = strInsert & ", [TaskName]) Values(" & DatabaseHelpers.Quotes(objRs("DomainName").Value) & ", " & intOption & ", " & DatabaseHelpers.Quotes("Domains-Summary") & ", " & DatabaseHelpers.Quotes(objRs("TaskName").Value) & ")"
                    End If
                Else
                    ' A domain with no hosts listed for the summary task is still copied, but
                    ' without a TaskName.
                    strSql = strInsert & ") Values(" & DatabaseHelpers.Quotes(objRs("DomainName").Value) & ", " & intOption & ", " & DatabaseHelpers.Quotes("Domains-Summary") & ")"
                End If
                If Len(strSql) > 0 Then
                    objConn.execute(strSql, , 128S)
                End If
                objRs.MoveNext()
            End While
            objRs.Close()

            ' Every task other than summary is handled here, whatever its Option Number.
            objRs.Open("Select [TaskName], DomainName, [Option Number] from " & strOldTable & " Where [TaskName] <> " & DatabaseHelpers.Quotes("summary"), objConn, 0, 1)
            While Not objRs.EOF
                strCheck = "Select [TaskName] from tblScheduleMain where [TaskName] = " & DatabaseHelpers.Quotes(objRs("TaskName").Value)
                If DatabaseHelpers.HasData(strCheck, strDbPath) Then
                    strSql = strInsert & ", [TaskName]) Values(" & DatabaseHelpers.Quotes(objRs("DomainName").Value) & ", " & DatabaseHelpers.Quotes(objRs("Option Number").Value) & ", " & DatabaseHelpers.Quotes("Domains-Summary") & ", " & DatabaseHelpers.Quotes(objRs("TaskName").Value) & ")"
                    objConn.execute(strSql, , 128S)
                End If
                objRs.MoveNext()
            End While
            objConn.Close()
        End If
        objRs = Nothing
        objConn = Nothing
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "Datahandler", "MoveDomainScanSettingsToNewTable")
        Resume Next
    End Sub

    ''' <summary>
    ''' Copies host scan settings in two passes and gives each row the report name Domains-Summary.
    ''' Rows with a null TaskName are copied without one. Rows that name a task are copied with it
    ''' only when that task exists in tblScheduleMain, and the rest are dropped. There is no error
    ''' handler, so failures go up to the caller.
    ''' </summary>
    Private Sub MoveHostScanSettingsToNewTable(ByRef strDbPath As String, ByRef strOldTable As String, ByRef strNewTable As String)
        Dim objConn As Object = CreateObject("ADODB.Connection")
        Dim objRs As Object
        Dim strInsert As String, strSql As String

        objConn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDbPath)
        If objConn.State Then
            objRs = CreateObject("ADODB.Recordset")
            strInsert = "Insert into " & strNewTable & "(DomainName, [Host Name], [Report Name]"
            objRs.Open("Select [TaskName], DomainName, [Host Name] from " & strOldTable & " where [TaskName] is null", objConn, 0, 1)
            ' Iterates only while the recordset reports open, and the same check guards the second
            ' pass.
            If objRs.State Then
                While Not objRs.EOF
                    strSql = strInsert & ") Values(" & DatabaseHelpers.Quotes(objRs("DomainName").Value) & ", " & DatabaseHelpers.Quotes(objRs("Host Name").Value) & ", " & DatabaseHelpers.Quotes("Domains-Summary") & ")"
                    objConn.execute(strSql, , 128S)
                    objRs.MoveNext()
                End While
                objRs.Close()
            End If

            ' The rows are sorted by TaskName, so the inserts for each task run one after another.
            objRs.Open("Select [TaskName], DomainName, [Host Name] from " & strOldTable & " where [TaskName] is not null order by [TaskName]", objConn, 0, 1)
            If objRs.State Then
                ' The TaskName column is appended once, outside the loop, so the shared prefix is
                ' not extended again for every row of the second pass.
                strInsert &= ", [TaskName]"
                While Not objRs.EOF
                    Dim strCheck As String = "Select [TaskName] from tblScheduleMain where [TaskName] = " & DatabaseHelpers.Quotes(objRs("TaskName").Value)
                    If DatabaseHelpers.HasData(strCheck, strDbPath) Then
                        strSql = strInsert & ") Values(" & DatabaseHelpers.Quotes(objRs("DomainName").Value) & ", " & DatabaseHelpers.Quotes(objRs("Host Name").Value) & ", " & DatabaseHelpers.Quotes("Domains-Summary") & ", " & DatabaseHelpers.Quotes(objRs("TaskName").Value) & ")"
                        objConn.execute(strSql, , 128S)
                    End If
                    objRs.MoveNext()
                End While
                objRs.Close()
            End If
            objConn.Close()
        End If
        objRs = Nothing
        objConn = Nothing
    End Sub

End Class
